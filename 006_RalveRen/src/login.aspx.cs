/*
 * Login page that checks the typed credentials against the operator record and issues the
 * forms-authentication cookie. Each load of the page signs out the current user. On a valid post
 * the operator is looked up and checked by exact password match and disabled flag, then stored in
 * Session, and the user is redirected to the originally requested page.
 */
using System;
using System.Web;
using System.Web.Security;
using System.Web.UI;
using System.Web.UI.HtmlControls;
using System.Web.UI.WebControls;
using System.Web.UI.WebControls.WebParts;
using System.Configuration.Install;

namespace RalveRen
{
    public partial class login : System.Web.UI.Page
    {
        protected void Page_Load(object sender, EventArgs e)
        {
            txtUserID.Focus();

            // This runs on every load, postbacks included, so any old cookie is cleared before
            // RedirectFromLoginPage issues a new one.
            FormsAuthentication.SignOut();
        }

        protected void butLogin_Click(object sender, EventArgs e)
        {
            // Stops here when the required-field validators fail.
            if (!Page.IsValid)
                return;

            Operator op = null;
            try
            {
                op = Operator.GetUser(txtUserID.Text);
            }
            catch (Exception ex)
            {
                // A database failure shows its message on the page instead of reaching
                // Application_Error.
                lblMessage.Text = ex.Message;
                return;
            }

            // Equals is an ordinal, case-sensitive comparison. One message covers an unknown user,
            // a wrong password and a disabled account alike.
            if (op == null || !op.Password.Equals(txtPassword.Text) || op.IsDisabled )
            {
                lblMessage.Text = "Invalid UserID and/or Password, or User Disabled.";
                return;
            }

            // Storing the operator here lets the master page's OnInit find it without a second
            // database lookup.
            Session["Operator"] = op;
            // chkRemember decides whether the authentication cookie persists beyond the browser
            // session.
            FormsAuthentication.RedirectFromLoginPage(txtUserID.Text, chkRemember.Checked);
        }
    }
}
