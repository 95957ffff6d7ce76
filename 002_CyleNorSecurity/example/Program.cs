using System;

namespace CyleNor.Security
{
    /// <summary>
    /// Checks the log-in given on the command line (user name, password), then looks the user up.
    /// A database error that the library passes on is printed instead.
    /// </summary>
    public static class Program
    {
        public static void Main(string[] args)
        {
            var security = new UserSecurity();
            string fullName = null, email = null;
            DateTime authDate = DateTime.MinValue;
            try
            {
                Console.WriteLine(security.ValidateUserLogin(args[0], args[1]));
                security.GetUserInfo(args[0], ref fullName, ref email, ref authDate);
                Console.WriteLine("Full name: " + fullName);
                Console.WriteLine("Email: " + email);
                Console.WriteLine("Last authenticated: " + authDate.ToString("yyyy-MM-dd HH:mm:ss"));
            }
            catch (Exception e)
            {
                Console.WriteLine("Database error: " + e.Message);
            }
        }
    }
}
