#define TRACE

using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.Security.Cryptography;

namespace Melretro.RADIUS.Common
{
    /// <summary>
    /// RADIUS packet
    /// </summary>
    public partial class RadiusPacket
    {
        #region Private locals
        private string _UserName;
        private bool _CheckPassword;
        private Enums.PacketType _Code;
        private byte _ID;
        private byte[] _Authenticator;
        private ClientInfo _Client;
        private int _H323VendorID;
        private AttributeCollection _Attributes;
        private bool _IsVoIP;
        #endregion

        #region Public properties
        /// <summary>
        /// Type of packet
        /// </summary>
        public Enums.PacketType Code
        {
            get { return _Code; }
            set { _Code = value; }
        }
        /// <summary>
        /// ID value of packet
        /// </summary>
        public byte ID
        {
            get { return _ID; }
            set { _ID = value; }
        }
        /// <summary>
        /// Authenticator for packet
        /// </summary>
        public byte[] Authenticator
        {
            get { return _Authenticator; }
            set { _Authenticator = value; }
        }
        /// <summary>
        /// Client object
        /// </summary>
        public ClientInfo Client
        {
            get { return _Client; }
            set { _Client = value; }
        }
        /// <summary>
        /// H.323 Vendor ID
        /// </summary>
        public int H323VendorID
        {
            get { return _H323VendorID; }
            set { _H323VendorID = value; }
        }
        /// <summary>
        /// Attributes held in the collection
        /// </summary>
        public AttributeCollection Attributes
        {
            get { return _Attributes; }
            set { _Attributes = value;}
        }
        /// <summary>
        /// Determines if this request is to be treated as VoIP request (SIP/H323)
        /// </summary>
        public bool IsVoIP
        {
            get { return _IsVoIP; }
            set { _IsVoIP = value; }
        }
        /// <summary>
        /// Obtains the user name from the radius packet
        /// </summary>
        public string UserName
        {
            get
            {
                // The name is worked out on first read and cached. A null result is not cached, so
                // the lookup and rules run again on each read; later attribute changes are ignored
                // once a name is found.
                if (_UserName == null)
                    GetUserName();
                return _UserName;
            }
        }
        /// <summary>
        /// Should password verification be performed.
        /// </summary>
        public bool CheckPassword
        {
            get { return _CheckPassword; }
            set { _CheckPassword = value; }
        }
        #endregion

        #region Constructors
        /// <summary>
        /// Creates a RADIUS packet class
        /// </summary>
        /// <param name="code">Type of RADIUS packet</param>
        public RadiusPacket(Enums.PacketType code, byte id)
        {
            ID = id;
            Attributes = new AttributeCollection();

            Code = code;

            // Password checking is on by default. Only a matching user-name exception can turn it
            // off.
            _CheckPassword = true;
        }

        /// <summary>
        /// Creates a RADIUS packet class with its authenticator
        /// </summary>
        public RadiusPacket(Enums.PacketType code, int id, byte[] authenticator) : this(code, (byte)id)
        {
            Authenticator = authenticator;
        }
        #endregion

        /// <summary>
        /// Set an attribute in the RADIUS packet
        /// </summary>
        /// <param name="Attrib">Attribute to be added</param>
        /// <param name="OverWrite">Should attributes of the same type be over written</param>
        public void SetAttrib(Attribute Attrib, bool OverWrite)
        {
            //If this attribute is in the list, then add our values to it
            if (Attributes.Contains(Attrib.Name))
            {
                //Find the attribute with the same name.
                Attribute p = Attributes[Attrib.Name];
                //Check to see if we are overwriting
                if (OverWrite)
                    //Remove all the current values of this attribute
                    p.Values.Clear();
                //Add all the values from our supplied attribute to this one
                foreach (byte[] b in Attrib.Values)
                    p.Values.Add(b);
            }
            else
                Attributes.Add(Attrib.Clone());
        }

        #region Vendor Set Attribute
        /// <summary>
        /// Set a attribute with a VSA
        /// </summary>
        /// <param name="VendorID">Vendor ID</param>
        /// <param name="VSACode">Vendor Sub Attribute Code</param>
        /// <param name="Value">Byte value</param>
        /// <param name="OverWrite">Should attributes of the same type be over written</param>
        public void SetAttrib(int VendorID, int VSACode, byte[] Value, bool OverWrite)
        {
            // The dictionary entry's Values list is changed directly. If GetAttrib
            // does not hand out a fresh object each time, the value lands in shared state, and an
            // unknown code gives null here.
            Attribute a = Dictionary.GetAttrib(VendorID, VSACode);
            a.Values.Add(Value);

            SetAttrib(a, OverWrite);
        }
        /// <summary>
        /// Set a string attribute with a VSA
        /// </summary>
        /// <param name="VendorID">Vendor ID</param>
        /// <param name="VSACode">Vendor Sub Attribute Code</param>
        /// <param name="Value">Byte value</param>
        /// <param name="OverWrite">Should attributes of the same type be over written</param>
        public void SetAttrib(int VendorID, int VSACode, string Value, bool OverWrite)
        {
            Attribute a = Dictionary.GetAttrib(VendorID, VSACode);
            a.Values.Add(ByteUtils.StringToByte(Value));

            SetAttrib(a, OverWrite);
        }
        #endregion

        #region Non Vendor Set Attribute
        /// <summary>
        /// Set a attribute in the RADIUS packet
        /// </summary>
        /// <param name="AttribCode">Radius attribute code</param>
        /// <param name="Value">Value of attribute to be added</param>
        /// <param name="OverWrite">Should attributes of the same type be over written</param>
        public void SetAttrib(Enums.AttributeCodes AttribCode, byte[] Value, bool OverWrite)
        {
            Attribute a = Dictionary.GetAttrib((int)AttribCode);
            a.Values.Add(Value);

            SetAttrib(a, OverWrite);
        }
        /// <summary>
        /// Set a attribute in the RADIUS packet
        /// </summary>
        /// <param name="AttribCode">Radius Attribute code</param>
        /// <param name="Value">Value of attribute to be added</param>
        /// <param name="OverWrite">Should attributes of the same type be over written</param>
        public void SetAttrib(Enums.AttributeCodes AttribCode, string Value, bool OverWrite)
        {
            SetAttrib(AttribCode, ByteUtils.StringToByte(Value), OverWrite);
        }
        /// <summary>
        /// Set a attribute in the RADIUS packet
        /// </summary>
        /// <param name="AttribCode">Radius Attribute code</param>
        /// <param name="Value">Value of attribute to be added</param>
        /// <param name="OverWrite">Should attributes of the same type be over written</param>
        public void SetAttrib(Enums.AttributeCodes AttribCode, uint Value, bool OverWrite)
        {
            SetAttrib(AttribCode, ByteUtils.uInt2Byte(Value), OverWrite);
        }
        #endregion

        #region Non Vendor Set Attribute by Name
        /// <summary>
        /// Set a attribute in the RADIUS packet
        /// </summary>
        /// <param name="Name">Name of the radius attribute</param>
        /// <param name="Value">Value of attribute to be added</param>
        /// <param name="OverWrite">Should attributes of the same type be over written</param>
        public void SetAttrib(string Name, byte[] Value, bool OverWrite)
        {
            Attribute a = Dictionary.GetAttrib(Name);
            a.Values.Add(Value);

            SetAttrib(a, OverWrite);
        }
        /// <summary>
        /// Set a attribute in the RADIUS packet
        /// </summary>
        /// <param name="Name">Name of the radius attribute</param>
        /// <param name="Value">Value of attribute to be added</param>
        /// <param name="OverWrite">Should attributes of the same type be over written</param>
        public void SetAttrib(string Name, string Value, bool OverWrite)
        {
            SetAttrib(Name, ByteUtils.StringToByte(Value), OverWrite);
        }
        /// <summary>
        /// Set a attribute in the RADIUS packet
        /// </summary>
        /// <param name="Name">Name of the radius attribute</param>
        /// <param name="Value">Value of attribute to be added</param>
        /// <param name="OverWrite">Should attributes of the same type be over written</param>
        public void SetAttrib(string Name, uint Value, bool OverWrite)
        {
            SetAttrib(Name, ByteUtils.uInt2Byte(Value), OverWrite);
        }
        #endregion

        #region Get Attribute as String
        /// <summary>
        /// Obtains an attribute of type string from the packet
        /// </summary>
        /// <param name="Code">Attribute code</param>
        /// <returns>The value for the attribute</returns>
        public string GetAttribStringValue(Enums.AttributeCodes Code)
        {
            return GetAttribStringValue(Code, -1);
        }
        /// <summary>
        /// Obtains an attribute of type string from the packet
        /// </summary>
        /// <param name="Name">Name of the radius attribute</param>
        /// <returns>The value for the attribute</returns>
        public string GetAttribStringValue(string Name)
        {
            return GetAttribStringValue(Name, -1);
        }
        /// <summary>
        /// Obtains an attribute of type string from the packet
        /// </summary>
        /// <param name="Name">Name of the radius attribute</param>
        /// <param name="Index">Index of the attribute to obtain</param>
        /// <returns>The value for the attribute</returns>
        public string GetAttribStringValue(string Name, int Index)
        {
            string Value = string.Empty;

            Attribute a = Attributes[Name];
            // Index -1 is passed by the overloads without an index. How it is read is left to
            // Attribute.ToString, ToInteger or Value.
            if (a != null) Value = a.ToString(Index);

            return Value;
        }
        /// <summary>
        /// Obtains an attribute of type string from the packet
        /// </summary>
        /// <param name="Code">Attribute code</param>
        /// <param name="Index">Index of the attribute to obtain</param>
        /// <returns>The value for the attribute</returns>
        public string GetAttribStringValue(Enums.AttributeCodes Code, int Index)
        {
            string Value = string.Empty;

            Attribute a = Attributes[(int)Code];
            if (a != null) Value = a.ToString(Index);

            return Value;
        }
        #endregion

        #region Get Attribute as Uint
        /// <summary>
        /// Obtains an attribute of type integer from the packet
        /// </summary>
        /// <param name="Name">Name of the radius attribute</param>
        /// <param name="Index">Index of the attribute to obtain</param>
        /// <returns>The value for the attribute</returns>
        public uint GetAttribIntegerValue(string Name, int Index)
        {
            // A missing attribute gives 0, which cannot be told apart from a stored zero.
            uint Value = 0;

            Attribute a = Attributes[Name];
            if (a != null) Value = a.ToInteger(Index);

            return Value;
        }
        /// <summary>
        /// Obtains an attribute of type integer from the packet
        /// </summary>
        /// <param name="Code">Code of the radius attribute</param>
        /// <returns>The value for the attribute</returns>
        public uint GetAttribIntegerValue(Enums.AttributeCodes Code)
        {
            return GetAttribIntegerValue(Code, -1);
        }
        /// <summary>
        /// Obtains an attribute of type integer from the packet
        /// </summary>
        /// <param name="Code">Code of the radius attribute</param>
        /// <param name="Index">Index of the attribute to obtain</param>
        /// <returns>The value for the attribute</returns>
        public uint GetAttribIntegerValue(Enums.AttributeCodes Code, int Index)
        {
            uint Value = 0;

            Attribute a = Attributes[(int)Code];
            if (a != null) Value = a.ToInteger(Index);

            return Value;
        }
        #endregion

        #region Get byte attribute value by Name
        /// <summary>
        /// Gets the attribute value based on supplied attribute
        /// </summary>
        /// <param name="Name">Name of the attribute</param>
        /// <returns>byte value of the attribute</returns>
        public byte[] GetAttribValue(string Name)
        {
            return GetAttribValue(Name, -1);
        }
        /// <summary>
        /// Gets the attribute value based on supplied attribute
        /// </summary>
        /// <param name="Name">Name of the attribute</param>
        /// <param name="Index">Index of the attribute to obtain</param>
        /// <returns>byte value of the attribute</returns>
        public byte[] GetAttribValue(string Name, int Index)
        {
            // A missing attribute gives null here, unlike the string getters, which return an
            // empty string.
            byte[] Value = null;

            //Get the attribute
            Attribute a = Attributes[Name];

            //If obtained attribute is not null
            if (a != null)
                Value = a.Value(Index);

            return Value;
        }
        #endregion

        #region Get byte attribute value by Code
        /// <summary>
        /// Gets the attribute value based on supplied attribute
        /// </summary>
        /// <param name="Code">Code of the attribute</param>
        /// <returns>byte value of the attribute</returns>
        public byte[] GetAttribValue(Enums.AttributeCodes Code)
        {
            return GetAttribValue(Code, -1);
        }
        /// <summary>
        /// Gets the attribute value based on supplied attribute
        /// </summary>
        /// <param name="Code">Code of the attribute</param>
        /// <param name="Index">Index of the attribute to obtain</param>
        /// <returns>byte value of the attribute</returns>
        public byte[] GetAttribValue(Enums.AttributeCodes Code, int Index)
        {
            byte[] Value = null;

            //Get the attribute
            Attribute a = Attributes[(int)Code];

            //If obtained attribute is not null
            if (a != null)
                Value = a.Value(Index);

            return Value;
        }
        #endregion

        #region Get attribute values by Name
        /// <summary>
        /// Gets the attribute values based on supplied attribute
        /// </summary>
        /// <param name="Name">Name of the attribute</param>
        /// <returns>List of values with attribute name</returns>
        public List<byte[]> GetAttribValues(string Name)
        {
            // The list returned is the attribute's own list, so changes to it change the packet.
            Attribute p = Attributes[Name];
            if (p == null) return null;
            return p.Values;
        }
        /// <summary>
        /// Gets the attribute values based on supplied attribute
        /// </summary>
        /// <param name="Code">Code of the attribute</param>
        /// <returns>List of values with attribute name</returns>
        public List<byte[]> GetAttribValues(Enums.AttributeCodes Code)
        {
            Attribute p = Attributes[(int)Code];
            if (p == null) return null;
            return p.Values;
        }
        #endregion

        #region Username obtaining
        /// <summary>
        /// Obtains the user name of the user sending the request
        /// </summary>
        public void GetUserName()
        {
            string UserName = null;
            string AttribName = null;

            AttribName = GetUserNameAttribName();
            if (AttribName != null)
                UserName = GetAttribStringValue(AttribName, -1);

            _UserName = UserName;
        }
        /// <summary>
        /// Retreives the attribute name to use based on the configured user name and exclusions
        /// </summary>
        /// <returns>Attribute name from the attributes collection</returns>
        public string GetUserNameAttribName()
        {
            string AttribName = null;
            string msgErr = null;
            Attribute a = null;

            Settings S = Settings.Instance;

            // Exceptions are tried in configured order, and the first match decides both the
            // user-name attribute and CheckPassword. An exception naming an attribute unknown to
            // the dictionary is logged as an error and skipped.
            foreach (Settings.UserNameException un in S.Radius.UserNameExceptions)
            {
                a = Dictionary.GetAttrib(un.EvalAttribute);
                if (a == null)
                {
                    msgErr = string.Format(Localization.Strings.GetString(1296), un.EvalAttribute);
                    S.RadiusLog.WriteEntry(msgErr, System.Diagnostics.EventLogEntryType.Error);
                    continue;
                }

                if (EvaluateAttribute(un.EvalAttribute, un.EvalType, un.EvalValue))
                {
                    AttribName = un.UserNameAttribute;
                    CheckPassword = un.CheckPassword;
                    break;
                }
            }

            // When no exception matches, the configured default attribute is used and
            // CheckPassword keeps its current value.
            if (AttribName == null) AttribName = S.Radius.UserNameAttribute;

            return AttribName;
        }
        /// <summary>
        /// Evaluates a attribute based on type and value to determine if it matches
        /// </summary>
        /// <param name="AttribName">Name of attribute</param>
        /// <param name="EvalType">type of value</param>
        /// <param name="Value">String contents of the attribute to match </param>
        /// <returns>True if match is successful</returns>
        public bool EvaluateAttribute(string AttribName, Enums.EvaluationType EvalType, string Value)
        {
            bool msgMatch = true;
            string msgValue = null;

            //Without an attribute name every packet matches
            if (AttribName == string.Empty)
                return msgMatch;

            // A reserved attribute name compares against the client's IP address instead of a
            // packet attribute.
            if (AttribName == Localization.Strings.GetString(1526))
                msgValue = Client.IP;
            else
                msgValue = GetAttribStringValue(AttribName);

            // GetAttribStringValue returns an empty string for a missing attribute, so an absent
            // attribute is compared as "" rather than failing here.
            if (msgValue == null)
                return false;

            switch (EvalType)
            {
                case Enums.EvaluationType.EqualTo:
                    msgMatch = msgValue == Value;
                    break;
                case Enums.EvaluationType.NotEqualTo:
                    msgMatch = msgValue != Value;
                    break;
                case Enums.EvaluationType.GreaterThan:
                    // The ordering tests compare strings culture-sensitively, not as numbers. For
                    // example "9" counts as greater than "10".
                    msgMatch = msgValue.CompareTo(Value) > 0;
                    break;
                case Enums.EvaluationType.GreaterThanOrEqual:
                    msgMatch = msgValue.CompareTo(Value) >= 0;
                    break;
                case Enums.EvaluationType.LessThan:
                    msgMatch = msgValue.CompareTo(Value) < 0;
                    break;
                case Enums.EvaluationType.LessThanOrEqual:
                    msgMatch = msgValue.CompareTo(Value) <= 0;
                    break;
                case Enums.EvaluationType.Contains:
                    // An empty Value makes Contains, StartsWith and EndsWith always true. An
                    // EvalType with no case leaves the match true.
                    msgMatch = msgValue.IndexOf(Value) != -1;
                    break;
                case Enums.EvaluationType.StartsWith:
                    msgMatch = msgValue.StartsWith(Value);
                    break;
                case Enums.EvaluationType.EndsWith:
                    msgMatch = msgValue.EndsWith(Value);
                    break;
                case Enums.EvaluationType.Exist:
                    msgMatch = Attributes[AttribName] != null;
                    break;
                case Enums.EvaluationType.NotExist:
                    msgMatch = Attributes[AttribName] == null;
                    break;
            }

            return msgMatch;
        }
        #endregion

        #region Remove Last Added Attribute Value
        /// <summary>
        /// Removes the last added attribute in the collection and returns it's value
        /// </summary>
        /// <param name="Name">Name of the attribute to remove the last value for</param>
        /// <returns>value of attribute removed</returns>
        public byte[] RemoveLastAttribValue(string Name)
        {
            Attribute p = Attributes[Name];
            return RemoveLastAttribValue(p);
        }
        /// <summary>
        /// Removes the last added attribute in the collection and returns it's value
        /// </summary>
        /// <param name="Code">Code of the attribute to remove the last value for</param>
        /// <returns>value of attribute removed</returns>
        public byte[] RemoveLastAttribValue(Enums.AttributeCodes Code)
        {
            Attribute p = Attributes[Code];
            return RemoveLastAttribValue(p);
        }
        /// <summary>
        /// Removes the last added attribute in the collection and returns it's value
        /// </summary>
        /// <param name="Attrib">Attribute to remove the last value for</param>
        /// <returns>value of attribute removed</returns>
        public byte[] RemoveLastAttribValue(Attribute Attrib)
        {
            byte[] Value;
            int OrigCount;

            //Check to see if this is the only item
            if (Attrib != null)
            {
                OrigCount = Attrib.Values.Count;

                // An attribute with no values throws here. When it is the last value, the whole
                // attribute is removed, so an empty entry never stays in the collection.
                Value = Attrib.Values[Attrib.Values.Count - 1];

                if (OrigCount == 1)
                    Attributes.Remove(Attrib);
                else
                    Attrib.Values.RemoveAt(Attrib.Values.Count - 1);

                return Value;
            }
            else
                return null;
        }
        #endregion

        /// <summary>
        /// Direction for packet logging
        /// </summary>
        public enum DirectionEnum: int
        {
            /// <summary>
            /// Incoming packet RX
            /// </summary>
            Incoming = 0,
            /// <summary>
            /// Outgoing packet TX
            /// </summary>
            Outgoing
        }


        /// <summary>
        /// Log information regarding the packet if tracing is enabled
        /// </summary>
        /// <param name="Direction">Direction for logging</param>
        /// <param name="IPAddress">Other IP Address</param>
        public void LogPacket(RadiusPacket.DirectionEnum Direction, string IPAddress)
        {
            System.Text.StringBuilder data = new System.Text.StringBuilder();
            string Tabs = string.Empty;
            Enums.PacketType pType;
            string s = string.Empty;
            Attribute attrib = null;

            // The packet type is parsed back from the code's name. A numeric Code value with no
            // enum member fails here.
            pType = (Enums.PacketType)Enum.Parse(typeof(Enums.PacketType), Code.ToString());

            switch (Direction)
            {
                case DirectionEnum.Incoming:
                    data.Append(Localization.Strings.GetString(1564));
                    Tabs = Localization.Strings.GetString(1592);
                    break;
                case DirectionEnum.Outgoing:
                    data.Append(Localization.Strings.GetString(1604));
                    Tabs = Localization.Strings.GetString(1628);
                    break;
            }
            data.Append(pType.ToString() + Localization.Strings.GetString(1636) + ID + Localization.Strings.GetString(1652) + Tabs + Localization.Strings.GetString(1662));
            // BitConverter.ToString throws if Authenticator is null, so a packet must have an
            // authenticator before it is logged.
            data.Append(Localization.Strings.GetString(1698) + BitConverter.ToString(Authenticator) + Localization.Strings.GetString(1732));

            foreach (Attribute a in Attributes)
            {
                //Outgoing packets only log the attributes used in this packet type
                attrib = Dictionary.GetAttrib((int)a.Code);
                // Incoming packets log every attribute. Outgoing ones skip what SendPacket would
                // not encode, so the trace matches the bytes sent. GetAttrib is assumed to return
                // a dictionary entry for every code that is present.
                if (!attrib.UsedIn[pType] && Direction != DirectionEnum.Incoming)
                    continue;

                //Build a string of attribute names with values so you can tell which attribute has what value assigned
                for (int i = 0; i < a.Values.Count; i++)
                {
                    s = a.ToString(i);
                    data.Append(Localization.Strings.GetString(1740) + (int)a.Code + string.Format(Localization.Strings.GetString(1760), Localization.Strings.GetString(1780) + a.Name + Localization.Strings.GetString(1786), ""));
                    if (a.VSACode != 0)
                        data.Append(Localization.Strings.GetString(1792) + a.VendorCode + Localization.Strings.GetString(1812) + a.VSACode);
                    data.Append(Localization.Strings.GetString(1828) + s + Localization.Strings.GetString(1848));
                }
            }

            Trace.WriteLine(new LogEvent(IPAddress, data.ToString()));
            Trace.Flush();
        }
        #region Send Packet
        /// <summary>
        /// Sends the radius packet
        /// </summary>
        /// <param name="SendingSocket">Socket to use for send</param>
        /// <param name="Destination">The outgoing IP address</param>
        public void SendPacket(System.Net.Sockets.Socket SendingSocket, System.Net.IPEndPoint Destination)
        {
            byte[] Header = null;
            byte[] Bytes = null;
            byte[] Attribs = null;
            byte[] VSAAttribByte;
            Enums.PacketType tType;
            bool DoneMessageAuth = false;
            byte[] PacketLengthBytes = null;
            byte[] MessageAuthenticatorAttribute = null;
            byte[] ResponseAuthenticator = null;
            int AttribsLength = 0;

            #region Build packet
            //Packet code and identifier
            Header = new byte[2];
            Header[0] = (byte)Code;
            Header[1] = ID;

            tType = (Enums.PacketType)Enum.Parse(typeof(Enums.PacketType), Code.ToString());

            //Message Authenticator is recalculated and always added last
            if (Attributes.Contains(Enums.AttributeCodes.Message_Authenticator))
            {
                // Any existing Message Authenticator is dropped so the foreach below cannot write
                // it. It is rebuilt at the end of the packet, so its position is known and its
                // value is recomputed over the final bytes.
                Attributes.Remove(Attributes[Enums.AttributeCodes.Message_Authenticator]);
                DoneMessageAuth = true;
            }

            foreach (Attribute At in Attributes)
            {
                // Only attributes allowed for this packet type are encoded. Others stay in the
                // collection but are silently left out of the bytes sent.
                if (At.UsedIn[tType])
                {
                    foreach (byte[] Bt in At.Values)
                    {
                        VSAAttribByte = new byte[2];
                        VSAAttribByte[0] = (byte)At.Code;
                        // Each attribute's length byte counts its own 2 byte header plus the
                        // value. A value longer than 253 bytes does not fit in one byte and would
                        // wrap.
                        VSAAttribByte[1] = (byte)(Bt.Length + 2);
                        if (At.Code == Enums.AttributeCodes.Vendor_Specific)
                        {
                            // A Vendor-Specific attribute adds 6 bytes: a 4 byte vendor ID, then a
                            // sub-type byte and a sub-length byte. For example a 10 byte value
                            // gives an outer length of 10 + 2 + 6 = 18 and an inner length of 12.
                            VSAAttribByte[1] += 6;
                            VSAAttribByte = ByteUtils.MergeArrays(new System.Array[] { VSAAttribByte, ByteUtils.Int2Byte(At.VendorCode), ByteUtils.CreateArray(new byte[] { At.VSACode, (byte)(Bt.Length + 2) }) });
                        }
                        // MergeArrays starts with Attribs as null on the first pass, so it is
                        // expected to skip null entries. Attributes are written in collection
                        // order, and each value of a multi-valued attribute becomes a separate
                        // attribute.
                        Attribs = ByteUtils.MergeArrays(new System.Array[] { Attribs, VSAAttribByte, Bt });
                    }
                }
            }

            if (DoneMessageAuth)
            {
                // The attribute is 18 bytes: type 80, length 18 and a 16 byte value left at zero.
                // The HMAC below must be computed over this zeroed form before the real value is
                // written in.
                MessageAuthenticatorAttribute = new byte[18];
                MessageAuthenticatorAttribute[0] = (byte)Enums.AttributeCodes.Message_Authenticator;
                MessageAuthenticatorAttribute[1] = 18;
                Attribs = ByteUtils.MergeArrays(new System.Array[] { Attribs, MessageAuthenticatorAttribute });

                // The length field is two bytes in network byte order: a 20 byte header plus the
                // attribute bytes. BitConverter gives little-endian bytes on the usual platforms,
                // so the array is reversed. For example 20 + 38 = 58 becomes 0x00 0x3A. The short
                // cast wraps past 32767, so the attribute bytes must stay well under that.
                PacketLengthBytes = BitConverter.GetBytes((short)(20 + Attribs.Length));
                Array.Reverse(PacketLengthBytes);

                //Sign the packet while the Message Authenticator value is still zeroed
                HMACMD5 Hasher = new HMACMD5(Client.SecretBytes);
                // The HMAC-MD5 is keyed with the client's shared secret and covers code, ID,
                // length, the request authenticator and all attributes, with the Message
                // Authenticator's 16 value bytes still zero. The result is then copied into the
                // last 16 bytes of Attribs, which are exactly those value bytes because that
                // attribute was appended last.
                byte[] HashBytes = Hasher.ComputeHash(ByteUtils.MergeArrays(new System.Array[] { Header, PacketLengthBytes, Authenticator, Attribs }));
                Array.Copy(HashBytes, 0, Attribs, Attribs.Length - 16, 16);
            }

            MD5CryptoServiceProvider MD5Hasher = new MD5CryptoServiceProvider();

            if (Attribs != null)
                AttribsLength = Attribs.Length;

            // The length is computed again because the Message Authenticator step may have grown
            // Attribs. AttribsLength stays 0 when no attribute was written.
            PacketLengthBytes = BitConverter.GetBytes((short)(20 + AttribsLength));
            Array.Reverse(PacketLengthBytes);

            // An Access-Request keeps its own authenticator. Every other code gets MD5(code, ID,
            // length, request authenticator, attributes, shared secret), so Authenticator must
            // still hold the request's value at this point.
            if (Code == Enums.PacketType.Access_Request)
                ResponseAuthenticator = Authenticator;
            else
                ResponseAuthenticator = MD5Hasher.ComputeHash(ByteUtils.MergeArrays(new System.Array[] { Header, PacketLengthBytes, Authenticator, Attribs, Client.SecretBytes }));

            // Authenticator is overwritten with the value that was sent. Calling SendPacket a
            // second time on the same packet would hash using this new value instead of the
            // request's.
            Authenticator = ResponseAuthenticator;

            Bytes = ByteUtils.MergeArrays(new System.Array[] { Header, PacketLengthBytes, ResponseAuthenticator, Attribs });
            #endregion

            //Log packet for detailed analysis
            if (Settings.Instance.Log.LogMode.TraceVerbose)
                LogPacket(RadiusPacket.DirectionEnum.Outgoing, Destination.Address.ToString());

            SendingSocket.SendTo(Bytes, Destination);
        }
        #endregion

        #region Packet clone
        /// <summary>
        /// Clone the current packet
        /// </summary>
        /// <returns>RadiusPacket object that is a clone</returns>
        public RadiusPacket Clone()
        {
            // The copy keeps code, ID and authenticator, and gets its own client and attribute
            // collection. The cached user name is not copied and is worked out again.
            RadiusPacket ret = new RadiusPacket(Code, ID, Authenticator);

            ret.H323VendorID = H323VendorID;
            ret.IsVoIP = IsVoIP;
            ret.CheckPassword = CheckPassword;
            ret.Client = Client.Clone();

            //Clone the attributes
            ret.Attributes = Attributes.Clone();

            //Return newly cloned packet
            return ret;
        }
        #endregion

    }
}
