/*
 * Runs the service's jobs end to end. Each test creates its own customers with Db, sends PAP or
 * accounting packets to the in-process listener, and then checks the replies and the database
 * rows. The constructor resets the shared settings before each test, and tests that change proxy
 * rules, logging or templates restore them in finally blocks. Background jobs are started through
 * the service's non-public OnCustomCommand by reflection, and their effects are awaited with
 * Eventually or with fixed sleeps.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.IO;
using System.Net;
using System.Net.Sockets;
using System.Reflection;
using System.Text;
using System.Threading;
using Melretro.RADIUS;
using Melretro.RADIUS.Common;
using Xunit;
using static Service.Tests.Db;
using static Service.Tests.Radius;

namespace Service.Tests
{
    /// <summary>
    /// The service's jobs through the real listener, PacketHandler and Business against the
    /// database stand-in.
    /// </summary>
    public class JobsTests
    {
        /// <summary>
        /// xUnit builds a new instance for every test, so this resets the settings singleton that
        /// earlier tests may have changed.
        /// </summary>
        public JobsTests()
        {
            Start();
            var radius = Settings.Instance.Radius;
            radius.Acct_Interim_Interval = 0;
            radius.EnableCustomAttributes = false;
            radius.EnableProxy = false;
            radius.BySeconds = false;
            radius.PacketLog = Settings.PacketLogType.None;
            radius.Enable_Disconnect_Message = false;
        }

        static byte[] Pap(string login, string password, params byte[][] more)
        {
            var auth = NewAuthenticator();
            // The request carries User-Name, the hidden User-Password and a NAS-IP-Address, which
            // the packet log test reads back.
            var attributes = new List<byte[]> { Attr(1, login), Attr(2, HidePassword(password, auth)), Attr(4, new byte[] { 10, 0, 0, 1 }) };
            attributes.AddRange(more);
            return Send(Packet(1, auth, attributes.ToArray()), AuthPort);
        }

        static byte[] Acct(uint status, string login, uint seconds = 0)
        {
            // Sends Acct-Status-Type (1 start, 2 stop, 3 interim), NAS port 7, a session ID built
            // from the login so that start, interim and stop of one login share a session, the
            // session time and 4096 output octets.
            return Send(Accounting(Attr(40, Int(status)), Attr(1, login), Attr(4, new byte[] { 127, 0, 0, 1 }), Attr(5, Int(7)),
                Attr(44, "s-" + login), Attr(46, Int(seconds)), Attr(43, Int(4096))), AcctPort);
        }

        static string Reject(string login, string password = "secret")
        {
            var reply = Pap(login, password);
            // Fails the test unless the reply is an Access-Reject, then returns its first
            // Reply-Message.
            Assert.Equal(3, reply[0]);
            return Values(reply, 18)[0];
        }

        [Fact]
        public void AccessAcceptCarriesTheLoginsAttributes()
        {
            string login;
            // A balance of 6 at 0.6 a minute buys ten minutes, so the Session-Timeout checked
            // below must fall between 1 and 600 seconds.
            int id = Customer(out login, "BillingModel = 1, MinuteFee = 0.6, MinuteFee2 = 0.6", "Balance = 6, IP = '10.9.9.9'");
            // The Idle-Timeout row is added to the customer's service and is expected in the reply
            // once EnableCustomAttributes is switched on below.
            Sql("INSERT INTO CustomAttribs (ServiceID, AttribName, AttribValue) SELECT ServiceID, 'Idle-Timeout', '120' FROM Customers WHERE ID = @p0", id);
            Settings.Instance.Radius.Acct_Interim_Interval = 300;
            Settings.Instance.Radius.EnableCustomAttributes = true;
            var reply = Pap(login, "secret");
            Assert.Equal(2, reply[0]);
            Assert.InRange(Reply(reply, 27), 1u, 600u);
            Assert.Equal(300u, Reply(reply, 85));
            Assert.Equal(120u, Reply(reply, 28));
            // Framed-IP-Address comes from the customer's IP column.
            Assert.Equal("10.9.9.9", new IPAddress(Bytes(reply, 8)).ToString());

            var auth = NewAuthenticator();
            var chap = new byte[17];
            // CHAP-Password is identifier 0 followed by MD5 of the identifier, the password and
            // the request authenticator, which serves as the challenge because no CHAP-Challenge
            // is sent.
            Md5(new byte[] { 0 }, Encoding.UTF8.GetBytes("secret"), auth).CopyTo(chap, 1);
            Assert.Equal(2, Send(Packet(1, auth, Attr(1, login), Attr(3, chap)), AuthPort)[0]);
        }

        [Fact]
        public void EachRefusalIsRejectedWithItsReplyMessage()
        {
            string login;
            // Each case builds a customer that differs from a valid one in a single setting, and
            // checks the reason the service gives.
            Assert.Equal("Invalid User", Reject("nobody_at_all"));
            Customer(out login);
            Assert.Equal("Invalid Password", Reject(login, "wrong"));
            Customer(out login, customerSet: "Disable = 1");
            Assert.Equal("Account Disabled", Reject(login));
            Customer(out login, customerSet: "EndDate = DATEADD(d, -1, GETDATE())");
            Assert.Equal("Account Expired", Reject(login));
            Customer(out login, customerSet: "ServiceID = 0");
            Assert.Equal("No Service Assigned", Reject(login));
            Customer(out login, "Disable = 1");
            Assert.Equal("Service is Disabled", Reject(login));
            Customer(out login, customerSet: "MaxConn = 1");
            // The start record fills the single connection that MaxConn allows.
            Acct(1, login);
            Assert.Equal("Exceeding Concurrent Connections", Reject(login));
            Customer(out login, "MinuteFee = -1, MinuteFee2 = -1");
            Assert.Equal("Service not allowed in this Period.", Reject(login));
            Customer(out login, "BillingModel = 1, MinuteFee = 1, MinuteFee2 = 1, MinTime = 60, MinTime2 = 60", "Balance = 0.5");
            Assert.Equal("Insufficient Credit", Reject(login));
        }

        [Fact]
        public void VoIPLoginGetsH323Attributes()
        {
            string login;
            Customer(out login, "IsVoIP = 1, BillingModel = 1, MinuteFee = 1, MinuteFee2 = 1");
            // The password "any" is still accepted for a VoIP service; the request carries a
            // vendor 9 attribute of type 24 with a conference ID.
            var reply = Pap(login, "any", Vsa(9, 24, Encoding.UTF8.GetBytes("h323-conf-id=1")));
            Assert.Equal(2, reply[0]);
            var text = Encoding.UTF8.GetString(reply);
            // The credit amount is the balance of 10, written with two decimals.
            Assert.Contains("h323-credit-amount=10.00", text);
            Assert.Contains("Accept-Reason=0", text);
        }

        [Fact]
        public void AccountingStartInterimStopBillTheSession()
        {
            string login;
            int id = Customer(out login, "MinuteFee = 1, MinuteFee2 = 1");
            Assert.Equal(5, Acct(1, login)[0]);
            Assert.Equal(1, Convert.ToInt32(Sql("SELECT COUNT(*) FROM Connected WHERE LoginID = @p0", login)));
            Assert.Equal(5, Acct(3, login, 120)[0]);
            // The interim record of 120 seconds is stored as 2 minutes.
            Assert.Equal(2, Convert.ToInt32(Sql("SELECT Minutes FROM Connected WHERE LoginID = @p0", login)));
            Assert.Equal(5, Acct(2, login, 120)[0]);
            Assert.Equal(0, Convert.ToInt32(Sql("SELECT COUNT(*) FROM Connected WHERE LoginID = @p0", login)));
            Assert.Equal(120, Convert.ToInt32(Sql("SELECT Seconds FROM Usage WHERE LoginID = @p0", login)));
            // Two started minutes at 1 a minute.
            Assert.Equal(8m, Convert.ToDecimal(Sql("SELECT Balance FROM Customers WHERE ID = @p0", id)));

            // By seconds the fee is taken per second.
            Settings.Instance.Radius.BySeconds = true;
            // Thirty seconds at 6 a minute, billed by the second, costs 3 and takes the balance
            // from 10 to 7.
            id = Customer(out login, "MinuteFee = 6, MinuteFee2 = 6");
            Acct(1, login);
            Acct(2, login, 30);
            Assert.Equal(7m, Convert.ToDecimal(Sql("SELECT Balance FROM Customers WHERE ID = @p0", id)));
        }

        [Fact]
        public void ProxyRulesForwardToTheTargetAndRelayItsReply()
        {
            // Sets up an upstream server on port 21815 that records each User-Name and answers
            // every request.
            var upstream = new UdpClient(new IPEndPoint(IPAddress.Loopback, 21815));
            var seen = new List<string>();
            new Thread(() =>
            {
                try
                {
                    while (true)
                    {
                        var from = new IPEndPoint(IPAddress.Any, 0);
                        var request = upstream.Receive(ref from);
                        seen.Add(Values(request, 1)[0]);
                        // The reply echoes the Class the proxy added, as a server must.
                        var classes = new List<byte[]>();
                        // Latin-1 keeps the Class value's octets exactly as they came.
                        foreach (var v in Values(request, 25)) classes.Add(Attr(25, Encoding.GetEncoding(28591).GetBytes(v)));
                        classes.Add(Attr(18, "from upstream"));
                        // The reply is an Access-Accept for an Access-Request and an
                        // Accounting-Response otherwise. It is built on the request's
                        // authenticator so that the hash below covers it.
                        var reply = Packet(request[0] == 1 ? 2 : 5, ByteUtils.ArrayPart(request, 4, 16), classes.ToArray());
                        // The reply must reuse the request's identifier, which Packet sets to 7.
                        reply[1] = request[1];
                        Md5(reply, Encoding.UTF8.GetBytes(Secret)).CopyTo(reply, 4);
                        upstream.Send(reply, reply.Length, from);
                    }
                }
                catch (SocketException) { }
            }) { IsBackground = true }.Start();
            Settings.Instance.Radius.EnableProxy = true;
            try
            {
                // Rule fields are separated by tabs: the attribute, the @far match, the auth and
                // accounting hosts and ports, and a final field of 2.
                File.WriteAllText(AppDomain.CurrentDomain.BaseDirectory + "ProxyInfo.cfg", "User-Name\t@far\t127.0.0.1 21815 127.0.0.1 21815 2\n");
                ProxyInfo.load();
                var reply = Pap("bob@far", "pw");
                Assert.Equal(2, reply[0]);
                Assert.Equal("from upstream", Values(reply, 18)[0]);
                // Upstream echoes the Class that the proxy added, but the Class is removed before
                // the reply reaches the NAS.
                Assert.Empty(Values(reply, 25));
                // The second login does not match the rule, so it is handled locally, finds no
                // user and is rejected; only the first login reached upstream.
                Assert.Equal(3, Pap("bob@near", "pw")[0]);
                Assert.Equal(new[] { "bob@far" }, seen.ToArray());

                // A TERMINATOR rule line sends the accounting request upstream as well, so seen
                // gains a second name.
                File.WriteAllText(AppDomain.CurrentDomain.BaseDirectory + "ProxyInfo.cfg", "{ProxyRule:TERMINATOR} 127.0.0.1 127.0.0.1 21815 127.0.0.1 21815\n");
                ProxyInfo.load();
                Assert.Equal(5, Acct(1, "carol")[0]);
                Assert.Equal("carol", seen[1]);
            }
            finally
            {
                Settings.Instance.Radius.EnableProxy = false;
                // Clearing the loaded rules keeps later tests from proxying.
                ProxyInfo.Rules.Clear();
                upstream.Close();
            }
        }

        [Fact]
        public void PacketLogAndErrorLogAreWritten()
        {
            string login;
            Customer(out login);
            Settings.Instance.LogColumns.Clear();
            Settings.Instance.LogColumns.AddRange(new[] { "User-Name", "NAS-IP-Address" });
            // Only authentication packets are logged, into the columns named in LogColumns.
            Settings.Instance.Radius.PacketLog = Settings.PacketLogType.Authentication;
            Pap(login, "secret");
            Assert.Equal("10.0.0.1", Sql("SELECT [NAS-IP-Address] FROM PacketLog WHERE [User-Name] = @p0 AND PacketType = 'Access_Request'", login));
            Settings.Instance.Radius.PacketLog = Settings.PacketLogType.AccountingStart;
            Pap(login, "secret");
            // With logging set to AccountingStart, the second Access-Request is not logged, so the
            // count stays at 1.
            Assert.Equal(1, Convert.ToInt32(Sql("SELECT COUNT(*) FROM PacketLog WHERE [User-Name] = @p0", login)));

            Settings.Instance.Log.Log_Errors_In_DB = true;
            var server = new RadiusServer();
            // The trace listener setup and teardown methods are private, so reflection calls them.
            typeof(RadiusServer).GetMethod("ActiveTraceMessages", BindingFlags.NonPublic | BindingFlags.Instance).Invoke(server, null);
            try
            {
                // The request is sent from a local address that is not a configured client, so no
                // reply comes within 700 ms and Send returns null.
                Assert.Null(Send(Packet(1, NewAuthenticator(), Attr(1, login)), AuthPort, "127.0.0.3", 700));
                // Gives the error log time to be written before it is read.
                Thread.Sleep(500);
                Assert.Equal("RADIUS client is not configured for this NAS.", Sql("SELECT Message FROM ErrorLog WHERE Client = '127.0.0.3'"));
            }
            finally
            {
                typeof(RadiusServer).GetMethod("CloseTraceListeners", BindingFlags.NonPublic | BindingFlags.Instance).Invoke(server, new object[] { false });
                Settings.Instance.Log.Log_Errors_In_DB = false;
            }
            // The same message also reaches Logs/Debug.log in the base directory.
            Assert.Contains("RADIUS client is not configured for this NAS.", File.ReadAllText(AppDomain.CurrentDomain.BaseDirectory + "Logs/Debug.log"));
        }

        static void Command(RadiusServer server, int command)
        {
            // OnCustomCommand is not public, so the command number is passed by reflection.
            typeof(RadiusServer).GetMethod("OnCustomCommand", BindingFlags.NonPublic | BindingFlags.Instance).Invoke(server, new object[] { command });
        }

        static T Eventually<T>(Func<T> read, T expected)
        {
            // Polls up to 100 times, 100 ms apart (about 10 seconds), then reads once more. The
            // caller's assert decides the outcome, so a timeout shows the last value seen.
            for (int i = 0; i < 100 && !Equals(read(), expected); i++) Thread.Sleep(100);
            return read();
        }

        [Fact]
        public void NotificationsAreMailedAndMarkedSent()
        {
            string login;
            // The customer has BillingModel 1 and a balance of 1, below the Credit_Lessthan
            // threshold of 5 set next.
            int id = Customer(out login, "BillingModel = 1", "Balance = 1");
            Settings.Instance.Notifications.Credit_Lessthan = 5;
            // A template that is not XML sends nothing, and the next run still mails.
            var template = AppDomain.CurrentDomain.BaseDirectory + "Notify_Balance.xml";
            var text = File.ReadAllText(template);
            // Overwrites the balance template with XML that does not parse.
            File.WriteAllText(template, "<Message><Subject>");
            try
            {
                Command(new RadiusServer(), 135);
                Thread.Sleep(1000);
                Assert.False(Convert.ToBoolean(Sql("SELECT Email_Sent FROM Customers WHERE ID = @p0", id)));
            }
            finally
            {
                // The template is restored even if the assert fails.
                File.WriteAllText(template, text);
            }
            Command(new RadiusServer(), 135);
            Assert.True(Eventually(() => Convert.ToBoolean(Sql("SELECT Email_Sent FROM Customers WHERE ID = @p0", id)), true));
            var mail = Environment.GetEnvironmentVariable("MELRETRO_MAILDIR");
            // Mail lands in the new folder of the maildir named by MELRETRO_MAILDIR, and one
            // message must contain the customer's address.
            Assert.Contains(Directory.GetFiles(Path.Combine(mail, "new")), f => File.ReadAllText(f).Contains(login + "@localhost"));
        }

        [Fact]
        public void MaintenanceClosesStaleSessionsAndDisconnectsExpiredUsers()
        {
            string stale, expired, elsewhere;
            // Emptying Connected makes the three sessions below the only ones the pass sees.
            Sql("DELETE FROM Connected");
            // A session of a NAS with no secret here comes first and does not end the pass.
            Customer(out elsewhere);
            Acct(1, elsewhere);
            // The NAS address set here is not a configured client.
            Sql("UPDATE Connected SET NasIP = '10.9.9.9' WHERE LoginID = @p0", elsewhere);
            int id = Customer(out stale, "MinuteFee = 1, MinuteFee2 = 1");
            Acct(1, stale);
            // Backdating LastUpdated by a day, far past the 60-second interim interval, makes the
            // session stale.
            Sql("UPDATE Connected SET LastUpdated = DATEADD(d, -1, GETDATE()), StartTime = DATEADD(d, -1, GETDATE()), Minutes = 180 WHERE LoginID = @p0", stale);
            Customer(out expired);
            Acct(1, expired);
            // Expiring the customer after its session started makes it a session to disconnect.
            Sql("UPDATE Customers SET EndDate = DATEADD(d, -1, GETDATE()) WHERE ID = (SELECT CustomerID FROM Logins WHERE LoginID = @p0)", expired);
            Settings.Instance.Radius.Acct_Interim_Interval = 60;
            Settings.Instance.Radius.Enable_Disconnect_Message = true;
            // Billed by seconds: 180 seconds at 1 a minute.
            Settings.Instance.Radius.BySeconds = true;
            // Port 3799 is the incoming port given to the loopback client, and the
            // Disconnect-Request should arrive there.
            using (var nas = new UdpClient(new IPEndPoint(IPAddress.Loopback, 3799)))
            {
                nas.Client.ReceiveTimeout = 20000;
                Command(new RadiusServer(), 136);
                var from = new IPEndPoint(IPAddress.Any, 0);
                byte[] request;
                // Skips requests for other logins until the expired login's request arrives; the
                // 20-second timeout throws instead of hanging.
                do request = nas.Receive(ref from); while (Values(request, 1)[0] != expired);
                // Code 40 is Disconnect-Request.
                Assert.Equal(40, request[0]);
            }
            Assert.Equal(0, Eventually(() => Convert.ToInt32(Sql("SELECT COUNT(*) FROM Connected WHERE LoginID IN (@p0, @p1)", stale, expired)), 0));
            // Closing the stale session billed 3, taking the balance from 10 to 7.
            Assert.Equal(7m, Convert.ToDecimal(Sql("SELECT Balance FROM Customers WHERE ID = @p0", id)));
        }

        [Fact]
        public void ReloadCommandsRunTheirHandlers()
        {
            var server = new RadiusServer();
            // Adds a client row that matches the in-memory client, so reloading clients from the
            // database keeps the same secret.
            Sql("DELETE FROM Clients WHERE IP = '127.0.0.1' INSERT INTO Clients (IP, Secret, IncomingPort) VALUES ('127.0.0.1', @p0, 3799)", Secret);
            Settings.Instance.Radius.EnableProxy = true;
            File.WriteAllText(AppDomain.CurrentDomain.BaseDirectory + "ProxyInfo.cfg", "{ProxyRule:SERVER} * 127.0.0.9 1812 127.0.0.9 1813\n");
            // Command 132 reads ProxyInfo.cfg again and yields one SERVER rule whose auth server
            // is the one named in the file.
            Command(server, 132);
            Assert.Equal("127.0.0.9", ((ProxyInfo.ProxyRule)ProxyInfo.Rules[0]).AuthServer);
            ProxyInfo.Rules.Clear();
            Settings.Instance.Radius.EnableProxy = false;
            // Command 131 reloads the clients from the Clients table.
            Command(server, 131);
            Assert.Equal(Secret, Settings.Instance.Clients.GetClient("127.0.0.1").Secret);
            Dictionary.Attributes.Clear();
            // Command 133 refills the dictionary that was emptied just before.
            Command(server, 133);
            Assert.NotNull(Dictionary.GetAttrib("User-Name"));
            Settings.Instance.Radius.Acct_Interim_Interval = 999;
            // Command 130 reloads the settings, replacing the 999 set in memory with 0.
            Command(server, 130);
            Assert.Equal(0u, Settings.Instance.Radius.Acct_Interim_Interval);
            Settings.Instance.Log.Log_Errors_In_DB = true;
            typeof(RadiusServer).GetMethod("ActiveTraceMessages", BindingFlags.NonPublic | BindingFlags.Instance).Invoke(server, null);
            Utilities.WriteTraceLogError("before reset");
            // After command 134, no error row holds the message written just before.
            Command(server, 134);
            Assert.Equal(0, Convert.ToInt32(Sql("SELECT COUNT(*) FROM ErrorLog WHERE Message LIKE '%before reset%'")));
            typeof(RadiusServer).GetMethod("CloseTraceListeners", BindingFlags.NonPublic | BindingFlags.Instance).Invoke(server, new object[] { false });
            Settings.Instance.Log.Log_Errors_In_DB = false;
        }
    }
}
