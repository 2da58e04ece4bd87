/*
 * Drives the admin site end to end through Browser, acting as the operator of a company created
 * for each test. Business is also called directly to authenticate and to send accounting, as the
 * service would. xUnit builds a new instance for each test, so every test gets two fresh
 * companies, an operator logged in for the first one, and its own Browser. Rows created for the
 * second company check that pages and deletes stay within the operator's company. NewName adds a
 * random suffix, so rows from different tests do not collide in the shared database. Request
 * points Settings.Instance at the same database that Browser.Sql uses.
 */
using System;
using System.Globalization;
using System.Text;
using BusLayer;
using Melretro.RADIUS.Common;
using Enums = Melretro.RADIUS.Common.Enums;
using Xunit;

namespace Web.Tests
{
    // Part 3 of the admin site: the customer pages and the reports, as an operator of a company of its own.
    public class CustomersTests
    {
        /// <summary>
        /// ASP.NET prefixes the names of controls inside the page's content area, so posted fields
        /// are F plus the control id.
        /// </summary>
        const string F = "ctl00$contents$";
        /// <summary>
        /// The invariant MM/dd/yyyy format matches what the date boxes show and accept.
        /// </summary>
        static readonly string Today = Day(0), Yesterday = Day(-1);
        readonly int company, other;
        readonly Browser b = new Browser();

        public CustomersTests()
        {
            string name = NewName("co");
            company = NewCompany(name);
            other = NewCompany(NewName("co"));
            // This row ties the operator login, which is also the company name, to the first
            // company, so the login sees only that company's data.
            Browser.Sql("INSERT INTO Operators (UserID, Password, Name, CompanyID) VALUES (@n, 'pw', 'Op', @c)", "@n", name, "@c", company);
            b.Login(name, "pw");
        }

        static string NewName(string prefix)
        {
            // The "N" format yields 32 hex digits with no dashes, and 8 are kept. For example,
            // "ann" becomes an 11-character login such as "ann3f2a9c1e".
            return prefix + Guid.NewGuid().ToString("N").Substring(0, 8);
        }

        static string Day(int days)
        {
            return DateTime.Today.AddDays(days).ToString("MM/dd/yyyy", CultureInfo.InvariantCulture);
        }

        static int NewCompany(string name)
        {
            // The statement contains spaces, so Sql runs it as text. ExecuteScalar returns the new
            // identity, which Convert.ToInt32 turns into an id.
            return Convert.ToInt32(Browser.Sql("INSERT INTO Companies (Name) VALUES (@n) SELECT SCOPE_IDENTITY()", "@n", name));
        }

        static int Count(string sql, object id)
        {
            return Convert.ToInt32(Browser.Sql(sql, "@id", id));
        }

        // A customer of the company on a service of its own, with a login (password "pw") when one is named.
        static int Customer(int company, string first, string last, string login = null, decimal balance = 10, int days = 30)
        {
            // Each customer gets a service row of its own in the same company.
            object service = Browser.Sql("INSERT INTO Services (Name, CompanyID) VALUES ('Plan', @c) SELECT SCOPE_IDENTITY()", "@c", company);
            // EndDate is days after today, so a negative days value gives a service that has
            // already ended.
            int id = Convert.ToInt32(Browser.Sql("INSERT INTO Customers (FName, LName, CompanyID, ServiceID, Balance, StartDate, EndDate) " +
                "VALUES (@f, @l, @c, @s, @b, GETDATE(), DATEADD(d, @d, GETDATE())) SELECT SCOPE_IDENTITY()",
                "@f", first, "@l", last, "@c", company, "@s", service, "@b", balance, "@d", days));
            if (login != null)
                Browser.Sql("INSERT INTO Logins (CustomerID, LoginID, Password) VALUES (@id, @l, 'pw')", "@id", id, "@l", login);
            return id;
        }

        // A request from the NAS on 127.0.0.1 as the service hands it to Business, behind the licence.
        static RadiusPacket Request(Enums.PacketType type, string login)
        {
            // Business reads its state from Settings.Instance, so the code and the connection
            // string are set again on every request.
            Settings.Instance.BusLayerCode = 1;
            Settings.Instance.Service.ConnectionString = Browser.Db;
            Dictionary.Load();
            // A Guid supplies 16 random bytes as the request authenticator.
            RadiusPacket p = new RadiusPacket(type, 1, Guid.NewGuid().ToByteArray());
            // The secret matches the one the NAS file gives 127.0.0.1.
            p.Client = new ClientInfo("127.0.0.1", "testing123", 0);
            p.SetAttrib(Enums.AttributeCodes.User_Name, login, true);
            p.SetAttrib(Enums.AttributeCodes.NAS_IP_Address, new byte[] { 127, 0, 0, 1 }, true);
            return p;
        }

        static int Authenticate(string login, string password)
        {
            RadiusPacket p = Request(Enums.PacketType.Access_Request, login);
            // The password is hidden with the client secret and this packet's authenticator, as a
            // NAS would send it, so Business has to unhide it.
            p.SetAttrib(Enums.AttributeCodes.User_Password, Security.EncryptPass(Encoding.UTF8.GetBytes(password), p.Client.SecretBytes, p.Authenticator), true);
            return new Business().Authenticate(p);
        }

        // Accounting-Start, or -Stop after the given seconds, of the login's session.
        static void Accounting(string login, uint seconds = 0)
        {
            RadiusPacket p = Request(Enums.PacketType.Accounting_Request, login);
            // Acct-Status-Type 1 is Start and 2 is Stop, and zero seconds selects Start.
            p.SetAttrib(Enums.AttributeCodes.Acct_Status_Type, seconds == 0 ? 1u : 2u, true);
            // The session id is derived from the login, so a Start and its later Stop name the
            // same session.
            p.SetAttrib(Enums.AttributeCodes.Acct_Session_Id, "s-" + login, true);
            p.SetAttrib(Enums.AttributeCodes.Acct_Session_Time, seconds, true);
            if (seconds == 0) new Business().AccountingStart(p); else new Business().AccountingStop(p);
        }

        /// <summary>
        /// Posts the auto-generate form for two customers, with serials start and start + 1, on a
        /// new service. When the confirmation text appears it presses Continue and returns the
        /// result page. Otherwise it returns the validation message.
        /// </summary>
        string Generate(string serialPos, string serialField, string loginWith, string start, string login1, string login2, string first = "Gen", string last = "Cust")
        {
            object service = Browser.Sql("INSERT INTO Services (Name, CompanyID) VALUES (@n, @c) SELECT SCOPE_IDENTITY()", "@n", NewName("plan"), "@c", company);
            b.Get("Customers/AutoGen.aspx");
            // The form offers today as its default start date.
            Assert.Contains("value=\"" + Today + "\"", b.Page);
            b.Post(F + "txtStart", start, F + "txtCount", "2", F + "optSerialPos", serialPos, F + "optSerialField", serialField,
                F + "optLoginID", loginWith, F + "txtPassLength", "6", F + "txtFirstName", first, F + "txtLastName", last,
                F + "drpServices", service.ToString(), F + "txtBalance", "5", F + "txtStartDate", Today, F + "txtEndDate", Day(30),
                F + "txtMaxCon", "1", F + "txtLogin1", login1, F + "txtLogin2", login2, F + "btnSubmit", "Submit");
            // The confirmation text is absent when validation refused the input, and then only the
            // message label is of interest.
            if (!b.Page.Contains("Make sure above information is correct.")) return b.Text("ctl00_contents_lblMessage");
            return b.Post(F + "btnContinue", "Continue");
        }

        void Search(string first, string last, string login, string button)
        {
            // The same filters are posted with whichever button is named, either btnSearch or
            // btnClearFilters.
            b.Post(F + "txtFirstName", first, F + "txtLastName", last, F + "txtLogin", login, F + button, "x");
        }

        [Fact]
        public void CustomersAreTheCompanysFilteredByNameAndLogin()
        {
            string login = NewName("ann");
            Customer(company, "Ann", "Smith", login);
            Customer(company, "Bob", "Jones");
            // The other company has an Ann too, so the unfiltered list must leave her out.
            Customer(other, "Ann", "Elsewhere");
            b.Get("Customers/Default.aspx");
            Assert.Contains("<td>Smith</td>", b.Page);
            Assert.Contains("<td>Jones</td>", b.Page);
            Assert.DoesNotContain("Elsewhere", b.Page);
            Search("An", "", "", "btnSearch");
            Assert.Contains("Smith", b.Page);
            Assert.DoesNotContain("Jones", b.Page);
            Search("", "Jo", "", "btnSearch");
            Assert.DoesNotContain("Smith", b.Page);
            Assert.Contains("Jones", b.Page);
            // The first 9 characters are "ann" plus 6 hex digits, a prefix of the login alone.
            Search("", "", login.Substring(0, 9), "btnSearch");
            Assert.Contains("Smith", b.Page);
            Assert.DoesNotContain("Jones", b.Page);
            Search("An", "", login.Substring(0, 9), "btnClearFilters");
            Assert.Contains("Smith", b.Page);
            Assert.Contains("Jones", b.Page);
            // After clearing, the login box is rendered with no value.
            Assert.Contains("id=\"ctl00_contents_txtLogin\" />", b.Page);
        }

        [Fact]
        public void GeneratedCustomersGetLoginsThatAuthenticate()
        {
            string first = NewName("g"), second = NewName("h");
            // A login that already exists makes the second serial collide for login2.
            Browser.Sql("INSERT INTO Logins (CustomerID, LoginID, Password) VALUES (0, @l, 'x')", "@l", second + "101");
            // Start 100 with the serial at the end of the last name gives Cust100 and Cust101, and
            // logins first100, first101 and second100.
            string page = Generate("End", "LastName", "SerialNumber", "100", first, second);
            Assert.Contains("<b>2</b> Customers have been generated Successfully.", page);
            Assert.Contains("Existing LoginID cannot be re-created: " + second + "101<br>", page);
            foreach (string serial in new[] { "100", "101" })
            {
                // The @id parameter here carries the last name, not an id.
                int id = Convert.ToInt32(Browser.Sql("SELECT ID FROM Customers WHERE LName = @id AND FName = 'Gen' AND CompanyID = @c", "@id", "Cust" + serial, "@c", company));
                Assert.Equal(5m, Convert.ToDecimal(Browser.Sql("SELECT Balance FROM Customers WHERE ID = @id", "@id", id)));
                Assert.Equal(DateTime.Today.AddDays(30), Convert.ToDateTime(Browser.Sql("SELECT EndDate FROM Customers WHERE ID = @id", "@id", id)));
                string password = (string)Browser.Sql("SELECT Password FROM Logins WHERE LoginID = @id", "@id", first + serial);
                // The password length of 6 gives a first digit of 1 to 8 and then five digits of 0
                // to 8.
                Assert.Matches("^[1-8][0-8]{5}$", password);
                Assert.Equal(1, Authenticate(first + serial, password));
                // A wrong password is refused, so the 1 above rests on the stored password.
                Assert.Equal(0, Authenticate(first + serial, password + "0"));
            }
            Assert.Equal(1, Count("SELECT COUNT(*) FROM Logins WHERE LoginID = @id", second + "100"));
            // The clashing login still exists only once, as the row inserted before generation.
            Assert.Equal(1, Count("SELECT COUNT(*) FROM Logins WHERE LoginID = @id", second + "101"));

            // A browser refuses a count that is not a number before it posts.
            b.Get("Customers/AutoGen.aspx");
            Assert.Contains("ctl00_contents_CompareValidator4.type = \"Integer\";", b.Page);
        }

        [Fact]
        public void SerialGoesToTheChosenNameAndLoginTakesSerialOrPassword()
        {
            string prefix = NewName("p");
            // The serial comes before the first name, giving 7Gen and 8Gen, and each login is
            // built from its password with prefix after it.
            Generate("Beginning", "FirstName", "Password", "7", prefix, "");
            foreach (string serial in new[] { "7", "8" })
            {
                int id = Convert.ToInt32(Browser.Sql("SELECT ID FROM Customers WHERE FName = @id AND LName = 'Cust' AND CompanyID = @c", "@id", serial + "Gen", "@c", company));
                string login = (string)Browser.Sql("SELECT LoginID FROM Logins WHERE CustomerID = @id", "@id", id);
                Assert.Equal(Browser.Sql("SELECT Password FROM Logins WHERE CustomerID = @id", "@id", id) + prefix, login);
            }
            // An empty name is refused before the confirmation step, and the message label returns
            // at once.
            Assert.Equal("Please enter Last Name.", Generate("End", "FirstName", "SerialNumber", "1", prefix, "", last: ""));
            Assert.Equal("Please enter First Name.", Generate("End", "LastName", "SerialNumber", "1", prefix, "", first: ""));
        }

        [Fact]
        public void DeletingCustomersTakesTheirUsageLoginsPaymentsAndAttributes()
        {
            string name = NewName("del"), login = NewName("l");
            // Keep plus name does not start with name, so only the first customer matches the
            // delete pattern.
            int gone = Customer(company, name, "Doe", login), kept = Customer(company, "Keep" + name, "Doe");
            Browser.Sql("INSERT INTO Usage (CustomerID, ServiceID, LoginID, StartTime, StopTime, Seconds, Seconds1, Seconds2, Download, Upload, Bandwidth, Cause) VALUES (@id, 0, 'x', GETDATE(), GETDATE(), 1, 1, 0, 0, 0, 0, 0)", "@id", gone);
            Browser.Sql("INSERT INTO Payments (CustomerID, Amount, PaymentDate) VALUES (@id, 1, GETDATE())", "@id", gone);
            Browser.Sql("INSERT INTO CustomAttribs (CustomerID, AttribName, AttribValue) VALUES (@id, 'Idle-Timeout', '60')", "@id", gone);
            b.Get("Customers/AutoDel.aspx");
            // An empty last name with "starts with" leaves the match to the first name alone.
            b.Post(F + "optFirst", "starts with", F + "txtFirstName", name, F + "optLast", "starts with", F + "txtLastName", "", F + "btnSubmit", "Delete");
            // A successful delete answers with a script that sends the browser back to the list.
            Assert.Contains("window.location=\"default.aspx\";", b.Page);
            foreach (string table in new[] { "Usage", "Logins", "Payments", "CustomAttribs" })
                Assert.Equal(0, Count("SELECT COUNT(*) FROM " + table + " WHERE CustomerID = @id", gone));
            Assert.Equal(0, Count("SELECT COUNT(*) FROM Customers WHERE ID = @id", gone));
            Assert.Equal(1, Count("SELECT COUNT(*) FROM Customers WHERE ID = @id", kept));
            b.Get("Customers/default.aspx");
            // Url follows the response, so this shows the list itself came back and not another
            // page.
            Assert.Equal("/Customers/default.aspx", b.Url.AbsolutePath);
            Assert.Contains("Keep" + name, b.Page);
        }

        [Fact]
        public void DeletePatternsStartEndOrContainWithinTheCompany()
        {
            // With an empty prefix, core is just the 8 hex digits, which appear in each first name
            // at a different place.
            string core = NewName("");
            int starts = Customer(company, core + "Post", "Doe"), ends = Customer(company, "Pre" + core, "Doe"),
                contains = Customer(company, "A" + core + "Z", "Doe"), elsewhere = Customer(other, "Pre" + core, "Doe");
            b.Get("Customers/AutoDel.aspx");
            foreach (string choice in new[] { "starts with", "ends with", "contains" })
                b.Post(F + "optFirst", choice, F + "txtFirstName", core, F + "optLast", "ends with", F + "txtLastName", "oe", F + "btnSubmit", "Delete");
            Assert.Equal(0, Convert.ToInt32(Browser.Sql("SELECT COUNT(*) FROM Customers WHERE ID IN (@id, @e, @c)", "@id", starts, "@e", ends, "@c", contains)));
            // The other company's Pre + core matches "ends with" but must survive.
            Assert.Equal(1, Count("SELECT COUNT(*) FROM Customers WHERE ID = @id", elsewhere));

            // A first name of only % with an empty last name counts as naming neither.
            b.Post(F + "optFirst", "contains", F + "txtFirstName", "%", F + "optLast", "contains", F + "txtLastName", "", F + "btnSubmit", "Delete");
            Assert.Equal("Must specify at least one of the First Name or Last Name.", b.Text("ctl00_contents_lblMessage"));
        }

        [Fact]
        public void UsageReportsShowTheSessionsAccountingStopRecorded()
        {
            string login = NewName("u"), stranger = NewName("u");
            int id = Customer(company, "Use", "R", login);
            Customer(other, "Use", "R", stranger);
            Accounting(login);
            // The Stop after 125 seconds is what records the usage row the report shows.
            Accounting(login, 125);
            Accounting(stranger);
            Accounting(stranger, 60);
            b.Get("Customers/CustomerUsage.aspx?ID=" + id);
            // This page's fields carry no content prefix.
            b.Post("txtStartDate", Today, "txtEndDate", Today, "butRun", "Run");
            Assert.Contains("<td>" + login + "</td>", b.Page);
            Assert.Contains("<td>125</td>", b.Page);
            // A range of yesterday alone leaves out today's session.
            b.Post("txtStartDate", Yesterday, "txtEndDate", Yesterday, "butRun", "Run");
            Assert.DoesNotContain(login, b.Page);

            b.Get("Reports/CompanyUsage.aspx");
            // The company report spans both days but lists only the operator's company.
            b.Post(F + "txtStartDate", Yesterday, F + "txtEndDate", Today, F + "butRun", "Run");
            Assert.Contains("<td>" + login + "</td>", b.Page);
            Assert.Contains("<td>125</td>", b.Page);
            Assert.DoesNotContain(stranger, b.Page);
        }

        [Fact]
        public void LowBalanceAndServiceEndListTheCompanysCustomers()
        {
            // Poor has a balance under 5 and ends in 30 days; Rich fails both reports; Expired
            // ended yesterday; Stranger belongs to the other company.
            Customer(company, "Low", "Poor", balance: 2);
            Customer(company, "Low", "Rich", balance: 50, days: 100);
            Customer(company, "Low", "Expired", balance: 1, days: -1);
            Customer(other, "Low", "Stranger", balance: 1, days: 3);
            b.Get("Reports/LowBalance.aspx");
            b.Post(F + "txtBalance", "5", F + "butSubmit", "Run");
            Assert.Contains("<td>Poor</td>", b.Page);
            Assert.DoesNotContain("Rich", b.Page);
            // Expired's balance is under 5 too, so the report also needs the service not to have
            // ended.
            Assert.DoesNotContain("Expired", b.Page);
            Assert.DoesNotContain("Stranger", b.Page);
            b.Get("Reports/ServiceEnd.aspx");
            // Only Poor ends within 60 days, since Rich ends in 100 and Expired has already ended.
            b.Post(F + "txtDays", "60", F + "butSubmit", "Run");
            Assert.Contains("<td>Poor</td>", b.Page);
            Assert.DoesNotContain("Rich", b.Page);
            Assert.DoesNotContain("Expired", b.Page);
            Assert.DoesNotContain("Stranger", b.Page);
        }

        [Fact]
        public void OnlineUsersAndPacketLogShowWhatTheServiceWrote()
        {
            string login = NewName("on"), stranger = NewName("on");
            Customer(company, "On", "Line", login);
            Customer(other, "On", "Line", stranger);
            Settings.Instance.LogColumns.Clear();
            Settings.Instance.LogColumns.Add("User-Name");
            // Logging only Accounting-Start with a single User-Name column makes the packet log
            // show the login; the finally block turns it off again for later tests.
            Settings.Instance.Radius.PacketLog = Settings.PacketLogType.AccountingStart;
            try
            {
                Accounting(login);
                Accounting(stranger);
            }
            finally
            {
                Settings.Instance.Radius.PacketLog = Settings.PacketLogType.None;
            }
            // The online list shows the Connected rows that AccountingStart wrote.
            b.Get("Reports/OnlineUsers.aspx");
            Assert.Contains("<td>" + login + "</td>", b.Page);
            Assert.DoesNotContain("setTimeout(", b.Page);
            // Ticking auto-refresh posts back through lnkRefresh; 5 seconds becomes 5000 ms in the
            // script.
            b.Post(F + "chkAutorefresh", "on", F + "txtSeconds", "5", "__EVENTTARGET", "ctl00$contents$lnkRefresh");
            Assert.Contains("setTimeout(\"__doPostBack('ctl00$contents$lnkRefresh','')\",5000);", b.Page);
            b.Post(F + "txtLoginID", login, F + "btnRemove", "Remove");
            Assert.DoesNotContain("<td>" + login + "</td>", b.Page);
            Assert.Equal(0, Count("SELECT COUNT(*) FROM Connected WHERE LoginID = @id", login));
            // The count label shows the Connected rows left, which are those of every other login.
            Assert.Equal(Count("SELECT COUNT(*) FROM Connected WHERE LoginID <> @id", login).ToString(), b.Text("ctl00_contents_lblNumLogins"));

            b.Get("Reports/packetlog.aspx");
            b.Post(F + "txtStartDate", Today, F + "txtEndDate", Today, F + "butRun", "Run");
            Assert.Contains("<td>" + login + "</td>", b.Page);
            Assert.Contains("<td>Accounting_Request</td>", b.Page);
            // The stranger's packet was logged too, but it belongs to the other company.
            Assert.DoesNotContain(stranger, b.Page);
        }
    }
}
