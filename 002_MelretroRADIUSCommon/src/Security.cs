using System;
using System.Collections;
using System.Collections.Generic;
using System.Security.Cryptography;
using Org.BouncyCastle.Crypto.Digests;
using Org.BouncyCastle.Crypto.Engines;
using Org.BouncyCastle.Crypto.Parameters;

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
            byte[] msChapChallenge = Packet.GetAttribValue("MS-CHAP-Challenge");
            byte[] msChapResponse = Packet.GetAttribValue("MS-CHAP-Response");
            byte[] msChap2Response = Packet.GetAttribValue("MS-CHAP2-Response");
            List<byte[]> eapMessage = Packet.GetAttribValues(Enums.AttributeCodes.EAP_Message);
            byte[] digestResponse = Packet.GetAttribValue(Enums.AttributeCodes.Digest_Response_Draft);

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
            else if (msChapChallenge != null && msChapResponse != null && msChapResponse.Length == 50 && protocol.MSCHAP)
            {
                // RFC 2433 in RFC 2548: the NT-Response follows the ident, the flags and the LM-Response.
                valid = ByteUtils.AreEqual(ChallengeResponse(msChapChallenge, NtPasswordHash(Password)), ByteUtils.ArrayPart(msChapResponse, 26, 24));
                if (valid)
                    SetMPPE(Packet, Password, null);
            }
            else if (msChapChallenge != null && msChap2Response != null && msChap2Response.Length == 50 && protocol.MSCHAP2)
            {
                // RFC 2759 in RFC 2548: ident, flags, peer challenge, 8 reserved octets, NT-Response.
                byte[] peerChallenge = ByteUtils.ArrayPart(msChap2Response, 2, 16);
                byte[] ntResponse = ByteUtils.ArrayPart(msChap2Response, 26, 24);
                valid = ByteUtils.AreEqual(GenerateNTResponse(msChapChallenge, peerChallenge, LoginID, Password), ntResponse);
                if (valid)
                {
                    Packet.SetAttrib("MS-CHAP2-Success", ByteUtils.MergeArrays(new byte[] { msChap2Response[0] }, ByteUtils.StringToByte(GenerateAuthenticatorResponse(Password, ntResponse, peerChallenge, msChapChallenge, LoginID))), true);
                    SetMPPE(Packet, Password, ntResponse);
                }
            }
            else if (eapMessage != null)
            {
                int r = CheckEAP(Packet, ByteUtils.MergeArrays(eapMessage.ToArray()), LoginID, Password, EAPType);
                if (r != 0) return r;
            }
            else if (digestResponse != null && protocol.DIGEST_DRAFT)
            {
                // draft-sterman-aaa-sip-00: each Digest-Attributes value holds one sub-attribute
                // (1 realm, 2 nonce, 3 method, 4 URI, 5 qop, 6 algorithm, 7 body digest, 8 cnonce,
                // 9 nonce count, 10 user name); the response is the HTTP digest of RFC 2617.
                string[] d = new string[11];
                foreach (byte[] a in Packet.GetAttribValues(Enums.AttributeCodes.Digest_Attributes_Draft) ?? new List<byte[]>())
                    if (a.Length >= 2 && a[0] < d.Length)
                        d[a[0]] = ByteUtils.ByteToString(ByteUtils.ArrayPart(a, 2, a.Length - 2));

                string ha1 = ByteUtils.HexStringMD5((d[10] ?? LoginID) + ":" + d[1] + ":" + Password);
                if (d[6] == "MD5-sess")
                    ha1 = ByteUtils.HexStringMD5(ha1 + ":" + d[2] + ":" + d[8]);
                string ha2 = ByteUtils.HexStringMD5(d[3] + ":" + d[4] + (d[5] == "auth-int" ? ":" + d[7] : ""));
                string expected = ByteUtils.HexStringMD5(ha1 + ":" + d[2] + ":" + (d[5] == null ? "" : d[9] + ":" + d[8] + ":" + d[5] + ":") + ha2);
                valid = string.Equals(expected, ByteUtils.ByteToString(digestResponse), StringComparison.OrdinalIgnoreCase);
            }

            if (valid)
                return 1;

            Packet.SetAttrib(Enums.AttributeCodes.Reply_Message, "Invalid Password", true);
            return 0;
        }

        #region EAP (RFC 3748, RFC 3579)

        /// <summary>
        /// EAP exchanges between rounds, keyed by their State: the EAP type, the challenge sent and,
        /// once an MS-CHAP v2 response was right, its NT-Response.
        /// </summary>
        private static Hashtable States = Hashtable.Synchronized(new Hashtable());

        /// <summary>
        /// Plays the EAP server: the EAP-Response/Identity gets a challenge of the login's method,
        /// the answer is checked, and EAP-Success or EAP-Failure ends the exchange.
        /// </summary>
        /// <returns>1 accept, 0 reject, 2 challenge</returns>
        private int CheckEAP(RadiusPacket Packet, byte[] Message, string LoginID, string Password, Enums.EAPTypes EAPType)
        {
            Settings.ProtocolSettings protocol = Settings.Instance.Protocol;
            byte[] state = Packet.GetAttribValue(Enums.AttributeCodes.State) ?? NewChallenge(16);
            byte[] round = (byte[])States[BitConverter.ToString(state)];
            States.Remove(BitConverter.ToString(state));
            byte id = Message[1];
            bool response = Message.Length >= 6 && Message[0] == 2;
            bool valid = false;

            // RFC 3579 3.2: every reply carrying EAP is signed; SendPacket computes the value.
            Packet.SetAttrib(Enums.AttributeCodes.Message_Authenticator, new byte[16], true);

            if (response && round == null && Message[4] == 1)
            {
                // EAP-MD5 unless the login's type is EAP-MS-CHAP-v2 (type, OpCode Challenge,
                // MS-CHAPv2-ID, MS-Length, Value-Size) or EAP-TLS, refused as no certificate is loaded.
                byte[] challenge = NewChallenge(16);
                byte mschapV2 = (byte)Enums.EAPTypes.MSCHAP_V2, md5 = (byte)Enums.EAPTypes.MD5_Challenge;
                if (EAPType == Enums.EAPTypes.MSCHAP_V2 && protocol.EAP_MSCHAP_V2)
                    return Challenge(Packet, state, ByteUtils.MergeArrays(new byte[] { mschapV2 }, challenge), Eap(1, id + 1, new byte[] { mschapV2, 1, (byte)(id + 1), 0, 21, 16 }, challenge));
                if (EAPType != Enums.EAPTypes.MSCHAP_V2 && EAPType != Enums.EAPTypes.EAP_TLS && protocol.EAP_MD5)
                    return Challenge(Packet, state, ByteUtils.MergeArrays(new byte[] { md5 }, challenge), Eap(1, id + 1, new byte[] { md5, 16 }, challenge));
            }
            else if (response && round != null && Message[4] == round[0])
            {
                byte[] challenge = ByteUtils.ArrayPart(round, 1, 16);
                if (round[0] == (byte)Enums.EAPTypes.MD5_Challenge)
                {
                    // RFC 3748 5.4 with RFC 1994: MD5 of the identifier, the password and the challenge
                    byte[] expected = new MD5CryptoServiceProvider().ComputeHash(ByteUtils.MergeArrays(new byte[] { id }, ByteUtils.StringToByte(Password), challenge));
                    valid = Message.Length >= 22 && Message[5] == 16 && ByteUtils.AreEqual(expected, ByteUtils.ArrayPart(Message, 6, 16));
                }
                else if (Message[5] == 2 && round.Length == 17 && Message.Length >= 59)
                {
                    // Response: peer challenge, 8 reserved octets, NT-Response, flags, name.
                    byte[] peerChallenge = ByteUtils.ArrayPart(Message, 10, 16);
                    byte[] ntResponse = ByteUtils.ArrayPart(Message, 34, 24);
                    if (ByteUtils.AreEqual(GenerateNTResponse(challenge, peerChallenge, LoginID, Password), ntResponse))
                    {
                        // Success request with the authenticator response; the peer acknowledges it.
                        byte[] success = ByteUtils.StringToByte(GenerateAuthenticatorResponse(Password, ntResponse, peerChallenge, challenge, LoginID));
                        return Challenge(Packet, state, ByteUtils.MergeArrays(round, ntResponse), Eap(1, id + 1, new byte[] { round[0], 3, Message[6], 0, (byte)(success.Length + 4) }, success));
                    }
                }
                else if (Message[5] == 3 && round.Length == 41)
                {
                    valid = true;
                    SetMPPE(Packet, Password, ByteUtils.ArrayPart(round, 17, 24));
                }
            }

            Packet.SetAttrib(Enums.AttributeCodes.EAP_Message, Eap(valid ? 3 : 4, id), true);
            return valid ? 1 : 0;
        }

        /// <summary>
        /// Keeps the round under its State and sends the EAP-Request in an Access-Challenge.
        /// </summary>
        private static int Challenge(RadiusPacket Packet, byte[] State, byte[] Round, byte[] Request)
        {
            States[BitConverter.ToString(State)] = Round;
            Packet.SetAttrib(Enums.AttributeCodes.State, State, true);
            Packet.SetAttrib(Enums.AttributeCodes.EAP_Message, Request, true);
            return 2;
        }

        /// <summary>
        /// An EAP packet: code, identifier, length and data.
        /// </summary>
        private static byte[] Eap(int Code, int ID, params byte[][] Data)
        {
            byte[] data = ByteUtils.MergeArrays(Data);
            return ByteUtils.MergeArrays(new byte[] { (byte)Code, (byte)ID, (byte)((data.Length + 4) >> 8), (byte)(data.Length + 4) }, data);
        }

        private static byte[] NewChallenge(int Length)
        {
            byte[] challenge = new byte[Length];
            new RNGCryptoServiceProvider().GetBytes(challenge);
            return challenge;
        }

        #endregion

        #region MS-CHAP (RFC 2433, RFC 2759) and MPPE keys (RFC 2548, RFC 3079)

        private static byte[] NtPasswordHash(string Password)
        {
            return Md4(System.Text.Encoding.Unicode.GetBytes(Password));
        }

        private static byte[] Md4(byte[] Data)
        {
            byte[] hash = new byte[16];
            MD4Digest md4 = new MD4Digest();
            md4.BlockUpdate(Data, 0, Data.Length);
            md4.DoFinal(hash, 0);
            return hash;
        }

        /// <summary>
        /// The challenge DES-encrypted under each 7-octet third of the zero-padded password hash.
        /// </summary>
        private static byte[] ChallengeResponse(byte[] Challenge, byte[] PasswordHash)
        {
            byte[] hash = ByteUtils.RedimPreserve(PasswordHash, 21);
            byte[] response = new byte[24];
            for (int k = 0; k < 3; k++)
            {
                // 56 key bits spread over 8 octets, the low parity bits left at zero
                ulong bits = 0;
                byte[] key = new byte[8];
                for (int i = 0; i < 7; i++)
                    bits = bits << 8 | hash[7 * k + i];
                for (int i = 0; i < 8; i++)
                    key[i] = (byte)(bits >> (49 - 7 * i) << 1);

                DesEngine des = new DesEngine();
                des.Init(true, new KeyParameter(key));
                des.ProcessBlock(Challenge, 0, response, 8 * k);
            }
            return response;
        }

        private static byte[] ChallengeHash(byte[] PeerChallenge, byte[] AuthenticatorChallenge, string UserName)
        {
            return ByteUtils.ArrayPart(Sha1(PeerChallenge, AuthenticatorChallenge, ByteUtils.StringToByte(UserName)), 0, 8);
        }

        private static byte[] GenerateNTResponse(byte[] AuthenticatorChallenge, byte[] PeerChallenge, string UserName, string Password)
        {
            return ChallengeResponse(ChallengeHash(PeerChallenge, AuthenticatorChallenge, UserName), NtPasswordHash(Password));
        }

        private static string GenerateAuthenticatorResponse(string Password, byte[] NTResponse, byte[] PeerChallenge, byte[] AuthenticatorChallenge, string UserName)
        {
            byte[] digest = Sha1(Md4(NtPasswordHash(Password)), NTResponse, ByteUtils.StringToByte("Magic server to client signing constant"));
            digest = Sha1(digest, ChallengeHash(PeerChallenge, AuthenticatorChallenge, UserName), ByteUtils.StringToByte("Pad to make it do more than one iteration"));
            return "S=" + BitConverter.ToString(digest).Replace("-", "");
        }

        private static byte[] Sha1(params byte[][] Data)
        {
            return new SHA1CryptoServiceProvider().ComputeHash(ByteUtils.MergeArrays(Data));
        }

        /// <summary>
        /// With MPPE enabled: MS-CHAP v1 gets MS-CHAP-MPPE-Keys (a zero LAN Manager key and the NT
        /// key, hidden as a User-Password); MS-CHAP v2 gets the server's send and receive start keys
        /// of RFC 3079 as MS-MPPE-Send-Key and MS-MPPE-Recv-Key; both the policy and the types.
        /// </summary>
        private static void SetMPPE(RadiusPacket Packet, string Password, byte[] NTResponse)
        {
            Settings.MPPESettings mppe = Settings.Instance.MPPE;
            if (!mppe.Enabled)
                return;

            if (NTResponse == null)
            {
                Packet.SetAttrib("MS-CHAP-MPPE-Keys", EncryptPass(ByteUtils.MergeArrays(new byte[8], Md4(NtPasswordHash(Password))), Packet.Client.SecretBytes, Packet.Authenticator), true);
            }
            else
            {
                byte[] masterKey = ByteUtils.ArrayPart(Sha1(Md4(NtPasswordHash(Password)), NTResponse, ByteUtils.StringToByte("This is the MPPE Master Key")), 0, 16);
                Packet.SetAttrib("MS-MPPE-Send-Key", HideKey(Packet, StartKey(masterKey, "On the client side, this is the receive key; on the server side, it is the send key.")), true);
                Packet.SetAttrib("MS-MPPE-Recv-Key", HideKey(Packet, StartKey(masterKey, "On the client side, this is the send key; on the server side, it is the receive key.")), true);
            }
            Packet.SetAttrib("MS-MPPE-Encryption-Policy", ByteUtils.uInt2Byte(mppe.Policy), true);
            Packet.SetAttrib("MS-MPPE-Encryption-Types", ByteUtils.uInt2Byte((mppe.MPPE_40 ? 2u : 0) | (mppe.MPPE_128 ? 4u : 0)), true);
        }

        /// <summary>
        /// GetAsymmetricStartKey (RFC 3079 3.4) of 16 octets.
        /// </summary>
        private static byte[] StartKey(byte[] MasterKey, string Magic)
        {
            byte[] pad2 = new byte[40];
            for (int i = 0; i < pad2.Length; i++)
                pad2[i] = 0xF2;
            return ByteUtils.ArrayPart(Sha1(MasterKey, new byte[40], ByteUtils.StringToByte(Magic), pad2), 0, 16);
        }

        /// <summary>
        /// RFC 2548 2.4.2: a salt with its high bit set, then the key's length, the key and zero
        /// padding hidden as a User-Password over the request authenticator and the salt.
        /// </summary>
        private static byte[] HideKey(RadiusPacket Packet, byte[] Key)
        {
            byte[] salt = NewChallenge(2);
            salt[0] |= 0x80;
            return ByteUtils.MergeArrays(salt, EncryptPass(ByteUtils.MergeArrays(new byte[] { (byte)Key.Length }, Key), Packet.Client.SecretBytes, ByteUtils.MergeArrays(Packet.Authenticator, salt)));
        }

        #endregion
    }
}
