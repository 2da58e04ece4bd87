/*
 * Lists the operator's services. OnInit adds the CompanyID select parameter, taken from the
 * operator held in Session, before the data source binds.
 */
using System;
using System.Data;
using System.Web;
using System.Web.Security;
using System.Web.UI;
using System.Web.UI.HtmlControls;
using System.Web.UI.WebControls;

namespace RalveRen.Services
{
    public partial class Default : System.Web.UI.Page
    {
        protected override void OnInit(EventArgs e)
        {
            base.OnInit(e);

            // Session is already available at Init, because session state is acquired before page
            // events run.
            SqlDataSource1.SelectParameters.Add("CompanyID", DbType.Int32, ((Operator)Session["Operator"]).CompanyID.ToString());
        }

        protected void Page_Load(object sender, EventArgs e)
        {
        }
    }
}
