/*
 * Loads one operator (a site user) by UserID from the Operators table into a plain object. GetUser
 * returns null when no row matches; otherwise it maps the first row, and for a positive CompanyID
 * it also fetches the company's name through Company.GetCompany. login.aspx uses the result to
 * check credentials, and the master page caches it in Session.
 */
using System;
using System.Web;
using System.Data.SqlClient;

namespace RalveRen
{
    public class Operator
    {
        public string UserID { get; set; }
        public string Password { get; set; }
        public int CompanyID { get; set; }
        public string Name { get; set; }
        public bool IsAdmin { get; set; }
        public bool IsDisabled { get; set; }
        public string CompanyName { get; set; }

        public static Operator GetUser(string UserID)
        {
            Operator o = null;
            using (SqlConnection cn = new SqlConnection(Utility.GetConnectionString()))
            {
                cn.Open();
                using (SqlCommand cmd = new SqlCommand(@"SELECT * FROM Operators WITH (NOLOCK) WHERE UserID = @UserID", cn))
                {
                    cmd.CommandType = System.Data.CommandType.Text;
                    // The UserID is passed as an NVarChar(50) parameter, so the typed text is
                    // never spliced into the SQL.
                    cmd.Parameters.Add(new SqlParameter("@UserID", System.Data.SqlDbType.NVarChar, 50)).Value = UserID;

                    using (SqlDataReader dr = cmd.ExecuteReader())
                    {
                        // Only the first matching row is read; if a UserID appeared twice, the
                        // later rows would be ignored.
                        if (dr.HasRows)
                        {
                            dr.Read();

                            o = new Operator();
                            o.UserID = Convert.ToString(dr["UserID"]);
                            o.Password = Convert.ToString(dr["Password"]);
                            o.Name = Convert.ToString(dr["Name"]);
                            o.CompanyID = Convert.ToInt32(dr["CompanyID"]);

                            // CompanyID 0 means no company has been set, so CompanyName stays
                            // null; in that case the master page shows a prompt instead.
                            if (o.CompanyID > 0)
                            {
                                o.CompanyName = Company.GetCompany(o.CompanyID).Name;
                            }
                            
                            o.IsAdmin = Convert.ToBoolean(dr["Administrator"]);
                            o.IsDisabled = Convert.ToBoolean(dr["Disable"]);
                        }
                    }
                }
                cn.Close();
            }

            return o;
        }
    }
}
