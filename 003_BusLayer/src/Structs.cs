/*
 * Defines four plain value structs: a surcharge rule, a connected-session record, a custom
 * attribute paired with a comparison, and an accounting record. Each constructor assigns every
 * field, setting those not passed in to zero, false, empty strings or DateTime.MinValue. The
 * structs hold no logic and share no state, and as value types they are copied on assignment.
 */
using System;
using Melretro.RADIUS.Common.Enums;

namespace BusLayer
{
  #region Surcharge
  public struct Surcharge
  {
    public decimal Value;
    public int Type;
    public string EvalName;
    public EvaluationType EvalType;
    public string EvalValue;

    /// <summary>
    /// Stores a surcharge amount and type with a condition: the attribute name to look at, a
    /// comparison kind and the value to compare against. Nothing here evaluates that condition.
    /// </summary>
    public Surcharge(decimal SurchargeValue, int SurchargeType, string EvalAttribName, EvaluationType CompareType, string CompareValue)
    {
      Value = SurchargeValue;
      Type = SurchargeType;
      EvalName = EvalAttribName;
      EvalType = CompareType;
      EvalValue = CompareValue;
    }
  }
  #endregion

  #region ConnectedInfo
  public struct ConnectedInfo
  {
    public string LoginID;
    public string IP;
    public string NasIP;
    public string NASPort;
    public string AcctSessionId;
    public string CalledStationID;
    public DateTime StartTime;
    public decimal Balance;
    public string ServiceStart;
    public string ServiceEnd;
    public decimal MinuteFee;
    public decimal KByteFee;
    public decimal MinuteFee2;
    public DateTime ExpirationDate;
    public int BillingModel;

    public ConnectedInfo(string loginId, string nasIP, string nasPort, string ip, string acctSessID, string callStaID, DateTime startTime)
    {
      LoginID = loginId;
      IP = ip + string.Empty;
      NasIP = nasIP;
      NASPort = nasPort;
      AcctSessionId = acctSessID;
      CalledStationID = callStaID;
      StartTime = startTime;
      // Balance, fees, service window, expiration and billing model are not parameters. They start
      // at zero, empty or DateTime.MinValue and must be filled in after construction.
      Balance = 0;
      ServiceStart = string.Empty;
      ServiceEnd = string.Empty;
      MinuteFee = 0;
      KByteFee = 0;
      MinuteFee2 = 0;
      ExpirationDate = DateTime.MinValue;
      BillingModel = 0;
    }
  }
  #endregion

  #region CustomAttrib
  public struct CustomAttrib
  {
    public string Name;
    public string Value;
    public string EvalName;
    public EvaluationType EvalType;
    public string EvalValue;

    /// <summary>
    /// Uses the same condition triple as Surcharge, but the payload is an attribute name and value
    /// as strings instead of a decimal amount and type.
    /// </summary>
    public CustomAttrib(string AttribName, string AttribValue, string EvalAttribName, EvaluationType CompareType, string CompareValue)
    {
      Name = AttribName;
      Value = AttribValue;
      EvalName = EvalAttribName;
      EvalType = CompareType;
      EvalValue = CompareValue;
    }
  }
  #endregion

  #region AccountingInfo
  public struct AccountingInfo
  {
    // Information from User Profile
    public int CustomerID;
    public string LoginID;
    public string NasIP;
    public string NasPort;
    public string IP;
    public string AcctSessionId;
    public DateTime StartTime;
    public uint TotalTime;
    public ulong InOctets;
    public ulong OutOctets;
    public uint TerminationCause;
    public bool IsVoIP;
    public bool BySeconds;
    public string DialedNumber;
    public int ServiceID;
    public int Bandwidth;
    public decimal KByteFee;
    public int Seconds1;
    public int Seconds2;
    public decimal MinuteFee1;
    public decimal MinuteFee2;
    public bool EnableSurcharges;

    // Information from Server
    public string CallingStationID;

    public AccountingInfo(string loginId, string nasIP, string nasPort, string ip, string acctSessID, DateTime startTime)
    {
      LoginID = loginId;
      NasIP = nasIP;
      NasPort = nasPort;
      // As in ConnectedInfo, appending string.Empty maps a null ip to an empty string.
      IP = ip + string.Empty;
      AcctSessionId = acctSessID;
      StartTime = startTime;
      // CustomerID, usage counters, tariff fields and CallingStationID are not passed in. They
      // start zeroed, false or empty, so callers must set them separately.
      CustomerID = 0;
      TotalTime = 0;
      InOctets = 0;
      OutOctets = 0;
      TerminationCause = 0;
      IsVoIP = false;
      BySeconds = false;
      DialedNumber = string.Empty;
      ServiceID = 0;
      Bandwidth = 0;
      KByteFee = 0;
      Seconds1 = 0;
      Seconds2 = 0;
      MinuteFee1 = 0;
      MinuteFee2 = 0;
      EnableSurcharges = false;
      CallingStationID = string.Empty;

    }
  }
  #endregion

}
