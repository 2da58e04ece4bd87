/*
 * Thin static wrappers over ADO.NET for running plain-text SQL. Each connection-string overload
 * opens its own connection, runs one command and disposes both before returning. The transaction
 * overload instead borrows the caller's open connection and transaction and leaves committing and
 * closing to the caller. Only ExecuteNonQuery accepts parameters; ExecuteScalar and ExecuteDataset
 * run the command text as given.
 */
using System;
using System.Collections.Generic;
using System.Web;
using System.Data.SqlClient;
using System.Data;

namespace RalveRen
{
	public class SQLHelper
	{
        public static int ExecuteNonQuery(string connectionString, string commandText, SqlParameter[] parameters)
        {
            // An empty string throws ArgumentNullException as well, before any connection is
            // attempted.
            if (String.IsNullOrEmpty(connectionString)) throw new ArgumentNullException("connectionString");
            int affectedRows = 0;
            using (SqlConnection cn = new SqlConnection(connectionString))
            {
                cn.Open();
                using (SqlCommand cmd = new SqlCommand(commandText, cn))
                {
                    cmd.CommandType = CommandType.Text;
                    // A null array means no parameters. A SqlParameter can belong to only one
                    // command's collection, so the same instances cannot be passed to a second
                    // call.
                    if (parameters != null) cmd.Parameters.AddRange(parameters);
                    // Returns the number of rows affected; when the batch sets NOCOUNT ON, SQL
                    // Server reports -1.
                    affectedRows = cmd.ExecuteNonQuery();
                }
                cn.Close();
            }
            return affectedRows;
        }

        /// <summary>
        /// The transaction must be non-null with its connection still open; the command runs on
        /// transaction.Connection, so it joins that transaction.
        /// </summary>
        public static int ExecuteNonQuery(SqlTransaction transaction, string commandText, SqlParameter[] parameters)
        {
            using (SqlCommand cmd = new SqlCommand(commandText, transaction.Connection, transaction))
            {
                cmd.CommandType = CommandType.Text;
                if (parameters != null) cmd.Parameters.AddRange(parameters);
                return cmd.ExecuteNonQuery();
            }
        }

        public static T ExecuteScalar<T>(string connectionString, string commandText)
        {
            if (String.IsNullOrEmpty(connectionString)) throw new ArgumentNullException("connectionString");
            T result = default(T);
            using (SqlConnection cn = new SqlConnection(connectionString))
            {
                cn.Open();
                using (SqlCommand cmd = new SqlCommand(commandText, cn))
                {
                    cmd.CommandType = CommandType.Text;
                    // This is a direct cast. An empty result gives null, which throws for a
                    // value-type T, and DBNull or a different column type throws
                    // InvalidCastException; for example, COUNT(*) works with T = int but not with
                    // T = long.
                    result = (T)cmd.ExecuteScalar();
                }
                cn.Close();
            }
            return result;
        }

        public static DataSet ExecuteDataset(string connectionString, string commandText)
        {
            if (String.IsNullOrEmpty(connectionString)) throw new ArgumentNullException("connectionString");
            DataSet result = new DataSet();
            using (SqlConnection cn = new SqlConnection(connectionString))
            {
                cn.Open();
                using (SqlCommand cmd = new SqlCommand(commandText, cn))
                {
                    cmd.CommandType = CommandType.Text;
                    using (SqlDataAdapter da = new SqlDataAdapter(cmd))
                    {
                        // Fill creates one table per result set the command returns, named Table,
                        // Table1 and so on.
                        da.Fill(result);
                    }
                }
                cn.Close();
            }
            return result;
        }
    }
}
