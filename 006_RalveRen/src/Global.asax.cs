/*
 * Application-level event handlers for the web app. At start-up it registers jQuery and jQuery UI
 * script mappings with ScriptManager, each pointing to local minified and debug files and to CDN
 * copies, and it carries on when that mapping type cannot be loaded. Any unhandled request error
 * becomes a redirect to error.aspx, carrying the failing URL and the innermost exception message
 * as query-string values. The session, begin-request, authenticate and end handlers are empty
 * hooks.
 */
using System;
using System.Web;
using System.Web.Security;
using System.Web.SessionState;
using System.Web.UI;

namespace RalveRen
{
    public partial class Global : System.Web.HttpApplication
    {
        protected void Application_Start(object sender, EventArgs e)
        {
            // Mono's System.Web.Extensions has no ScriptResourceMapping; the site runs without it.
            try { RegisterScriptMappings(); }
            catch (TypeLoadException) { }
        }

        /// <summary>
        /// This code sits in its own method so that a failure to load the mapping types is raised
        /// from this call and caught by the handler in Application_Start.
        /// </summary>
        private void RegisterScriptMappings()
        {
            string jQuery_version = "1.6.4";
            // ScriptReference entries find this definition by the name "jquery". Path or DebugPath
            // is chosen by debug mode, the Cdn paths apply when the CDN is enabled, and
            // LoadSuccessExpression lets the page fall back to the local copy if window.jQuery is
            // missing after the CDN load.
            ScriptManager.ScriptResourceMapping.AddDefinition("jquery", new ScriptResourceDefinition
            {
                Path = "~/Scripts/jquery-" + jQuery_version + ".min.js",
                DebugPath = "~/Scripts/jquery-" + jQuery_version + ".js",
                CdnPath = "http://ajax.aspnetcdn.com/ajax/jQuery/jquery-" + jQuery_version + ".min.js",
                CdnDebugPath = "http://ajax.aspnetcdn.com/ajax/jQuery/jquery-" + jQuery_version + ".js",
                CdnSupportsSecureConnection = true,
                LoadSuccessExpression = "window.jQuery"
            });

            string jQueryUI_version = "1.11.4";
            // This follows the same pattern for the combined jQuery UI bundle, but it sets no
            // LoadSuccessExpression, so no fallback check is emitted for it.
            ScriptManager.ScriptResourceMapping.AddDefinition("jquery.ui.combined", new ScriptResourceDefinition
            {
                Path = "~/Scripts/jquery-ui-" + jQueryUI_version + ".min.js",
                DebugPath = "~/Scripts/jquery-ui-" + jQueryUI_version + ".js",
                CdnPath = "http://ajax.aspnetcdn.com/ajax/jquery.ui/" + jQueryUI_version + "/jquery-ui.min.js",
                CdnDebugPath = "http://ajax.aspnetcdn.com/ajax/jquery.ui/" + jQueryUI_version + "/jquery-ui.js",
                CdnSupportsSecureConnection = true
            });
        }

        protected void Session_Start(object sender, EventArgs e)
        {

        }

        protected void Application_BeginRequest(object sender, EventArgs e)
        {

        }

        protected void Application_AuthenticateRequest(object sender, EventArgs e)
        {

        }

        protected void Application_Error(object sender, EventArgs e)
        {
            // GetBaseException unwraps outer exceptions, such as the wrapper ASP.NET puts around
            // page errors, so the message passed on is the innermost cause.
            Exception lastError = Server.GetLastError().GetBaseException();

            string qs = "";
            // Both values are URL-encoded, so a URL or message containing & or ? cannot break the
            // s and m values that error.aspx reads.
            qs += "?s=" + Server.UrlEncode(Request.Url.ToString());
            if (lastError != null) qs += "&m=" + Server.UrlEncode(lastError.Message);

            // ClearError has to come before the redirect; otherwise ASP.NET would still render its
            // own error page for this request.
            Server.ClearError();
            Response.Redirect("~/error.aspx" + qs);
        }

        protected void Session_End(object sender, EventArgs e)
        {

        }

        protected void Application_End(object sender, EventArgs e)
        {

        }
    }
}
