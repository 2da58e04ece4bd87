/*
 * Lets an operator watch and drive the RADIUS Windows service on a chosen machine through
 * ServiceController. Every request builds a new controller in Page_Load from the server name box.
 * RefreshStatus then reads the live status, colours the status label, and enables Stop and the
 * command buttons only when the service is running; otherwise it enables only Start. Each action
 * handler calls RefreshStatus again before acting, so a stale page cannot start a running service
 * or send commands to a stopped one. Errors from any step go to lblError, and OnUnload disposes
 * the controller at the end of the request.
 */
using System;
using System.Drawing;
using System.Web;
using System.Web.Security;
using System.Web.UI;
using System.Web.UI.WebControls;
using System.Web.UI.WebControls.WebParts;
using System.Web.UI.HtmlControls;
using System.ServiceProcess;

namespace RalveRen.Server
{
    public class Commands : System.Web.UI.Page
    {
        /// <summary>
        /// Controller for the service on the machine named in txtServerName. It is created anew on
        /// every request by ConnectToServer and released in OnUnload, and it stays null if the
        /// constructor throws on the first connect.
        /// </summary>
        ServiceController Service;

        protected HyperLink lnkHelp;
        protected Panel pnlDefault;
        protected TextBox txtServerName;
        protected Button butChangeServer;
        protected RequiredFieldValidator RequiredFieldValidator1;
        protected Label lblStatus;
        protected Button butRefresh;
        protected Button butStart;
        protected Button butStop;
        protected Button ButReloadConfig;
        protected Button butReloadClients;
        protected Button butReloadDictionary;
        protected Button butReloadProxy;
        protected Button butClearLog;
        protected Button butViewLog;
        protected Button butNotifications;
        protected Label lblError;

        protected void Page_Load (object sender, EventArgs e)
        {
            // Each request has its own controller, for the server the page shows.
            ConnectToServer ();
        }

        protected override void OnUnload (EventArgs e)
        {
            // Frees the controller's service handle when the request ends; the null check covers a
            // failed connect.
            if (Service != null) Service.Dispose ();
            base.OnUnload (e);
        }

        //--------------------------------------
        //Commands
        //--------------------------------------

        #region Radius Commands

        /// <summary>
        /// Signal the Radius Service that we have changed the Radius configuration
        /// </summary>
        protected void ButReloadConfig_Click (object sender, EventArgs e)
        {
            // Windows passes custom control codes from 128 to 255 to the service. Each handler
            // here sends one fixed code from 130 to 135, and the service decides what each code
            // does.
            SendCommand (130);
        }

        /// <summary>
        /// Reload the list of Radius clients
        /// </summary>
        protected void butReloadClients_Click (object sender, EventArgs e)
        {
            SendCommand (131);
        }

        /// <summary>
        /// Reload the Proxy configuration
        /// </summary>
        protected void butReloadProxy_Click (object sender, EventArgs e)
        {
            SendCommand (132);
        }


        /// <summary>
        /// Reload the Radius Dictionary
        /// </summary>
        protected void butReloadDictionary_Click (object sender, EventArgs e)
        {
            SendCommand (133);
        }
        #endregion


        #region Radauth commands

        /// <summary>
        /// Clear the Radius Error log file
        /// </summary>
        protected void butClearLog_Click (object sender, EventArgs e)
        {
            SendCommand (134);
        }


        /// <summary>
        /// Send the notifications command to the Radius Service
        /// </summary>
        protected void butNotifications_Click (object sender, EventArgs e)
        {
            SendCommand (135);
        }

        #endregion


        /// <summary>
        /// Send the specified command to the Radius Service
        /// </summary>
        private void SendCommand (int command)
        {
            // Re-reads the status first, so a code is sent only to a running service; otherwise it
            // returns quietly with the label and buttons already updated.
            if (RefreshStatus () != ServiceControllerStatus.Running) return;
            try {
                // Failures such as a refused control request end up in the error label rather than
                // the error page.
                Service.ExecuteCommand (command);
            }
            catch (Exception ex) {
                lblError.Text = "Error: " + ex.Message;
                lblError.Visible = true;
            }
        }




        /// <summary>
        /// Connect to the appropriate radius service
        /// </summary>
        private void ConnectToServer ()
        {
            // On butChangeServer_Click, Page_Load has already connected once in this request, so
            // that controller is released before it is replaced.
            if (Service != null) Service.Dispose ();
            try {
                // The machine name comes from the posted text box, which already holds the
                // submitted value when Page_Load runs.
                Service = new ServiceController ("Melretro RADIUS Server", txtServerName.Text);
            }
            catch (Exception ex) {
                lblError.Text = "Error: " + ex.Message;
                lblError.Visible = true;
            }
            // Shows the status straight away and sets the buttons for it.
            RefreshStatus ();
        }


        /// <summary>
        /// Show whether the Radius Service is Running
        /// </summary>
        private ServiceControllerStatus RefreshStatus ()
        {
            // Value used if reading the status succeeds but assigns nothing else; the catch below
            // overrides it.
            ServiceControllerStatus status = ServiceControllerStatus.Stopped;
            try {
                // Writes back the machine the controller really targets, so the box shows the
                // server that was queried.
                txtServerName.Text = Service.MachineName;
                // ServiceController caches Status until Refresh is called, so without this the
                // label could show an old state.
                Service.Refresh ();
                status = Service.Status;
                lblStatus.Text = status.ToString ();
            }
            catch (Exception ex) {
                // ServiceControllerStatus has no member 0, its values start at Stopped = 1. A
                // failed read therefore matches neither Running nor Stopped, and SendCommand,
                // butStart_Click and butStop_Click all return without acting.
                status = 0;
                lblStatus.Text = "Error!";
                lblError.Text = "Error: " + ex.Message;
                lblError.Visible = true;
            }
            if (status == ServiceControllerStatus.Running) {
                lblStatus.ForeColor = Color.Green;
                EnableButtons ();
            }
            else {
                lblStatus.ForeColor = Color.Red;
                DisableButtons ();
            }
            return status;
        }

        /// <summary>
        /// Button state for any status other than Running, including pending states and the error
        /// value 0. Start is offered, but butStart_Click acts only if the fresh status is Stopped.
        /// </summary>
        private void DisableButtons ()
        {
            butStart.Enabled = true;
            butStop.Enabled = false;
            ButReloadConfig.Enabled = false;
            butReloadClients.Enabled = false;
            butReloadDictionary.Enabled = false;
            butReloadProxy.Enabled = false;
            butClearLog.Enabled = false;
            butNotifications.Enabled = false;
        }

        /// <summary>
        /// Button state for a running service: Stop and every command are allowed, Start is not.
        /// </summary>
        private void EnableButtons ()
        {
            butStart.Enabled = false;
            butStop.Enabled = true;
            ButReloadConfig.Enabled = true;
            butReloadClients.Enabled = true;
            butReloadDictionary.Enabled = true;
            butReloadProxy.Enabled = true;
            butClearLog.Enabled = true;
            butNotifications.Enabled = true;
        }

        protected void butChangeServer_Click (object sender, EventArgs e)
        {
            // Reconnects with the name now in the box; Page_Load did the same earlier in this
            // postback.
            ConnectToServer ();
        }

        protected void butRefresh_Click (object sender, EventArgs e)
        {
            RefreshStatus ();
        }

        protected void butStart_Click (object sender, EventArgs e)
        {
            // Starts only from Stopped; a StartPending or StopPending service is left alone. The
            // label keeps the state read before Start, so the new state shows on the next refresh.
            if (RefreshStatus () != ServiceControllerStatus.Stopped) return;
            try {
                Service.Start ();
            }
            catch (Exception ex) {
                lblError.Text = "Error: " + ex.Message;
                lblError.Visible = true;
            }
        }

        protected void butStop_Click (object sender, EventArgs e)
        {
            // Stops only a running service; as with Start, the label shows the state read before
            // the call.
            if (RefreshStatus () != ServiceControllerStatus.Running) return;
            try {
                Service.Stop ();
            }
            catch (Exception ex) {
                lblError.Text = "Error: " + ex.Message;
                lblError.Visible = true;
            }
        }

        protected void butViewLog_Click (object sender, EventArgs e)
        {
            Response.Redirect ("viewlog.aspx");
        }
    }
}
