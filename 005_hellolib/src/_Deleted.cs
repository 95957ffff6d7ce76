/*
 * Builds a greeting string from a prefix, a number and a suffix.
 */
using Microsoft.VisualBasic;

namespace hellolib
{
    [System.Runtime.CompilerServices.SpecialName]
    public class _Deleted
    {
        public _Deleted()
        {
        }
        public static string getHello(string preFix, int number, string postfix)
        {
            // Null parts join as empty text.
            return preFix + " hello " + Conversion.Str(number) + postfix;
        }
    }
}
