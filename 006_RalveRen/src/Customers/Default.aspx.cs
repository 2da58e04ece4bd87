/*
 * Customer list page: OnInit restricts SqlDataSource1 to the signed-in operator's company, and the
 * clear button empties the three filter boxes.
 */
using System;
using System.Data;
using System.Web;
using System.Web.Security;
using System.Web.UI;
using System.Web.UI.WebControls;
using System.Web.UI.WebControls.WebParts;
using System.Web.UI.HtmlControls;

namespace RalveRen.Customers
{
    public partial class Default : System.Web.UI.Page
    {

        protected override void OnInit(EventArgs e)
        {
            base.OnInit(e);

            // Added in OnInit, before the data source runs its select, so each query carries the
            // company filter. Session["Operator"] must hold an Operator.
            SqlDataSource1.SelectParameters.Add("CompanyID", DbType.Int32, ((Operator)Session["Operator"]).CompanyID.ToString());
        }

        protected void Page_Load(object sender, EventArgs e)
        {
        }

        protected void btnClearFilters_Click(object sender, EventArgs e)
        {
            txtFirstName.Text = "";
            txtLastName.Text = "";
            txtLogin.Text = "";
        }
    }
}
