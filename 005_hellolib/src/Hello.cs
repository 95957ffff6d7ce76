/*
 * Builds a greeting string statically; the constructor holds no state.
 */
using Microsoft.VisualBasic;

namespace hellolib
{
    public class Hello
    {
        public Hello()
        {
        }

        public static string getHello(string preFix, int number, string postfix)
        {
            // getHello("A", 5, "!") returns "A hello  5!".
            return preFix + " hello " + Conversion.Str(number) + postfix;
        }
    }
}
