/*
 * Lists current connections, can reload itself on a timer, and can remove every connection row for
 * one login ID. When auto-refresh is checked, Page_Load registers a script that posts back through
 * lnkRefresh after the chosen number of seconds. That postback runs Page_Load again, so the cycle
 * repeats while the box stays checked. The login count is set at PreRenderComplete.
 */
using System;
using System.Data;
using System.Web;
using System.Web.Security;
using System.Web.UI;
using System.Web.UI.WebControls;
using System.Web.UI.WebControls.WebParts;
using System.Web.UI.HtmlControls;
using System.Text;
using System.Data.SqlClient;

namespace RalveRen.Reports
{
    public partial class OnlineUsers : System.Web.UI.Page
    {
        protected void Page_Load(object sender, EventArgs e)
        {
            if (chkAutorefresh.Checked)
            {
                // Seconds become milliseconds, and unparseable text gives 0. Only intervals over
                // one second start the timer. For example, "5" gives 5000 ms, while "1" or "abc"
                // give none.
                int autorefreshinterval = 0;
                int.TryParse(txtSeconds.Text, out autorefreshinterval);
                autorefreshinterval = autorefreshinterval * 1000;

                if (autorefreshinterval > 1000) {
                    SetPageRefresh(autorefreshinterval);
                }
            }
        }

        protected override void OnPreRenderComplete(EventArgs e)
        {
            base.OnPreRenderComplete(e);
            // Counted once every control has had its PreRender, so the figure reflects the grid
            // after its own bind and any rebind done by the click handlers.
            lblNumLogins.Text = GridView1.Rows.Count.ToString();
        }

        protected void btnRemove_Click(object sender, EventArgs e)
        {
            // Deletes every Connected row with the typed LoginID, then rebinds the grid so the
            // list and the count reflect the removal in this same response.
            SqlParameter[] sqlParameters = new SqlParameter[1];
            sqlParameters[0] = new SqlParameter("@LoginID", SqlDbType.NVarChar, 50);
            sqlParameters[0].Value = txtLoginID.Text;
            const string sqlQuery = "DELETE FROM Connected WHERE LoginID=@LoginID";
            SQLHelper.ExecuteNonQuery(Utility.GetConnectionString(), sqlQuery, sqlParameters);
            GridView1.DataBind();
        }

        /// <summary>
        /// Registers the script at most once per request under the key "refreshscript". The script
        /// runs lnkRefresh's postback reference after Interval milliseconds, so the reload is a
        /// postback that keeps the checkbox and seconds values.
        /// </summary>
        private void SetPageRefresh(int Interval)
        {
            if (!Page.ClientScript.IsStartupScriptRegistered("refreshscript"))
            {
                StringBuilder buf = new StringBuilder();
                buf.Append("<SCRIPT language=\"JavaScript\">");
                buf.Append("\r\n<!--\r\n");
                buf.Append("setTimeout(\"" + Page.ClientScript.GetPostBackEventReference(lnkRefresh, null) + "\"," + Interval.ToString() + ");");
                buf.Append("\r\n//-->\r\n");
                buf.Append("</SCRIPT>\r\n");
                Page.ClientScript.RegisterStartupScript(GetType(), "refreshscript", buf.ToString());
            }
        }
    }
}
