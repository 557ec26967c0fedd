/*
 * Process-wide static settings and login tokens that every CYVELINApi instance reads and that
 * Login overwrites.
 */
namespace CyvaRo.Api
{
    public class CYVELINApiHelper
    {
        public static string BaseUrl { get; set; }


        public static string Authorization { get; set; }


        public static string Cookie { get; set; }

        public static string Username { get; set; }

        public static string Password { get; set; }

        public static int PageSize { get; set; }
    }
}
