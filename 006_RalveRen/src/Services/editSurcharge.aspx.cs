/*
 * Adds, shows or deletes one surcharge of a service through a DetailsView bound to an SQL data
 * source, with the service taken from the ServiceID in the query string. The editor opens in
 * insert mode without an ID and read-only with one. ItemCreated fills the surcharge type and
 * evaluation type lists from their enums and adds a confirmation to Delete. After an insert or
 * delete the user returns to the surcharge list of the same service.
 */
using System;
using System.Web;
using System.Web.Security;
using System.Web.UI;
using System.Web.UI.WebControls;
using System.Web.UI.WebControls.WebParts;
using System.Web.UI.HtmlControls;
using Enums = Melretro.RADIUS.Common.Enums;

namespace RalveRen.Services
{
    public class EditSurcharge : System.Web.UI.Page
    {
        protected HtmlForm form1;
        protected HyperLink lnkHelp;
        protected DetailsView DetailsView1;
        protected SqlDataSource SqlDataSource1;
        protected HyperLink lnkReturn;

        protected void Page_Load (object sender, EventArgs e)
        {
            if (!Page.IsPostBack)
            {
                // A surcharge cannot exist without its service, so a missing ServiceID sends the
                // user back to the list.
                if (String.IsNullOrEmpty (Request ["ServiceID"])) {
                    Response.Redirect ("Surcharges.aspx");
                }
                lnkReturn.NavigateUrl = GetRedirectURL ();

                // No ID opens an empty insert form; with an ID the record is shown read-only and
                // no insert button is offered.
                if (String.IsNullOrEmpty (Request ["ID"])) {
                    DetailsView1.DefaultMode = DetailsViewMode.Insert;
                }
                else {
                    DetailsView1.DefaultMode = DetailsViewMode.ReadOnly;
                    DetailsView1.AutoGenerateInsertButton = false;
                }
            }
        }

        protected void DetailsView1_ItemCreated (object sender, EventArgs e)
        {
            // Returns when there is no footer row, before the fixed row positions below are used.
            if (DetailsView1.FooterRow == null)
                return;

            //populate the dropdowns
            DropDownList drp = (DetailsView1.Rows [3].FindControl ("drpSurchargeType") as DropDownList);

            foreach (Enums.SurchargeType st in Enum.GetValues(typeof(Enums.SurchargeType)))
            {
                // Each item shows the enum name and posts its number, so the stored value is the
                // integer.
                drp.Items.Add(new ListItem(st.ToString(),((int)st).ToString()));
            }
            drp = (DetailsView1.Rows [3].FindControl ("drpEvaluateType") as DropDownList);

            foreach (Enums.EvaluationType et in Enum.GetValues(typeof(Enums.EvaluationType)))
            {
                drp.Items.Add(new ListItem(et.ToString(),((int)et).ToString()));
            }

            //modify the delete link to include a prompt
            int lastRow = DetailsView1.Rows.Count - 1;
            // Only the link whose CommandName is "Delete" in the last row gets the browser prompt;
            // Cancel stops the postback.
            foreach (object c in DetailsView1.Rows [lastRow].Controls [0].Controls) {
                LinkButton lnk = c as LinkButton;
                if (lnk != null) {
                    if (lnk.CommandName == "Delete") {
                        lnk.OnClientClick = "return confirm('Do you really want to delete this record?');";
                    }
                }
            }
        }

        protected void DetailsView1_OnItemInserted (object sender, DetailsViewInsertedEventArgs e)
        {
            Response.Redirect (GetRedirectURL ());
        }

        protected void DetailsView1_OnItemDeleted (object sender, DetailsViewDeletedEventArgs e)
        {
            Response.Redirect (GetRedirectURL ());
        }

        private string GetRedirectURL ()
        {
            // For example ServiceID=7 gives "Surcharges.aspx?ServiceID=7"; used for the return
            // link and after an insert or delete.
            return "Surcharges.aspx?ServiceID=" + Request ["ServiceID"];
        }
    }
}
