/*
 * Implements the business rules of a RADIUS server. It decides whether an access request is
 * accepted, using the user's login and billing record. It records accounting start, stop and
 * interim packets and charges each finished session to the customer's balance. Periodic callbacks
 * close stale sessions, send Disconnect-Request and CoA-Request packets to NAS clients, and email
 * balance and service-end notices. The per-packet handlers are gated by
 * Settings.Instance.BusLayerCode and may log the packet first. Every read and write goes through
 * the one DataAccess instance. AllowedSeconds and CheckSurcharges are shared by authorization,
 * interim checks, stop charging and maintenance.
 */
using System;
using System.Collections.Specialized;
using Melretro.RADIUS.Common;
using Melretro.RADIUS.Common.Enums;
using System.Net;
using System.Net.Sockets;
using System.Diagnostics;
using System.Net.Mail;
using System.Collections.Generic;
using System.Xml;
using Attribute = Melretro.RADIUS.Common.Attribute;

namespace BusLayer
{
	public class Business: IBusiness
	{
		#region private var
						
		/// <summary>
		/// Every database read and write in this class goes through this instance, which is created
		/// with the object.
		/// </summary>
		private DataAccess DAL = new DataAccess();

		/// <summary>
		/// Names of the H.323 attributes read from accounting packets. The values returned for them
		/// include the "name=" prefix, which is why the comparisons below prepend it.
		/// </summary>
		private const string h323_call_origin = "h323-call-origin";
		private const string h323_call_type = "h323-call-type";
		private const string h323_conf_id = "h323-conf-id";
		/// <summary>
		/// Static, so all instances share one identifier sequence for outgoing Disconnect and CoA
		/// packets. Each send increments it first and resets it to 0 once it passes 254, so the
		/// next sends use 0, 1, 2 and so on.
		/// </summary>
		private static int PacketID;
		
		#endregion

		#region IBusiness Members

		//-------------------
		public int Authenticate(RadiusPacket Packet)
		{
			// checking service code
			if (Settings.Instance.BusLayerCode == 0)
				return 0;


			//logging
			if ((Settings.Instance.Radius.PacketLog & Settings.PacketLogType.Authentication) == Settings.PacketLogType.Authentication)
				this.LogPacket(Packet, string.Empty);


			LoginInfo li = new LoginInfo ();
			li.LoginID = Packet.UserName;
			li.DialedNumber = Packet.GetAttribStringValue("Called-Station-Id", -1);

			li = DAL.GetLoginInfo (li.LoginID, li.DialedNumber);
			
			Packet.IsVoIP = li.IsVoIP;
			
			// A stored LoginID that differs from the packet's user name, compared
			// case-sensitively, is treated as an unknown user. The checks below run in a fixed
			// order, and the first failing one sets Reply-Message and decides the result.
			if (li.LoginID != Packet.UserName)
			{
				// Invalid User
				Packet.SetAttrib(AttributeCodes.Reply_Message, "Invalid User", true);
				// 0 rejects and 1 accepts. Other values come only from Security.CheckPassword and
				// are passed back unchanged.
				return 0;
			}
			
			if (li.ServiceID == 0)
			{
				// No Service Assigned
				Packet.SetAttrib(AttributeCodes.Reply_Message, "No Service Assigned", true);
				return 0;
			}
			
			// The password is checked only when the packet asks for it. VoIP requests are checked
			// only if VoIP.Check_Password is set.
			if (Packet.CheckPassword)
			{
				if (!Packet.IsVoIP || Settings.Instance.VoIP.Check_Password)
				{
					Security sec = new Security();
					// The stored EAP type is turned into EAPTypes through its string form.
					// Enum.Parse throws if that string is neither a member name nor a number.
					int Result =  sec.CheckPassword(Packet, li.LoginID, li.Password, (EAPTypes)
						Enum.Parse(typeof(EAPTypes), li.EAPType.ToString()));
					sec = null;

					// Because the password is checked here, a wrong password is reported before
					// disabled, expired or out-of-credit states.
					if (Result != 1) return Result;
				}
			}

			//account disabled
			if (li.Disable)
			{
				// Account Disabled
				Packet.SetAttrib(AttributeCodes.Reply_Message, "Account Disabled", true);
				return 0;
			}

			//check expirations
			if (DateTime.Now > li.EndDate)
			{
				// EndDate is compared as a full date and time, so the account expires at that
				// exact moment rather than at the end of the day.
				Packet.SetAttrib(AttributeCodes.Reply_Message, "Account Expired", true);
				return 0;
			}
			
			//service disabled
			if (li.ServiceDisable)
			{
				Packet.SetAttrib(AttributeCodes.Reply_Message, "Service is Disabled", true);
				return 0;
			}

			//max connections
			if ((Packet.GetAttribIntegerValue(AttributeCodes.Service_Type) != 8) &&
				(li.Connections >= li.MaxConn))
			{
				// Exceeding Concurrent Connections
				Packet.SetAttrib(AttributeCodes.Reply_Message, "Exceeding Concurrent Connections", true);
				// Packets whose Service-Type is 8 skip this limit; the credit check below exempts
				// them the same way.
				return 0;
			}
			
			//Get Time and check periods, and surcharges
			TimeSpan NowTime = DateTime.Now.TimeOfDay;
			// Only the time of day of the stored period strings is used. An unparsable string
			// throws FormatException.
			TimeSpan StartTime = DateTime.Parse(li.StartTime).TimeOfDay;
			TimeSpan EndTime = DateTime.Parse(li.EndTime).TimeOfDay;

			// Period 1 applies between StartTime and EndTime inclusive, and period 2 at all other
			// times.
			byte CurrentPeriod = this.GetCurrentPeriod(StartTime, EndTime);
			decimal CurrentFee = (CurrentPeriod == 1) ? li.MinuteFee : li.MinuteFee2;
			// A negative fee marks the current period as barred. A zero fee is allowed and means
			// free.
			if (CurrentFee < 0)
			{
				Packet.SetAttrib(AttributeCodes.Reply_Message, "Service not allowed in this Period.", true);
				return 0;
			}

			decimal SurCharges = 0;

			// CheckSurcharges may add per-minute surcharges to li.MinuteFee and li.MinuteFee2 and
			// total the per-call ones in SurCharges. CurrentFee was read before this call, so the
			// minimum-credit amount below uses the fee without per-minute surcharges, while
			// Session-Timeout uses the raised fees.
			if (li.EnableSurcharges)
				this.CheckSurcharges(Packet, ref li.ServiceID, ref li.MinuteFee, ref li.MinuteFee2, ref SurCharges);


			//post-paid, thus session-timeout must have value
			if (li.BillingModel == 1)
			{
				//check amount
				decimal Amount = 0;

				//by minute or second
				decimal Factor = 1;
				// With BySeconds the per-minute fee is divided by 60, so the minimum time counts
				// seconds. Otherwise the whole minute fee is multiplied by it.
				if (Settings.Instance.Radius.BySeconds) Factor = 60;

				int Seconds = (CurrentPeriod == 1) ? li.MinTime : li.MinTime2;
					
				// Example: CurrentFee = 0.60 per minute, BySeconds set, MinTime = 120 gives 0.60 / 60 *
				// 120 = 1.20, plus the KByte fee and per-call surcharges. This is the least credit
				// needed to let the session start.
				Amount = CurrentFee / Factor * Seconds + li.KByteFee + SurCharges;


				// The credit check applies only to BillingModel 1.
				if (li.Balance < Amount)
				{
					if (Packet.GetAttribIntegerValue(AttributeCodes.Service_Type) != 8)
					{
						Packet.SetAttrib(AttributeCodes.Reply_Message, "Insufficient Credit", true);

						// insufficient credit

						return 0;
					}
				}
			}


			//Session-Timeout
			decimal Balance = li.Balance - SurCharges;
			// Per-call surcharges are paid out of the balance before any time is granted, and the
			// result is kept at zero or more.
			if (Balance < 0)
				Balance = 0;

			// A Session-Timeout is sent for BillingModel 1, or when either period is barred so the
			// session stops at its start. Balance and NowTime are passed by ref, so AllowedSeconds
			// lowers Balance by the cost of each full period it walks through. The VoIP credit
			// values below are built from that lowered Balance.
			if ((li.BillingModel == 1) ||
				((li.MinuteFee < 0) || (li.MinuteFee2 < 0)))
			{
				if ((li.MinuteFee != 0) || (li.MinuteFee2 != 0))
					Packet.SetAttrib("Session-Timeout", this.AllowedSeconds(
						ref Balance, ref NowTime, StartTime, 
						EndTime, li.MinuteFee, li.MinuteFee2), true);
			}

			//check for interim interval
			if (Settings.Instance.Radius.Acct_Interim_Interval >= 60)
				Packet.SetAttrib("Acct-Interim-Interval",
					Settings.Instance.Radius.Acct_Interim_Interval,true);

			//VoIP
			if (Packet.IsVoIP)
			{
				// The two H.323 credit values go only to packets that carry an H.323 vendor id,
				// and only for BillingModel 1.
				if (Packet.H323VendorID != 0)
				{
					if (li.BillingModel == 1)
					{
						string CalledNo = Packet.GetAttribStringValue("Called-Station-Id");
						// With no called number the remaining money is sent, such as 12.5 giving
						// "h323-credit-amount=12.50". Otherwise minutes become seconds: Balance
						// 5.00 at MinuteFee 0.50 gives 10 minutes, sent as "h323-credit-time=600".
						if (CalledNo == string.Empty)
						{
							//h323-credit-amount=100.00
							Packet.SetAttrib(Packet.H323VendorID, 101, "h323-credit-amount=" + Balance.ToString("####.00"), true);
						}
						//no VSA h323-credit-time 
						else if (li.MinuteFee > 0)
						{
							//h323-credit-time=3600
							Packet.SetAttrib(Packet.H323VendorID, 102, "h323-credit-time=" + ((Balance/li.MinuteFee)*60).ToString("####"), true);
						}
					}
				}
			}
			
			//fixed IP
			if (li.IP != string.Empty)
			{
				// A fixed address from the login record is returned as Framed-IP-Address, built
				// from the dictionary definition so that SetValue converts the text into the
				// attribute's type.
				Attribute attrib = Dictionary.GetAttrib((byte)AttributeCodes.Framed_IP_Address);
				attrib.SetValue(li.IP);
				Packet.SetAttrib(attrib, true);
				attrib = null;
			}
			
			//custom attributes
			if (Settings.Instance.Radius.EnableCustomAttributes)
			{
				// Custom attributes are chosen for the service, the customer and the current
				// period, then filtered by each one's condition against this request.
				HybridDictionary AttributeCol = DAL.LoadCustomAttribs(
					li.ServiceID,li.CustomerID, CurrentPeriod, false);
				Packet = this.AddCustomAttributes(Packet, AttributeCol);
			
			}

			return 1; //accept
			//>0: Return code
			//<0: Error code
			
		}
		
		//-------------------
		/// <summary>
		/// Accounting StartTime Packet is from Client
		/// signal the creation of a 'connected' status
		/// </summary>
		/// <param name="Packet"></param>
		public void AccountingStart(RadiusPacket Packet)
		{
			// checking service code
			if ((Settings.Instance.BusLayerCode & 1) != 1)
				return;

			//logging
			if ((Settings.Instance.Radius.PacketLog & Settings.PacketLogType.AccountingStart) == Settings.PacketLogType.AccountingStart)
				this.LogPacket(Packet, "");

			if (Packet.UserName == null)
			{
				// Packets without a user name are only logged as errors; nothing is recorded for
				// them.
				Utilities.WriteTraceLogError(new LogEvent(Packet.Client.IP, 
					"UserID not present in packet."));
				return;
			}

			// A VoIP start is recorded only when its call type and call origin match the
			// configured values. Both sides are lowercased, so case does not matter.
			if (Packet.IsVoIP)
			{
				string CallType = Packet.GetAttribStringValue(h323_call_type).ToLower();
				string CallOrigin = Packet.GetAttribStringValue(h323_call_origin).ToLower();
				if (CallType != ("h323-call-type=" + Settings.Instance.VoIP.Call_Type.ToLower()))
				{
					Trace.WriteLineIf(Settings.Instance.Log.LogMode.TraceWarning, new LogEvent (Packet.Client.IP, 
						"<ClientIP> --> VoIP: Stop Packet was ignored. " + Packet.GetAttribStringValue(h323_call_type)));
					return;
				}

				if (CallOrigin != ("h323-call-origin=" + Settings.Instance.VoIP.Call_Origin.ToLower()))
				{
					Trace.WriteLineIf(Settings.Instance.Log.LogMode.TraceWarning, new LogEvent(Packet.Client.IP, 
						"<ClientIP> --> VoIP: Stop Packet was ignored. " + Packet.GetAttribStringValue(h323_call_origin)));
					return;
				}

				// Both branches record the same connected entry, stamped with the current time as
				// its start.
				ConnectedInfo Info = CreateConnectedInfo(Packet);
				DAL.SetConnectedInfo(Info);
				return;
			}
							
			ConnectedInfo Info1 = CreateConnectedInfo(Packet);
			DAL.SetConnectedInfo(Info1);

		}
		
		//-------------------
		/// <summary>
		/// Accounting Stop Packet
		/// calculate the amount of credit to deduct from account
		/// signal the removal of 'connected' status
		/// </summary>
		/// <param name="Packet"></param>
		public void AccountingStop(RadiusPacket Packet)
		{			
			// checking service code
			if ((Settings.Instance.BusLayerCode & 1) != 1) return;

			//logging
			if ((Settings.Instance.Radius.PacketLog & Settings.PacketLogType.AccountingStop) == Settings.PacketLogType.AccountingStop)
				this.LogPacket(Packet, "");

			if (Packet.UserName == null)
			{
				Utilities.WriteTraceLogError(new LogEvent(Packet.Client.IP, 
					"UserID not present in packet."));
				return;
			}
			
			// The stop record combines the session keys, usage counters and station ids from the
			// packet.
			AccountingInfo Info = CreateAccountingInfo(Packet);
			AddUsageInfo(Packet, ref Info);
			Info.CallingStationID = Packet.GetAttribStringValue("Calling-Station-Id");
			Info.DialedNumber = Packet.GetAttribStringValue("Called-Station-Id");

			
			// The connected entry is removed before the VoIP filters run. A VoIP stop whose call
			// type, origin or disconnect cause is filtered out therefore still ends the session,
			// but it is never charged.
			DAL.SetDisconnect(Info);
			
			//VoIP
			if (Packet.IsVoIP)
			{
				string CallType = Packet.GetAttribStringValue(h323_call_type).ToLower();
				string CallOrigin = Packet.GetAttribStringValue(h323_call_origin).ToLower();
				if (CallType != ("h323-call-type=" + Settings.Instance.VoIP.Call_Type.ToLower()))
				{
					Trace.WriteLineIf(Settings.Instance.Log.LogMode.TraceWarning, new LogEvent (Packet.Client.IP, 
						"<ClientIP> --> VoIP: Stop Packet was ignored. " + Packet.GetAttribStringValue(h323_call_type)));
					return;
				}

				if (CallOrigin != ("h323-call-origin=" + Settings.Instance.VoIP.Call_Origin.ToLower()))
				{
					Trace.WriteLineIf(Settings.Instance.Log.LogMode.TraceWarning, new LogEvent(Packet.Client.IP, 
						"<ClientIP> --> VoIP: Stop Packet was ignored. " + Packet.GetAttribStringValue(h323_call_origin)));
					return;
				}

				// IsVoIP is set on the record only when both VoIP filters have passed.
				Info.IsVoIP = Packet.IsVoIP;
			}

			//check for billable causes
			if (Packet.IsVoIP && Settings.Instance.VoIP.Disconnect_Causes_Charged != string.Empty)
			{
				string Disconnect_Cause = Packet.GetAttribStringValue("h323-disconnect-cause");
				bool Found = false;
				// A stop with no disconnect cause is still charged. Only a cause that appears in
				// none of the semicolon-separated configured values skips charging.
				if (Disconnect_Cause != string.Empty)
				{
					// With Disconnect_Causes_Charged set to "10; 11", the split gives "10" and "
					// 11". After Trim, a packet value of "h323-disconnect-cause=11" matches; this
					// comparison is case-sensitive.
					foreach (string s in Settings.Instance.VoIP.Disconnect_Causes_Charged.Split(new char[] {';'}))
					{
						if (Disconnect_Cause == "h323-disconnect-cause=" + s.Trim())
						{
							Found = true;
							break;
						}
					}
					if (! Found)
					{
						Trace.WriteLineIf(Settings.Instance.Log.LogMode.TraceWarning, new LogEvent(Packet.Client.IP, 
							"<ClientIP> --> VoIP: Stop Packet not logged. " + Disconnect_Cause));
						return;
					}
				}
			}

			//calculate charges
			DAL.SetStop(ref Info);

			//no charge, not necesary to continue, log user.
			if (Info.TotalTime == 0) return;

			// SetStop receives Info by ref. TotalTime, CustomerID, the fees, Seconds1, Seconds2
			// and Bandwidth read from here on are the values charging depends on.
			if (Info.CustomerID == 0) return;
				//unknown user
			//calculate charges
			if ((Info.MinuteFee1 + Info.MinuteFee2 + Info.KByteFee > 0) ||
				Info.EnableSurcharges)
			{
				decimal SurCharges = 0;

				if (Info.EnableSurcharges)
					this.CheckSurcharges(Packet, ref Info.ServiceID, ref Info.MinuteFee1, 
						ref Info.MinuteFee2, ref SurCharges);
				
				decimal Factor = 1;
				//by minute or seconds
				if (Settings.Instance.Radius.BySeconds) Factor = 60;

				// Example with BySeconds: SurCharges 0.25, MinuteFee1 0.60 over 90 seconds gives
				// 0.90, and KByteFee 0.01 times Bandwidth 100 gives 1.00, for a total of 2.15.
				decimal Amount = SurCharges + 
					(Info.MinuteFee1/Factor * Info.Seconds1) +
					(Info.MinuteFee2/Factor * Info.Seconds2) +
					(Info.KByteFee * Info.Bandwidth);

				//post-paid, thus this is an update balance
				DAL.UpdateBalance(Info.CustomerID, Amount);
			}
		}
		
		//-------------------
		/// <summary>
		/// Accounting Alive Packets are usage info and part of START and STOP.
		/// - usage info
		/// - checking disconnected users
		/// </summary>
		/// <param name="Packet"></param>
		public void AccountingOther(RadiusPacket Packet)
		{
			// checking service code
			if ((Settings.Instance.BusLayerCode & 1) != 1)
				return;

			//logging
			if ((Settings.Instance.Radius.PacketLog & Settings.PacketLogType.AccountingOther) == Settings.PacketLogType.AccountingOther)
				this.LogPacket(Packet, "");

			// The raw Acct-Status-Type bytes become a number, which is matched against the enum
			// values cast to byte.
			uint StatusType = ByteUtils.Byte2uInt(Packet.GetAttribValue("Acct-Status-Type"));

			switch (StatusType)
			{
					//interim-update
				case (byte)AcctStatusType.InterimUpdate:
					
					AccountingInfo Info = CreateAccountingInfo(Packet);
					AddUsageInfo(Packet, ref Info);

					// Usage is stored at each interim update. The disconnect and CoA checks below
					// are optional extras.
					DAL.SetInterim(Info);

					if (Settings.Instance.Radius.Enable_Disconnect_Message || Settings.Instance.Radius.Enable_CoA_Request)
					{
						// The NAS is looked up by the NAS-IP-Address in the packet; a client with
						// no entry stops processing for this packet.
						ClientInfo Client = Settings.Instance.Clients.GetClient(Info.NasIP);
						if (Client == null)
						{
							Utilities.WriteTraceLogError(new LogEvent(Info.NasIP, 
								"Cannot find a Secret for this Client: <ClientIP>"));
							return;
						}

						//fix for std. CoA - Cisco
						if (Client.IncomingPort == 0)
							return;

						// Reached only when the client has a nonzero IncomingPort, the port that
						// Disconnect and CoA packets are sent to. The login is reloaded so that
						// balance, fees, dates and the service window are current.
						LoginInfo li = DAL.GetLoginInfo (Packet.UserName, Packet.GetAttribStringValue("Called-Station-Id"));

						ConnectedInfo ci = new ConnectedInfo ();

						ci.AcctSessionId = Info.AcctSessionId;

						ci.CalledStationID = li.DialedNumber;

						ci.IP = Info.IP;
						
						ci.LoginID = Info.LoginID;

						ci.NasIP = Info.NasIP;

						ci.NASPort = Info.NasPort;
				
						ci.StartTime = Info.StartTime;
						
						ci.ServiceEnd = li.EndTime;

						ci.ServiceStart = li.StartTime;
						
						// An expired account is disconnected whatever its balance, and no further
						// checks run.
						if (li.EndDate <= DateTime.Now)
						{
							this.SendDisconnectMessage(ci, Client);
							return;
						}



						if (Settings.Instance.Radius.Enable_Disconnect_Message)
						{
							if ((li.BillingModel == 1) ||
								((li.MinuteFee < 0) || (li.MinuteFee2 < 0)))
							{
								if ((li.MinuteFee != 0) || (li.MinuteFee2 != 0))
								{
									//check balance so that user can be timeout off
									decimal Balance	= li.Balance;
									// The session start is rebuilt as now minus the reported
									// session time. At 14:10:00 with TotalTime 600, it becomes
									// 14:00:00, so AllowedSeconds walks the periods from the time
									// the session began.
									Info.StartTime	= DateTime.Now.AddSeconds(
										-Convert.ToInt64(Info.TotalTime));
									TimeSpan CurrentTime = Info.StartTime.TimeOfDay;
									TimeSpan StartTime = DateTime.Parse(li.StartTime).TimeOfDay;
									TimeSpan EndTime = DateTime.Parse(li.EndTime).TimeOfDay;
									
									long AllowedSeconds = this.AllowedSeconds(
										ref Balance, ref CurrentTime, 
										StartTime, EndTime, li.MinuteFee, li.MinuteFee2);

									//User cannot have more time than the one already issued to him
									if (Info.TotalTime > AllowedSeconds)
									{
										this.SendDisconnectMessage(ci, Client);
									}
								}
							}
						}
						
						//CoA Request updates users
						if (Settings.Instance.Radius.Enable_CoA_Request)
						{
							// This return skips the CoA step without breaking the switch; the
							// result is the same, since nothing follows it.
							if (!Settings.Instance.Radius.EnableCustomAttributes) return;

							//calculate after endtime
							TimeSpan EndTime = DateTime.Parse(li.EndTime).TimeOfDay;
							TimeSpan NowTime = DateTime.Now.TimeOfDay;
							// DiffEnd is negative before EndTime, so a CoA goes out at every
							// interim update before the window ends and for three interim
							// intervals after it. With an interval of 300 and EndTime 18:00, 18:10
							// gives 600 ≤ 900 and sends, while 18:20 gives 1200 and does not.
							double DiffEnd = NowTime.Subtract(EndTime).TotalSeconds;
							if (DiffEnd <= (Settings.Instance.Radius.Acct_Interim_Interval * 3))
							{
								// ci.CalledStationID came from li.DialedNumber, so this reloads
								// the same login.
								li = DAL.GetLoginInfo (ci.LoginID, ci.CalledStationID);
								this.SendChangeOfAuthorization(ci, Client, li.ServiceID, li.CustomerID);
							}				
						}
						break;
					}
					break;

				//accounting-on
				case (byte)AcctStatusType.AccountingOn:
					// Accounting-On and Accounting-Off are accepted with no action.
					break;
					
				//accounting-off
				case (byte)AcctStatusType.AccountingOff:
					break;
			}
		}

		private AccountingInfo CreateAccountingInfo(RadiusPacket Packet)
		{
			// The NAS, port, framed IP and session id are read as strings. The current time stands
			// in as the start time.
			return new AccountingInfo(Packet.UserName,
				Packet.GetAttribStringValue(AttributeCodes.NAS_IP_Address),
				Packet.GetAttribStringValue(AttributeCodes.NAS_Port),
				Packet.GetAttribStringValue(AttributeCodes.Framed_IP_Address),
				Packet.GetAttribStringValue(AttributeCodes.Acct_Session_Id),
				DateTime.Now);
		}

		private ConnectedInfo CreateConnectedInfo(RadiusPacket Packet)
		{
			return new ConnectedInfo(Packet.UserName,
				Packet.GetAttribStringValue(AttributeCodes.NAS_IP_Address),
				Packet.GetAttribStringValue(AttributeCodes.NAS_Port),
				Packet.GetAttribStringValue(AttributeCodes.Framed_IP_Address),
				Packet.GetAttribStringValue(AttributeCodes.Acct_Session_Id),
				Packet.GetAttribStringValue(AttributeCodes.Called_Station_Id),
				DateTime.Now);
		}

		private void AddUsageInfo(RadiusPacket Packet, ref AccountingInfo Info)
		{
			Info.BySeconds = Settings.Instance.Radius.BySeconds;
			// Acct-Session-Time is the session length reported by the NAS.
			Info.TotalTime = Packet.GetAttribIntegerValue(AttributeCodes.Acct_Session_Time);

			//octets, extended by gigawords
			Info.InOctets = Packet.GetAttribIntegerValue(AttributeCodes.Acct_Input_Octets);
			// Gigawords count overflows of the 32-bit counter. With 100 octets and 2 gigawords the
			// total is 100 + 2 × 4294967296 = 8589934692.
			if (Packet.GetAttribValue("Acct-Input-Gigawords") != null)
				Info.InOctets += Convert.ToUInt64(Packet.GetAttribIntegerValue(AttributeCodes.Acct_Input_Gigawords)) *
					Convert.ToUInt64(Math.Pow(2, 32));

			Info.OutOctets = Packet.GetAttribIntegerValue(AttributeCodes.Acct_Output_Octets);
			if (Packet.GetAttribValue("Acct-Output-Gigawords") != null)
				Info.OutOctets += Convert.ToUInt64(Packet.GetAttribIntegerValue(AttributeCodes.Acct_Output_Gigawords)) *
					Convert.ToUInt64(Math.Pow(2, 32));

			Info.TerminationCause = Packet.GetAttribIntegerValue(AttributeCodes.Acct_Terminate_Cause);
			// This overwrites the start time with the current time again.
			Info.StartTime = DateTime.Now;
		}

		/// <summary>
		/// The forward hooks only log the packet together with its target address, gated the same
		/// way as accounting.
		/// </summary>
		public void OnForwardRequest(RadiusPacket Packet, string TargetIP)
		{
			// checking service code
			if ((Settings.Instance.BusLayerCode & 1) != 1)
				return;


			//logging
			if ((Settings.Instance.Radius.PacketLog & Settings.PacketLogType.Forwarded) == Settings.PacketLogType.Forwarded)
				this.LogPacket(Packet, TargetIP);
		}

		public void OnForwardAccounting(RadiusPacket Packet, string TargetIP)
		{
			// checking service code
			if ((Settings.Instance.BusLayerCode & 1) != 1)
				return;


			//logging
			if ((Settings.Instance.Radius.PacketLog & Settings.PacketLogType.Forwarded) == Settings.PacketLogType.Forwarded)
				this.LogPacket(Packet, TargetIP);
		}

		public void OnForwardToNAS(RadiusPacket Packet, string TargetIP)
		{
			// checking service code
			if ((Settings.Instance.BusLayerCode & 1) != 1)
				return;

			//logging
			if ((Settings.Instance.Radius.PacketLog & Settings.PacketLogType.Forwarded) == Settings.PacketLogType.Forwarded)
				this.LogPacket(Packet, TargetIP);
		}

		//-------------------
		public ClientCollection LoadClients()
		{
			// The data-layer pass-throughs below carry no rules of their own.
			return DAL.LoadClients();
		}
		public long WriteError(string Message, long ErrorID)
		{
			return DAL.WriteError(Message, ErrorID);
		}

		public long WriteError(LogEvent le, long ErrorID)
		{
			return DAL.WriteError(le, ErrorID);
		}

		public void TruncateErrorLog()
		{
			DAL.TruncateErrorLog();
		}

		public void NotifyByEmail(object State)
		{
			// When no server is configured, the SmtpClient keeps the host from its application
			// configuration.
			SmtpClient sc = new SmtpClient();
			if (Settings.Instance.Network.SMTP_Server != string.Empty)
				sc.Host = Settings.Instance.Network.SMTP_Server;

			// Addresses are collected quoted in single quotes for the single MarkEmailsSent call
			// at the end.
			List<string> EmailsToSent = new List<string>();

			List<string> AddressTo = new List<string>();

			//notify low balance - applicable only to billing post-paid
			if (Settings.Instance.Notifications.Credit_Lessthan >= 0)
			{
				// 1 selects low-balance recipients and 2 selects service-end recipients, as
				// categories defined by the data layer.
				AddressTo = DAL.GetEmailsToNotify(1);
				MailMessage m = this.LoadMessage("Notify_Balance.xml");
				// Without its template no notice is sent, and the addresses stay unmarked.
				if (m == null) AddressTo.Clear();
				foreach (string s in AddressTo)
				{
					// One MailMessage is reused for all recipients, so its recipient list is
					// cleared before each send and every address gets its own message.
					m.To.Clear();
					m.To.Add(s);
					sc.Send(m);
					Trace.WriteLineIf(Settings.Instance.Log.LogMode.TraceVerbose, 
						"Email Sent to :" + s);
					EmailsToSent.Add("'" + s + "'");
				}
			}

			//notify users about end of service, due to prepaid usage or postpaid invoice
			if (Settings.Instance.Notifications.Days_Befor >= 0)
			{
				AddressTo = DAL.GetEmailsToNotify(2);
				MailMessage m = this.LoadMessage("Notify_ServiceEnd.xml");
				if (m == null) AddressTo.Clear();
				foreach (string s in AddressTo)
				{
					m.To.Clear();
					m.To.Add(s);
					sc.Send(m);
					Trace.WriteLineIf(Settings.Instance.Log.LogMode.TraceVerbose, 
						"Email Sent to :" + s);
					EmailsToSent.Add("'" + s + "'");
				}
			}

			//mark reported
			DAL.MarkEmailsSent(EmailsToSent);
		}
		
		public void ScheduledMaintenance(object State)
		{
			//usage info
			if (Settings.Instance.Radius.Acct_Interim_Interval >= 60)
			{
				//check disconnected users
				List<AccountingInfo> Disconnected = DAL.CheckForDisconnectedUsers(
					Settings.Instance.Radius.Acct_Interim_Interval);

				foreach (AccountingInfo DisconnectedInfo in Disconnected)
				{
					AccountingInfo Info = DisconnectedInfo;

					// The same order as AccountingStop applies: remove the connected entry, then
					// let SetStop fill in the charging fields.
					DAL.SetDisconnect(Info);

					DAL.SetStop(ref Info);

					//calculate charges
					if ((Info.MinuteFee1 + Info.MinuteFee2 + Info.KByteFee) > 0)
					{
						decimal Factor = 1;
						//by minute or seconds
						if (Settings.Instance.Radius.BySeconds) Factor = 60;

						// As in AccountingStop the per-minute fees are scaled by Factor; no surcharges
						// are added, since there is no packet to match them against.
						decimal Amount = Info.MinuteFee1/Factor * Info.Seconds1 + Info.MinuteFee2/Factor * 
							Info.Seconds2 + Info.KByteFee * Info.Bandwidth;

						//post-paid, thus this is an update balance
						DAL.UpdateBalance(Info.CustomerID, Amount);
					}
					
					// Each removal is written to the error trace, even when nothing was charged.
					Utilities.WriteTraceLogError("User \"" + Info.LoginID + 
						"\" was removed from Connected table.");
				}
			}

			//Check connected users
			if (Settings.Instance.Radius.Enable_Disconnect_Message || 
				Settings.Instance.Radius.Enable_CoA_Request) 
			{
				// The same expiry, balance and CoA checks as the interim handler are run for every
				// connected user.
				List<ConnectedInfo> Connected = DAL.GetConnectedUsersToCheck();

				foreach (ConnectedInfo ci in Connected)
				{
					ClientInfo Client = Settings.Instance.Clients.GetClient(ci.NasIP);
					if (Client == null)
					{
						Utilities.WriteTraceLogError(new LogEvent(ci.NasIP, 
							"Cannot find a Secret for this Client: <ClientIP>"));
						// A client with no secret skips this user only.
						continue;
					}

					//fix for std. CoA - Cisco
					if (Client.IncomingPort == 0)
						continue;


					// An expired account is disconnected without the balance check.
					if (ci.ExpirationDate <= DateTime.Now)
					{
						this.SendDisconnectMessage(ci, Client);
						continue;
					}

					if (Settings.Instance.Radius.Enable_Disconnect_Message)
					{
						if ((ci.BillingModel == 1) ||
							((ci.MinuteFee < 0) || (ci.MinuteFee2 < 0)))
						{
							if ((ci.MinuteFee != 0) || (ci.MinuteFee2 != 0))
							{
								//check balance so that user can be timeout off
								decimal Balance = ci.Balance;
								// The walk starts at the session's start time of day, and the
								// elapsed time is compared with what the balance could pay for
								// from then.
								TimeSpan CurrentTime = ci.StartTime.TimeOfDay;
								long AllowedSeconds = this.AllowedSeconds(
									ref Balance, ref CurrentTime, 
									DateTime.Parse(ci.ServiceStart).TimeOfDay, 
									DateTime.Parse(ci.ServiceEnd).TimeOfDay, 
									ci.MinuteFee, ci.MinuteFee2);
								//User cannot have more time than the one already issued to him
								double CurrentSessionalTime = DateTime.Now.Subtract(ci.StartTime).TotalSeconds;
								if (CurrentSessionalTime > AllowedSeconds)
								{
									this.SendDisconnectMessage(ci, Client);
									continue;
								}
							}
						}
					}
					
					//CoA Request updates users
					if (Settings.Instance.Radius.Enable_CoA_Request)
					{
						if (!Settings.Instance.Radius.EnableCustomAttributes) continue;

						//calculate after endtime
						TimeSpan EndTime = DateTime.Parse(ci.ServiceEnd).TimeOfDay;
						TimeSpan NowTime = DateTime.Now.TimeOfDay;
						double DiffEnd = NowTime.Subtract(EndTime).TotalSeconds;
						// Unlike the interim handler, the grace after EndTime here is the
						// maintenance timer interval.
						if (DiffEnd <= Settings.Instance.Service.MaintenanceTimerIntervals)
						{
							LoginInfo li = DAL.GetLoginInfo (ci.LoginID, ci.CalledStationID);
							this.SendChangeOfAuthorization(ci, Client, li.ServiceID, li.CustomerID);
						}				
					}
				}
			}

			//run maintenance
			DAL.RunMaintenance();

			Trace.WriteLineIf(Settings.Instance.Log.LogMode.TraceVerbose, 
				"\r\n" + DateTime.Now.ToString() + ": Scheduled Maintenance Process Completed.");
			Trace.Flush();
		}
		
		#endregion
		
		/// <summary>
		/// Builds a mail from an XML template in the application folder. Child elements of the root
		/// named from, subject or body, in any case, set the sender, the subject and the body. Each
		/// child of body adds one line, so &lt;p&gt;A&lt;/p&gt;&lt;p&gt;B&lt;/p&gt; gives "A",
		/// newline, "B", newline. Only XmlException is caught; it is logged and gives null.
		/// </summary>
		private MailMessage LoadMessage(string FileName)
		{
			XmlDocument xDoc = new XmlDocument();
			try 
			{
				// If the XML fails to load, the error is logged and there is no message.
				xDoc.Load(System.IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, FileName));
			}
			catch (XmlException XmlErr)
			{
				Settings.Instance.LogMessage("\r\nError in LoadMessage: (" + 
					FileName + ")" + Utilities.GetAllErrorMessages(XmlErr), EventLogEntryType.Error);
				return null;
			}
			
			MailMessage Message = new MailMessage();
			//1st level
			foreach (XmlNode nx in xDoc.DocumentElement.ChildNodes)
			{
				switch (nx.Name.ToLower())
				{
					case "from":
						Message.From = new MailAddress(nx.InnerText);
						break;


					case "subject":
						Message.Subject = nx.InnerText;
						break;

					
					case "body":
						foreach (XmlNode nx2 in nx.ChildNodes)
						{
							Message.Body += nx2.InnerText + Environment.NewLine;
						}
						break;


				}
			}

			return Message;
		}
		
		#region private methods

		private void LogPacket(RadiusPacket Packet, string TargetIP)
		{
			DAL.WritePacketLog(Packet, TargetIP);
		}
		
		/// <summary>
		/// Counts the seconds a balance pays for from CurrentTime across the daily two-rate
		/// schedule. Fee1 applies within [StartTime, EndTime], and Fee2 before that (until
		/// StartTime) or after it (until 23:59:59). If the balance cannot cover the time left in
		/// the period, the affordable seconds are returned. Otherwise the period is paid for, time
		/// moves one second past its end, wrapping at midnight, and the method recurses. A free or
		/// barred period returns 0, which ends the walk. Balance and CurrentTime are changed for
		/// the caller.
		/// </summary>
		private uint AllowedSeconds(ref decimal Balance, ref TimeSpan CurrentTime,
			TimeSpan StartTime, TimeSpan EndTime, 
			decimal Fee1, decimal Fee2)
		{
			TimeSpan PeriodEnd;
			uint AllowedSeconds;
			decimal Fee;
			
			if ((TimeSpan.Compare(StartTime, CurrentTime) <= 0) && (TimeSpan.Compare(CurrentTime, EndTime) <= 0))
			{
				Fee = Fee1;
				PeriodEnd = EndTime;
			}
			else
			{
				Fee = Fee2;
				//before?, then after?
				if (TimeSpan.Compare(StartTime, CurrentTime) > 0)
				{
					PeriodEnd = StartTime;
				}
				else
				{
					PeriodEnd = new TimeSpan(23, 59, 59);
				}
			}
									
			// A fee of zero or less contributes no seconds and stops the walk. Without this, the
			// division below would be by zero.
			if (Fee <= 0) return 0;
									
			//per second fee
			Fee = Fee / 60;
			//get seconds
			AllowedSeconds = Convert.ToUInt32(
				PeriodEnd.Subtract(CurrentTime).TotalSeconds) + 1;

			if (AllowedSeconds * Fee > Balance)
			{
				// Convert.ToUInt32 rounds the fractional result to the nearest whole second.
				AllowedSeconds = Convert.ToUInt32(Balance / Fee);
				return AllowedSeconds;
			}
			
			Balance -= (AllowedSeconds * Fee);
			
			//recurrency
			CurrentTime = PeriodEnd.Add(TimeSpan.FromSeconds(1));
			
			//standardize: at max, hours: 24, minutes: 59, seconds: 59
			if (CurrentTime.Days > 0)
			{
				// 23:59:59 plus one second is one day exactly, which becomes 00:00:00. That is
				// before StartTime, so the next step bills Fee2 until StartTime.
				CurrentTime = CurrentTime.Subtract(
					TimeSpan.FromDays(
					CurrentTime.Days));
			}
			
			//RECURRENCY
			AllowedSeconds += this.AllowedSeconds(
				ref Balance, ref CurrentTime, 
				StartTime, EndTime, Fee1, Fee2);
			
			return AllowedSeconds;
		}

		/// <summary>
		/// Loads the surcharges of the service and applies each one whose condition matches the
		/// packet. Per-minute surcharges raise both fees; all others add to PerCall. With matching
		/// surcharges of 0.05 per minute and 0.20 per call, fees of 0.60 and 0.30 become 0.65 and
		/// 0.35, and PerCall grows by 0.20. PerCall accumulates, so callers start it at 0.
		/// </summary>
		private void CheckSurcharges(RadiusPacket Packet, ref int ServiceID,
			ref decimal Fee1, ref decimal Fee2, ref decimal PerCall)
		{

			HybridDictionary Surs = DAL.LoadSurcharges(ServiceID);
				
			foreach ( Surcharge sur in Surs.Values)
			{
				bool Matches = Packet.EvaluateAttribute(sur.EvalName, sur.EvalType, sur.EvalValue);

				if (Matches)
				{
					if (sur.Type == (int)SurchargeType.PerMinute)
					{
						Fee1 = Fee1 + sur.Value;
						Fee2 = Fee2 + sur.Value;
					}
					else
					{
						PerCall = PerCall + sur.Value;
					}
				}
			}
		}
		
		private void SendDisconnectMessage(ConnectedInfo User, ClientInfo Client)
		{
			PacketID++;
			if (PacketID > 254) 
				PacketID = 0;
			byte[] authvector = new byte[16];
			// The packet identifies the session by NAS-IP-Address, by the user name under the
			// configured attribute, and by the framed IP, session id and called station when these
			// are known.
			RadiusPacket rp = new RadiusPacket(PacketType.Disconnect_Request,
				Convert.ToByte(PacketID), authvector);
			rp.Client = Client;
			Attribute attrib = Dictionary.GetAttrib((byte)AttributeCodes.NAS_IP_Address);
			attrib.SetValue(User.NasIP);
			rp.SetAttrib(attrib, true);
			rp.SetAttrib(Settings.Instance.Radius.UserNameAttribute,User.LoginID, true);
			if (! string.IsNullOrEmpty(User.IP))
			{
				attrib = Dictionary.GetAttrib((byte)AttributeCodes.Framed_IP_Address);
				attrib.SetValue(User.IP);
				rp.SetAttrib(attrib, true);
			}
			if (! string.IsNullOrEmpty(User.AcctSessionId))
				rp.SetAttrib(AttributeCodes.Acct_Session_Id, User.AcctSessionId, true);
			if (! string.IsNullOrEmpty(User.CalledStationID))
				rp.SetAttrib(AttributeCodes.Called_Station_Id, User.CalledStationID, true);

			//Cisco Port can be different
			IPEndPoint NasEndpoint = new IPEndPoint(IPAddress.Parse(User.NasIP), Client.IncomingPort);
			// The packet goes over UDP to the NAS address at the client's IncomingPort.
			// IPAddress.Parse throws on a NAS IP that is not an address.
			Socket s = new Socket(AddressFamily.InterNetwork, SocketType.Dgram, ProtocolType.Udp);
			try
			{
				rp.SendPacket(s, NasEndpoint);

				s.Close();
			}
			catch (SocketException e)
			{
				Utilities.WriteTraceLogError(new LogEvent(Client.IP, 
					"Error sending the Disconnect-Message: " + e.Message));
				s.Close();

				// After a socket error the connected entry is kept, so the same user is checked
				// again later.
				return;
			}
			//update connected Table
			DAL.SetDisconnect(new AccountingInfo(User.LoginID, User.NasIP, User.NASPort, 
				User.IP, User.AcctSessionId, User.StartTime));

			Trace.WriteLineIf(Settings.Instance.Log.LogMode.TraceError, new LogEvent(Client.IP, 
				"<ClientIP>: Disconnect-Message was sent for user \"" + User.LoginID + "\""));
		}
		
		/// <summary>
		/// Returns 1 when the current time of day lies between StartTime and EndTime inclusive, and
		/// 2 otherwise. With 08:00 to 18:00, exactly 18:00:00 gives 1, but any fraction of a second
		/// later gives 2, because TimeOfDay keeps ticks.
		/// </summary>
		private byte GetCurrentPeriod(TimeSpan StartTime, TimeSpan EndTime)
		{
			TimeSpan NowTime = DateTime.Now.TimeOfDay;
			byte CurrentPeriod = 2;
			
			if ((TimeSpan.Compare(StartTime, NowTime) <= 0) && (TimeSpan.Compare(NowTime, EndTime) <= 0))
				CurrentPeriod = 1;
			
			return CurrentPeriod;
		}
		
		private void SendChangeOfAuthorization(ConnectedInfo User, ClientInfo Client,
			int ServiceID, int CustomerID)
		{
			TimeSpan StartTime = DateTime.Parse(User.ServiceStart).TimeOfDay;
			TimeSpan EndTime = DateTime.Parse(User.ServiceEnd).TimeOfDay;
			byte CurrentPeriod = this.GetCurrentPeriod(StartTime, EndTime);

			HybridDictionary AttributeCol = DAL.LoadCustomAttribs(
				ServiceID,CustomerID, CurrentPeriod, true);

			// With no custom attributes for the period, nothing is sent and PacketID is not
			// advanced.
			if (AttributeCol.Count == 0) return;

			PacketID ++;
			if (PacketID > 254)
				PacketID = 0;
			
			byte[] authVector = new byte[16];
			RadiusPacket rp = new RadiusPacket(PacketType.CoA_Request,
				Convert.ToByte(PacketID), authVector);

			rp.Client = Client;

			Attribute attrib = Dictionary.GetAttrib((byte)AttributeCodes.NAS_IP_Address);
			attrib.SetValue(User.NasIP);
			rp.SetAttrib(attrib, true);
			
			rp.SetAttrib(Settings.Instance.Radius.UserNameAttribute, User.LoginID, true);
			
			if (! string.IsNullOrEmpty(User.IP))
			{
				attrib = Dictionary.GetAttrib((byte)AttributeCodes.Framed_IP_Address);
				attrib.SetValue(User.IP);
				rp.SetAttrib(attrib, true);
			}
			
			if (! string.IsNullOrEmpty(User.AcctSessionId))
				rp.SetAttrib(AttributeCodes.Acct_Session_Id, User.AcctSessionId, true);
			
			if (! string.IsNullOrEmpty(User.CalledStationID))
				rp.SetAttrib(AttributeCodes.Called_Station_Id, User.CalledStationID, true);

			// The custom attribute conditions are evaluated against this CoA packet. It holds only
			// the identifying attributes set above, not the user's original request.
			rp = AddCustomAttributes(rp, AttributeCol); 

			IPEndPoint NasEndpoint = new IPEndPoint(IPAddress.Parse(User.NasIP), Client.IncomingPort);
			Socket s = new Socket(AddressFamily.InterNetwork, SocketType.Dgram, ProtocolType.Udp);
			try
			{
				rp.SendPacket(s, NasEndpoint);
				s.Close();
			}
			catch (SocketException e)
			{
				Utilities.WriteTraceLogError(new LogEvent(Client.IP,
					"Error sending the CoA-Request: " + e.Message));
				s.Close();

				// Unlike a Disconnect, a CoA leaves the connected table unchanged whether or not
				// the send succeeds.
				return;
			}

			Trace.WriteLineIf(Settings.Instance.Log.LogMode.TraceError,new LogEvent(Client.IP,
				"<ClientIP>: CoA-Request was sent for user \"" + User.LoginID + "\""));
		}
		
		/// <summary>
		/// Adds each custom attribute whose name is known to the dictionary and whose condition
		/// matches Packet; unknown names are skipped without notice. A value that cannot be
		/// converted to the attribute's type is logged, and the loop goes on with the next
		/// attribute. The same packet object is returned after being changed in place.
		/// </summary>
		private RadiusPacket AddCustomAttributes(RadiusPacket Packet, HybridDictionary Attribs)
		{
			bool Applied = false;

			foreach (CustomAttrib ca in Attribs.Values)
			{
				Attribute attrib = Dictionary.GetAttrib(ca.Name);
				if (attrib != null)
				{
					Applied = Packet.EvaluateAttribute(ca.EvalName, ca.EvalType, ca.EvalValue);
					
					if (Applied)
					{
						try
						{
							attrib.SetValue(ca.Value);
							Packet.SetAttrib(attrib, false);
						}
						catch
						{
							string ErrorMessage = string.Format("\r\nUnable to add Custom Attribute: ({0})" +
								" please check validity of the value for the type.\r\nExpected type is " +
								"({1}), provided value is ({2}).", attrib.Name, attrib.Type.ToString(), ca.Value);

							Settings.Instance.LogMessage(ErrorMessage, EventLogEntryType.Error);
						}
					}
				}
			}

			return Packet;
		}

		#endregion
	}
}
