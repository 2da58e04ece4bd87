/*
 * Lists the surcharges of one service and offers to add one or delete them all. On first load the
 * add link carries the page's query string on to the editor, and the delete-all link gets a
 * browser confirmation. The delete removes rows for the ServiceID in the query string only when
 * that service belongs to the company of the operator held in session.
 */
using System;
using System.Data;
using System.Data.SqlClient;
using System.Web;
using System.Web.Security;
using System.Web.UI;
using System.Web.UI.WebControls;
using System.Web.UI.WebControls.WebParts;
using System.Web.UI.HtmlControls;

namespace RalveRen.Services
{
    public class Surcharges : System.Web.UI.Page
    {
        protected HtmlForm form1;
        protected HyperLink lnkHelp;
        protected HyperLink lnkAdd;
        protected LinkButton lnkDeleteAll;
        protected GridView GridView1;
        protected SqlDataSource SqlDataSource1;

        protected void Page_Load(object sender, EventArgs e)
        {
            if (!Page.IsPostBack)
            {
                // The whole query string is passed on, e.g. "?ServiceID=7" gives
                // "editSurcharge.aspx?ServiceID=7".
                lnkAdd.NavigateUrl = "editSurcharge.aspx" + this.Request.Url.Query;
                // Returning false when the user picks Cancel stops the postback, so
                // lnkDeleteAll_Click never runs.
                lnkDeleteAll.Attributes.Add("onclick", "return confirm ('Are you sure you want to delete all records?');");
            }
        }

        protected void lnkDeleteAll_Click(object sender, EventArgs e)
        {
            // The subquery ties the delete to the operator's company, so a ServiceID owned by
            // another company deletes zero rows.
            string sql = "DELETE FROM Surcharges WHERE ServiceID = @ServiceID AND ServiceID IN (SELECT ID FROM Services WHERE CompanyID = @CompanyID)";
            SqlParameter[] ps = new SqlParameter[2];
            ps[0] = new SqlParameter("@ServiceID", SqlDbType.Int);
            // The raw query text is sent with type Int, so ADO.NET converts it when the command
            // runs, and non-numeric text fails there.
            ps[0].Value = Request["ServiceID"];
            ps[1] = new SqlParameter("@CompanyID", ((Operator)Session["Operator"]).CompanyID);
            SQLHelper.ExecuteNonQuery(Utility.GetConnectionString(), sql, ps);
        }
    }
}
