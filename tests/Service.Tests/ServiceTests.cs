/*
 * Tests the RADIUS service pieces one at a time. They cover the licence check, which is reached by
 * reflection on a private RadiusServer method, and the dropping of malformed packets by a running
 * server. They also cover a listener that stops while a receive is pending, saving and loading
 * settings, loading the attribute dictionary, and reading NAS clients with wildcard matching.
 * Several tests change the singleton Settings.Instance or files in the base directory. They put
 * them back in finally blocks so that later tests see the shipped state.
 */
using System;
using System.IO;
using System.Net;
using System.Net.Sockets;
using System.Reflection;
using System.Threading;
using Melretro.RADIUS;
using Melretro.RADIUS.Common;
using Melretro.RADIUS.Listeners;
using Enums = Melretro.RADIUS.Common.Enums;
using Xunit;
using static Service.Tests.Radius;

namespace Service.Tests
{
    public class ServiceTests
    {
        static byte BusLayerCode()
        {
            // GetBusLayerCode is non-public, so it is invoked on a fresh server by reflection; the
            // tests expect 0 whenever the licence is refused.
            return (byte)typeof(RadiusServer).GetMethod("GetBusLayerCode", BindingFlags.NonPublic | BindingFlags.Instance).Invoke(new RadiusServer(), null);
        }

        [Fact]
        public void LicenceIsRefusedWithoutFileAndWithAFileThatDoesNotVerify()
        {
            var file = AppDomain.CurrentDomain.BaseDirectory + ServerConfigures.LicenseFile;
            // File.Delete does not throw when the file is already absent, so this also covers a
            // clean directory.
            File.Delete(file);
            Assert.Equal(0, BusLayerCode());
            // The licence text is well formed but its signature does not verify.
            File.WriteAllText(file, "x~HASH~Melretro~1.0.0.0~1~|c2lnbmF0dXJl");
            try
            {
                Assert.Equal(0, BusLayerCode());
                // Both the server and Licensing.LicenseIsValid have to refuse the same text.
                Assert.False(Licensing.LicenseIsValid(File.ReadAllText(file)));
            }
            finally
            {
                File.Delete(file);
            }
        }

        [Fact]
        public void MalformedPacketsAreDropped()
        {
            Start();
            var auth = NewAuthenticator();
            var good = Packet(1, auth, Attr(1, "nobody"), Attr(2, HidePassword("secret", auth)));
            // Three bytes cannot hold a RADIUS header, so no reply comes within the 700 ms wait.
            Assert.Null(Send(new byte[] { 1, 2, 0 }, AuthPort, wait: 700));
            var badLength = (byte[])good.Clone();
            // Byte 3 is the low byte of the big-endian length field; 10 is shorter than the
            // 20-byte header.
            badLength[3] = 10;
            Assert.Null(Send(badLength, AuthPort, wait: 700));
            var tooLong = (byte[])good.Clone();
            // The length now claims 20 bytes more than are sent.
            tooLong[3] += 20;
            Assert.Null(Send(tooLong, AuthPort, wait: 700));
            var badAuthenticator = Accounting(Attr(40, Int(1)), Attr(1, "nobody"));
            // Byte 10 lies inside the 16-byte authenticator at bytes 4 to 19, so the accounting
            // signature check fails.
            badAuthenticator[10] ^= 0xff;
            Assert.Null(Send(badAuthenticator, AcctPort, wait: 700));
            // The same valid packet gets no answer when sent with the address 127.0.0.2.
            Assert.Null(Send(good, AuthPort, "127.0.0.2", 700));
            // The reply here shows that the earlier nulls were drops, not a silent server.
            Assert.NotNull(Send(good, AuthPort));
        }

        [Fact]
        public void ListenerStopsWithAReceivePending()
        {
            Start();
            var listener = new UdpListener(21816);
            var thread = new Thread(listener.Run);
            thread.Start();
            // The pause lets Run start its receive before Stop is called.
            Thread.Sleep(300);
            listener.Stop();
            // Join returns false if the thread is still running after 5 seconds.
            Assert.True(thread.Join(5000));
            // The pending receive ends on a pool thread once the socket is closed.
            Thread.Sleep(500);
            // Binding the same port throws if the old socket still holds it, so this passes only
            // once the port is released.
            new UdpClient(new IPEndPoint(IPAddress.Loopback, 21816)).Close();
        }

        [Fact]
        public void SettingsFileSavesAndLoads()
        {
            var file = Path.GetTempFileName();
            var settings = Settings.Instance;
            // The old interval is kept so the shared singleton can be put back right after saving.
            var before = settings.Radius.Acct_Interim_Interval;
            settings.Radius.Acct_Interim_Interval = 600;
            settings.Log.Level = System.Diagnostics.TraceLevel.Warning;
            settings.Save(file);
            settings.Radius.Acct_Interim_Interval = before;
            Assert.Contains("<Acct_Interim_Interval>600</Acct_Interim_Interval>", File.ReadAllText(file));
            Assert.Contains("<Level>Warning</Level>", File.ReadAllText(file));
            // Values that the test never set are written as well.
            Assert.Contains("<EvalType>NotExist</EvalType>", File.ReadAllText(file));
            // The shipped file loads without error.
            settings.Load();
            Assert.Null(settings.LoadException);
            Assert.Equal("127.0.0.1", settings.Network.ServerIP);
            Assert.Equal(System.Diagnostics.TraceLevel.Error, settings.Log.LogMode.Level);
        }

        [Fact]
        public void DictionaryFileLoads()
        {
            Dictionary.Load();
            Assert.Equal(Enums.AttributeCodes.User_Name, Dictionary.GetAttrib("User-Name").Code);
            // UsedIn is indexed by packet type.
            Assert.True(Dictionary.GetAttrib("Session-Timeout").UsedIn[Enums.PacketType.Access_Accept]);
            Assert.False(Dictionary.GetAttrib("User-Password").UsedIn[Enums.PacketType.Access_Accept]);
            // Vendor-specific attributes are looked up by vendor and then by the vendor's own
            // code.
            var vsa = Dictionary.GetAttrib(311, 25);
            Assert.Equal("MS-CHAP2-Response", vsa.Name);
            Assert.Equal(9, Dictionary.GetAttrib(9, 26, "h323-call-origin").VendorCode);
            // Unknown codes get the generic definition.
            Assert.Equal("#", Dictionary.GetAttrib(199).Name);

            // A comment line is skipped and the lines after it still load.
            var file = AppDomain.CurrentDomain.BaseDirectory + "dictionary.acc";
            // The shipped text is kept so the finally block can restore it and reload. Otherwise
            // later tests would see the altered dictionary.
            var original = File.ReadAllText(file);
            try
            {
                File.WriteAllText(file, "# RADIUS attributes\n" + original);
                Dictionary.Load();
                Assert.Equal(Enums.AttributeCodes.User_Name, Dictionary.GetAttrib("User-Name").Code);
                Assert.Equal("MS-CHAP2-Response", Dictionary.GetAttrib(311, 25).Name);
            }
            finally
            {
                File.WriteAllText(file, original);
                Dictionary.Load();
            }
        }

        [Fact]
        public void NasFileIsParsed()
        {
            var settings = Settings.Instance;
            // The current collection is saved so the finally block can put it back.
            var clients = settings.Clients;
            // With the API source off, LoadNasClients reads the NAS file instead.
            settings.Service.LoadClientsFromAPI = false;
            try
            {
                typeof(RadiusServer).GetMethod("LoadNasClients", BindingFlags.NonPublic | BindingFlags.Instance).Invoke(new RadiusServer(), null);
                var client = settings.Clients.GetClient("127.0.0.1");
                Assert.Equal("testing123", client.Secret);
                Assert.Equal(3799, client.IncomingPort);
                // An address that has no entry gives null, not a default client.
                Assert.Null(settings.Clients.GetClient("10.1.1.1"));
                // The wildcard entry with more fixed parts wins over a catch-all stored before it.
                var wildcards = new ClientCollection();
                wildcards.Add("*.*.*.*", new ClientInfo("*.*.*.*", "any", 0));
                wildcards.Add("10.*.*.*", new ClientInfo("10.*.*.*", "ten", 0));
                Assert.Equal("ten", wildcards.GetClient("10.1.1.1").Secret);
                Assert.Equal("any", wildcards.GetClient("192.168.1.1").Secret);
            }
            finally
            {
                settings.Service.LoadClientsFromAPI = true;
                // LoadNasClients replaced Settings.Clients, so the saved collection goes back.
                settings.Clients = clients;
            }
        }
    }
}
