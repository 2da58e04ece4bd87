/*
 * Usage report page; OnInit adds the operator's CompanyID to SqlDataSource1's select parameters,
 * and the date boxes, validators and grid have no code here.
 */
using System;
using System.Data;
using System.Web;
using System.Web.Security;
using System.Web.UI;
using System.Web.UI.WebControls;
using System.Web.UI.WebControls.WebParts;
using System.Web.UI.HtmlControls;
using System.Data.SqlClient;

namespace RalveRen.Reports
{
    public partial class CompanyUsage : System.Web.UI.Page
    {
        protected override void OnInit(EventArgs e)
        {
            base.OnInit(e);
            SqlDataSource1.SelectParameters.Add("CompanyID", DbType.Int32, ((Operator)Session["Operator"]).CompanyID.ToString());
        }


        protected void Page_Load(object sender, EventArgs e)
        {

        }
    }
}
