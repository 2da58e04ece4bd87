/*
 * End-to-end tests of the admin site's service pages, driven through Browser as an operator of a
 * company made for each test. The constructor creates the company and operator and logs in, and
 * each test then works through page visits and posts. Plan holds every field of the service form
 * as name/value pairs, and Save posts them with any changes while NewService opens a blank form
 * first. Field, Rows and Upload read or post pages in the shape the assertions need. One test also
 * calls the RADIUS business layer directly to show that a login on a service set up here is
 * accepted.
 */
using System;
using System.Linq;
using System.Net;
using System.Text;
using System.Text.RegularExpressions;
using BusLayer;
using Melretro.RADIUS.Common;
using Enums = Melretro.RADIUS.Common.Enums;
using Xunit;

namespace Web.Tests
{
    // Part 2 of the admin site: services, their custom attributes, surcharges and VoIP prices, as an
    // operator of a company of its own.
    public class ServicesTests
    {
        /// <summary>
        /// F prefixes every content-page field name; D prefixes the DetailsView's generated control
        /// names, so D + "1" gives "DetailsView1$ctl01".
        /// </summary>
        const string F = "ctl00$contents$", D = "DetailsView1$ctl0";
        // Every field of Services/edit.aspx, as a browser posts it.
        static readonly string[] Plan = { "txtName", "Plan", "chkIsVoIP", "on", "txtSignUpFee", "1.5", "txtMonthlyFee", "10", "txtDuration", "30",
            "drpDurationType", "M", "chkActivateOnFirstLogin", "on", "radBillingMode", "Debit", "txtBillingDay", "5", "txtMaxConnections", "2",
            "txtMaxLogin", "3", "drpEAPType", "29", "chkSurcharges", "on", "txtStartTime", "00:00:00", "txtEndTime", "23:59:59",
            "txtMinuteFee", "0.0125", "txtMinTime", "60", "txtKByteFee", "0.001", "txtMinuteFee2", "-1", "txtMinTime2", "30",
            "txtFirstCallFee", "0.2", "txtConnectionFee", "0.3", "txtMaintenanceFee", "4", "txtMaintenanceDays", "7" };
        /// <summary>
        /// xUnit builds a new instance for each test, so each test gets its own company and
        /// operator and sees none of another test's services.
        /// </summary>
        readonly int company;
        readonly Browser b = new Browser();

        public ServicesTests()
        {
            // Eight hex characters of a new GUID keep the company and operator user ID apart from
            // those of earlier runs.
            string name = "sv" + Guid.NewGuid().ToString("N").Substring(0, 8);
            // SCOPE_IDENTITY comes back as a decimal, hence the conversion to int.
            company = Convert.ToInt32(Browser.Sql("INSERT INTO Companies (Name) VALUES (@n) SELECT SCOPE_IDENTITY()", "@n", name));
            Browser.Sql("INSERT INTO Operators (UserID, Password, Name, CompanyID) VALUES (@n, 'pw', 'Op', @c)", "@n", name, "@c", company);
            b.Login(name, "pw");
        }

        // Saves the open service page with Plan changed as given; the ID of the service saved.
        string Save(params string[] changes)
        {
            // Changes are appended after Plan's pairs and the Save button pair comes last, keeping
            // the array in strict name/value alternation.
            string[] all = Plan.Concat(changes).Concat(new[] { "btnSave", "Save" }).ToArray();
            // A browser posts only the fields the page shows.
            b.Post(all.Select((f, i) => i % 2 == 0 ? F + f : f).Where((f, i) => b.Page.Contains("name=\"" + F + all[i - i % 2] + "\"")).ToArray());
            // An empty string comes back when no Attribs.aspx link is on the page, as after a
            // refused save.
            return Regex.Match(b.Page, "Attribs.aspx\\?ServiceID=(\\d+)").Groups[1].Value;
        }

        string NewService(params string[] changes)
        {
            b.Get("Services/edit.aspx");
            return Save(changes);
        }

        string Field(string id)
        {
            // The value attribute must come before the id attribute in the same tag; an empty
            // string comes back if there is no match.
            return Regex.Match(b.Page, "value=\"([^\"]*)\"[^>]* id=\"ctl00_contents_" + id + "\"").Groups[1].Value;
        }

        int Rows(string link)
        {
            // Only links carrying ?ID= are counted, one per listed row, so add links with
            // ?ServiceID= do not count.
            return Regex.Matches(b.Page, "href=\"" + Regex.Escape(link) + "\\?ID=").Count;
        }

        string Upload(string service, string file)
        {
            b.Get("Services/UploadVoIP.aspx?ServiceID=" + service);
            // The boundary is random so that it cannot occur in the file text.
            string bound = "----" + Guid.NewGuid().ToString("N"), body = "";
            // Every hidden input of the upload page, such as the view state, goes into the body
            // HTML-decoded, as a browser would send it.
            foreach (Match m in Regex.Matches(b.Page, "<input type=\"hidden\" name=\"([^\"]*)\" id=\"[^\"]*\" value=\"([^\"]*)\""))
                body += "--" + bound + "\r\nContent-Disposition: form-data; name=\"" + m.Groups[1].Value + "\"\r\n\r\n" + WebUtility.HtmlDecode(m.Groups[2].Value) + "\r\n";
            // The button part and a file part named prices.csv follow, and the closing boundary
            // ends the body.
            body += "--" + bound + "\r\nContent-Disposition: form-data; name=\"btnUpload\"\r\n\r\nUpload\r\n--" + bound +
                "\r\nContent-Disposition: form-data; name=\"FileUpload1\"; filename=\"prices.csv\"\r\nContent-Type: text/csv\r\n\r\n" + file + "\r\n--" + bound + "--\r\n";
            // The multipart Content-Type is set just for this request and removed afterwards, so
            // later posts are not sent with it.
            b.Headers[HttpRequestHeader.ContentType] = "multipart/form-data; boundary=" + bound;
            b.Page = Encoding.UTF8.GetString(b.UploadData(b.Url, Encoding.UTF8.GetBytes(body)));
            b.Headers.Remove(HttpRequestHeader.ContentType);
            return b.Page;
        }

        [Fact]
        public void ServicesOfTheCompanyAreCreatedReopenedChangedAndDeleted()
        {
            // A service of company 0 is added so the list can be shown to leave out services of
            // other companies.
            Browser.Sql("INSERT INTO Services (Name, CompanyID) VALUES ('Foreign', 0)");
            string id = NewService();
            Assert.Contains("Saved successfully.", b.Page);
            b.Get("Services/Default.aspx");
            // The row shows the name, the monthly fee of 10 and the minute fee of 0.0125.
            Assert.Contains("<a href=\"edit.aspx?ID=" + id + "\">Plan</a></td><td>10</td><td>0.0125</td>", b.Page);
            Assert.DoesNotContain("Foreign", b.Page);

            b.Get("Services/edit.aspx?ID=" + id);
            // Every text field is checked against Plan, except the minute fee fields, which the
            // reopened page does not show, and txtMinTime2.
            for (int i = 0; i < Plan.Length; i += 2)
                if (Plan[i].StartsWith("txt") && !Plan[i].StartsWith("txtMinuteFee") && Plan[i] != "txtMinTime2") Assert.Equal(Plan[i + 1], Field(Plan[i]));
            foreach (string chosen in new[] { "selected=\"selected\" value=\"M\"", "selected=\"selected\" value=\"29\"", "value=\"Debit\" checked=\"checked\"",
                "name=\"ctl00$contents$chkIsVoIP\" checked=\"checked\"", "name=\"ctl00$contents$chkActivateOnFirstLogin\" checked=\"checked\"",
                "name=\"ctl00$contents$chkSurcharges\" checked=\"checked\"", "onclick=\"window.open(&#39;VoIPPrices.aspx?ServiceID=" + id })
                Assert.Contains(chosen, b.Page);
            Assert.DoesNotContain("name=\"ctl00$contents$txtMinuteFee", b.Page);

            // Save drops the minute fee fields here, yet MinuteFee still reads 0.0125, so the
            // stored value is kept; Credit is stored as BillingModel 0.
            Save("txtName", "Plan B", "radBillingMode", "Credit", "txtSignUpFee", "2");
            Assert.Equal("Plan B", Browser.Sql("SELECT Name FROM Services WHERE ID = @id AND BillingModel = 0 AND SignupFee = 2 AND MinuteFee = 0.0125", "@id", id));
            // An emptied optional field passes its validator and is saved as 0.
            Save("txtMaintenanceFee", "");
            Assert.Contains("Saved successfully.", b.Page);
            Assert.Equal(0m, Convert.ToDecimal(Browser.Sql("SELECT MaintenanceFee FROM Services WHERE ID = @id", "@id", id)));
            // Delete sends the browser back to the list, where the service no longer appears.
            b.Post(F + "btnDelete", "Delete");
            Assert.Equal("/Services/default.aspx", b.Url.AbsolutePath);
            Assert.DoesNotContain("edit.aspx?ID=" + id + "\"", b.Page);
            Assert.Equal(0, Convert.ToInt32(Browser.Sql("SELECT COUNT(*) FROM Services WHERE ID = @id", "@id", id)));
        }

        [Fact]
        public void AttributesOfServicePeriodsAndCustomerAreAddedViewedAndDeleted()
        {
            string id = NewService();
            // The four owners are the service, its periods 1 and 2, and a customer ID derived from
            // the company.
            foreach (string owner in new[] { "ServiceID=" + id, "ServiceID=" + id + "&PeriodID=1", "ServiceID=" + id + "&PeriodID=2", "CustomerID=" + (900000 + company) })
            {
                b.Get("Services/Attribs.aspx?" + owner);
                Assert.Contains("href=\"editAttrib.aspx?" + owner.Replace("&", "&amp;") + "\"", b.Page);
                foreach (string value in new[] { "60", "120" })
                {
                    b.Get("Services/editAttrib.aspx?" + owner);
                    // Posting __EVENTTARGET as D + "5" raises the DetailsView's insert, which
                    // lands on Attribs.aspx for the same owner.
                    b.Post(D + "1", "Idle-Timeout", D + "2", value, D + "3", "NAS-Port", "DetailsView1$drpEvaluateType", "21", D + "4", "7", "__EVENTTARGET", D + "5");
                }
                Assert.Equal("/Services/Attribs.aspx?" + owner, b.Url.PathAndQuery);
                Assert.Equal(2, Rows("editAttrib.aspx"));
                // The first listed attribute is opened; the decode turns &amp; in the link back
                // into &.
                b.Get("Services/" + WebUtility.HtmlDecode(Regex.Match(b.Page, "href=\"(editAttrib.aspx\\?ID=[^\"]*)\">").Groups[1].Value));
                Assert.Contains("<td>Idle-Timeout</td>", b.Page);
                Assert.Contains("<td>StartsWith", b.Page);
                // Deleting one of two attributes leaves one for each owner.
                b.Click("Delete");
                Assert.Equal("/Services/Attribs.aspx?" + owner, b.Url.PathAndQuery);
                Assert.Equal(1, Rows("editAttrib.aspx"));
            }
            b.Get("Services/Attribs.aspx?ServiceID=" + id + "&PeriodID=1");
            b.Click("Delete All");
            Assert.Equal(0, Rows("editAttrib.aspx"));
            // Only period 1 was cleared: ISNULL(PeriodID, 2) = 2 counts the service-level row and
            // the period 2 row, giving 2.
            Assert.Equal(2, Convert.ToInt32(Browser.Sql("SELECT COUNT(*) FROM CustomAttribs WHERE ServiceID = @id AND ISNULL(PeriodID, 2) = 2", "@id", id)));
            // With neither a service nor a customer named, Delete All has nothing of its own.
            b.Get("Services/Attribs.aspx");
            b.Click("Delete All");
            // The service-level attribute is still there after Delete All on the owner-less page.
            Assert.Equal(1, Convert.ToInt32(Browser.Sql("SELECT COUNT(*) FROM CustomAttribs WHERE ServiceID = @id AND PeriodID IS NULL", "@id", id)));
        }

        [Fact]
        public void SurchargesAreListedInOrderAddedViewedAndDeleted()
        {
            string id = NewService();
            // Sort orders 2, 1 and 3 go in with amounts 0.2, 0.1 and 0.3, so the listing shows
            // sorting by order, not by insertion.
            foreach (string order in new[] { "2", "1", "3" })
            {
                b.Get("Services/editSurcharge.aspx?ServiceID=" + id);
                b.Post(D + "1", order, D + "2", "0." + order, D + "3", "", "DetailsView1$drpSurchargeType", "1", "DetailsView1$drpEvaluateType", "-1", D + "4", "", "__EVENTTARGET", D + "5");
            }
            Assert.Equal("/Services/Surcharges.aspx?ServiceID=" + id, b.Url.PathAndQuery);
            // Newlines are removed so that .* can span the table rows.
            Assert.Matches(">0.1<.*>0.2<.*>0.3<", b.Page.Replace("\n", ""));
            b.Get("Services/" + WebUtility.HtmlDecode(Regex.Match(b.Page, "href=\"(editSurcharge.aspx\\?ID=[^\"]*)\">0.2<").Groups[1].Value));
            // Surcharge type 1 with evaluate type -1 is shown as PerCall / Exist.
            Assert.Contains("<td>PerCall / Exist", b.Page);
            b.Click("Delete");
            Assert.Equal(2, Rows("editSurcharge.aspx"));
            Assert.DoesNotContain(">0.2<", b.Page);
            b.Click("Delete All");
            Assert.Equal(0, Rows("editSurcharge.aspx"));
        }

        [Fact]
        public void VoIPPricesAreAddedViewedDeletedAndUploaded()
        {
            string id = NewService();
            // Two prices of 0.07 go in, for codes 44 and 49.
            foreach (string code in new[] { "44", "49" })
            {
                b.Get("Services/editVoIP.aspx?ServiceID=" + id);
                b.Post(D + "1", code, D + "2", "0.07", "__EVENTTARGET", D + "3");
            }
            Assert.Equal(2, Rows("editVoIP.aspx"));
            b.Get("Services/" + WebUtility.HtmlDecode(Regex.Match(b.Page, "href=\"(editVoIP.aspx\\?ID=[^\"]*)\">44<").Groups[1].Value));
            Assert.Contains("<td>0.07</td>", b.Page);
            b.Click("Delete");
            Assert.Equal(1, Rows("editVoIP.aspx"));
            Assert.Contains("href=\"UploadVoIP.aspx?ServiceID=" + id + "\"", b.Page);

            // An upload replaces the list: 49 is gone afterwards and only codes 1 and 33 remain,
            // in that order.
            Upload(id, "1,0.02\n33,0.04\n");
            Assert.Equal("/Services/VoIPPrices.aspx?ServiceID=" + id, b.Url.PathAndQuery);
            Assert.Matches(">1</a></td><td>0.02</td>.*>33</a></td><td>0.04</td>", b.Page.Replace("\n", "").Replace("\r", "").Replace("\t", ""));
            Assert.DoesNotContain(">49<", b.Page);
            // The second line uses ';' instead of ',', so the file is refused with the number of
            // that line.
            Upload(id, "1,0.5\n7;0.5\n");
            Assert.Equal("Invalid file format in line 2", b.Text("lblMessage"));
            // The prices of the earlier upload are still listed after the refused one.
            b.Get("Services/VoIPPrices.aspx?ServiceID=" + id);
            Assert.Contains("<td>0.02</td>", b.Page);
            b.Click("Delete All");
            Assert.Equal(0, Rows("editVoIP.aspx"));
        }

        [Fact]
        public void ALoginOnAServiceMadeHereIsAcceptedWithItsFeesAttributesAndSurcharges()
        {
            // 0.5 a minute in both periods, plus a surcharge of 0.5 a minute, 1 a call and one of 100 a
            // call that the packet does not match: a balance of 10 lasts (10 - 1) / 1.0 = 9 minutes.
            string id = NewService("chkIsVoIP", "", "drpEAPType", "0", "txtMinuteFee", "0.5", "txtMinTime", "0", "txtMinuteFee2", "0.5", "txtKByteFee", "0");
            // Idle-Timeout 120 with no condition, which the accepted packet must carry.
            b.Get("Services/editAttrib.aspx?ServiceID=" + id);
            b.Post(D + "1", "Idle-Timeout", D + "2", "120", D + "3", "", "DetailsView1$drpEvaluateType", "0", D + "4", "", "__EVENTTARGET", D + "5");
            // Each array holds an amount, a surcharge type and a NAS-Port value; only the 100
            // surcharge has a condition, on NAS-Port 7, which the packet never sets.
            foreach (string[] s in new[] { new[] { "0.5", "0", "" }, new[] { "1", "1", "" }, new[] { "100", "1", "7" } })
            {
                b.Get("Services/editSurcharge.aspx?ServiceID=" + id);
                b.Post(D + "1", "0", D + "2", s[0], D + "3", s[2] == "" ? "" : "NAS-Port", "DetailsView1$drpSurchargeType", s[1], "DetailsView1$drpEvaluateType", "0", D + "4", s[2], "__EVENTTARGET", D + "5");
            }
            // The login ID includes the service and company IDs so that it does not clash with
            // other runs.
            string login = "l" + id + "_" + company;
            // A balance of 10 and a period from now until a day later leave the customer able to
            // log in.
            object customer = Browser.Sql("INSERT INTO Customers (CompanyID, ServiceID, Balance, StartDate, EndDate) VALUES (@c, @s, 10, GETDATE(), DATEADD(d, 1, GETDATE())) SELECT SCOPE_IDENTITY()", "@c", company, "@s", id);
            Browser.Sql("INSERT INTO Logins (CustomerID, LoginID, Password) VALUES (@c, @l, 'pw')", "@c", customer, "@l", login);

            // The business layer is pointed at the site's own database, with custom attributes
            // enabled so that Idle-Timeout is sent.
            Settings.Instance.BusLayerCode = 1;
            Settings.Instance.Service.ConnectionString = Browser.Db;
            Settings.Instance.Radius.EnableCustomAttributes = true;
            // The attribute dictionary is loaded before any packet is built or read by name.
            Dictionary.Load();
            RadiusPacket p = new RadiusPacket(Enums.PacketType.Access_Request, 1, Guid.NewGuid().ToByteArray());
            p.Client = new ClientInfo("127.0.0.1", "testing123", 0);
            p.SetAttrib(Enums.AttributeCodes.User_Name, login, true);
            // The password is hidden with the client secret and the request authenticator, as
            // RADIUS requires for User-Password.
            p.SetAttrib(Enums.AttributeCodes.User_Password, Security.EncryptPass(Encoding.UTF8.GetBytes("pw"), p.Client.SecretBytes, p.Authenticator), true);
            Assert.Equal(1, new Business().Authenticate(p));
            Assert.Equal(120u, p.GetAttribIntegerValue("Idle-Timeout", 0));
            // Nine minutes is 540 seconds; the range allows two seconds either way.
            Assert.InRange(p.GetAttribIntegerValue("Session-Timeout", 0), 538u, 542u);
        }

        [Fact]
        public void ValidatorsRefuseWhatTheCodeCannotConvert()
        {
            // After a refused post the page is still the edit form, so each Save in the loop posts
            // from it.
            b.Get("Services/edit.aspx");
            foreach (string[] bad in new[] { new[] { "txtMonthlyFee", "ten", "CompareValidator2" }, new[] { "txtMaxLogin", "1.5", "CompareValidator13" },
                new[] { "txtBillingDay", "32", "CompareValidator6" }, new[] { "txtStartTime", "8 am", "RegularExpressionValidator1" }, new[] { "txtName", "", "RequiredFieldValidator1" } })
            {
                Save(bad[0], bad[1]);
                // Each bad value must turn its own validator visible in red.
                Assert.Contains("id=\"ctl00_contents_" + bad[2] + "\" style=\"color:Red;\"", b.Page);
                Assert.DoesNotContain("Saved successfully.", b.Page);
            }
            // No service was saved by any of the five attempts.
            Assert.Equal(0, Convert.ToInt32(Browser.Sql("SELECT COUNT(*) FROM Services WHERE CompanyID = @c", "@c", company)));
        }

        [Fact]
        public void AServiceWithCustomersCannotBeDeleted()
        {
            string id = NewService();
            // A single customer on the service is enough to disable deletion.
            Browser.Sql("INSERT INTO Customers (CompanyID, ServiceID, EndDate) VALUES (@c, @s, GETDATE())", "@c", company, "@s", id);
            b.Get("Services/edit.aspx?ID=" + id);
            Assert.Contains("disabled=\"disabled\" id=\"ctl00_contents_btnDelete\" title=\"Cannot delete Service. There are Customers assigned to this Service.\"", b.Page);
        }

        [Fact]
        public void UploadStripsQuotesAndTabsLetsLaterLinesWinAndRefusesAnEmptyFile()
        {
            string id = NewService();
            // The quotes and tabs around both fields are stripped, and both lines name code 1, so
            // the later price of 0.03 is the one kept, in one row.
            Upload(id, "'1'\t,0.02\n1,\t'0.03'\n");
            Assert.Contains(">1</a></td><td>0.03</td>", b.Page);
            Assert.Equal(1, Rows("editVoIP.aspx"));
            // An empty file is refused with a message and no prices are read.
            Upload(id, "");
            Assert.Equal("Upload file was not provided or file is empty. Please select a valid file.", b.Text("lblMessage"));
        }
    }
}
