using System;
using SelvoNor.Interface;

namespace SelvoNor.MessageSample
{
    /// <summary>
    /// Does the message host's part for one message: creates the handler, hands it the label,
    /// body and appSpecific from the command line, prints the outcome and releases the handler.
    /// </summary>
    public static class Program
    {
        public static void Main(string[] args)
        {
            IWebMessage handler = new ExampleClass();
            Console.WriteLine(handler.Process(args[0], args[1], int.Parse(args[2])));
            handler.Release();
        }
    }
}
