using System.Text;
using Melretro.RADIUS.Common;
using Enums = Melretro.RADIUS.Common.Enums;
using Xunit;
using static Service.Tests.Radius;

namespace Service.Tests
{
    public class SecurityTests
    {
        static RadiusPacket Request(byte[] authenticator, params byte[][] attributes)
        {
            // The dictionary must be loaded before GetAttrib can return attribute definitions.
            Dictionary.Load();
            var packet = new RadiusPacket(Enums.PacketType.Access_Request, 1, authenticator);
            packet.Client = new ClientInfo("127.0.0.1", Secret, 0);
            foreach (var a in attributes)
            {
                // Each raw attribute gives its code in byte 0 and its value from byte 2 on; byte 1
                // is skipped.
                var attrib = Dictionary.GetAttrib(a[0]);
                attrib.Values.Add(ByteUtils.ArrayPart(a, 2, a.Length - 2));
                packet.SetAttrib(attrib, false);
            }
            return packet;
        }

        [Fact]
        public void PasswordHidingRoundTripsOverSeveralBlocks()
        {
            var auth = NewAuthenticator();
            var secret = Encoding.UTF8.GetBytes(Secret);
            Assert.Equal(HidePassword("short", auth), Security.EncryptPass(Encoding.UTF8.GetBytes("short"), secret, auth));
            var hidden = Security.EncryptPass(Encoding.UTF8.GetBytes("a password longer than sixteen"), secret, auth);
            // Hiding pads the password to whole 16-byte blocks, so the 30 bytes become 32.
            Assert.Equal(32, hidden.Length);
            Assert.Equal("a password longer than sixteen", Security.DecryptPass(hidden, secret, auth));
            Assert.Equal("short", Security.DecryptPass(HidePassword("short", auth), secret, auth));
        }

        [Fact]
        public void ChapUsesTheChallengeAttributeOrTheAuthenticator()
        {
            var auth = NewAuthenticator();
            var challenge = NewAuthenticator();
            // The 17 bytes are the identifier 9 followed by a 16-byte MD5 digest.
            var chap = new byte[17];
            chap[0] = 9;
            Md5(new byte[] { 9 }, Encoding.UTF8.GetBytes("pw1"), auth).CopyTo(chap, 1);
            // With no challenge attribute, the request authenticator serves as the challenge, so a
            // digest taken over auth matches pw1.
            Assert.Equal(1, new Security().CheckPassword(Request(auth, Attr(3, chap)), "u", "pw1", Enums.EAPTypes.MD5_Challenge));
            Assert.Equal(0, new Security().CheckPassword(Request(auth, Attr(3, chap)), "u", "pw2", Enums.EAPTypes.MD5_Challenge));
            // Once attribute 60 is present its value is used instead, so the digest taken over
            // auth no longer matches.
            Assert.Equal(0, new Security().CheckPassword(Request(auth, Attr(3, chap), Attr(60, challenge)), "u", "pw1", Enums.EAPTypes.MD5_Challenge));
            Md5(new byte[] { 9 }, Encoding.UTF8.GetBytes("pw1"), challenge).CopyTo(chap, 1);
            Assert.Equal(1, new Security().CheckPassword(Request(auth, Attr(3, chap), Attr(60, challenge)), "u", "pw1", Enums.EAPTypes.MD5_Challenge));
        }

        [Fact]
        public void ProtocolSwitchedOffIsRejected()
        {
            var auth = NewAuthenticator();
            // Settings.Instance is shared by every test, so the finally block switches PAP back
            // on.
            Settings.Instance.Protocol.PAP = false;
            try
            {
                // The password is correct, so this 0 can come only from PAP being off.
                Assert.Equal(0, new Security().CheckPassword(Request(auth, Attr(2, HidePassword("pw1", auth))), "u", "pw1", Enums.EAPTypes.MD5_Challenge));
            }
            finally
            {
                Settings.Instance.Protocol.PAP = true;
            }
        }
    }
}
