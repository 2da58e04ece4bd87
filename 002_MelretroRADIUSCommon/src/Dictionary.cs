using System;
using System.IO;
using System.Diagnostics;
using System.Collections.Generic;

namespace Melretro.RADIUS.Common {
	/// <summary>
	/// Dictionary with attribute information.
	/// Предоставляет доступ к словарю атрибутов.
	/// </summary>
	public class Dictionary {
		/// <summary>
		/// Список всех знакомых атрибутов.
		/// List of all known attributes.
		/// </summary>
		private static AttributeCollection dictionary = new AttributeCollection ();
		/// <summary>
		/// Доступ к словарю атрибутов через свойство Attributes.
		/// </summary>
		public static AttributeCollection Attributes {
			get { return Dictionary.dictionary; }
		}

		/// <summary>
		/// Get new, cloned & configured attribute from dictionary by Name.
		/// </summary>
		/// <param name="Name">Name of attribute in dictionary.</param>
		public static Attribute GetAttrib (string Name) {
			// Returns null when the name is unknown; unlike the code-based overloads no generic
			// definition is made.
			Attribute attrib = null;
			if (Dictionary.dictionary [Name] != null) {
				// A clone is handed out so callers can change it without touching the shared
				// definition.
				attrib = Dictionary.dictionary [Name].Clone();
			}

			if (attrib == null) {
				if (Settings.Instance.Log.LogMode.TraceError) {
					Trace.WriteLine (string.Format ("Dictionary[{0}]:GetAttrib. attribute not found. possibly Vendor-Specific attribute, must find it by code", Name));
				}
			}
			return attrib;
		}

		/// <summary>
		/// Get new, cloned & configured attribute from dictionary by Code or combination of these and packet type.
		/// </summary>
		/// <param name="Code">Code of attribute in dictionary.</param>
		public static Attribute GetAttrib (int Code) {
			Attribute attrib = null;
			if (Dictionary.dictionary[Code] == null) {
				attrib = null;
			} else
			{
				attrib = Dictionary.dictionary [Code].Clone();
			}

			if (attrib == null) {
				// An unknown code gets a generic octets definition named "#" that is allowed in
				// every packet kind, so callers never receive null from this overload.
				attrib = new Attribute ("#", (Enums.AttributeCodes)Code, Enums.AttributeTypes.octets);
				foreach (Enums.PacketType type in Enum.GetValues (typeof(Enums.PacketType))) {
					attrib.UsedIn.Add (type, true);
				}
			}
			
			return attrib;
		}

		/// <summary>
		/// Get new, cloned & configured attribute from dictionary by Code or combination of these and packet type.
		/// </summary>
		/// <param name="Vendor">Code of vendor-specific attribute in dictionary.</param>
		/// <param name="VSACode">Vendor-specific code of vendor-specific attribute in dictionary.</param>
		public static Attribute GetAttrib (int Vendor, int VSACode) {
			Attribute attrib = null;
			if (Dictionary.dictionary[Vendor, VSACode] != null) {
				attrib = Dictionary.dictionary [Vendor, VSACode].Clone();
			}
			
			if (attrib == null) {
				// The vendor code is cast to byte, so values above 255 wrap, e.g. 300 becomes 44.
				attrib = new Attribute ("#", Enums.AttributeCodes.Vendor_Specific, Enums.AttributeTypes.octets, (byte)VSACode, Vendor);
				foreach (Enums.PacketType type in Enum.GetValues (typeof(Enums.PacketType)))
				{
					attrib.UsedIn.Add (type, true);
				}
			}
			return attrib;
		}

		/// <summary>
		/// Get new, cloned & configured attribute from dictionary by Code or combination of these and packet type.
		/// </summary>
		/// <param name="Vendor">Code of vendor-specific attribute in dictionary.</param>
		/// <param name="VSACode">Vendor-specific code of vendor-specific attribute in dictionary.</param>
		/// <param name="Name">Name of vendor-specific attribute in dictionary.</param>
		public static Attribute GetAttrib(int Vendor, int VSACode, string Name)
		{
			Attribute attrib = null;
			// The name takes part in the lookup; when nothing matches, the generic vendor
			// definition carries "#" rather than the given name.
			if (Dictionary.dictionary[Vendor, VSACode, Name] != null)
			{
				attrib = Dictionary.dictionary[Vendor, VSACode, Name].Clone();
			}
			
			if (attrib == null)
			{
				attrib = new Attribute("#", Enums.AttributeCodes.Vendor_Specific, Enums.AttributeTypes.octets, (byte)VSACode, Vendor);
				foreach (Enums.PacketType type in Enum.GetValues(typeof(Enums.PacketType)))
				{
					attrib.UsedIn.Add(type, true);
				}
			}
			return attrib;
		}

		/// <summary>
		/// Загрузка словаря из файла
		/// </summary>
		public static void Load () {
			// The shared list is emptied first, so if the file cannot be opened the dictionary
			// stays empty.
			dictionary.Clear ();

			StreamReader sr = null;
			try {
				sr = new StreamReader (Path.Combine (AppDomain.CurrentDomain.BaseDirectory, "dictionary.acc"));

				string l;
				while ((l = sr.ReadLine ()) != null) {
					l = l.Replace ("\t", " ").Trim ();
					if (l != "") {
						// Any non-empty line whose first character is not "A" is parsed as a
						// definition; lines starting with "A" are skipped. Only "INTEGER" and
						// "VENDOR-SPECIFIC" in field 1 create an attribute; a line with any other
						// value, such as a comment, is skipped too.
						if (l.Substring (0, 1) != "A") { // нужно добавить атрибут в список
							Attribute attrib = null;
							int offset = 0;
							Enums.AttributeTypes types = Enums.AttributeTypes.integer;
							string typestring = TextParser.GetTextParam (l, 1).ToUpper ();

							if (typestring == "INTEGER") {
								// Field 4 is lowercased before parsing, so the type name in the
								// file may use any case.
								types = (Enums.AttributeTypes)Enum.Parse (typeof(Enums.AttributeTypes), TextParser.GetTextParam (l, 4).ToLower ());
								attrib = new Attribute (TextParser.GetTextParam (l, 2), (Enums.AttributeCodes)Enum.Parse (typeof(Enums.AttributeCodes), TextParser.GetTextParam (l, 3)), types);
								offset = 5;
							}
							if (typestring == "VENDOR-SPECIFIC") {
								types = (Enums.AttributeTypes)Enum.Parse (typeof(Enums.AttributeTypes), TextParser.GetTextParam (l, 5).ToLower ());
								// Field order for vendor lines is vendor id (2), name (3), vendor
								// code (4), type (5); Convert.ToByte throws for a vendor code
								// outside 0..255.
								attrib = new Attribute (TextParser.GetTextParam (l, 3), Enums.AttributeCodes.Vendor_Specific, types, Convert.ToByte (TextParser.GetTextParam (l, 4)), Convert.ToInt32 (TextParser.GetTextParam (l, 2)));
								offset = 6;
							}
							if (attrib == null)
								continue;
							// Seven flag fields follow the definition, in this fixed packet-kind
							// order: request, accept, reject, challenge, accounting request,
							// accounting response, CoA. For an INTEGER line they start at field 5,
							// for a VENDOR-SPECIFIC line at field 6.
							attrib.UsedIn.Add (Enums.PacketType.Access_Request, Utilities.ConvBool (TextParser.GetTextParam (l, offset)));
							attrib.UsedIn.Add (Enums.PacketType.Access_Accept, Utilities.ConvBool (TextParser.GetTextParam (l, offset + 1)));
							attrib.UsedIn.Add (Enums.PacketType.Access_Reject, Utilities.ConvBool (TextParser.GetTextParam (l, offset + 2)));
							attrib.UsedIn.Add (Enums.PacketType.Access_Challenge, Utilities.ConvBool (TextParser.GetTextParam (l, offset + 3)));
							attrib.UsedIn.Add (Enums.PacketType.Accounting_Request, Utilities.ConvBool (TextParser.GetTextParam (l, offset + 4)));
							attrib.UsedIn.Add (Enums.PacketType.Accounting_Response, Utilities.ConvBool (TextParser.GetTextParam (l, offset + 5)));
							attrib.UsedIn.Add (Enums.PacketType.CoA_Request, Utilities.ConvBool (TextParser.GetTextParam (l, offset + 6)));
							switch (attrib.Code) {
							// These five codes are also marked as allowed in Disconnect-Request,
							// since the file line has no flag column for that packet kind.
							case Enums.AttributeCodes.User_Name: case Enums.AttributeCodes.NAS_IP_Address: case Enums.AttributeCodes.Framed_IP_Address: case Enums.AttributeCodes.Called_Station_Id: case Enums.AttributeCodes.Acct_Session_Id:
								attrib.UsedIn.Add (Enums.PacketType.Disconnect_Request, true);
								break;
							}

							dictionary.Add(attrib);
						}
					}
				}
			} catch (IOException e) {
				Settings.Instance.LogMessage ("Dictionary:Load. " + Utilities.GetAllErrorMessages (e), EventLogEntryType.Error);
			} finally {
				if (sr != null) {
					sr.Close ();
				}
				sr = null;
			}
		}
	}
}
