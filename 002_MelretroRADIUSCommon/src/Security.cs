using System;
using System.Security.Cryptography;

namespace Melretro.RADIUS.Common
{
    /// <summary>
    /// Password hiding and verification of the authentication protocols.
    /// </summary>
    public class Security
    {
        /// <summary>
        /// Key set by every listener on start.
        /// </summary>
        public static byte[] Signal;

        #region User-Password hiding (RFC 2865 5.2)

        /// <summary>
        /// Reveals a hidden User-Password; the padding zeros are dropped.
        /// </summary>
        public static string DecryptPass(byte[] UserPassword, byte[] Secret, byte[] Authenticator)
        {
            byte[] plain = new byte[UserPassword.Length];
            byte[] previous = Authenticator;
            for (int i = 0; i < UserPassword.Length; i += 16)
            {
                byte[] block = HashBlock(Secret, previous);
                for (int j = 0; j < 16 && i + j < UserPassword.Length; j++)
                    plain[i + j] = (byte)(UserPassword[i + j] ^ block[j]);
                previous = ByteUtils.ArrayPart(UserPassword, i, Math.Min(16, UserPassword.Length - i));
            }

            return ByteUtils.ByteToString(plain).TrimEnd('\0');
        }

        /// <summary>
        /// Hides a password as User-Password, padded with zeros to a multiple of 16 bytes.
        /// </summary>
        public static byte[] EncryptPass(byte[] Plain, byte[] Secret, byte[] Authenticator)
        {
            byte[] hidden = ByteUtils.RedimPreserve(Plain, Math.Max(16, (Plain.Length + 15) / 16 * 16));
            byte[] previous = Authenticator;
            for (int i = 0; i < hidden.Length; i += 16)
            {
                byte[] block = HashBlock(Secret, previous);
                for (int j = 0; j < 16; j++)
                    hidden[i + j] ^= block[j];
                previous = ByteUtils.ArrayPart(hidden, i, 16);
            }

            return hidden;
        }

        private static byte[] HashBlock(byte[] Secret, byte[] Previous)
        {
            return new MD5CryptoServiceProvider().ComputeHash(ByteUtils.MergeArrays(new Array[] { Secret, Previous }));
        }

        #endregion

        /// <summary>
        /// Checks the password the packet carries against the login's password.
        /// </summary>
        /// <returns>1 accept, 0 reject (with a Reply-Message), 2 challenge</returns>
        public int CheckPassword(RadiusPacket Packet, string LoginID, string Password, Enums.EAPTypes EAPType)
        {
            Settings.ProtocolSettings protocol = Settings.Instance.Protocol;
            bool valid = false;

            byte[] userPassword = Packet.GetAttribValue(Enums.AttributeCodes.User_Password);
            byte[] chapPassword = Packet.GetAttribValue(Enums.AttributeCodes.CHAP_Password);

            if (userPassword != null && protocol.PAP)
            {
                valid = DecryptPass(userPassword, Packet.Client.SecretBytes, Packet.Authenticator) == Password;
            }
            else if (chapPassword != null && chapPassword.Length == 17 && protocol.CHAP)
            {
                // RFC 1994: MD5 of the CHAP id, the password and the challenge, which is the
                // request authenticator unless a CHAP-Challenge is sent.
                byte[] challenge = Packet.GetAttribValue(Enums.AttributeCodes.CHAP_Challenge) ?? Packet.Authenticator;
                byte[] expected = new MD5CryptoServiceProvider().ComputeHash(ByteUtils.MergeArrays(new Array[] { new byte[] { chapPassword[0] }, ByteUtils.StringToByte(Password), challenge }));
                valid = ByteUtils.AreEqual(expected, ByteUtils.ArrayPart(chapPassword, 1, 16));
            }

            if (valid)
                return 1;

            Packet.SetAttrib(Enums.AttributeCodes.Reply_Message, "Invalid Password", true);
            return 0;
        }
    }
}
