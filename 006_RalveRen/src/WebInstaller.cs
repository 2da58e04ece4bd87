/*
 * Installer step that runs after setup and rewrites the server part of the site's database
 * connection string in web.config. It acts only when the install context supplies a server
 * parameter and both db and web are "1". It then replaces the first server= entry with the given
 * server, appending any non-default port, and saves the file. A missing config file or
 * connection-string entry aborts the step with ApplicationException.
 */
using System;
using System.Configuration;
using System.Collections;
using System.ComponentModel;
using System.Configuration.Install;
using System.Collections.Generic;

namespace RalveRen
{
    [RunInstaller(true)]
    public partial class WebInstaller : Installer
    {
        public WebInstaller()
        {
            InitializeComponent();
        }

        protected override void OnAfterInstall(IDictionary savedState)
        {
            base.OnAfterInstall(savedState);

            // Without a server parameter, for example in an install run with no arguments, the
            // configuration is left untouched.
            if (this.Context == null || this.Context.Parameters == null ||
                !this.Context.Parameters.ContainsKey("server"))
            {
                return;
            }

            // Context.Parameters returns null for a missing key, and null never equals "1".
            if (this.Context.Parameters["db"] == "1" &&
                this.Context.Parameters["web"] == "1")
            {
                // Opens the web.config of the application at virtual path /RalveRen.
                System.Configuration.Configuration config = 
                    System.Web.Configuration.WebConfigurationManager.OpenWebConfiguration("/RalveRen");

                if (config == null)
                    throw new ApplicationException("Could not load web.config");

                if (config.ConnectionStrings == null ||
                    config.ConnectionStrings.ConnectionStrings["MelretroRADIUS"] == null)
                    throw new ApplicationException("Connection string MelretroRADIUS was not found in web.config file");

                // Splitting on ; keeps every other key/value part unchanged, so Join can rebuild
                // the string. A trailing ; produces an empty part, which is skipped here and
                // preserved by Join.
                string[] connectionParts = config.ConnectionStrings.ConnectionStrings["MelretroRADIUS"].ConnectionString.Split(';');
                string server = "";

                for (int c = 0; c < connectionParts.Length; c++)
                {
                    string connectionPart = connectionParts[c];

                    if (string.IsNullOrEmpty(connectionPart))
                    {
                        continue;
                    }

                    // The match ignores case and leading spaces, but only the key server= is
                    // recognised. For example, server dbhost with port 1444 gives
                    // server=dbhost,1444, while port 1433 or a blank port gives server=dbhost.
                    if (connectionPart.Trim().ToLower().StartsWith("server="))
                    {
                        server = "server=" + this.Context.Parameters["server"].Trim();

                        string port = (this.Context.Parameters["port"] ?? "").Trim();
                        if (!string.IsNullOrEmpty(port) && port != "1433")
                        {
                            server += "," + port;
                        }

                        connectionParts[c] = server;

                        // Only the first server= part is replaced.
                        break;
                    }
                }

                config.ConnectionStrings.ConnectionStrings["MelretroRADIUS"].ConnectionString =
                    string.Join(";", connectionParts);

                // Minimal mode writes only the settings that changed.
                config.Save(System.Configuration.ConfigurationSaveMode.Minimal);
                config = null;
            }
        }
    }
}
