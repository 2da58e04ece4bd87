/*
 * End-to-end tests of the admin site's login, master page, operator pages, server pages and error
 * page, driven through Browser. Most tests log in as the built-in admin through Admin; others
 * first add a company, operator or log rows with Browser.Sql and then check what the pages show.
 * NewName gives each added row a fresh name so tests and runs do not clash.
 */
using System;
using System.Text.RegularExpressions;
using Xunit;

namespace Web.Tests
{
    // Part 1 of the admin site: login, the master page, operators, the server pages, the error page.
    public class SiteTests
    {
        /// <summary>
        /// The login page shows this one message for a wrong password and for a disabled operator
        /// alike.
        /// </summary>
        const string Refused = "Invalid UserID and/or Password, or User Disabled.";

        static Browser Admin()
        {
            Browser b = new Browser();
            b.Login("admin", "admin");
            return b;
        }

        static string NewName(string prefix)
        {
            return prefix + Guid.NewGuid().ToString("N").Substring(0, 8);
        }

        [Fact]
        public void FirstOperatorLogsInAndOut()
        {
            // A good login goes to Default.aspx, and the login name control shows admin.
            Browser b = Admin();
            Assert.Equal("/Default.aspx", b.Url.AbsolutePath);
            Assert.Equal("admin", b.Text("ctl00_contents_LoginName1"));
            b.Click("Logout");
            // After logout a protected page sends the browser back to the login page.
            b.Get("Operators/default.aspx");
            Assert.Equal("/login.aspx", b.Url.AbsolutePath);
        }

        [Fact]
        public void LoginRefusesWrongPasswordEmptyFieldAndDisabledOperator()
        {
            string user = NewName("off");
            // The operator has the right password but Disable set to 1.
            Browser.Sql("INSERT INTO Operators (UserID, Password, Name, CompanyID, Administrator, Disable) VALUES (@u, 'pw', 'Off', 0, 0, 1)", "@u", user);
            Browser b = new Browser();
            b.Login("admin", "wrong");
            Assert.Equal(Refused, b.Text("lblMessage"));
            b.Login(user, "pw");
            Assert.Equal(Refused, b.Text("lblMessage"));
            // An empty user ID is stopped by the required-field validator, so no refusal message
            // is shown.
            b.Login("", "admin");
            Assert.Equal("/login.aspx", b.Url.AbsolutePath);
            Assert.Equal("", b.Text("lblMessage"));
            Assert.Contains("id=\"RequiredFieldValidator1\" style=\"color:Red;\">", b.Page);
        }

        [Fact]
        public void MasterShowsMenuCompanyAndVersionOnEveryContentPage()
        {
            Browser b = Admin();
            foreach (string page in new[] { "Default.aspx", "Operators/default.aspx", "Operators/edit.aspx", "Server/Commands.aspx", "Server/viewlog.aspx" })
            {
                b.Get(page);
                // Substring(1) drops the leading slash, and the match shows that no page
                // redirected elsewhere.
                Assert.Equal(page, b.Url.AbsolutePath.Substring(1));
                // The admin belongs to company 0, for which the master page shows this prompt.
                Assert.Equal("No Company has been defined. Please Use settings/Company menu.", b.Text("ctl00_lblCompany"));
                Assert.Contains("V 1.0.0.0", b.Page);
                Assert.Contains("href=\"/Operators/default.aspx\">Operators<", b.Page);
                Assert.Contains("href=\"/Server/viewlog.aspx\">View Log<", b.Page);
                // Operators/edit.aspx is opened but is never linked from the menu.
                Assert.DoesNotContain("href=\"/Operators/edit.aspx\"", b.Page);
            }
        }

        [Fact]
        public void MasterShowsTheOperatorsOwnCompany()
        {
            string name = NewName("co");
            Browser.Sql("INSERT INTO Companies (Name) VALUES (@n)", "@n", name);
            // The operator is inserted with the ID of the company just added.
            Browser.Sql("INSERT INTO Operators (UserID, Password, Name, CompanyID, Administrator, Disable) SELECT @n, 'pw', 'Op', ID, 0, 0 FROM Companies WHERE Name = @n", "@n", name);
            Browser b = new Browser();
            b.Login(name, "pw");
            Assert.Equal(name, b.Text("ctl00_lblCompany"));
        }

        [Fact]
        public void OperatorsAreListedAddedEditedAndDeleted()
        {
            const string f = "ctl00$contents$DetailsView1$ctl0";
            string user = NewName("op");
            Browser b = Admin();
            b.Get("Operators/default.aspx");
            Assert.Contains("href=\"edit.aspx?ID=1\">admin</a>", b.Page);
            b.Get("Operators/edit.aspx");
            // __EVENTTARGET as f + "7" raises the DetailsView's insert; success lands on the
            // operator list.
            b.Post(f + "1", user, f + "2", "pw", f + "3", "New One", f + "4", "0", "__EVENTTARGET", f + "7");
            Assert.Equal("/Operators/default.aspx", b.Url.AbsolutePath);
            // The new operator's edit link is taken from the list for the later steps.
            string link = Regex.Match(b.Page, "href=\"(edit.aspx\\?ID=\\d+)\">" + user + "<").Groups[1].Value;
            // A second operator of the same user ID fails, and the failure shows.
            b.Get("Operators/edit.aspx");
            b.Post(f + "1", user, f + "2", "pw", f + "3", "Twin", f + "4", "0", "__EVENTTARGET", f + "7");
            Assert.Equal("/error.aspx", b.Url.AbsolutePath);

            b.Get("Operators/" + link);
            Assert.Contains("<td>New One</td>", b.Page);
            b.Click("Edit");
            // f + "6" is posted as a checked checkbox on the edit form.
            b.Post(f + "1", user, f + "2", "pw", f + "3", "Renamed", f + "4", "0", f + "6", "on", "__EVENTTARGET", f + "7");
            Assert.Equal("/Operators/default.aspx", b.Url.AbsolutePath);
            Assert.Contains(">" + user + "</a> Renamed<", b.Page);

            b.Get("Operators/" + link);
            // Delete asks for confirmation in the browser; Click posts without that step.
            Assert.Contains("onclick=\"return confirm(", b.Page);
            b.Click("Delete");
            Assert.Equal("/Operators/default.aspx", b.Url.AbsolutePath);
            Assert.DoesNotContain(">" + user + "<", b.Page);
        }

        [Fact]
        public void ViewLogShowsTheLastRowsOfTheServerLog()
        {
            string first = NewName("log"), second = NewName("log");
            // WriteLogEntry is called as a stored procedure with a message and an error ID.
            Browser.Sql("WriteLogEntry", "@Message", first, "@ErrorID", 1);
            Browser.Sql("WriteLogEntry", "@Message", second, "@ErrorID", 2);
            Browser b = Admin();
            b.Get("Server/viewlog.aspx");
            // The newer entry comes first, and an index above 0 proves it is on the page.
            Assert.True(b.Page.IndexOf(second) < b.Page.IndexOf(first) && b.Page.IndexOf(second) > 0);
            // Asking for one row leaves only the newest entry.
            b.Post("ctl00$contents$txtNumRows", "1", "ctl00$contents$butRefresh", "Refresh");
            Assert.Contains(second, b.Page);
            Assert.DoesNotContain(first, b.Page);
            // A browser refuses a non-numeric count before it posts.
            Assert.Contains("ctl00_contents_CompareValidator1.type = \"Integer\";", b.Page);
        }

        [Fact]
        public void ServerCommandsShowTheServiceManagersError()
        {
            Browser b = Admin();
            b.Get("Server/Commands.aspx");
            // The status reads Error! on opening and after each button.
            Assert.Equal("Error!", b.Text("ctl00_contents_lblStatus"));
            foreach (string button in new[] { "butRefresh", "butStart", "butChangeServer" })
            {
                b.Post("ctl00$contents$txtServerName", ".", "ctl00$contents$" + button, "x");
                Assert.Equal("Error!", b.Text("ctl00_contents_lblStatus"));
                Assert.StartsWith("Error: ", b.Text("ctl00_contents_lblError"));
            }
            // Another operator's change of server leaves this page's server as it was.
            Browser other = Admin();
            other.Get("Server/Commands.aspx");
            other.Post("ctl00$contents$txtServerName", "elsewhere", "ctl00$contents$butChangeServer", "x");
            b.Post("ctl00$contents$txtServerName", ".", "ctl00$contents$butRefresh", "x");
            // The text box still holds ".", not the server name the other session posted.
            Assert.Contains("value=\".\" name=\"ctl00$contents$txtServerName\"", b.Page);
            // The View Log button leads to the log page.
            b.Post("ctl00$contents$butViewLog", "View Log");
            Assert.Equal("/Server/viewlog.aspx", b.Url.AbsolutePath);
        }

        [Fact]
        public void AnUnhandledErrorLandsOnTheErrorPage()
        {
            Browser b = new Browser();
            // "<b>" in the user ID trips ASP.NET's request validation, whose exception mentions a
            // potentially dangerous value.
            b.Login("<b>", "x");
            Assert.Equal("/error.aspx", b.Url.AbsolutePath);
            // The error page links back to the page the error came from.
            Assert.Equal(Browser.Site + "login.aspx", b.Text("lnkSource"));
            Assert.Contains("potentially dangerous", b.Text("lblMessage"));
        }
    }
}
