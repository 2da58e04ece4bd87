/*
 * Code-behind for the log view page, holding a row count box, validators, a grid and an SQL data
 * source; its load and refresh handlers are empty, so this class does no data work itself.
 */
using System;
using System.Web;
using System.Web.Security;
using System.Web.UI;
using System.Web.UI.WebControls;
using System.Web.UI.WebControls.WebParts;
using System.Web.UI.HtmlControls;

namespace RalveRen.Server
{
    public class ViewLog : System.Web.UI.Page
    {
        protected HyperLink lnkHelp;
        protected TextBox txtNumRows;
        protected Button butRefresh;
        protected RequiredFieldValidator RequiredFieldValidator1;
        protected CompareValidator CompareValidator1;
        protected GridView GridView1;
        protected SqlDataSource SqlDataSource1;

        protected void Page_Load(object sender, EventArgs e)
        {
         
        }
        protected void butRefresh_Click(object sender, EventArgs e)
        {            
        }
    }
}
