/*
 * Shows one record in a DetailsView. The first request with no ID opens an empty insert form. With
 * an ID, the record is shown read-only and the Insert button is hidden. Delete links ask the
 * browser for confirmation before posting back.
 */
using System;
using System.Web;
using System.Web.Security;
using System.Web.UI;
using System.Web.UI.HtmlControls;
using System.Web.UI.WebControls;
using System.Web.UI.WebControls.WebParts;

namespace RalveRen.Operators
{
    public partial class edit : System.Web.UI.Page
    {
        protected void Page_Load(object sender, EventArgs e)
        {
            // Modes are set on the first request only, so later postbacks such as Edit or Update
            // are not reset.
            if (!IsPostBack)
            {
                if (string.IsNullOrEmpty(Request["ID"]))
                {
                    DetailsView1.DefaultMode = DetailsViewMode.Insert;
                }
                else
                {
                    DetailsView1.DefaultMode = DetailsViewMode.ReadOnly;
                    DetailsView1.AutoGenerateInsertButton = false;
                }
            }
        }

        protected void DetailsView1_ItemCreated(object sender, EventArgs e)
        {
            // Once the footer row exists, the code treats the first cell of the last row as
            // holding the command links and scans it for a Delete link.
            if (DetailsView1.FooterRow != null)
            {
                int lastRowIndex = DetailsView1.Rows.Count - 1;
                DataControlFieldCell cell = (DataControlFieldCell)DetailsView1.Rows[lastRowIndex].Controls[0];
                foreach (Control ctrl in cell.Controls)
                {
                    LinkButton lb = ctrl as LinkButton;
                    if (lb != null && lb.CommandName == "Delete")
                    {
                        // When the user declines, the returned false cancels the postback, so the
                        // record is left untouched.
                        lb.OnClientClick = "return confirm('Do you really want to delete this record?');";
                    }
                }
            }
        }

        protected void DetailsView1_OnItemInserted(object sender, DetailsViewInsertedEventArgs e)
        {
           // Every successful insert, update or delete returns to the list page; a failed one
           // leaves its exception to the page.
           if (e.Exception == null)
               Response.Redirect("default.aspx");
        }

        protected void DetailsView1_OnItemUpdated(object sender, DetailsViewUpdatedEventArgs e)
        {
            if (e.Exception == null)
                Response.Redirect("default.aspx");
        }

        protected void DetailsView1_OnItemDeleted(object sender, DetailsViewDeletedEventArgs e)
        {
            if (e.Exception == null)
                Response.Redirect("default.aspx");
        }
    }
}
