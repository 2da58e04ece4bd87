/*
 * Shows the failing URL (s) and the error message (m) that Application_Error passes in the query
 * string. Both are HTML-encoded before display, and the source becomes a clickable link only when
 * it is an absolute http or https URL.
 */
using System;
using System.Web;
using System.Web.UI;
using System.Web.UI.WebControls;

namespace RalveRen
{
    public partial class error : System.Web.UI.Page
    {
        protected void Page_Load(object sender, EventArgs e)
        {
            string source = Request["s"];
            lnkSource.Text = HttpUtility.HtmlEncode(source);
            if (IsWebUrl(source))
                lnkSource.NavigateUrl = source;
            lblMessage.Text = HttpUtility.HtmlEncode(Request["m"]);
        }

        /// <summary>
        /// An absolute URL with the http or https scheme passes; a relative path, a null value or a
        /// javascript: URI returns false.
        /// </summary>
        private static bool IsWebUrl(string url)
        {
            Uri uri;
            return Uri.TryCreate(url, UriKind.Absolute, out uri) &&
                (uri.Scheme == Uri.UriSchemeHttp || uri.Scheme == Uri.UriSchemeHttps);
        }
    }
}
