/*
 * Replaces all VoIP prices of one service with the contents of an uploaded text file of
 * "code,price" lines. The file is first parsed fully into a dictionary, and any bad line aborts
 * before the database is touched. The old prices are then deleted and the new ones inserted on one
 * connection inside one transaction, which is committed only after the last insert. On success the
 * page returns to the price list for the same ServiceID.
 */
using System;
using System.Data;
using System.Web;
using System.Web.Security;
using System.Web.UI;
using System.Web.UI.WebControls;
using System.Web.UI.WebControls.WebParts;
using System.Web.UI.HtmlControls;
using System.IO;
using System.Collections.Generic;
using System.Data.SqlClient;

namespace RalveRen.Services
{
    public class UploadVoIP : System.Web.UI.Page
    {
        protected HtmlForm form1;
        protected HyperLink lnkHelp;
        protected Panel pnlControls;
        protected FileUpload FileUpload1;
        protected RequiredFieldValidator RequiredFieldValidator1;
        protected Button btnUpload;
        protected Label lblMessage;

        protected void Page_Load(object sender, EventArgs e)
        {
            if (!Page.IsPostBack)
            {
                // The upload needs a ServiceID in the query string; without one the user is sent
                // back to the price list.
                if (String.IsNullOrEmpty(Request["ServiceID"]))
                {
                    Response.Redirect("VoIPPrices.aspx");
                }
            }
        }

        protected void btnUpload_Click(object sender, EventArgs e)
        {
            // No file was chosen: nothing to do and no message shown.
            if (String.IsNullOrEmpty(FileUpload1.FileName))
                return;
            if (FileUpload1.FileBytes.Length == 0)
            {
                lblMessage.Text = "Upload file was not provided or file is empty. Please select a valid file.";
                lblMessage.Visible = true;
                return;
            }

            // StreamReader defaults to UTF-8 and honours a byte-order mark at the start of the
            // file.
            StreamReader sr = new StreamReader(FileUpload1.FileContent);

            int lineNum = 0;
            Dictionary<string, decimal> prices = new Dictionary<string, decimal>();

            //first read the file in
            while (!sr.EndOfStream)
            {
                // Single quotes and tabs are removed before splitting, e.g. "'44',\t0.05" becomes
                // "44,0.05". A blank line, including a trailing one, splits into one part and is
                // rejected.
                string line = sr.ReadLine().Replace("'", "").Replace("\t", "");
                lineNum++;
                string [] parts = line.Split(',');
                // Exactly one comma per line: "44,0.05,x" or "1,234.50" fails here.
                if (parts.Length != 2)
                {
                    lblMessage.Text = "Invalid file format in line " + lineNum.ToString();
                    lblMessage.Visible = true;
                    sr.Close();
                    return;
                }
                //make sure the second part is a number
                decimal price;
                // TryParse reads the price with the server's current culture, so the decimal
                // separator it expects follows that culture.
                if (!Decimal.TryParse(parts[1].Trim(), out price)) {
                    lblMessage.Text = "Invalid file format in line " + lineNum.ToString();
                    lblMessage.Visible = true;
                    sr.Close();
                    return;
                }

                //now add to the collection; we overwrite any existing settings
                prices [parts [0].Trim ()] = price;
            }
            sr.Close();

            //delete all of the current prices; the new ones replace them in one transaction
            string sql = "";
            using (SqlConnection cn = new SqlConnection(Utility.GetConnectionString()))
            {
                cn.Open();
                SqlTransaction transaction = cn.BeginTransaction();
                // The dictionary is empty only if the reader yielded no lines although the file
                // had bytes. Returning here without Commit lets the using block close the
                // connection, which rolls back the open transaction.
                if (prices.Count > 0)
                {
                    //delete all
                    sql = "Delete From VoIPPrices where ServiceID = @ServiceID AND ServiceID IN (SELECT ID FROM Services WHERE CompanyID = @CompanyID)";
                    SqlParameter [] dps = new SqlParameter[2];
                    dps [0] = new SqlParameter ("@ServiceID", SqlDbType.Int);
                    dps [0].Value = Request ["ServiceID"];
                    dps [1] = new SqlParameter ("@CompanyID", ((Operator)Session ["Operator"]).CompanyID);
                    // Runs on the same transaction, so the delete is undone if any later insert
                    // fails.
                    SQLHelper.ExecuteNonQuery(transaction, sql, dps);
                }
                else{
                    //show an error message
                    lblMessage.Text = "File was empty.";
                    lblMessage.Visible = true;
                    return;
                }

                //now add all of our prices in
                foreach (string k in prices.Keys)
                {

                    // One insert per code, all under the same transaction as the delete.
                    sql = "INSERT INTO VoIPPrices (ServiceID,CountryCode,Price) " +
                        "Values (@ServiceID,@CountryCode,@Price)";
                    SqlParameter [] ps = new SqlParameter[3];
                    ps [0] = new SqlParameter ("@ServiceID", SqlDbType.Int);
                    ps [0].Value = Request ["ServiceID"];
                    ps [1] = new SqlParameter ("@CountryCode", SqlDbType.VarChar, 20);
                    ps [1].Value = k;
                    ps [2] = new SqlParameter ("@Price", SqlDbType.Decimal);
                    ps [2].Value = prices [k];
             
                    SQLHelper.ExecuteNonQuery (transaction, sql, ps);
                }
                // Nothing becomes visible to other readers until here; an exception before this
                // point leaves the old prices in place.
                transaction.Commit();
            }
            // Back to the list for the same service, now showing the new prices.
            Response.Redirect("VoIPPrices.aspx?ServiceID=" + Request["ServiceID"]);
        }
    }
}
