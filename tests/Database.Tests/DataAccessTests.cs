/*
 * Exercises each job of BusLayer's internal DataAccess against a live SQL Server database, seeding
 * rows with plain SQL through Sql and reading results back the same way. DataAccess cannot be
 * named from here, so the constructor creates it by reflection and Call invokes its methods by
 * name. Each test makes its own customers through NewCustomer, whose login names use a shared
 * counter and a per-run tick stamp, so tests do not read each other's rows. The constructor also
 * points the process-wide Settings at the database and turns BySeconds off before each test.
 * Session, Connect and Stop build accounting and connection records for one login that all share a
 * session ID.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.Collections.Specialized;
using System.Data.SqlClient;
using System.Linq;
using BusLayer;
using Melretro.RADIUS.Common;
using Enums = Melretro.RADIUS.Common.Enums;
using Xunit;

namespace Database.Tests
{
    /// <summary>
    /// Each DataAccess job through the real (internal) DataAccess, against the SQL Server stand-in
    /// that tests/run.sh starts on 127.0.0.1:1433 with a fresh database from the shipped schema.
    /// </summary>
    public class DataAccessTests
    {
        const string ConnStr = "Data Source=127.0.0.1,1433;Initial Catalog=RadiusServer;User ID=radius;Password=radius;";
        /// <summary>
        /// With Serial this gives names like user3_&lt;ticks&gt;, distinct within a run and between
        /// runs.
        /// </summary>
        static readonly string Run = DateTime.Now.Ticks.ToString();
        /// <summary>
        /// Static, so the counter carries across the separate instance xUnit creates for each test.
        /// </summary>
        static int Serial;
        /// <summary>
        /// Held as object because the DataAccess type is internal to its assembly.
        /// </summary>
        readonly object DAL;

        public DataAccessTests()
        {
            // Settings is a singleton shared by the whole process, so every test sets it afresh
            // here.
            Settings.Instance.Service.ConnectionString = ConnStr;
            Settings.Instance.Radius.BySeconds = false;
            DAL = Activator.CreateInstance(typeof(Business).Assembly.GetType("BusLayer.DataAccess"));
        }

        object Call(string name, params object[] args)
        {
            // Takes the first public method with the given name and argument count whose first
            // parameter accepts the first argument; GetElementType unwraps a by-ref parameter such
            // as SetStop's, so its AccountingInfo still matches. Only the first argument is
            // compared, so overloads that differ in later parameters are not told apart.
            return DAL.GetType().GetMethods().First(m => m.Name == name && m.GetParameters().Length == args.Length &&
                (args.Length == 0 || (m.GetParameters()[0].ParameterType.GetElementType() ?? m.GetParameters()[0].ParameterType).IsInstanceOfType(args[0])))
                .Invoke(DAL, args);
        }

        static object Sql(string sql, params object[] values)
        {
            using (SqlConnection Conn = new SqlConnection(ConnStr))
            {
                Conn.Open();
                SqlCommand Command = new SqlCommand(sql, Conn);
                for (int i = 0; i < values.Length; i++)
                    Command.Parameters.AddWithValue("@p" + i, values[i]);
                return Command.ExecuteScalar();
            }
        }

        /// <summary>A customer (balance 10, email login@test) with one login and a service of its own.</summary>
        static int NewCustomer(out string login, string serviceSet = "Name = Name", params object[] values)
        {
            login = "user" + (++Serial) + "_" + Run;
            // SELECT SCOPE_IDENTITY() in the same batch returns the new ID as a decimal, hence
            // Convert.ToInt32.
            object service = Sql("INSERT INTO Services (Name) VALUES ('Test') SELECT SCOPE_IDENTITY()");
            // serviceSet is spliced into the SQL, so its own parameters start at @p1 after the
            // service ID in @p0; the default Name = Name leaves the row as it was.
            Sql("UPDATE Services SET " + serviceSet + " WHERE ID = @p0", new object[] { Convert.ToInt32(service) }.Concat(values).ToArray());
            int id = Convert.ToInt32(Sql("INSERT INTO Customers (Email, StartDate, EndDate, ServiceID, Balance) VALUES (@p0, @p1, @p2, @p3, 10) SELECT SCOPE_IDENTITY()",
                login + "@test", DateTime.Now, DateTime.Now.AddDays(30), Convert.ToInt32(service)));
            Sql("INSERT INTO Logins (CustomerID, LoginID, Password) VALUES (@p0, @p1, 'secret')", id, login);
            return id;
        }

        static AccountingInfo Session(string login, DateTime time, uint seconds, bool bySeconds)
        {
            // The session ID matches the one Connect uses, so interim and stop records refer to
            // the connected row.
            AccountingInfo Info = new AccountingInfo(login, "10.0.0.1", "7", "192.168.5.5", "sess-" + login, time);
            Info.TotalTime = seconds;
            Info.BySeconds = bySeconds;
            Info.OutOctets = 2048;
            Info.InOctets = 1;
            return Info;
        }

        AccountingInfo Stop(AccountingInfo Info)
        {
            object[] args = { Info };
            // Invoke writes a by-ref argument's new value back into the array, so the
            // AccountingInfo that SetStop filled in is read from args[0].
            Call("SetStop", args);
            return (AccountingInfo)args[0];
        }

        void Connect(string login, DateTime start)
        {
            Call("SetConnectedInfo", new ConnectedInfo(login, "10.0.0.1", "7", "192.168.5.5", "sess-" + login, "555", start));
        }

        [Fact]
        public void LoadClientsReadsTheNasList()
        {
            // Deleting first lets the insert succeed again when the row is left from an earlier
            // run.
            Sql("DELETE FROM Clients WHERE IP = '10.0.0.77' INSERT INTO Clients (IP, Secret, IncomingPort) VALUES ('10.0.0.77', 'nas-secret', 3799)");
            ClientInfo Client = ((ClientCollection)Call("LoadClients")).GetClient("10.0.0.77");
            Assert.Equal("nas-secret", Client.Secret);
            Assert.Equal(3799, Client.IncomingPort);
        }

        [Fact]
        public void GetLoginInfoForKnownUnknownDeletedAndServicelessLogins()
        {
            int id = NewCustomer(out string login, "StartTime = '08:00:00', MinuteFee = 0.5, MinuteFee2 = 0.25, MinTime = 3, BillingModel = 1, EAPType = 29");
            // The login is looked up in upper case and still found, and LoginID comes back in the
            // case asked for; EndTime falls back to 23:59:59 when the service sets none.
            LoginInfo li = (LoginInfo)Call("GetLoginInfo", login.ToUpper(), "");
            Assert.Equal(login.ToUpper(), li.LoginID);
            Assert.Equal(id, li.CustomerID);
            Assert.Equal("secret", li.Password);
            Assert.Equal(10m, li.Balance);
            Assert.Equal(1, li.MaxConn);
            Assert.True(li.EndDate > DateTime.Now.AddDays(29));
            Assert.Equal(29, li.EAPType);
            Assert.Equal(1, li.BillingModel);
            Assert.Equal("08:00:00", li.StartTime);
            Assert.Equal("23:59:59", li.EndTime);
            Assert.Equal(0.5m, li.MinuteFee);
            Assert.Equal(0.25m, li.MinuteFee2);
            Assert.Equal(3, li.MinTime);
            Assert.Equal("", li.IP);

            // An unknown login yields an empty LoginID, not null or an exception.
            Assert.Equal("", ((LoginInfo)Call("GetLoginInfo", "nobody" + login, "")).LoginID);

            // A customer without a service is still found, with ServiceID 0.
            Sql("UPDATE Customers SET ServiceID = 0 WHERE ID = @p0", id);
            li = (LoginInfo)Call("GetLoginInfo", login, "");
            Assert.Equal(login, li.LoginID);
            Assert.Equal(0, li.ServiceID);

            // A deleted customer is hidden like an unknown login.
            Sql("UPDATE Customers SET Deleted = 1 WHERE ID = @p0", id);
            Assert.Equal("", ((LoginInfo)Call("GetLoginInfo", login, "")).LoginID);
        }

        [Fact]
        public void VoIPCallsArePricedByTheLongestCountryCode()
        {
            int id = NewCustomer(out string login, "IsVoIP = 1, MinuteFee = 9");
            int service = Convert.ToInt32(Sql("SELECT ServiceID FROM Customers WHERE ID = @p0", id));
            Sql("INSERT INTO VoIPPrices (ServiceID, CountryCode, Price) VALUES (@p0, '44', 0.2) INSERT INTO VoIPPrices (ServiceID, CountryCode, Price) VALUES (@p0, '447', 0.6)", service);
            // 4479001 matches both 44 and 447, and the longer code wins at 0.6; 4420001 matches
            // only 44, giving 0.2; 3312345 matches neither and keeps the service's MinuteFee of 9.
            Assert.Equal(0.6m, ((LoginInfo)Call("GetLoginInfo", login, "4479001")).MinuteFee);
            Assert.Equal(0.2m, ((LoginInfo)Call("GetLoginInfo", login, "4420001")).MinuteFee2);
            Assert.Equal(9m, ((LoginInfo)Call("GetLoginInfo", login, "3312345")).MinuteFee);

            AccountingInfo Info = Session(login, DateTime.Now, 60, false);
            Info.IsVoIP = true;
            Info.DialedNumber = "4479001";
            Assert.Equal(0.6m, Stop(Info).MinuteFee1);
        }

        [Fact]
        public void SetInterimStoresMinutesOrSeconds()
        {
            NewCustomer(out string login);
            Connect(login, DateTime.Now.AddMinutes(-3));
            DateTime now = DateTime.Now;
            Assert.Equal(1, Call("SetInterim", Session(login, now, 125, false)));
            // With BySeconds off, 125 seconds are stored as 2 whole minutes.
            Assert.Equal(2, Sql("SELECT Minutes FROM Connected WHERE LoginID = @p0", login));
            Assert.Equal(2048m, Sql("SELECT Download FROM Connected WHERE LoginID = @p0", login));
            // LastUpdated takes the time carried by the interim record, not the server clock.
            Assert.InRange(((DateTime)Sql("SELECT LastUpdated FROM Connected WHERE LoginID = @p0", login) - now).TotalSeconds, -0.01, 0.01);
            Call("SetInterim", Session(login, now, 125, true));
            // With BySeconds on, the same column holds the 125 raw seconds.
            Assert.Equal(125, Sql("SELECT Minutes FROM Connected WHERE LoginID = @p0", login));
        }

        [Fact]
        public void SetStopSplitsASessionAcrossBothPeriods()
        {
            int id = NewCustomer(out string login, "StartTime = '08:00:00', EndTime = '18:00:00', MinuteFee = 0.5, MinuteFee2 = 0.25, KByteFee = 0.01, EnableSurcharges = 1");
            // 17:30 to 18:30: half an hour in each period
            AccountingInfo Info = Stop(Session(login, DateTime.Today.AddHours(18.5), 3600, true));
            Assert.Equal(id, Info.CustomerID);
            Assert.Equal(1800, Info.Seconds1);
            Assert.Equal(1800, Info.Seconds2);
            Assert.Equal(0.5m, Info.MinuteFee1);
            Assert.Equal(0.25m, Info.MinuteFee2);
            Assert.Equal(0.01m, Info.KByteFee);
            Assert.Equal(3, Info.Bandwidth);
            Assert.True(Info.EnableSurcharges);

            Info = Stop(Session(login, DateTime.Today.AddHours(18.5), 3600, false));
            // With BySeconds off, each half hour is returned as 30 minutes in the same fields.
            Assert.Equal(30, Info.Seconds1);
            Assert.Equal(30, Info.Seconds2);
            // Each stop writes its own Usage row with the full 3600 seconds.
            Assert.Equal(2, Sql("SELECT COUNT(*) FROM Usage WHERE CustomerID = @p0 AND Seconds = 3600", id));

            // A login that isn't known leaves CustomerID at 0.
            Assert.Equal(0, Stop(Session("nobody" + login, DateTime.Now, 60, false)).CustomerID);
        }

        [Fact]
        public void SetStopCountsWholeDaysAndMinimumTimes()
        {
            NewCustomer(out string login, "StartTime = '08:00:00', EndTime = '16:00:00', MinTime = 5, MinTime2 = 3");
            // 20:00 to 16:00 the next day: 8 hours in period 1, 12 in period 2
            AccountingInfo Info = Stop(Session(login, DateTime.Today.AddHours(40), 20 * 3600, true));
            Assert.Equal(8 * 3600, Info.Seconds1);
            Assert.Equal(12 * 3600, Info.Seconds2);
            // 61 seconds in period 1 are 2 started minutes, raised to the minimum of 5; period 2 unused
            Info = Stop(Session(login, DateTime.Today.AddHours(12), 61, false));
            Assert.Equal(5, Info.Seconds1);
            Assert.Equal(0, Info.Seconds2);
            // 19:59:50 to 20:00 falls in period 2: one started minute, raised to MinTime2 of 3.
            Info = Stop(Session(login, DateTime.Today.AddHours(20), 10, false));
            Assert.Equal(0, Info.Seconds1);
            Assert.Equal(3, Info.Seconds2);
        }

        [Fact]
        public void UpdateBalanceDecreasesTheBalance()
        {
            int id = NewCustomer(out string login);
            Assert.Equal(1, Call("UpdateBalance", id, 2.5m));
            // The amount is subtracted from the starting balance of 10.
            Assert.Equal(7.5m, Sql("SELECT Balance FROM Customers WHERE ID = @p0", id));
        }

        [Fact]
        public void LoadCustomAttribsOfServicePeriodAndCustomer()
        {
            int id = NewCustomer(out string login);
            int service = Convert.ToInt32(Sql("SELECT ServiceID FROM Customers WHERE ID = @p0", id));
            // EvaluateType 1 comes back as NotEqualTo.
            const string insert = "INSERT INTO CustomAttribs (ServiceID, CustomerID, PeriodID, AttribName, AttribValue, EvaluateType) VALUES (@p0, @p1, @p2, @p3, 'v', 1)";
            Sql(insert, id, id, DBNull.Value, "Customer");
            Sql(insert, service, DBNull.Value, 2, "Period2");
            Sql(insert, service, DBNull.Value, 1, "Period1");
            Sql(insert, service, DBNull.Value, DBNull.Value, "General");
            Sql(insert, service + 1000, DBNull.Value, DBNull.Value, "Other");
            // Period 1 with false returns the service-wide row, the period 1 row and the
            // customer's row, keyed from 1 in that order; the other service's row is left out.
            HybridDictionary Items = (HybridDictionary)Call("LoadCustomAttribs", (long)service, (long)id, 1L, false);
            Assert.Equal(new[] { "General", "Period1", "Customer" }, Enumerable.Range(1, Items.Count).Select(i => ((CustomAttrib)Items[i]).Name));
            Assert.Equal(Enums.EvaluationType.NotEqualTo, ((CustomAttrib)Items[1]).EvalType);
            // Period 2 with true returns only the period 2 row.
            Items = (HybridDictionary)Call("LoadCustomAttribs", (long)service, (long)id, 2L, true);
            Assert.Equal(new[] { "Period2" }, Items.Values.Cast<CustomAttrib>().Select(a => a.Name));
        }

        [Fact]
        public void LoadSurchargesInTheirOrder()
        {
            int service = Convert.ToInt32(Sql("INSERT INTO Services (Name) VALUES ('Surcharged') SELECT SCOPE_IDENTITY()"));
            // Inserted as OrderId 2 then OrderId 1, but read back ordered by OrderId, so key 1
            // holds the 0.1 surcharge; EvaluateType 4 comes back as GreaterThan.
            Sql("INSERT INTO Surcharges (ServiceID, Surcharge, SurchargeType, OrderId) VALUES (@p0, 1.5, 1, 2) INSERT INTO Surcharges (ServiceID, Surcharge, EvaluateAttribName, EvaluateType, EvaluateValue, OrderId) VALUES (@p0, 0.1, 'NAS-Port', 4, '5', 1)", service);
            HybridDictionary Items = (HybridDictionary)Call("LoadSurcharges", (long)service);
            Surcharge First = (Surcharge)Items[1], Second = (Surcharge)Items[2];
            Assert.Equal(0.1m, First.Value);
            Assert.Equal("NAS-Port", First.EvalName);
            Assert.Equal(Enums.EvaluationType.GreaterThan, First.EvalType);
            Assert.Equal(1.5m, Second.Value);
            Assert.Equal(1, Second.Type);
        }

        [Fact]
        public void WriteErrorDropsLineBreaks()
        {
            // Returns the new ErrorLog row's ID.
            long first = (long)Call("WriteError", "line one\r\nline two", 7L);
            Assert.Equal("line oneline two", Sql("SELECT Message FROM ErrorLog WHERE ID = @p0 AND ErrorID = 7", (int)first));
        }

        [Fact]
        public void GetEmailsToNotifyListsLowBalanceOrServiceEnd()
        {
            Settings.Instance.Notifications.Credit_Lessthan = 5;
            Settings.Instance.Notifications.Days_Befor = 2;
            int low = NewCustomer(out string lowLogin, "BillingModel = 1");
            NewCustomer(out string richLogin, "BillingModel = 1");
            int ending = NewCustomer(out string endingLogin, "Duration = 30");
            Sql("UPDATE Customers SET Balance = 2 WHERE ID = @p0", low);
            Sql("UPDATE Customers SET EndDate = @p1 WHERE ID = @p0", ending, DateTime.Now.AddDays(1));

            // Type 1 lists customers on BillingModel 1 whose balance is below 5: 2 is below it, 10
            // is not.
            List<string> Emails = (List<string>)Call("GetEmailsToNotify", 1);
            Assert.Contains(lowLogin + "@test", Emails);
            Assert.DoesNotContain(richLogin + "@test", Emails);
            Assert.DoesNotContain(endingLogin + "@test", Emails);
            // Type 2 lists customers whose end date is within 2 days: one day away is listed, the
            // others end 30 days out.
            Emails = (List<string>)Call("GetEmailsToNotify", 2);
            Assert.Contains(endingLogin + "@test", Emails);
            Assert.DoesNotContain(lowLogin + "@test", Emails);
        }

        [Fact]
        public void CheckForDisconnectedUsersFindsStaleSessions()
        {
            NewCustomer(out string stale);
            NewCustomer(out string live);
            Connect(stale, DateTime.Now.AddHours(-1));
            Call("SetInterim", Session(stale, DateTime.Now.AddMinutes(-10), 600, false));
            Connect(live, DateTime.Now);
            // The stale login was last updated ten minutes ago, while the live one has just
            // connected; with 60 as the limit only the stale one is returned, carrying the 600
            // seconds of its last interim.
            List<AccountingInfo> Users = (List<AccountingInfo>)Call("CheckForDisconnectedUsers", 60u);
            Assert.DoesNotContain(Users, u => u.LoginID == live);
            AccountingInfo Info = Users.Single(u => u.LoginID == stale);
            Assert.Equal(600u, Info.TotalTime);
        }

        [Fact]
        public void RunMaintenanceChargesMonthlyAndMaintenanceFeesOnce()
        {
            // Today's billing day and a start eight days back, past the seven maintenance days,
            // make both fees due: 10 - 5 - 1 = 4.
            int id = NewCustomer(out string login, "MonthlyFee = 5, BillingDay = @p1, MaintenanceFee = 1, MaintenanceDays = 7", DateTime.Now.Day);
            Sql("UPDATE Customers SET StartDate = @p1 WHERE ID = @p0", id, DateTime.Now.AddDays(-8));
            Call("RunMaintenance");
            Assert.Equal(4m, Sql("SELECT Balance FROM Customers WHERE ID = @p0", id));
            Call("RunMaintenance");
            // A second run on the same day charges nothing more.
            Assert.Equal(4m, Sql("SELECT Balance FROM Customers WHERE ID = @p0", id));
        }

        [Fact]
        public void GetConnectedUsersToCheckJoinsCustomerAndService()
        {
            NewCustomer(out string login, "StartTime = '07:00:00', MinuteFee2 = -1, BillingModel = 1");
            Connect(login, DateTime.Now.AddMinutes(-1));
            ConnectedInfo ci = ((List<ConnectedInfo>)Call("GetConnectedUsersToCheck")).Single(c => c.LoginID == login);
            Assert.Equal("sess-" + login, ci.AcctSessionId);
            Assert.Equal("07:00:00", ci.ServiceStart);
            // A negative MinuteFee2 is passed through unchanged.
            Assert.Equal(-1m, ci.MinuteFee2);
            Assert.Equal(10m, ci.Balance);
            Assert.Equal(1, ci.BillingModel);
            Assert.True(ci.ExpirationDate > DateTime.Now.AddDays(29));
        }
    }
}
