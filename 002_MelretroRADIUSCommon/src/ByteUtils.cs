/*
 * Static helpers for raw byte arrays: concatenating, slicing, XOR-ing, comparing and resizing
 * them, and converting between byte arrays and integers, hex strings, UTF-8 text and dotted IPv4
 * strings. Integer conversions reverse the BitConverter byte order, so arrays hold the most
 * significant byte first on a little-endian host. No state is shared between the methods.
 * HexToByte relies on HexDigitValue for each character, and HexStringMD5 relies on
 * FormatHexString.
 */
using System;
using System.Security.Cryptography;
using System.Text;
namespace Melretro.RADIUS.Common
{
    public class ByteUtils
    {
        /// <summary>
        /// Each element of Args is cast to byte[] by the foreach loops, so an argument that is not
        /// a byte array throws. Null entries are skipped in both passes, so they add no length and
        /// no bytes.
        /// </summary>
        public static byte[] MergeArrays(params Array[] Args)
        {
            var Length = default(int);
            byte[] Arrays;
            var Slen = default(int);
            foreach (byte[] ByteArray in Args)
            {
                if (ByteArray is object)
                {
                    Length += ByteArray.Length;
                }
            }

            // The first pass sized the result exactly, and Slen is the write offset for the second
            // pass.
            Arrays = new byte[Length];
            Slen = 0;
            foreach (byte[] ByteArray in Args)
            {
                if (ByteArray is object)
                {
                    Array.Copy(ByteArray, 0, Arrays, Slen, ByteArray.Length);
                    Slen += ByteArray.Length;
                }
            }

            return Arrays;
        }

        public static byte[] ArrayXOR(byte[] a, byte[] b)
        {
            byte[] c;

            // The result takes the length of a, and b is indexed at the same positions.
            c = new byte[a.Length];

            for (int i = 0, loopTo = a.Length - 1; i <= loopTo; i++)
                c[i] = Convert.ToByte(a[i] ^ b[i]);
            return c;
        }

        /// <summary>
        /// Copies Length bytes starting at StartIndex into a new array, so the range must lie
        /// inside ByteArray.
        /// </summary>
        public static byte[] ArrayPart(byte[] ByteArray, int StartIndex, int Length)
        {
            var Arr = new byte[Length];
            Array.Copy(ByteArray, StartIndex, Arr, 0, Length);
            return Arr;
        }

        public static byte[] CreateArray(params byte[] Args)
        {
            return Args;
        }

        /// <summary>
        /// Two nulls count as equal, and one null against a non-null array does not. Arrays of
        /// different lengths are unequal before any byte is compared.
        /// </summary>
        public static bool AreEqual(byte[] Array1, byte[] Array2)
        {
            int Length, i;
            bool ReturnBoolean;
            if (Array1 is null)
            {
                if (Array2 is null) ReturnBoolean = true; else ReturnBoolean = false;
            }
            else if (Array2 is null) ReturnBoolean = false;
            else
            {
                Length = Array1.Length;
                if (Length != Array2.Length) ReturnBoolean = false;
                else
                {
                    ReturnBoolean = true;
                    for (i = 0; i <= Length - 1; i++)
                    {
                        if (Array1[i] != Array2[i]) // If any of the corresponding Bytes are different, break the loop
                        {
                            ReturnBoolean = false;
                            break;
                        }
                    }
                }
            }

            return ReturnBoolean;
        }

        public static int Byte2int(byte[] ByteArray)
        {
            // The input is cloned before reversing so the caller's array is left unchanged. For
            // example, {0,0,1,2} becomes {2,1,0,0}, which reads as 258 on a little-endian host.
            var NByteArray = (byte[])ByteArray.Clone();
            Array.Reverse(NByteArray);
            return BitConverter.ToInt32(NByteArray, 0);
        }

        public static uint Byte2uInt(byte[] ByteArray)
        {
            var NByteArray = (byte[])ByteArray.Clone();
            Array.Reverse(NByteArray);
            return BitConverter.ToUInt32(NByteArray, 0);
        }

        public static byte[] Int2Byte(int Value)
        {
            // GetBytes always yields four bytes here, and the reversal puts the most significant
            // byte first, so 258 becomes {0,0,1,2} on a little-endian host.
            var ReturnBytes = BitConverter.GetBytes(Value);
            Array.Reverse(ReturnBytes);
            return ReturnBytes;
        }

        public static byte[] uInt2Byte(uint Value)
        {
            var ReturnBytes = BitConverter.GetBytes(Value);
            Array.Reverse(ReturnBytes);
            return ReturnBytes;
        }

        public static byte[] uInt2Byte(string Value)
        {
            // uint.Parse throws on text that is not a number or that falls outside the uint range.
            var ReturnBytes = BitConverter.GetBytes(uint.Parse(Value));
            Array.Reverse(ReturnBytes);
            return ReturnBytes;
        }

        public static byte[] HexToByte(string hex)
        {
            char[] Ca;
            var Hlen = default(int);
            byte[] Bytes = null;
            // Odd-length input returns null instead of throwing, while an invalid character later
            // throws from HexDigitValue.
            if (hex.Length % 2 != 0)
            {
                {
                    return null;
                }
            }
            else
            {
                // For example, "0aFF" becomes "0aff", and each pair of digits gives one byte,
                // producing {10,255}.
                Ca = hex.ToLower().ToCharArray();
                Hlen = Ca.Length;
                Bytes = new byte[Hlen / 2];

                // ASCII to raw
                for (var I = 0; I < Hlen; I += 2)
                    Bytes[I / 2] = Convert.ToByte(HexDigitValue(Ca[I]) * 16 + HexDigitValue(Ca[I + 1]));
            }

            return Bytes;
        }

        /// <summary>
        /// Maps one hex digit to 0 to 15 by subtracting the character code of the start of its
        /// range and adding the offset. For example, 'a' minus 87 gives 10.
        /// </summary>
        private static byte HexDigitValue(char a)
        {
            byte b;
            if (a >= '0' & a <= '9')
            {
                b = (byte)(a - 48);
            }
            else if (a >= 'a' & a <= 'f')
            {
                b = (byte)(a - 87);
            }
            else if (a >= 'A' & a <= 'F')
            {
                b = (byte)(a - 55);
            }
            else
            {
                throw new ArgumentException("Byte2Hex: Invalid hex char", a.ToString());
            }

            return b;
        }

        public static string HexStringMD5(string Value)
        {
            MD5CryptoServiceProvider MD5;
            MD5 = new MD5CryptoServiceProvider();
            // The text is ASCII-encoded before hashing, and the 16-byte digest comes back as 32
            // lowercase hex characters.
            return FormatHexString(MD5.ComputeHash(Encoding.ASCII.GetBytes(Value)));
        }

        public static string FormatHexString(byte[] Value)
        {
            // BitConverter writes bytes as uppercase pairs joined by dashes, so the dashes are
            // removed and the result is lowercased: {10,255} becomes "0aff".
            return BitConverter.ToString(Value).Replace("-", "").ToLower();
        }

        public static byte[] StringToByte(string Value)
        {
            return Encoding.UTF8.GetBytes(Value);
        }

        public static string ByteToString(byte[] Value)
        {
            return Encoding.UTF8.GetString(Value);
        }

        /// <summary>
        /// Copies as many bytes as fit, so growing zero-pads and shrinking truncates. For example,
        /// {1,2,3} resized to 5 gives {1,2,3,0,0}.
        /// </summary>
        public static byte[] RedimPreserve(byte[] array, int NewSize)
        {
            var newArray = new byte[NewSize];
            Array.Copy(array, newArray, Math.Min(array.Length, newArray.Length));
            return newArray;
        }

        public static string BytesToIPv4String(byte[] Value)
        {
            string[] IP;
            if (Value.Length == 4)
            {
                IP = new string[7];
                IP[0] = Value[0].ToString();
                IP[1] = ".";
                IP[2] = Value[1].ToString();
                IP[3] = ".";
                IP[4] = Value[2].ToString();
                IP[5] = ".";
                IP[6] = Value[3].ToString();
            }
            else
            {
                return null;
            }

            return string.Concat(IP);
        }
    }
}
