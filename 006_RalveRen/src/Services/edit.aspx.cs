/*
 * Edits one billing service record. On the first GET with an ID query value, the page loads the
 * record through Service.GetService into the form; Save copies every field back and calls Save,
 * using a new Service when no ID is held yet. The record's ID lives in ViewState["ServiceID"]
 * across postbacks, since the Service in s is rebuilt on each request, and its presence switches
 * the page between new and edit mode. OnPreRender runs after the click handlers and uses that ID
 * and the VoIP checkbox to show fields, wire popups to the attribute, surcharge and price pages,
 * and block deletion while customers use the service.
 */
using System;
using System.Web;
using System.Web.Security;
using System.Web.UI;
using System.Web.UI.HtmlControls;
using System.Web.UI.WebControls;
using System.Web.UI.WebControls.WebParts;

namespace RalveRen.Services
{
    public class edit : System.Web.UI.Page
    {
        protected HyperLink lnkHelp;
        protected Panel Panel1;
        protected TextBox txtName;
        protected RequiredFieldValidator RequiredFieldValidator1;
        protected CheckBox chkIsVoIP;
        protected TextBox txtSignUpFee;
        protected CompareValidator CompareValidator1;
        protected TextBox txtMonthlyFee;
        protected CompareValidator CompareValidator2;
        protected TextBox txtDuration;
        protected DropDownList drpDurationType;
        protected CompareValidator CompareValidator5;
        protected CheckBox chkActivateOnFirstLogin;
        protected RadioButtonList radBillingMode;
        protected TextBox txtBillingDay;
        protected CompareValidator CompareValidator6;
        protected TextBox txtMaxConnections;
        protected CompareValidator CompareValidator12;
        protected TextBox txtMaxLogin;
        protected CompareValidator CompareValidator13;
        protected CheckBox chkDisable;
        protected DropDownList drpEAPType;
        protected Button btnAttribs;
        protected CheckBox chkSurcharges;
        protected Button btnSurcharges;
        protected Panel pnlPrimary;
        protected TextBox txtStartTime;
        protected RegularExpressionValidator RegularExpressionValidator1;
        protected TextBox txtEndTime;
        protected RegularExpressionValidator RegularExpressionValidator2;
        protected TextBox txtMinuteFee;
        protected HyperLink lnkVoIPPrices;
        protected CompareValidator CompareValidator8;
        protected TextBox txtMinTime;
        protected CompareValidator CompareValidator7;
        protected TextBox txtKByteFee;
        protected CompareValidator CompareValidator9;
        protected Button btnPeriod1Attribs;
        protected Panel pnlSecondary;
        protected TextBox txtMinuteFee2;
        protected CompareValidator CompareValidator10;
        protected TextBox txtMinTime2;
        protected CompareValidator CompareValidator11;
        protected Button btnPeriod2Attribs;
        protected Panel pnlDeductions;
        protected TextBox txtFirstCallFee;
        protected CompareValidator CompareValidator4;
        protected TextBox txtConnectionFee;
        protected CompareValidator Comparevalidator14;
        protected TextBox txtMaintenanceFee;
        protected CompareValidator CompareValidator3;
        protected TextBox txtMaintenanceDays;
        protected CompareValidator CompareValidator15;
        protected Button btnSave;
        protected Button btnDelete;
        protected Literal litMessage;

        /// <summary>
        /// Working copy for the current request only; it is not kept between postbacks.
        /// </summary>
        protected Service s = new Service ();

        protected void Page_Load (object sender, EventArgs e)
        {
            if (!this.Page.IsPostBack) {
                txtName.Focus ();

                // Without an ID the page opens empty for a new service.
                if (!string.IsNullOrEmpty (Request ["ID"])) {
                    // Convert.ToInt32 throws on a non-numeric ID in the query string.
                    s = Service.GetService (Convert.ToInt32 (Request ["ID"]));

                    // Stored as an int here and as a string after a save; every reader goes
                    // through Convert.ToInt32 or ToString, so either form works.
                    ViewState ["ServiceID"] = s.ID;

                    txtName.Text = s.Name;
                    chkIsVoIP.Checked = s.IsVoIP;
                    // "0.####" shows up to four decimals without trailing zeros, e.g. 12.5000
                    // gives "12.5" and 0 gives "0".
                    txtSignUpFee.Text = s.SignupFee.ToString ("0.####");
                    txtMonthlyFee.Text = s.MonthlyFee.ToString ("0.####");
                    txtDuration.Text = s.Duration.ToString ();
                    drpDurationType.SelectedValue = s.DurationType;
                    chkActivateOnFirstLogin.Checked = s.Activate_On_First_Login;
                    txtBillingDay.Text = s.BillingDay.ToString ();
                    txtMaxConnections.Text = s.MaxConn.ToString ();
                    txtMaxLogin.Text = s.MaxLogin.ToString ();
                    chkDisable.Checked = s.Disable;
                    drpEAPType.SelectedValue = s.EAPType.ToString ();
                    // The radio values must be the member names of BillingModeTypes, because
                    // btnSave_Click turns the selection back with Enum.Parse.
                    radBillingMode.SelectedValue = s.BillingModel.ToString ();
                    txtStartTime.Text = s.StartTime;
                    txtEndTime.Text = s.EndTime;
                    txtMinuteFee.Text = s.MinuteFee.ToString ("0.####");
                    txtMinTime.Text = s.MinTime.ToString ();
                    txtKByteFee.Text = s.KByteFee.ToString ("0.####");
                    txtMinuteFee2.Text = s.MinuteFee2.ToString ("0.####");
                    txtMinTime2.Text = s.MinTime2.ToString ();
                    chkSurcharges.Checked = s.EnableSurcharges;
                    txtFirstCallFee.Text = s.FirstCallFee.ToString ("0.####");
                    txtConnectionFee.Text = s.ConnectionFee.ToString ("0.####");
                    txtMaintenanceFee.Text = s.MaintenanceFee.ToString ("0.####");
                    txtMaintenanceDays.Text = s.MaintenanceDays.ToString ();
                }
            }
        }

        protected override void OnPreRender (EventArgs e)
        {
            // Runs after the click handlers, so the checkbox state and an ID set by a save in this
            // same postback are already in place.
            base.OnPreRender (e);

            // A VoIP service hides the first-period minute fee and the whole secondary period
            // panel and shows the price list link instead.
            if (chkIsVoIP.Checked) {
                lnkVoIPPrices.Visible = true;
                // A new VoIP service that has not been saved shows the link without this popup
                // script, since there is no ServiceID to pass.
                if (ViewState ["ServiceID"] != null) {
                    lnkVoIPPrices.Attributes.Add ("onclick", "window.open('VoIPPrices.aspx?ServiceID=" + this.ViewState ["ServiceID"].ToString () + "','VoIPPrices','width=500,height=500,left=100,top=100');return false");
                }
                txtMinuteFee.Visible = false;
                pnlSecondary.Visible = false;
            }
            else {
                lnkVoIPPrices.Visible = false;
                txtMinuteFee.Visible = true;
                pnlSecondary.Visible = true;
            }

            // Until the service is saved, deletion and the attribute and surcharge editors are
            // unavailable, because each needs its ServiceID.
            if (ViewState ["ServiceID"] == null) {
                btnDelete.Visible = false;
                btnAttribs.Enabled = false;
                btnSurcharges.Enabled = false;
                btnPeriod1Attribs.Enabled = false;
                btnPeriod2Attribs.Enabled = false;
            }
            else {
                btnDelete.Visible = true;
                btnAttribs.Enabled = true;
                btnSurcharges.Enabled = true;
                btnPeriod1Attribs.Enabled = true;
                btnPeriod2Attribs.Enabled = true;
                // Each button opens its editor in a popup, and the trailing "return false" cancels
                // the button's own postback.
                btnAttribs.Attributes.Add ("onclick", "window.open('Attribs.aspx?ServiceID=" + ViewState ["ServiceID"].ToString () + "','CustomAttributes','width=600,height=500,left=100,top=100');return false");
                btnSurcharges.Attributes.Add ("onclick", "window.open('Surcharges.aspx?ServiceID=" + ViewState ["ServiceID"].ToString () + "','Surcharges','width=600,height=500,left=100,top=100');return false");
                // PeriodID 1 and 2 scope the attributes to the primary and secondary periods;
                // editAttrib keeps the value in its return link.
                btnPeriod1Attribs.Attributes.Add ("onclick", "window.open('Attribs.aspx?ServiceID=" + this.ViewState ["ServiceID"].ToString () + "&PeriodID=1','CustomAttributes','width=600,height=500,left=100,top=100');return false");
                btnPeriod2Attribs.Attributes.Add ("onclick", "window.open('Attribs.aspx?ServiceID=" + this.ViewState ["ServiceID"].ToString () + "&PeriodID=2','CustomAttributes','width=600,height=500,left=100,top=100');return false");
                // Checked on every render, so the delete button locks as soon as any customer uses
                // the service.
                if (Service.HasCustomers (Convert.ToInt32 (ViewState ["ServiceID"]))) {
                    btnDelete.Enabled = false;
                    btnDelete.ToolTip = "Cannot delete Service. There are Customers assigned to this Service.";
                }
                else {
                    btnDelete.Attributes.Add ("onclick", "return confirm (\"Are you sure?\");");
                }
            }
        }


        protected void btnSave_Click (object sender, EventArgs e)
        {
            // Stops here if any validator failed, so the conversions below see only checked input.
            if (!Page.IsValid)
                return;

            if (ViewState ["ServiceID"] != null) {
                // Reloads the stored record so the update starts from its current values.
                s = Service.GetService (Convert.ToInt32 (ViewState ["ServiceID"]));
            }
            else {
                s = new Service ();
                // A new service belongs to the company of the operator held in session.
                s.CompanyID = ((Operator)Session ["Operator"]).CompanyID;
            }

            s.Name = txtName.Text;
            s.IsVoIP = chkIsVoIP.Checked;
            // Number turns a blank box into "0"; Convert.ToDecimal then parses with the current
            // culture.
            s.SignupFee = Convert.ToDecimal (Number (txtSignUpFee));
            s.MonthlyFee = Convert.ToDecimal (Number (txtMonthlyFee));
            s.Duration = Convert.ToInt32 (Number (txtDuration));
            s.DurationType = drpDurationType.SelectedValue;
            s.Activate_On_First_Login = chkActivateOnFirstLogin.Checked;
            // Convert.ToInt16 throws OverflowException for values above 32767.
            s.BillingDay = Convert.ToInt16 (Number (txtBillingDay));
            s.MaxConn = Convert.ToInt32 (Number (txtMaxConnections));
            s.MaxLogin = Convert.ToInt32 (Number (txtMaxLogin));
            s.Disable = chkDisable.Checked;
            s.EAPType = Convert.ToInt16 (drpEAPType.SelectedValue);
            // Enum.Parse accepts the member name or its number as text and throws on anything
            // else.
            s.BillingModel = (Service.BillingModeTypes)Enum.Parse (typeof(Service.BillingModeTypes), radBillingMode.SelectedValue);

            s.StartTime = txtStartTime.Text;
            s.EndTime = txtEndTime.Text;
            s.MinuteFee = Convert.ToDecimal (Number (txtMinuteFee));
            s.MinTime = Convert.ToInt32 (Number (txtMinTime));
            s.KByteFee = Convert.ToDecimal (Number (txtKByteFee));
            s.MinuteFee2 = Convert.ToDecimal (Number (txtMinuteFee2));
            s.MinTime2 = Convert.ToInt32 (Number (txtMinTime2));
            s.EnableSurcharges = chkSurcharges.Checked;
            s.FirstCallFee = Convert.ToDecimal (Number (txtFirstCallFee));
            s.ConnectionFee = Convert.ToDecimal (Number (txtConnectionFee));
            s.MaintenanceFee = Convert.ToDecimal (Number (txtMaintenanceFee));
            s.MaintenanceDays = Convert.ToInt32 (Number (txtMaintenanceDays));

            // Save is expected to fill s.ID for a new record, since the next line stores it.
            s.Save ();

            // Keeps the ID, so the next save updates this record instead of creating another, and
            // OnPreRender enables the editors in this same response.
            ViewState ["ServiceID"] = s.ID.ToString ();
            litMessage.Text = "<span style='font-weight:bold; color:green;'>Saved successfully.</span>";
        }

        // The validators pass an empty field, which is saved as 0.
        static string Number (TextBox box)
        {
            // A blank or space-only box gives "0". Other text is returned untrimmed, e.g. " 5 ",
            // which the Convert calls accept because their default parsing allows surrounding
            // spaces.
            return box.Text.Trim () == "" ? "0" : box.Text;
        }

        protected void btnDelete_Click (object sender, EventArgs e)
        {
            // In new mode nothing is deleted, but the user still returns to the list.
            if (ViewState ["ServiceID"] != null) {
                Service.Delete (Convert.ToInt32 (ViewState ["ServiceID"]));
            }
            Response.Redirect ("default.aspx");
        }
    }
}
