/*
 * Static helpers that read the site's database connection string from web.config and build a
 * script tag that opens a URL in a new window.
 */
using System.Web;
using System.Configuration;

namespace RalveRen
{
    public class Utility
    {
        public static string GetConnectionString()
        {
            // If the named entry is missing from web.config, this throws NullReferenceException.
            return ConfigurationManager.ConnectionStrings["MelretroRADIUS"].ConnectionString;
        }

        public static string DisplayNewWindow(string URL)
        {
            return "<script language='javascript'>window.open('" + URL + "');</script>";
        }

    }
}
