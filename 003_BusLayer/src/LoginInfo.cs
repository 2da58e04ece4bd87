/*
 * Holds login, account, service and rate values as public mutable fields with no behaviour, so any
 * code can read or write them directly; strings start empty, numbers at zero, flags false.
 */
using System;

namespace BusLayer
{
    public class LoginInfo
    {
        public string LoginID = string.Empty;
        public string Password = string.Empty;
        public int CustomerID = 0;
        public int MaxConn = 0;
        /// <summary>
        /// Unlike the other fields, EndDate has no initializer, so it holds default(DateTime) until
        /// assigned.
        /// </summary>
        public DateTime EndDate;
        public bool Disable = false;
        public int Connections = 0;
        public decimal Balance = 0;
        public int ServiceID = 0;
        public int EAPType = 0;
        public bool IsVoIP = false;
        public int BillingModel = 0;
        public string DialedNumber = string.Empty;
        /// <summary>
        /// StartTime and EndTime are stored as text rather than DateTime values.
        /// </summary>
        public string StartTime = string.Empty;
        public string EndTime = string.Empty;
        public string IP = string.Empty;
        public decimal MinuteFee = 0;
        public decimal KByteFee = 0;
        public decimal MinuteFee2 = 0;
        public bool ServiceDisable = false;
        public bool EnableSurcharges = false;
        public int MinTime = 0;
        public int MinTime2 = 0;
    }
}
