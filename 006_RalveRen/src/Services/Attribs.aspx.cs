/*
 * Code-behind for the page listing custom attributes of a service or customer, with links to add
 * one and to delete all those matching the current query string. The delete handler builds a
 * DELETE on CustomAttribs from the ServiceID, PeriodID and CustomerID request values, adding one
 * clause per value, and limits service and customer matches to the signed-in operator's company.
 */
using System;
using System.Collections.Generic;
using System.Data.SqlClient;
using System.Web;
using System.Web.Security;
using System.Web.UI;
using System.Web.UI.HtmlControls;
using System.Web.UI.WebControls;

namespace RalveRen.Services
{
    public partial class Attribs : System.Web.UI.Page
    {
        protected void Page_Load(object sender, EventArgs e)
        {
            if (!Page.IsPostBack)
            {
                // The add link keeps the current query string, so editAttrib.aspx receives the
                // same ServiceID, CustomerID and PeriodID.
                lnkAdd.NavigateUrl = "editAttrib.aspx" + Request.Url.Query;
                // When the user declines the confirm dialog it returns false, which cancels the
                // postback.
                lnkDeleteAll.Attributes.Add("onclick", "return confirm ('Are you sure you want to delete all records?');");
            }
        }

        protected void lnkDeleteAll_Click(object sender, EventArgs e)
        {
            // Without a service or a customer the page has no records of its own to delete.
            if (string.IsNullOrEmpty(Request["ServiceID"]) && string.IsNullOrEmpty(Request["CustomerID"]))
                return;

            // WHERE 1=1 lets every later filter be appended the same way with AND.
            string sql = "DELETE FROM CustomAttribs WHERE 1=1 ";
            List<SqlParameter> parameters = new List<SqlParameter>();
            // @CompanyID is always added, even when no filter uses it, and both subqueries use it
            // to keep deletions inside the operator's own company.
            parameters.Add(new SqlParameter("@CompanyID", ((Operator)Session["Operator"]).CompanyID));

            if (!string.IsNullOrEmpty(Request["ServiceID"]))
            {
                sql += " AND ServiceID = @ServiceID AND ServiceID IN (SELECT ID FROM Services WHERE CompanyID = @CompanyID)";
                // Request values are passed as strings, and SQL Server converts them when
                // comparing with the column; a non-numeric value makes the server raise a
                // conversion error.
                parameters.Add(new SqlParameter("@ServiceID", Request["ServiceID"]));
            }

            // Without PeriodID only rows with no period are deleted; for example, ServiceID=5
            // alone removes that service's period-less attributes and keeps its period-specific
            // ones.
            if (!string.IsNullOrEmpty(Request["PeriodID"]))
            {
                sql += " AND PeriodID = @PeriodID";
                parameters.Add(new SqlParameter("@PeriodID", Request["PeriodID"]));
            }
            else
            {
                sql += " AND PeriodID IS NULL";
            }

            if (!string.IsNullOrEmpty(Request["CustomerID"]))
            {
                sql += " AND CustomerID = @CustomerID AND CustomerID IN (SELECT ID FROM Customers WHERE CompanyID = @CompanyID)";
                parameters.Add(new SqlParameter("@CustomerID", Request["CustomerID"]));
            }

            SQLHelper.ExecuteNonQuery(Utility.GetConnectionString(), sql, parameters.ToArray());
        }
    }
}
