using System;
using System.Web;
using System.Data.SqlClient;

namespace RalveRen
{
    public class Company
    {
        public string Name { get; set; }

        public static Company GetCompany(int ID)
        {
            Company c = null;
            using (SqlConnection cn = new SqlConnection(Utility.GetConnectionString()))
            {
                cn.Open();
                using (SqlCommand cmd = new SqlCommand(@"SELECT * FROM Companies WITH (NOLOCK) WHERE ID = @ID", cn))
                {
                    cmd.CommandType = System.Data.CommandType.Text;
                    cmd.Parameters.Add(new SqlParameter("@ID", System.Data.SqlDbType.Int)).Value = ID;

                    using (SqlDataReader dr = cmd.ExecuteReader())
                    {
                        if (dr.HasRows)
                        {
                            dr.Read();

                            c = new Company();
                            c.Name = Convert.ToString(dr["Name"]);
                        }
                    }
                }
                cn.Close();
            }

            return c;
        }
    }
}
