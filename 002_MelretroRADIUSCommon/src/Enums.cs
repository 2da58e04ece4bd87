/*
 * Holds the numeric codes the RADIUS library shares: packet and attribute codes as carried in
 * RADIUS messages, EAP method numbers, accounting status values, and the kinds of rule evaluation
 * and surcharge. Every member has an explicit number, so casting an integer read from a packet
 * gives the matching member directly.
 */
namespace Melretro.RADIUS.Common
{
    namespace Enums
    {
        /// <summary>
        /// These are RADIUS Code field values: 1–5 and 11 cover access and accounting exchanges,
        /// and 40–45 cover Disconnect and CoA exchanges.
        /// </summary>
        public enum PacketType
        {
            Access_Request = 1,
            Access_Accept = 2,
            Access_Reject = 3,
            Accounting_Request = 4,
            Accounting_Response = 5,
            Access_Challenge = 11,
            Disconnect_Request = 40,
            Disconnect_ACK = 41,
            Disconnect_NAK = 42,
            CoA_Request = 43,
            CoA_ACK = 44,
            CoA_NAK = 45
        }

        /// <summary>
        /// The @ prefix lets the C# keyword string be used as a member name.
        /// </summary>
        public enum AttributeTypes
        {
            @string = 0,
            integer = 1,
            ipaddr = 2,
            octets = 3
        }

        /// <summary>
        /// These are RADIUS attribute Type numbers, so each fits in one byte. The list has gaps,
        /// and casting an unlisted number gives an unnamed enum value rather than an error.
        /// </summary>
        public enum AttributeCodes
        {
            User_Name = 1,
            User_Password = 2,
            CHAP_Password = 3,
            NAS_IP_Address = 4,
            NAS_Port = 5,
            Service_Type = 6,
            Framed_IP_Address = 8,
            Reply_Message = 18,
            State = 24,
            Class = 25,
            Vendor_Specific = 26,
            Session_Timeout = 27,
            Called_Station_Id = 30,
            Calling_Station_Id = 31,
            Proxy_State = 33,
            Acct_Status_Type = 40,
            Acct_Input_Octets = 42,
            Acct_Output_Octets = 43,
            Acct_Session_Id = 44,
            Acct_Session_Time = 46,
            Acct_Input_Packets = 47,
            Acct_Output_Packets = 48,
            Acct_Terminate_Cause = 49,
            Acct_Input_Gigawords = 52,
            Acct_Output_Gigawords = 53,
            CHAP_Challenge = 60,
            EAP_Message = 79,
            Message_Authenticator = 80,
            Acct_Interim_Interval = 85,
            Digest_Response_Draft = 206,
            Digest_Attributes_Draft = 207,
        }

        /// <summary>
        /// These are EAP Type field numbers for the three methods listed.
        /// </summary>
        public enum EAPTypes
        {
            MD5_Challenge = 4,
            EAP_TLS = 13,
            MSCHAP_V2 = 29
        }

        /// <summary>
        /// Acct-Status-Type values on the wire.
        /// </summary>
        public enum AcctStatusType
        {
            Start = 1,
            Stop = 2,
            InterimUpdate = 3,
            AccountingOn = 7,
            AccountingOff = 8
        }

        /// <summary>
        /// The values fall into groups: negative numbers for the presence checks, 0–5 for the
        /// ordered comparisons and 20–22 for the text matches.
        /// </summary>
        public enum EvaluationType
        {
            Exist = -1,
            NotExist = -2,
            EqualTo = 0,
            NotEqualTo = 1,
            LessThan = 2,
            LessThanOrEqual = 3,
            GreaterThan = 4,
            GreaterThanOrEqual = 5,
            Contains = 20,
            StartsWith = 21,
            EndsWith = 22
        }

        /// <summary>
        /// Surcharges.SurchargeType: 0 adds the surcharge to both per-minute fees, any other
        /// value charges it once per call.
        /// </summary>
        public enum SurchargeType
        {
            PerMinute = 0,
            PerCall = 1
        }
    }
}
