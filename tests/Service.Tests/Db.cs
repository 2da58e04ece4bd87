/*
 * Creates test rows through ADO.NET, using the connection string from the service's own settings.
 * Sql opens a new connection per call, binds its values in order as @p0, @p1 and so on, and
 * returns the first column of the first row. Customer chains such calls to add a service, a
 * customer on it and a login, then patches the service and the customer with SET clauses the
 * caller writes.
 */
using System;
using System.Linq;
using System.Data.SqlClient;
using Melretro.RADIUS.Common;

namespace Service.Tests
{
    /// <summary>Rows in the database stand-in that tests/run.sh starts.</summary>
    public static class Db
    {
        /// <summary>
        /// Ticks are taken once per process, so the logins of one run differ from those that
        /// earlier runs left in the database.
        /// </summary>
        static readonly string Run = DateTime.Now.Ticks.ToString();
        static int Serial;

        public static object Sql(string sql, params object[] values)
        {
            using (var conn = new SqlConnection(Settings.Instance.Service.ConnectionString))
            {
                conn.Open();
                var command = new SqlCommand(sql, conn);
                for (int i = 0; i < values.Length; i++)
                    command.Parameters.AddWithValue("@p" + i, values[i]);
                return command.ExecuteScalar();
            }
        }

        /// <summary>A customer with balance 10 and one login (password "secret") on a service of its own; values are @p1 on.</summary>
        public static int Customer(out string login, string serviceSet = "Name = Name", string customerSet = "Balance = 10", params object[] values)
        {
            // Serial and Run together give a new login on every call, such as job3_ followed by
            // the ticks.
            login = "job" + (++Serial) + "_" + Run;
            int service = Convert.ToInt32(Sql("INSERT INTO Services (Name) VALUES ('Job') SELECT SCOPE_IDENTITY()"));
            // @p0 is the new row's ID, so the caller's values start at @p1; the default SET Name =
            // Name leaves the row as it is.
            Sql("UPDATE Services SET " + serviceSet + " WHERE ID = @p0", new object[] { service }.Concat(values).ToArray());
            int id = Convert.ToInt32(Sql("INSERT INTO Customers (Email, StartDate, EndDate, ServiceID, Balance) VALUES (@p0, @p1, @p2, @p3, 10) SELECT SCOPE_IDENTITY()",
                login + "@localhost", DateTime.Now, DateTime.Now.AddDays(30), service));
            Sql("UPDATE Customers SET " + customerSet + " WHERE ID = @p0", new object[] { id }.Concat(values).ToArray());
            Sql("INSERT INTO Logins (CustomerID, LoginID, Password) VALUES (@p0, @p1, 'secret')", id, login);
            return id;
        }
    }
}
