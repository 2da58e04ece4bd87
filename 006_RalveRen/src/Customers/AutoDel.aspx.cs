/*
 * Deletes every customer of the signed-in operator's company whose first and last names both match
 * the entered text, along with that customer's rows in Usage, Logins, Payments and CustomAttribs.
 * The click handler builds LIKE patterns from the text boxes and the two match-mode radio lists.
 * It passes them as parameters to one SQL batch, which runs inside a transaction. After a commit,
 * a startup script sends the browser back to default.aspx.
 */
using System;
using System.Web;
using System.Web.Security;
using System.Web.UI;
using System.Web.UI.WebControls;
using System.Web.UI.WebControls.WebParts;
using System.Web.UI.HtmlControls;
using System.Data.SqlClient;

namespace RalveRen.Customers
{
public partial class AutoDel : System.Web.UI.Page
{
    protected void Page_Load(object sender, EventArgs e)
    {

    }
    protected void btnSubmit_Click(object sender, EventArgs e)
    {
        // Any % the user types is stripped, so the match mode comes only from the radio lists. For
        // example, "Jo%n" becomes "Jon".
        txtFirstName.Text = txtFirstName.Text.Replace("%", "");
        txtLastName.Text = txtLastName.Text.Replace("%", "");

        // A blank name turns into a bare wildcard ('%' or '%%') that matches every non-null value
        // in that column. With both names blank, the batch would take the whole company, so the
        // handler stops here.
        if (txtFirstName.Text == "" && txtLastName.Text == "")
        {
            lblMessage.Visible = true;
            lblMessage.Text = "Must specify at least one of the First Name or Last Name.";
            return;
        }

        // The batch first copies the matching IDs into the session-scoped temp table
        // #tmpAutoDelete, filtered by the operator's company. Each DELETE then reads from that one
        // list, and the table is dropped at the end.
        string SQLString = " Select ID Into #tmpAutoDelete " +
        "From Customers " +
        " WHERE CompanyID = " + ((Operator)Session["Operator"]).CompanyID.ToString() + " AND FName LIKE ";

        string firstNamePattern = null;
        string lastNamePattern = null;

        // Items 0, 1 and 2 select starts-with, ends-with or contains. For the text "Jo" they give
        // "Jo%", "%Jo" and "%Jo%".
        if (optFirst.Items[0].Selected)
            firstNamePattern = txtFirstName.Text + "%";

        if (optFirst.Items[1].Selected)
            firstNamePattern = "%" + txtFirstName.Text;

        if (optFirst.Items[2].Selected)
            firstNamePattern = "%" + txtFirstName.Text + "%";

        SQLString = SQLString + "@FirstName";

        SQLString = SQLString + " AND LName Like ";

        if (optLast.Items[0].Selected)
            lastNamePattern = txtLastName.Text + "%";

        if (optLast.Items[1].Selected)
            lastNamePattern = "%" + txtLastName.Text;

        if (optLast.Items[2].Selected)
            lastNamePattern = "%" + txtLastName.Text + "%";

        SQLString = SQLString + "@LastName";

        // Rows that refer to a customer through CustomerID are removed before the Customers rows
        // themselves, so no such row is left pointing to a deleted ID.
        SQLString = SQLString +
        " DELETE FROM [Usage] WHERE CustomerID IN (Select ID From #tmpAutoDelete) " +
        " DELETE FROM [Logins] WHERE CustomerID IN (Select ID From #tmpAutoDelete) " +
        " DELETE FROM [Payments] WHERE CustomerID IN (Select ID From #tmpAutoDelete) " +
        " DELETE FROM [CustomAttribs] WHERE CustomerID IN (Select ID From #tmpAutoDelete) " +
        " DELETE FROM [Customers] WHERE ID IN (Select ID From #tmpAutoDelete) " +
        " DROP TABLE #tmpAutoDelete";

        SqlParameter[] sqlParameters = new SqlParameter[2];
        sqlParameters[0] = new SqlParameter("@FirstName", firstNamePattern);
        sqlParameters[1] = new SqlParameter("@LastName", lastNamePattern);

        try
        {
            // One transaction, so a failed delete leaves every table as it was.
            using (SqlConnection cn = new SqlConnection(Utility.GetConnectionString()))
            {
                cn.Open();
                SqlTransaction transaction = cn.BeginTransaction();
                SQLHelper.ExecuteNonQuery(transaction, SQLString, sqlParameters);
                transaction.Commit();
            }
        }
        catch (Exception ex)
        {
            // Server.Transfer ends the current request, so the redirect script below is registered
            // only when the commit succeeded.
            this.Server.Transfer("~/error.aspx?m=" + this.Server.UrlEncode(ex.Message));
        }

        ClientScript.RegisterStartupScript(GetType(), "redirect",
        "<script language='javascript'>window.location=\"" + "default.aspx" + "\";</script>");
    }
}
}
