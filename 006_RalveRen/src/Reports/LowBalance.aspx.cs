/*
 * Report page whose only code gives SqlDataSource1 the operator's CompanyID and the current server
 * time as CurrentDate, both added in OnInit before any select.
 */
using System;
using System.Data;
using System.Web;
using System.Web.Security;
using System.Web.UI;
using System.Web.UI.WebControls;
using System.Web.UI.WebControls.WebParts;
using System.Web.UI.HtmlControls;

namespace RalveRen.Reports
{
    public partial class LowBalance : System.Web.UI.Page
    {

        protected override void OnInit(EventArgs e)
        {
            base.OnInit(e);

            SqlDataSource1.SelectParameters.Add("CompanyID", DbType.Int32, ((Operator)Session["Operator"]).CompanyID.ToString());
            // The time is read once per request while the page initialises, then passed as text
            // and typed as DateTime.
            SqlDataSource1.SelectParameters.Add("CurrentDate", DbType.DateTime, DateTime.Now.ToString());
        }
        protected void Page_Load(object sender, EventArgs e)
        {

        }
    }
}
