/*
 * Bulk-creates customers for the operator's company over a serial-number range, each with one or
 * two logins. The work runs in three steps, switched by panel visibility. btnSubmit_Click checks
 * the form and shows a summary, btnEdit_Click returns to the form, and btnContinue_Click does the
 * inserts. For each serial, it inserts a Customers row, reads back the new ID and calls
 * CreateLogin. CreateLogin builds the login ID and a random digit password, and skips IDs already
 * present in Logins. Skip notices are collected into the results panel.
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
using System.Security.Cryptography;

namespace RalveRen.Customers
{ 
    public partial class AutoGen : System.Web.UI.Page
    {

        /// <summary>
        /// Every request hides the previous validation message. Only the first visit adds the
        /// operator's CompanyID to SqlDataSource1 and prefills today's date as the start date.
        /// Session["Operator"] must hold an Operator, or the cast and the CompanyID read fail.
        /// </summary>
        protected void Page_Load(object sender, EventArgs e)
        {
            lblMessage.Visible = false;
            if (!Page.IsPostBack)
            {
                SqlDataSource1.SelectParameters.Add("CompanyID", DbType.Int32, ((Operator)Session["Operator"]).CompanyID.ToString());
                txtStartDate.Text = DateTime.Now.ToShortDateString();
            }
        }
        /// <summary>
        /// The serial goes only into the field chosen in optSerialField, so the other name is
        /// required. For example, putting the serial on LastName with a blank first name stops
        /// here. On success, the form panel is swapped for the confirmation panel.
        /// </summary>
        protected void btnSubmit_Click(object sender, EventArgs e)
        {
            if (optSerialField.SelectedItem.Value == "LastName" && txtFirstName.Text == "")
            {
                lblMessage.Visible = true;
                lblMessage.Text = "Please enter First Name.";
                return;
            }

            if (optSerialField.SelectedItem.Value == "FirstName" && txtLastName.Text == "")
            {
                lblMessage.Visible = true;
                lblMessage.Text = "Please enter Last Name.";
                return;
            }

            pnlControls.Visible = false;
            pnlConfirm.Visible = true;

            // Text the user typed is HTML-encoded before it goes into the summary. The radio list
            // item texts are inserted as they are.
            string s = "<p>" + "Please review the following values you entered:</p>\r\n" +
            "            Generate Customers with Serial numbers starting at: <b><font color=Blue>" +
            HttpUtility.HtmlEncode(txtStart.Text) + "</font></b><br>\r\n" +
            "            Number of Generated Customers: <b><font color=Blue>" + HttpUtility.HtmlEncode(txtCount.Text) + "</font></b>." + "<br>\r\n" +
            "            Add the auto-generated serial number to <b><font color=Blue>" + optSerialPos.SelectedItem.Text +
            "</font></b> of <b><font color=Blue>" + optSerialField.SelectedItem.Text + "</font></b>." + "<br>\r\n" +
            "            Generate <b><font color=Blue>" + HttpUtility.HtmlEncode(txtPassLength.Text) + "</font></b> digit random passwords." + "<br>\r\n" +
            "            Login ID will be populated with " + optLoginID.SelectedItem.Text + "." + "<br>";

            s += "<br>For all generated Customers:<br>\r\n" +
            "            First Name will be <b>" + HttpUtility.HtmlEncode(txtFirstName.Text) + "</b>";

            // " With " is added only when the typed name is non-empty, so a blank name reads as
            // just the serial number.
            if (optSerialField.SelectedValue == "FirstName")
            {
                if (txtFirstName.Text != "")
                    s += " With ";
                s += " Serial Number at the " + optSerialPos.SelectedItem.Text + " of it";
            }

            s += ".<br>" + "Last Name will be <b>" + HttpUtility.HtmlEncode(txtLastName.Text) + "</b>";

            if (optSerialField.SelectedValue == "LastName")
            {
                if (txtLastName.Text != "")
                    s += " With ";
                s += " Serial Number at the " + optSerialPos.SelectedItem.Text + " of it";
            }

            s += ".<br>\r\n" +
            "            Service assigned to these customers will be: <b>" +
            HttpUtility.HtmlEncode(drpServices.SelectedItem.Text) + "</b><br>\r\n" +
            "            Starting Balance (credit) of each customer will be: <b>" + HttpUtility.HtmlEncode(txtBalance.Text) + "</b><br>\r\n" +
            "            Start Date: <b>" + HttpUtility.HtmlEncode(txtStartDate.Text) + "</b><br>\r\n" +
            "            Service End Date: <b>" + HttpUtility.HtmlEncode(txtEndDate.Text) + "</b><br>\r\n" +
            "            Number of concurrent connections for each customer: <b>" + HttpUtility.HtmlEncode(txtMaxCon.Text) + "</b><br>\r\n" +
            "            <br>\r\n" +
            "            First Login ID will be <b>" + HttpUtility.HtmlEncode(txtLogin1.Text) + "</b>";

            // Same pattern as the names: the joining word and the position note appear only when a
            // first login text was typed.
            if (txtLogin1.Text != "")
                s += " With ";
            s += " " + optLoginID.SelectedItem.Text;
            if (txtLogin1.Text != "")
                s += " at the <b>" + optSerialPos.SelectedItem.Text + "</b> of it";
            s += "<br>";

            if (txtLogin2.Text != "")
                s += "Second LoginID will be <b>" + HttpUtility.HtmlEncode(txtLogin2.Text) + "</b>\r\n" +
                     "                 With " + optLoginID.SelectedItem.Text + " at the <b>" +
                     optSerialPos.SelectedItem.Text + "</b> of it " + "<br>";
            else
                s += "(no Second LoginID)<br>";

            s += "<br><br><b><font color=red>Make sure above information is correct.<br>\r\n" +
            "                        These values will not be checked for any possible conflicts with existing data.</font></b>";

            litConfirm.Text = s;

        }

        /// <summary>
        /// Shows the form again. Its controls still hold the entered values, carried across the
        /// postback.
        /// </summary>
        protected void btnEdit_Click(object sender, EventArgs e)
        {
            pnlControls.Visible = true;
            pnlConfirm.Visible = false;
        }
        /// <summary>
        /// Convert.ToInt64 throws if txtStart or txtCount is not a whole number, before any row is
        /// inserted.
        /// </summary>
        protected void btnContinue_Click(object sender, EventArgs e)
        {
            pnlControls.Visible = false;
            pnlConfirm.Visible = false;
            pnlResults.Visible = true;

            string s = "<br><font color=red>";
            long lStart = Convert.ToInt64(txtStart.Text);
            long lCount = Convert.ToInt64(txtCount.Text);

            // Serials run from start to start+count-1 inclusive. For example, start 100 and count
            // 3 give 100, 101 and 102. A count of 0 or less creates nothing.
            for (long i = lStart; i <= (lStart + lCount - 1); i++)
            {
                string strSQL = "Insert Into Customers (FName, MName, LName, Address1, Address2,\r\n" +
                                "                City, State, ZIP, Phone, Fax, Email, IdentificationNumber,\r\n" +
                                "                MaxConn, Disable, Deleted, StartDate, EndDate, CompanyID, \r\n" +
                                "                ServiceID, Balance, Email_Sent, Use_IP_Pool) Values (";
                SqlParameter[] sqlParameters = new SqlParameter[8];

                string sField = txtFirstName.Text;
                // "Beginning" puts the serial in front; any other value appends it. First name
                // "Guest" with serial 7 gives "7Guest" or "Guest7". The last name below and the
                // login IDs in CreateLogin follow the same rule.
                if (optSerialField.SelectedValue == "FirstName")
                    if (optSerialPos.SelectedValue == "Beginning")
                        sField = i.ToString() + sField;
                    else
                        sField += i.ToString();

                strSQL = strSQL + "@FName";
                sqlParameters[0] = new SqlParameter("@FName", sField);
                // MName is always stored as an empty string.
                strSQL += ",''";
                sField = txtLastName.Text;
                if (optSerialField.SelectedValue == "LastName")
                    if (optSerialPos.SelectedValue == "Beginning")
                        sField = i.ToString() + sField;
                    else
                        sField += i.ToString();

                strSQL = strSQL + ",@LName";
                sqlParameters[1] = new SqlParameter("@LName", sField);
                // Nine empty strings fill Address1 through IdentificationNumber, in the column
                // order listed above.
                strSQL += ",'','','','','','','','',''";

                // Disable, Deleted, Email_Sent and Use_IP_Pool are fixed at 0. The other values go
                // in as form strings for the server to convert. SELECT @@IDENTITY makes the new
                // customer's ID the scalar result.
                strSQL = strSQL + ",@MaxConn,0,0,@StartDate,@EndDate,@CompanyID,@ServiceID,@Balance,0,0)" +
                "  Select @@IDENTITY";
                sqlParameters[2] = new SqlParameter("@MaxConn", txtMaxCon.Text);
                sqlParameters[3] = new SqlParameter("@StartDate", txtStartDate.Text);
                sqlParameters[4] = new SqlParameter("@EndDate", txtEndDate.Text);
                sqlParameters[5] = new SqlParameter("@CompanyID", ((Operator)Session["Operator"]).CompanyID.ToString());
                sqlParameters[6] = new SqlParameter("@ServiceID", drpServices.SelectedValue);
                sqlParameters[7] = new SqlParameter("@Balance", txtBalance.Text);

                // @@IDENTITY comes back as a decimal. It is converted through decimal into the
                // text ID that CreateLogin stores.
                string sCustomerID = Convert.ToDecimal(ExecuteScalar(strSQL, sqlParameters)).ToString();

                // CreateLogin returns an empty string or a skip notice, which builds up in s. The
                // customer row stays even when its login is skipped.
                s = s + CreateLogin(sCustomerID, txtLogin1.Text, i);
                if (txtLogin2.Text != "")
                {
                    s = s + CreateLogin(sCustomerID, txtLogin2.Text, i);

                }
            }

            // The wording describes the typed text's place in the stored name. A serial at the
            // Beginning means the stored name ends with the typed text.
            string sTop = "<b>" + HttpUtility.HtmlEncode(txtCount.Text) + "</b> Customers have been generated Successfully." +
            "<br>" + "First Name: ";
            if (optSerialField.SelectedValue == "FirstName")
            {
                if (optSerialPos.SelectedValue == "Beginning")
                    sTop += " ends with '";
                else
                    sTop += " starts with '";
            }

            sTop = sTop + HttpUtility.HtmlEncode(txtFirstName.Text) + "'<br>" + "Last Name: ";
            if (optSerialField.SelectedValue == "LastName")
            {
                if (optSerialPos.SelectedValue == "Beginning")
                    sTop += " ends with '";
                else
                    sTop += " starts with '";
            }

            sTop = sTop + HttpUtility.HtmlEncode(txtLastName.Text) + "'<br>";
            litResults.Text = sTop + s + "</font>";
        }

        /// <summary>
        /// Creates one login for a new customer unless its ID already exists. The password is
        /// txtPassLength random digits. GetRandomNumber excludes its upper bound, so the first
        /// digit is 1–8 and the rest are 0–8. A length below 2 still gives one digit.
        /// </summary>
        private string CreateLogin(string CustomerID, string LoginID, long Serial)
        {
            string sPass = GetRandomNumber(1, 9).ToString();

            for (int i = 2; i <= System.Convert.ToInt32(txtPassLength.Text); i++)
                sPass = sPass + GetRandomNumber(0, 9).ToString();

            string strID = LoginID;
            // The ID gets the serial when optLoginID is "SerialNumber", and otherwise the
            // generated password itself, on the side set by optSerialPos. For example, "user" with
            // serial 42 and Beginning gives "42user".
            if (optLoginID.SelectedValue == "SerialNumber")
            {
                if (optSerialPos.SelectedValue == "Beginning")
                    strID = Serial.ToString() + strID;
                else
                    strID += Serial.ToString();
            }
            else
                if (optSerialPos.SelectedValue == "Beginning")
                    strID = sPass + strID;
                else
                    strID += sPass;

            string strSQL = "Select Count(*) From Logins Where LoginID = @LoginID";

            // The check filters on LoginID alone, so a match under any customer blocks the insert.
            // The ID is encoded in the notice because the notice is shown as HTML.
            int iCount = Convert.ToInt32(ExecuteScalar(strSQL, new SqlParameter[] { new SqlParameter("@LoginID", strID) }));

            if (iCount != 0) //it already exists, skip it.
            {
                return "Existing LoginID cannot be re-created: " + HttpUtility.HtmlEncode(strID) + "<br>";
            }

            strSQL = "INSERT INTO Logins (CustomerID, LoginID, Password) VALUES ";
            strSQL = strSQL + "(@CustomerID, @LoginID, @Password)";

            SqlParameter[] sqlParameters = new SqlParameter[3];
            sqlParameters[0] = new SqlParameter("@CustomerID", CustomerID);
            sqlParameters[1] = new SqlParameter("@LoginID", strID);
            sqlParameters[2] = new SqlParameter("@Password", sPass);

            SQLHelper.ExecuteNonQuery(Utility.GetConnectionString(), strSQL, sqlParameters);

            return "";
        }

        /// <summary>
        /// Each call opens its own connection and disposes it and the command on exit. It returns
        /// the first column of the first row, or null when there are no rows.
        /// </summary>
        private static object ExecuteScalar(string sql, SqlParameter[] parameters)
        {
            using (SqlConnection connection = new SqlConnection(Utility.GetConnectionString()))
            using (SqlCommand command = new SqlCommand(sql, connection))
            {
                command.Parameters.AddRange(parameters);
                connection.Open();
                return command.ExecuteScalar();
            }
        }

        /// <summary>
        /// Reads four bytes from a cryptographic generator as an unsigned integer and takes it
        /// modulo the span, giving minValue to maxValue-1. For example, (0, 9) gives 0–8. maxValue
        /// must exceed minValue, because equal values divide by zero.
        /// </summary>
        private static int GetRandomNumber(int minValue, int maxValue)
        {
            byte[] buffer = new byte[4];
            using (RandomNumberGenerator generator = RandomNumberGenerator.Create())
            {
                generator.GetBytes(buffer);
            }
            uint value = BitConverter.ToUInt32(buffer, 0);
            return minValue + (int)(value % (uint)(maxValue - minValue));
        }
    }
}
