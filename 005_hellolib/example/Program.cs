using System;

namespace hellolib
{
    /// <summary>
    /// Prints the greeting built from the prefix, number and postfix on the command line.
    /// </summary>
    public static class Program
    {
        public static void Main(string[] args)
        {
            Console.WriteLine(Hello.getHello(args[0], int.Parse(args[1]), args[2]));
        }
    }
}
