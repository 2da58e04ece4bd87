/*
 * Verifies a signed license string and builds two hexadecimal fingerprints of the local machine
 * from WMI property values. LicenseIsValid splits the license at the last occurrence of a
 * separator string, hashes the leading part with SHA-1, and checks the trailing Base64 signature
 * against an RSA public key imported from XML text. GetOldHardwareHash reads three properties from
 * one WMI class into an MD5 digest. GetNewHardwareHash joins eleven single values fetched through
 * ReadWmiProperty and takes a SHA-1 digest. The public methods make their framework calls through
 * the internal wrappers, which cast their object arguments and forward one call each.
 */
using System;
using System.Management;
using System.Runtime.CompilerServices;
using System.Security.Cryptography;
using System.Text;

namespace Melretro.RADIUS.Common
{
    public partial class Licensing
    {
        /// <summary>
        /// Runs RunStaticInitializer first and then passes the new instance to EDtyLVdgU7vD2eH4Q97,
        /// in that order.
        /// </summary>
        [MethodImpl(MethodImplOptions.NoInlining)]
		public Licensing()
		{
			RunStaticInitializer();
			EDtyLVdgU7vD2eH4Q97(this);
		}

        #region Internal Methods

        /// <summary>
        /// Each wrapper below casts its object arguments to the framework type, so an argument of
        /// the wrong type throws InvalidCastException at the cast. This one returns -1 when b does
        /// not occur in a.
        /// </summary>
        [MethodImpl(MethodImplOptions.NoInlining)]
        internal static int IndexOfLast(object a, object b)
        {
			return ((string)a).LastIndexOf((string)b);
		}

        [MethodImpl(MethodImplOptions.NoInlining)]
        internal static object SubstringFrom(object a, int b)
        {
			return ((string)a).Substring(b);
		}

        [MethodImpl(MethodImplOptions.NoInlining)]
        internal static object FromBase64(object a)
        {
			// Throws FormatException on text that is not valid Base64. LicenseIsValid does not
			// catch it, so a malformed signature tail surfaces as an exception rather than a false
			// result.
			return Convert.FromBase64String((string)a);
		}

        [MethodImpl(MethodImplOptions.NoInlining)]
        internal static object SubstringRange(object a, int b, int o)
        {
			// The second number is a length, not an end index.
			return ((string)a).Substring(b, o);
		}

        [MethodImpl(MethodImplOptions.NoInlining)]
        internal static object GetUtf8Encoding()
        {
			return Encoding.UTF8;
		}

        [MethodImpl(MethodImplOptions.NoInlining)]
        internal static object EncodeToBytes(object a, object b)
        {
			return ((Encoding)a).GetBytes((string)b);
		}

        [MethodImpl(MethodImplOptions.NoInlining)]
        internal static object ComputeHashBytes(object a, object b)
        {
			return ((HashAlgorithm)a).ComputeHash((byte[])b);
		}

        [MethodImpl(MethodImplOptions.NoInlining)]
        internal static object DecodeBytes(object a, object b)
        {
			return ((Encoding)a).GetString((byte[])b);
		}

        [MethodImpl(MethodImplOptions.NoInlining)]
        internal static void ImportXmlKey(object a, object b)
        {
			((AsymmetricAlgorithm)a).FromXmlString((string)b);
		}

        [MethodImpl(MethodImplOptions.NoInlining)]
        internal static void SetSignatureHashAlgorithm(object a, object b)
        {
			((AsymmetricSignatureDeformatter)a).SetHashAlgorithm((string)b);
		}

        [MethodImpl(MethodImplOptions.NoInlining)]
        internal static bool VerifyHashSignature(object a, object b, object o)
        {
			// b is an already computed digest and o the signature bytes. The deformatter needs its
			// hash algorithm set first, otherwise VerifySignature throws.
			return ((AsymmetricSignatureDeformatter)a).VerifySignature((byte[])b, (byte[])o);
		}

        [MethodImpl(MethodImplOptions.NoInlining)]
		internal static bool AlwaysTrue()
		{
			return true;
		}

        [MethodImpl(MethodImplOptions.NoInlining)]
		internal static bool AlwaysFalse()
		{
			return false;
		}

        [MethodImpl(MethodImplOptions.NoInlining)]
        internal static object GetWmiInstances(object a)
        {
			return ((ManagementClass)a).GetInstances();
		}

        [MethodImpl(MethodImplOptions.NoInlining)]
        internal static object GetWmiEnumerator(object a)
        {
			return ((ManagementObjectCollection)a).GetEnumerator();
		}

        [MethodImpl(MethodImplOptions.NoInlining)]
        internal static object GetCurrentObject(object a)
        {
			// Current is only read after MoveNextObject has returned true, which both enumeration
			// loops check first.
			return ((ManagementObjectCollection.ManagementObjectEnumerator)a).Current;
		}

        [MethodImpl(MethodImplOptions.NoInlining)]
        internal static object GetWmiProperty(object a, object b)
        {
			// The indexer yields null for a property that has no value and throws
			// ManagementException for a property name the object lacks.
			return ((ManagementBaseObject)a)[(string)b];
		}

        [MethodImpl(MethodImplOptions.NoInlining)]
        internal static bool MoveNextObject(object a)
        {
			return ((ManagementObjectCollection.ManagementObjectEnumerator)a).MoveNext();
		}

        [MethodImpl(MethodImplOptions.NoInlining)]
        internal static void DisposeObject(object a)
        {
			((IDisposable)a).Dispose();
		}

        [MethodImpl(MethodImplOptions.NoInlining)]
        internal static object ConcatenateParts(object a)
        {
			return string.Concat((string[])a);
		}

        [MethodImpl(MethodImplOptions.NoInlining)]
        internal static object GetAsciiEncoding()
        {
			return Encoding.ASCII;
		}

        [MethodImpl(MethodImplOptions.NoInlining)]
        internal static object ConcatenateTwo(object a, object b)
        {
			return string.Concat((string)a, (string)b);
		}

        [MethodImpl(MethodImplOptions.NoInlining)]
        internal static object BytesToHexString(object a)
        {
			// Produces uppercase hex pairs joined by hyphens, for example bytes 0x0A, 0xFF give
			// "0A-FF". Callers strip the hyphens with SplitByChars and ConcatenateParts.
			return BitConverter.ToString((byte[])a);
		}

        [MethodImpl(MethodImplOptions.NoInlining)]
        internal static object SplitByChars(object a, object b)
        {
			return ((string)a).Split((char[])b);
		}

        [MethodImpl(MethodImplOptions.NoInlining)]
        internal static object GetComposedWmiValue()
        {
			return GetBoardIdentity();
		}

        [MethodImpl(MethodImplOptions.NoInlining)]
        internal static object GetJoinedWmiValues()
        {
			return GetComponentIdentity();
		}

        [MethodImpl(MethodImplOptions.NoInlining)]
        internal static bool StringsEqual(object a, object b)
        {
			// Ordinal value comparison, so null and the empty string do not compare equal.
			return (string)a == (string)b;
		}

        [MethodImpl(MethodImplOptions.NoInlining)]
        internal static object QueryWmiValue(object a, object b)
        {
			return ReadWmiProperty(a, b);
		}

        [MethodImpl(MethodImplOptions.NoInlining)]
        internal static object ConcatenateFour(object a, object b, object o, object s)
        {
			return string.Concat((string)a, (string)b, (string)o, (string)s);
		}

        [MethodImpl(MethodImplOptions.NoInlining)]
		internal static void RunStaticInitializer()
		{
			Bootstrap.Bootstrapper.Warmup();
		}

		#endregion

		#region Public Methods

		[MethodImpl(MethodImplOptions.NoInlining)]
		public static bool LicenseIsValid(string License)
		{
			// Only the last occurrence of the separator counts, so the signed payload may itself
			// contain the separator. With no separator the license is rejected without any crypto
			// work.
			int num = Licensing.IndexOfLast(License, Localization.Strings.vpGMu496b3(1856));
			if (num == -1)
				return false;
			// The signature text starts one character after the separator's first character. For
			// num = 10 it is License.Substring(11).
			byte[] bytes = (byte[])Licensing.FromBase64(Licensing.SubstringFrom(License, num + 1));
			// The signed text runs from index 0 through num inclusive and keeps the separator's
			// first character. For num = 10 that is 11 characters.
			string valueToValidate = (string)Licensing.SubstringRange(License, 0, num + 1);
			SHA1CryptoServiceProvider cryptoServiceProvider = new SHA1CryptoServiceProvider();
			// The digest covers the UTF-8 bytes, so non-ASCII payload characters are hashed as
			// multibyte sequences.
			byte[] rgbHash = (byte[])Licensing.ComputeHashBytes((object)cryptoServiceProvider, Licensing.EncodeToBytes(Licensing.GetUtf8Encoding(), (object)valueToValidate));
			CspParameters parameters = new CspParameters();
			RSACryptoServiceProvider rsaKey = new RSACryptoServiceProvider(parameters);
			// The public key is stored as Base64 of UTF-8 XML, so it is decoded twice before
			// FromXmlString parses it.
			Licensing.ImportXmlKey((object)rsaKey, Licensing.DecodeBytes(Licensing.GetUtf8Encoding(), Licensing.FromBase64(Localization.Strings.vpGMu496b3(1862))));
			RSAPKCS1SignatureDeformatter signatureDeformatter = new RSAPKCS1SignatureDeformatter((AsymmetricAlgorithm)rsaKey);
			// The named algorithm has to match the SHA-1 digest computed above for the signature
			// check to succeed.
			Licensing.SetSignatureHashAlgorithm((object)signatureDeformatter, Localization.Strings.vpGMu496b3(2514));
			// A well-formed but wrong signature gives false.
			return Licensing.VerifyHashSignature((object)signatureDeformatter, (object)rgbHash, (object)bytes);
		}

		[MethodImpl(MethodImplOptions.NoInlining)]
		public static string GetOldHardwareHash()
		{
			ManagementClass managementClass = new ManagementClass(Localization.Strings.vpGMu496b3(2526));
			ManagementObjectCollection instances = (ManagementObjectCollection)Licensing.GetWmiInstances((object)managementClass);
			string property1 = string.Empty;
			string property2 = string.Empty;
			string property3 = string.Empty;
			ManagementObjectCollection.ManagementObjectEnumerator enumerator = (ManagementObjectCollection.ManagementObjectEnumerator)Licensing.GetWmiEnumerator((object)instances);
			try
			{
				// Every instance is visited. A later instance with a non-null value overwrites an
				// earlier one, so the last such instance wins.
				while (Licensing.MoveNextObject((object)enumerator))
				{
					ManagementObject managementObject = (ManagementObject)Licensing.GetCurrentObject((object)enumerator);
					if (Licensing.GetWmiProperty((object)managementObject, Localization.Strings.vpGMu496b3(2550)) != null)
						property1 = Licensing.GetWmiProperty((object)managementObject, Localization.Strings.vpGMu496b3(2578)).ToString();
					if (Licensing.GetWmiProperty((object)managementObject, Localization.Strings.vpGMu496b3(2606)) != null)
						property2 = Licensing.GetWmiProperty((object)managementObject, Localization.Strings.vpGMu496b3(2634)).ToString();
					if (Licensing.GetWmiProperty((object)managementObject, Localization.Strings.vpGMu496b3(2662)) != null)
						property3 = Licensing.GetWmiProperty((object)managementObject, Localization.Strings.vpGMu496b3(2680)).ToString();
				}
			}
			finally
			{
				// Disposes the enumerator even when reading a property throws.
				if (enumerator != null)
					Licensing.DisposeObject((object)enumerator);
			}
			// Each property is followed by its own string-table suffix. A property that was never
			// found stays empty, but its suffix is still included.
			string[] strArray = new string[6]
            {
                property1,
                Localization.Strings.vpGMu496b3(2698),
                property2,
                Localization.Strings.vpGMu496b3(2706),
                property3,
                Localization.Strings.vpGMu496b3(2714)
            };
			// MD5 over the ASCII bytes of the six parts plus one more constant. ASCII turns any
			// non-ASCII character into '?'. The 16-byte digest becomes 32 hex digits.
			byte[] inArray = (byte[])Licensing.ComputeHashBytes((object)new MD5CryptoServiceProvider(), Licensing.EncodeToBytes(Licensing.GetAsciiEncoding(), Licensing.ConcatenateTwo(Licensing.ConcatenateParts((object)strArray), Localization.Strings.vpGMu496b3(2722))));
			object hexString = Licensing.BytesToHexString((object)inArray);
			char[] chArray = new char[1]
            {
                '-'
            };
			// Removing the hyphens turns the 47-character "XX-XX-..." form into 32 characters.
			return (string)Licensing.ConcatenateParts(Licensing.SplitByChars(hexString, (object)chArray));
		}

		[MethodImpl(MethodImplOptions.NoInlining)]
		public static string GetNewHardwareHash()
		{
			// Board identity comes before component identity, with no delimiter between them. The
			// 20-byte SHA-1 digest becomes 40 hex digits once the hyphens are removed.
			byte[] hash = (byte[])Licensing.ComputeHashBytes((object)new SHA1CryptoServiceProvider(), Licensing.EncodeToBytes(Licensing.GetAsciiEncoding(), Licensing.ConcatenateTwo(Licensing.GetComposedWmiValue(), Licensing.GetJoinedWmiValues())));
			object hexString = Licensing.BytesToHexString((object)hash);
			char[] chArray = new char[1]
            {
                '-'
            };
			return (string)Licensing.ConcatenateParts(Licensing.SplitByChars(hexString, (object)chArray));
		}

		#endregion

		#region Private Methods

		[MethodImpl(MethodImplOptions.NoInlining)]
		private static string ReadWmiProperty(object a, object b)
		{
			// Stays empty until an instance supplies a non-empty value, and is returned empty if
			// none does.
			string str1 = string.Empty;
			ManagementClass managementClass = new ManagementClass((string)a);
			ManagementObjectCollection instances = (ManagementObjectCollection)Licensing.GetWmiInstances((object)managementClass);
			ManagementObjectCollection.ManagementObjectEnumerator enumerator = (ManagementObjectCollection.ManagementObjectEnumerator)Licensing.GetWmiEnumerator((object)instances);
			try
			{
				while (Licensing.MoveNextObject((object)enumerator))
				{
					ManagementObject managementObject = (ManagementObject)Licensing.GetCurrentObject((object)enumerator);
					// After a value is found, later instances are skipped but the loop still runs
					// through the enumerator. An empty property value keeps the search going.
					if (Licensing.StringsEqual((object)str1, (object)string.Empty))
					{
						try
						{
							// An exception here, such as a missing property or calling ToString on
							// a null value, is swallowed and that instance is skipped.
							str1 = Licensing.GetWmiProperty((object)managementObject, b).ToString();
						}
						catch
						{
						}
					}
				}
			}
			finally
			{
				if (enumerator != null)
					Licensing.DisposeObject((object)enumerator);
			}
			return str1;
		}

		[MethodImpl(MethodImplOptions.NoInlining)]
		private static string GetBoardIdentity()
		{
			// Four class and property pairs are concatenated in a fixed order with no delimiter.
			// Reordering them changes the resulting hash.
			return (string)Licensing.ConcatenateFour(Licensing.QueryWmiValue(Localization.Strings.vpGMu496b3(2750), Localization.Strings.vpGMu496b3(2774)), Licensing.QueryWmiValue(Localization.Strings.vpGMu496b3(2802), Localization.Strings.vpGMu496b3(2826)), Licensing.QueryWmiValue(Localization.Strings.vpGMu496b3(2866), Localization.Strings.vpGMu496b3(2890)), Licensing.QueryWmiValue(Localization.Strings.vpGMu496b3(2918), Localization.Strings.vpGMu496b3(2942)));
		}

		[MethodImpl(MethodImplOptions.NoInlining)]
		private static string GetComponentIdentity()
		{
			// Seven more pairs. A lookup that finds nothing adds an empty string, so a fingerprint
			// is still produced when some values are unavailable.
			string[] strArray = new string[7]
            {
                (string)Licensing.QueryWmiValue(Localization.Strings.vpGMu496b3(2954), Localization.Strings.vpGMu496b3(2988)),
                (string)Licensing.QueryWmiValue(Localization.Strings.vpGMu496b3(3016), Localization.Strings.vpGMu496b3(3050)),
                (string)Licensing.QueryWmiValue(Localization.Strings.vpGMu496b3(3064), Localization.Strings.vpGMu496b3(3098)),
                (string)Licensing.QueryWmiValue(Localization.Strings.vpGMu496b3(3110), Localization.Strings.vpGMu496b3(3144)),
                (string)Licensing.QueryWmiValue(Localization.Strings.vpGMu496b3(3172), Localization.Strings.vpGMu496b3(3206)),
                (string)Licensing.QueryWmiValue(Localization.Strings.vpGMu496b3(3230), Localization.Strings.vpGMu496b3(3264)),
                (string)Licensing.QueryWmiValue(Localization.Strings.vpGMu496b3(3282), Localization.Strings.vpGMu496b3(3316))
            };
			return (string)Licensing.ConcatenateParts((object)strArray);
		}

		#endregion

	}
}
