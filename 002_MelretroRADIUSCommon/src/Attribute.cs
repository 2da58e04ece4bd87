/*
 * Represents one attribute entry: a code, name and type, optional vendor-specific codes, a
 * per-packet-type flag map, and a list of raw byte values. Text enters through SetValue, which
 * encodes it according to Type and appends it. Values are read back through Value, ToString or
 * ToInteger, which pick one stored entry by index, where -1 means the last one. Type must be set
 * before SetValue is called, because the encoding is chosen from it.
 */
using System;
using System.Collections.Generic;

namespace Melretro.RADIUS.Common
{
    public partial class Attribute
    {
        /// <summary>
        /// Starts empty and has no setter, so entries are added through the UsedIn getter.
        /// </summary>
        private Dictionary<Enums.PacketType, bool> usedIn;
        /// <summary>
        /// Each SetValue call appends a new entry, so one attribute can hold several occurrences;
        /// entries are never replaced.
        /// </summary>
        private List<byte[]> values;
        private Enums.AttributeCodes attributeCode;
        private string attributeName;
        private Enums.AttributeTypes attributeType;
        /// <summary>
        /// Stays zero unless the five-argument constructor is used.
        /// </summary>
        private byte vsaCode;
        private int vendorCode;
        public Enums.AttributeCodes Code
        {
            get
            {
                return attributeCode;
            }
            set
            {
                attributeCode = value;
            }
        }

        public string Name
        {
            get
            {
                return attributeName;
            }
            set
            {
                attributeName = value;
            }
        }

        public Enums.AttributeTypes Type
        {
            get
            {
                return attributeType;
            }
            set
            {
                attributeType = value;
            }
        }

        public byte VSACode
        {
            get
            {
                return vsaCode;
            }
            set
            {
                vsaCode = value;
            }
        }

        public int VendorCode
        {
            get
            {
                return vendorCode;
            }
            set
            {
                vendorCode = value;
            }
        }

        public Dictionary<Enums.PacketType, bool> UsedIn
        {
            get
            {
                return usedIn;
            }
        }

        /// <summary>
        /// Exposes the live list, so callers can add or remove entries directly.
        /// </summary>
        public List<byte[]> Values
        {
            get
            {
                return values;
            }
        }

        public Attribute()
        {
            usedIn = new Dictionary<Enums.PacketType, bool>();
            values = new List<byte[]>();
            // Sets the name to empty and the type to octets, so an attribute built without
            // arguments encodes and decodes its values as hex.
            Initialize();
        }

        public Attribute(string name, Enums.AttributeCodes code, Enums.AttributeTypes type)
        {
            usedIn = new Dictionary<Enums.PacketType, bool>();
            values = new List<byte[]>();
            Initialize();
            Name = name;
            Code = code;
            Type = type;
        }

        /// <summary>
        /// Chains to the three-argument constructor so the collections and defaults exist before
        /// the vendor fields are set.
        /// </summary>
        public Attribute(string name, Enums.AttributeCodes code, Enums.AttributeTypes type, byte vsaCode, int vendorCode) : this(name, code, type)
        {
            VSACode = vsaCode;
            VendorCode = vendorCode;
        }

        private void Initialize()
        {
            attributeName = string.Empty;
            attributeType = Enums.AttributeTypes.octets;
        }

        public Attribute Clone()
        {
            var attribute = new Attribute(Name, Code, Type, VSACode, VendorCode);
            // The new list receives the same byte array references, so the arrays are shared
            // between the original and the clone rather than duplicated.
            var valueEnumerator = Values.GetEnumerator();
            while (valueEnumerator.MoveNext())
            {
                var value = valueEnumerator.Current;
                attribute.Values.Add(value);
            }

            // The keys come from a dictionary and the clone's map starts empty, so Add cannot meet
            // a duplicate key here.
            var usedInEnumerator = UsedIn.Keys.GetEnumerator();
            while (usedInEnumerator.MoveNext())
            {
                var packetType = usedInEnumerator.Current;
                attribute.UsedIn.Add(packetType, UsedIn[packetType]);
            }

            return attribute;
        }

        public byte[] Value(int Index)
        {
            // With no stored values this returns null instead of throwing.
            if (Values.Count == 0)
            {
                return null;
            }

            // For example, with three stored values an Index of -1 becomes 2; other out-of-range
            // indexes throw from the list indexer.
            if (Index == -1)
            {
                Index = Values.Count - 1;
            }

            return Values[Index];
        }

        public void SetValue(string Value)
        {
            byte[] bytes = null;
            // A type not matched below leaves bytes null, and that null is still appended.
            switch (Type)
            {
                case Enums.AttributeTypes.@string:
                {
                    bytes = ByteUtils.StringToByte(Value);
                    break;
                }

                case Enums.AttributeTypes.integer:
                {
                    bytes = ByteUtils.uInt2Byte(Value);
                    break;
                }

                case Enums.AttributeTypes.ipaddr:
                {
                    // Parse throws a FormatException on invalid text; an IPv6 address yields 16
                    // bytes rather than 4.
                    bytes = System.Net.IPAddress.Parse(Value).GetAddressBytes();
                    break;
                }

                case Enums.AttributeTypes.octets:
                {
                    bytes = ByteUtils.HexToByte(Value);
                    break;
                }
            }

            Values.Add(bytes);
            bytes = ByteUtils.RedimPreserve(bytes, 4);
        }

        public string ToString(int Index)
        {
            string text = string.Empty;
            switch (Type)
            {
                case Enums.AttributeTypes.@string:
                {
                    text = ByteUtils.ByteToString(Value(Index));
                    break;
                }

                case Enums.AttributeTypes.integer:
                {
                    uint number = ByteUtils.Byte2uInt(Value(Index));
                    text = number.ToString();
                    break;
                }

                case Enums.AttributeTypes.ipaddr:
                {
                    text = ByteUtils.BytesToIPv4String(Value(Index));
                    break;
                }

                case Enums.AttributeTypes.octets:
                {
                    // BitConverter.ToString writes hyphen-separated hex pairs, so the bytes 0x0A
                    // and 0xFF become "0A-FF".
                    if (Value(Index).Length > 0)
                    {
                        text = BitConverter.ToString(Value(Index));
                    }
                    else
                    {
                        text = string.Empty;
                    }

                    break;
                }
            }

            return text;
        }

        /// <summary>
        /// Only integer attributes convert; every other type throws an InvalidOperationException
        /// naming that type.
        /// </summary>
        public uint ToInteger(int Index)
        {
            if (Type == Enums.AttributeTypes.integer)
            {
                return ByteUtils.Byte2uInt(Value(Index));
            }

            throw new InvalidOperationException("Cannot convert attribute of type " + Type.ToString() + " to integer");
        }
    }
}
