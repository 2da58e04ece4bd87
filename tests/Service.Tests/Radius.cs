/*
 * Acts as a NAS on the loopback address against the service's own UdpListener, which runs in the
 * test process. Start sets the shared settings and starts one listener thread per port, once per
 * process. The builders lay out RFC 2865 packets byte by byte, and Send puts one packet on the
 * wire from a chosen local address and checks the response authenticator. The readers walk a
 * reply's attributes from offset 20, stepping by each length octet.
 */
using System;
using System.Collections.Generic;
using System.Net;
using System.Net.Sockets;
using System.Security.Cryptography;
using System.Text;
using System.Threading;
using Melretro.RADIUS.Common;
using Melretro.RADIUS.Listeners;

namespace Service.Tests
{
    /// <summary>
    /// Starts the service's own listener behind the licence, as a valid licence would leave it,
    /// and plays a NAS on 127.0.0.1.
    /// </summary>
    public static class Radius
    {
        public const string Secret = "testing123";
        public const int AuthPort = 21812, AcctPort = 21813;
        static bool started;

        public static void Start()
        {
            // Tests may run in parallel, so the lock makes the first caller do the setup while the
            // others wait, and started turns later calls into no-ops.
            lock (typeof(Radius))
            {
                if (started) return;
                started = true;
                Settings.Instance.BusLayerCode = 1;
                Melretro.RADIUS.PacketHandler.ExpiresAt = DateTime.MaxValue;
                Settings.Instance.Network.ServerIP = "127.0.0.1";
                Settings.Instance.Clients.Clear();
                // Registers the loopback address as the only client, with Secret and incoming port
                // 3799; requests from any other address find no client.
                Settings.Instance.Clients.Add("127.0.0.1", new ClientInfo("127.0.0.1", Secret, 3799));
                Dictionary.Load();
                foreach (int port in new[] { AuthPort, AcctPort })
                    new Thread(new UdpListener(port).Run) { IsBackground = true }.Start();
                // Gives the listener threads time to bind before the first packet is sent.
                Thread.Sleep(300);
            }
        }

        public static byte[] Attr(int type, byte[] value)
        {
            var a = new byte[value.Length + 2];
            // The length octet counts the two header octets, so a 4-byte value gives length 6.
            a[0] = (byte)type; a[1] = (byte)a.Length;
            value.CopyTo(a, 2);
            return a;
        }

        public static byte[] Attr(int type, string value) { return Attr(type, Encoding.UTF8.GetBytes(value)); }

        public static byte[] Vsa(int vendor, int type, byte[] value)
        {
            var v = new byte[value.Length + 6];
            // The Vendor-Specific value is the vendor ID in four big-endian octets, then the
            // vendor type and a length that again includes its own two octets.
            v[0] = (byte)(vendor >> 24); v[1] = (byte)(vendor >> 16); v[2] = (byte)(vendor >> 8); v[3] = (byte)vendor;
            v[4] = (byte)type; v[5] = (byte)(value.Length + 2);
            value.CopyTo(v, 6);
            return Attr(26, v);
        }

        /// <summary>
        /// Big-endian, as RADIUS integers are: 4096 becomes 00 00 10 00.
        /// </summary>
        public static byte[] Int(uint value) { return new[] { (byte)(value >> 24), (byte)(value >> 16), (byte)(value >> 8), (byte)value }; }

        public static byte[] Md5(params byte[][] parts)
        {
            var all = new List<byte>();
            foreach (var p in parts) all.AddRange(p);
            return MD5.Create().ComputeHash(all.ToArray());
        }

        /// <summary>RFC 2865 5.2 hiding of a password of up to 16 bytes.</summary>
        public static byte[] HidePassword(string password, byte[] authenticator)
        {
            var p = new byte[16];
            // Shorter passwords are padded with zeros to one 16-octet block; a longer one makes
            // CopyTo throw.
            Encoding.UTF8.GetBytes(password).CopyTo(p, 0);
            var b = Md5(Encoding.UTF8.GetBytes(Secret), authenticator);
            for (int i = 0; i < 16; i++) p[i] ^= b[i];
            return p;
        }

        public static byte[] Packet(int code, byte[] authenticator, params byte[][] attributes)
        {
            var body = new List<byte>();
            foreach (var a in attributes) body.AddRange(a);
            var p = new byte[20 + body.Count];
            // The identifier is always 7, and the length is written big-endian over octets 2 and
            // 3.
            p[0] = (byte)code; p[1] = 7; p[2] = (byte)(p.Length >> 8); p[3] = (byte)p.Length;
            authenticator.CopyTo(p, 4);
            body.CopyTo(p, 20);
            return p;
        }

        /// <summary>An Accounting-Request with its RFC 2866 authenticator.</summary>
        public static byte[] Accounting(params byte[][] attributes)
        {
            var p = Packet(4, new byte[16], attributes);
            // The authenticator is MD5 over the packet, with 16 zero octets in its place, followed
            // by the secret.
            Md5(p, Encoding.UTF8.GetBytes(Secret)).CopyTo(p, 4);
            return p;
        }

        public static byte[] NewAuthenticator()
        {
            var a = new byte[16];
            new Random().NextBytes(a);
            return a;
        }

        /// <summary>Sends from the given address and waits for the reply; null when none comes.</summary>
        public static byte[] Send(byte[] packet, int port, string from = "127.0.0.1", int wait = 20000)
        {
            using (var udp = new UdpClient(new IPEndPoint(IPAddress.Parse(from), 0)))
            {
                udp.Client.ReceiveTimeout = wait;
                udp.Send(packet, packet.Length, new IPEndPoint(IPAddress.Loopback, port));
                try
                {
                    var remote = new IPEndPoint(IPAddress.Any, 0);
                    var reply = udp.Receive(ref remote);
                    // The response authenticator covers the request's authenticator and the secret.
                    var check = (byte[])reply.Clone();
                    // Putting the request authenticator back into the copy rebuilds what the
                    // server hashed.
                    Array.Copy(packet, 4, check, 4, 16);
                    Xunit.Assert.Equal(Md5(check, Encoding.UTF8.GetBytes(Secret)), ByteUtils.ArrayPart(reply, 4, 16));
                    return reply;
                }
                catch (SocketException)
                {
                    // An expired ReceiveTimeout surfaces as a SocketException and means no reply
                    // came.
                    return null;
                }
            }
        }

        public static byte[] Bytes(byte[] reply, int type)
        {
            // Returns only the first value of the type, or null when the type is absent.
            for (int i = 20; i < reply.Length; i += reply[i + 1])
                if (reply[i] == type) return ByteUtils.ArrayPart(reply, i + 2, reply[i + 1] - 2);
            return null;
        }

        public static uint Reply(byte[] reply, int type) { return ByteUtils.Byte2uInt(Bytes(reply, type)); }

        /// <summary>The string values of an attribute in a reply.</summary>
        public static List<string> Values(byte[] reply, int type)
        {
            var values = new List<string>();
            for (int i = 20; i < reply.Length; i += reply[i + 1])
                if (reply[i] == type) values.Add(Encoding.GetEncoding(28591).GetString(reply, i + 2, reply[i + 1] - 2));
            return values;
        }
    }
}
