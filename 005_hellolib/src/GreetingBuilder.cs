/*
 * Builds the same greeting as the other getHello methods, with no instance state.
 */
using Microsoft.VisualBasic;

namespace hellolib
{
    [System.Runtime.CompilerServices.SpecialName]
    public class GreetingBuilder
    {
        public GreetingBuilder()
        {
        }
        public static string getHello(string preFix, int number, string postfix)
        {
            // Str(-3) gives "-3", with no space.
            return preFix + " hello " + Conversion.Str(number) + postfix;
        }
    }
}
