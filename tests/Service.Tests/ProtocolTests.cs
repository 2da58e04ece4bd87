/*
 * Drives each authentication protocol through a full Access-Request exchange with the in-process
 * listener and checks the answers against published RFC examples. Login creates a new customer and
 * renames its login to the fixed name a test vector needs. Ask, Eap and With build and send the
 * requests, and Find, Get, Reveal and RevealKey pull values out of the replies and unhide them.
 * Each test also checks that a damaged answer, or the protocol switched off, ends in a reject.
 */
using System;
using System.Collections.Generic;
using System.Reflection;
using System.Security.Cryptography;
using System.Text;
using Melretro.RADIUS.Common;
using Xunit;
using static Service.Tests.Radius;

namespace Service.Tests
{
    /// <summary>
    /// Each protocol of Security through the running listener, PacketHandler and Business, against
    /// the SQL Server stand-in that tests/run.sh starts; MS-CHAP, MS-CHAP v2, MPPE and Digest
    /// answers are the published examples of RFC 2759 9.2, RFC 3079 3.5.3 and RFC 2617 3.5.
    /// </summary>
    public class ProtocolTests
    {
        /// <summary>A login of the given name and password on a service of the given EAP type.</summary>
        static string Login(string login, string password, int eapType = 0)
        {
            Start();
            string row;
            // The customer's service carries the EAP type, passed as @p1 after the service ID.
            Db.Customer(out row, "EAPType = @p1", "Balance = 10", eapType);
            // Removes any earlier login of this name, so the rename leaves a single row for it.
            Db.Sql("DELETE FROM Logins WHERE LoginID = @p0", login);
            Db.Sql("UPDATE Logins SET LoginID = @p0, Password = @p1 WHERE LoginID = @p2", login, password, row);
            return login;
        }

        static byte[] Ask(byte[] auth, string login, params byte[][] attributes)
        {
            var all = new List<byte[]> { Attr(1, login) };
            all.AddRange(attributes);
            return Send(Packet(1, auth, all.ToArray()), AuthPort);
        }

        /// <summary>Offset of the value of an attribute (or of a Microsoft one inside Vendor-Specific); -1 if absent.</summary>
        static int Find(byte[] reply, int type, int msType = 0)
        {
            // A Vendor-Specific attribute holds its type and length, four vendor octets, then the
            // vendor type at i + 6 and its value at i + 8; the vendor ID itself is not compared.
            for (int i = 20; i < reply.Length; i += reply[i + 1])
                if (reply[i] == type && (msType == 0 || reply[i + 6] == msType))
                    return i + (msType == 0 ? 2 : 8);
            return -1;
        }

        static byte[] Get(byte[] reply, int type, int msType = 0)
        {
            int at = Find(reply, type, msType);
            // The octet just before the value is a length that is two more than the value. It is
            // the attribute's length when msType is 0 and the vendor sub-length otherwise.
            return at < 0 ? null : ByteUtils.ArrayPart(reply, at, reply[at - 1] - 2);
        }

        static byte[] Bytes(params object[] parts)
        {
            var all = new List<byte>();
            foreach (var p in parts)
                all.AddRange(p is string ? Encoding.ASCII.GetBytes((string)p) : p is byte[] ? (byte[])p : new[] { Convert.ToByte(p) });
            return all.ToArray();
        }

        static byte[] Hex(string hex) { return ByteUtils.HexToByte(hex); }

        /// <summary>An EAP exchange round: the reply, with its Message-Authenticator checked.</summary>
        static byte[] Eap(string login, byte[] state, int id, params object[] data)
        {
            // Builds an EAP-Response: code 2, the identifier, a two-octet length whose high octet
            // is 0, then the data. Identity eapmd5 with type 1 gives 7 data octets and a length of
            // 11.
            var message = Bytes(2, id, 0, Bytes(data).Length + 4, Bytes(data));
            var auth = NewAuthenticator();
            var reply = state == null ? Ask(auth, login, Attr(79, message)) : Ask(auth, login, Attr(79, message), Attr(24, state));
            var check = (byte[])reply.Clone();
            // Message-Authenticator is HMAC-MD5 with the secret, taken over the reply holding the
            // request authenticator and 16 zero octets in the attribute's own place.
            auth.CopyTo(check, 4);
            int at = Find(reply, 80);
            Array.Clear(check, at, 16);
            Assert.Equal(new HMACMD5(Encoding.UTF8.GetBytes(Secret)).ComputeHash(check), ByteUtils.ArrayPart(reply, at, 16));
            return reply;
        }

        /// <summary>Reveals 32 octets hidden as a User-Password over the given authenticator.</summary>
        static byte[] Reveal(byte[] hidden, byte[] auth)
        {
            var secret = Encoding.UTF8.GetBytes(Secret);
            // Each 16-octet block is XORed with MD5 of the secret and the previous hidden block;
            // the first block uses the given authenticator instead.
            return ByteUtils.MergeArrays(ByteUtils.ArrayXOR(ByteUtils.ArrayPart(hidden, 0, 16), Md5(secret, auth)),
                ByteUtils.ArrayXOR(ByteUtils.ArrayPart(hidden, 16, 16), Md5(secret, ByteUtils.ArrayPart(hidden, 0, 16))));
        }

        /// <summary>Reveals an RFC 2548 2.4.2 salted key of 16 octets.</summary>
        static byte[] RevealKey(byte[] value, byte[] auth)
        {
            // The first two octets are the salt, appended to the request authenticator; the
            // plaintext starts with the key length, which must be 16.
            var plain = Reveal(ByteUtils.ArrayPart(value, 2, 32), ByteUtils.MergeArrays(auth, ByteUtils.ArrayPart(value, 0, 2)));
            Assert.Equal(16, plain[0]);
            return ByteUtils.ArrayPart(plain, 1, 16);
        }

        /// <summary>Runs the test with a protocol switched on or off.</summary>
        static void With(string protocol, bool on, Action test)
        {
            // Looks the flag up by field name and restores its earlier value even when the test
            // fails, because all tests share the settings.
            var flag = typeof(Settings.ProtocolSettings).GetField(protocol);
            var before = flag.GetValue(Settings.Instance.Protocol);
            flag.SetValue(Settings.Instance.Protocol, on);
            try { test(); }
            finally { flag.SetValue(Settings.Instance.Protocol, before); }
        }

        // RFC 2759 9.2: user "User", password "clientPass".
        static readonly byte[] AuthenticatorChallenge = Hex("5B5D7C7D7B3F2F3E3C2C602132262628"), PeerChallenge = Hex("21402324255E262A28295F2B3A337C7E"),
            NTResponse = Hex("8243B53D11DB75D3375CCA8CA3A5E70354268899D003BC9D"), PasswordHashHash = Hex("416B25E11ADF55B5B394DD4D1ED3309F");

        [Fact]
        public void MsChapAcceptsTheNTResponseAndSendsTheKeys()
        {
            // MS-CHAP v1 answers the 8-octet challenge with the same ChallengeResponse as v2.
            var login = Login("mschap1", "clientPass");
            var challenge = Vsa(311, 11, Hex("D02E4386BCE91226"));
            // The response is Ident 1 and flags 1, then 24 zero octets for the LM response, then
            // the RFC's NT response.
            var response = Bytes(1, 1, new byte[24], NTResponse);
            var auth = NewAuthenticator();
            var reply = Ask(auth, login, challenge, Vsa(311, 1, response));
            Assert.Equal(2, reply[0]);
            // MS-CHAP-MPPE-Keys unhides to 8 zero octets, the hash of the password hash and 8 more
            // zero octets.
            Assert.Equal(Bytes(new byte[8], PasswordHashHash, new byte[8]), Reveal(Get(reply, 26, 12), auth));
            Assert.Equal(2u + 4, ByteUtils.Byte2uInt(Get(reply, 26, 8)));

            // Octet 30 falls inside the NT response, which begins at offset 26, so one flipped bit
            // must turn the Accept into a Reject; flipping it again restores the answer.
            response[30] ^= 1;
            Assert.Equal(3, Ask(NewAuthenticator(), login, challenge, Vsa(311, 1, response))[0]);
            response[30] ^= 1;
            With("MSCHAP", false, () => Assert.Equal(3, Ask(NewAuthenticator(), login, challenge, Vsa(311, 1, response))[0]));
        }

        [Fact]
        public void MsChapV2AnswersTheRfc2759ExampleWithTheRfc3079Keys()
        {
            var login = Login("User", "clientPass");
            var challenge = Vsa(311, 11, AuthenticatorChallenge);
            // The response is Ident 7, flags 0, the peer challenge, 8 reserved zero octets and the
            // NT response.
            var response = Bytes(7, 0, PeerChallenge, new byte[8], NTResponse);
            var auth = NewAuthenticator();
            var reply = Ask(auth, login, challenge, Vsa(311, 25, response));
            Assert.Equal(2, reply[0]);
            Assert.Equal(Bytes(7, "S=407A5589115FD0D6209F510FE9C04566932CDA56"), Get(reply, 26, 26));
            // RFC 3079 3.5.3: the send start key.
            Assert.Equal(Hex("8B7CDC149B993A1BA118CB153F56DCCB"), RevealKey(Get(reply, 26, 16), auth));
            // The send key in vendor type 16 and the receive key in type 17 must differ.
            Assert.NotEqual(RevealKey(Get(reply, 26, 16), auth), RevealKey(Get(reply, 26, 17), auth));
            Assert.Equal(1u, ByteUtils.Byte2uInt(Get(reply, 26, 7)));

            response[30] ^= 1;
            Assert.Equal(3, Ask(NewAuthenticator(), login, challenge, Vsa(311, 25, response))[0]);
            response[30] ^= 1;
            With("MSCHAP2", false, () => Assert.Equal(3, Ask(NewAuthenticator(), login, challenge, Vsa(311, 25, response))[0]));
        }

        [Fact]
        public void EapMd5ChallengesThenAnswersWithSuccessOrFailure()
        {
            var login = Login("eapmd5", "pw4", 4);
            // Sends identifier 1 and EAP type 1 (Identity) carrying the login; the reply must be
            // an Access-Challenge.
            var reply = Eap(login, null, 1, 1, login);
            Assert.Equal(11, reply[0]);
            var request = Get(reply, 79);
            // Checks the request's code 1, identifier 2, length 22, type 4 (MD5-Challenge) and
            // value size 16, with the challenge following at offset 6.
            Assert.Equal(Bytes(1, 2, 0, 22, 4, 16), ByteUtils.ArrayPart(request, 0, 6));
            // The answer is MD5 of identifier 2, the password and the challenge, as in CHAP.
            var answer = Md5(Bytes(2, "pw4", ByteUtils.ArrayPart(request, 6, 16)));
            // The State from the challenge ties the answer to that exchange.
            reply = Eap(login, Get(reply, 24), 2, 4, 16, answer);
            Assert.Equal(2, reply[0]);
            Assert.Equal(Bytes(3, 2, 0, 4), Get(reply, 79));
            // The answer to another challenge fails.
            reply = Eap(login, Get(Eap(login, null, 1, 1, login), 24), 2, 4, 16, answer);
            Assert.Equal(3, reply[0]);
            Assert.Equal(Bytes(4, 2, 0, 4), Get(reply, 79));

            // An identity on a service of EAP type 13 gets an Access-Reject.
            Assert.Equal(3, Eap(Login("eaptls", "pw13", 13), null, 1, 1, "tls")[0]);
            With("EAP_MD5", false, () => Assert.Equal(3, Eap(login, null, 1, 1, login)[0]));
        }

        [Fact]
        public void EapMsChapV2ChallengesSucceedsAndSendsTheKeys()
        {
            var login = Login("eapms", "pw29", 29);
            With("EAP_MSCHAP_V2", true, () =>
            {
                var reply = Eap(login, null, 5, 1, login);
                Assert.Equal(11, reply[0]);
                var request = Get(reply, 79);
                // Checks code 1, identifier 6, length 26, type 29 and opcode 1 (Challenge); the
                // MS-CHAP-V2 ID sits at offset 6 and the 16-octet challenge at offset 10.
                Assert.Equal(Bytes(1, 6, 0, 26, 29, 1), ByteUtils.ArrayPart(request, 0, 6));
                // Security's private GenerateNTResponse computes the peer's answer to the server's
                // challenge.
                var ntResponse = (byte[])typeof(Security).GetMethod("GenerateNTResponse", BindingFlags.NonPublic | BindingFlags.Static)
                    .Invoke(null, new object[] { ByteUtils.ArrayPart(request, 10, 16), PeerChallenge, login, "pw29" });
                var state = Get(reply, 24);
                // Sends opcode 2 echoing the ID, length octets 0 and 54, and value size 49, which
                // covers the peer challenge, 8 reserved octets, the NT response and the flags,
                // followed by the name.
                reply = Eap(login, state, 6, 29, 2, request[6], 0, 54, 49, PeerChallenge, new byte[8], ntResponse, 0, login);
                Assert.Equal(11, reply[0]);
                // The server answers with a Success Request, opcode 3, whose message starts with
                // the S= authenticator response.
                Assert.Equal(Bytes(1, 7, 0, 51, 29, 3, request[6], 0, 46, "S="), ByteUtils.ArrayPart(Get(reply, 79), 0, 11));
                // Acknowledging with opcode 3 ends the exchange with an Accept that carries EAP
                // Success and the MPPE receive key.
                reply = Eap(login, state, 7, 29, 3);
                Assert.Equal(2, reply[0]);
                Assert.Equal(Bytes(3, 7, 0, 4), Get(reply, 79));
                Assert.NotNull(Get(reply, 26, 17));

                // The answer to the first challenge, sent in a new exchange, fails with EAP
                // Failure.
                reply = Eap(login, Get(Eap(login, null, 5, 1, login), 24), 6, 29, 2, request[6], 0, 54, 49, PeerChallenge, new byte[8], ntResponse, 0, login);
                Assert.Equal(Bytes(4, 6, 0, 4), Get(reply, 79));
            });
            With("EAP_MSCHAP_V2", false, () => Assert.Equal(3, Eap(login, null, 5, 1, login)[0]));
        }

        [Fact]
        public void DigestAnswersTheRfc2617Example()
        {
            var login = Login("Mufasa", "Circle Of Life");
            // Attribute 206 holds the expected digest response; each 207 nests a sub-attribute
            // built from a number and string pair below.
            var attributes = new List<byte[]> { Attr(206, "6629fae49393a05397450978507c4ef1") };
            var digest = new object[] { 1, "testrealm@host.com", 2, "dcd98b7102dd2f0e8b11d0f600bfb0c093", 3, "GET", 4, "/dir/index.html", 5, "auth", 8, "0a4f113b", 9, "00000001", 10, "Mufasa" };
            for (int i = 0; i < digest.Length; i += 2)
                attributes.Add(Attr(207, Attr((int)digest[i], (string)digest[i + 1])));
            With("DIGEST_DRAFT", false, () => Assert.Equal(3, Ask(NewAuthenticator(), login, attributes.ToArray())[0]));
            With("DIGEST_DRAFT", true, () =>
            {
                Assert.Equal(2, Ask(NewAuthenticator(), login, attributes.ToArray())[0]);
                // Changing the last hex digit makes the response wrong, so the request is
                // rejected.
                attributes[0] = Attr(206, "6629fae49393a05397450978507c4ef2");
                Assert.Equal(3, Ask(NewAuthenticator(), login, attributes.ToArray())[0]);
            });
        }
    }
}
