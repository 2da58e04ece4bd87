/*
 * Reads and writes the RADIUS service's SQL Server data: clients, login and billing details,
 * session accounting, balances, custom attributes, surcharges, packet and error logs, and
 * notification e-mails. Every method opens its own connection from the shared connection string,
 * runs one query or stored procedure, and disposes the connection. Most methods catch every
 * exception, write it to the service log through Settings, and return an empty or zero result, so
 * callers cannot tell a failure from an empty answer. TruncateErrorLog is the one method that lets
 * exceptions reach its caller.
 */
using System;
using System.Diagnostics;
using System.Collections.Generic;
using System.Data;
using System.Data.SqlClient;
using System.Security.Cryptography;
using System.Collections.Specialized;
using RADIUS = Melretro.RADIUS;
namespace BusLayer
{
    class DataAccess
    {
        /// <summary>
        /// Static, so all instances share it; each construction reloads it from the service
        /// settings, and the latest value is the one every instance uses.
        /// </summary>
        static string ConnStr;

        public DataAccess()
        {
            ConnStr = RADIUS.Common.Settings.Instance.Service.ConnectionString;
        }

        /// <summary>
        /// Reads every row of Clients into a collection keyed by the IP text. On failure the
        /// collection keeps only the rows read before the error.
        /// </summary>
        public RADIUS.Common.ClientCollection LoadClients()
        {
            RADIUS.Common.ClientCollection cc = new RADIUS.Common.ClientCollection();

			try 
			{
				using (SqlConnection Conn = new SqlConnection(ConnStr)) 
				{
					Conn.Open();
			
					using (SqlCommand Command = new SqlCommand("SELECT IP,Secret,IncomingPort FROM Clients", Conn)) 
					{
						using (SqlDataReader Reader = Command.ExecuteReader()) 
						{
							while (Reader.Read()) 
							{
								// The key uses ToString on the raw column while the ClientInfo
								// uses ConvStr, so the two may differ for unusual column values
								// such as DBNull.
								cc.Add(Reader["IP"].ToString(), new RADIUS.Common.ClientInfo(RADIUS.Common.Utilities.ConvStr(Reader["IP"]), RADIUS.Common.Utilities.ConvStr(Reader["Secret"]), RADIUS.Common.Utilities.ConvInt(Reader["IncomingPort"])));
							}
						}
					}
				
					Conn.Close();
				}
			}
			catch (Exception ex) 
			{
				RADIUS.Common.Settings.Instance.LogMessage("Error in LoadClients: " + RADIUS.Common.Utilities.GetAllErrorMessages(ex), EventLogEntryType.Error);
				// Besides logging, the exception is kept in Settings so other code can see that
				// loading failed.
				RADIUS.Common.Settings.Instance.LoadException = ex;
			}
			return cc;
        }

        /// <summary>
        /// Fills a LoginInfo from the first row returned by GetLoginInfo for this login and dialed
        /// number. An empty LoginID in the result means no match or an error; any other result
        /// carries at least the customer fields.
        /// </summary>
        public LoginInfo GetLoginInfo(string LoginID, string DialedNumber)
        {
            LoginInfo Info = new LoginInfo();
            Info.LoginID = LoginID;


            try
            {
                using (SqlConnection Conn = new SqlConnection(ConnStr))
                {
                    Conn.Open();

                    using (SqlCommand Command = new SqlCommand("GetLoginInfo", Conn))
                    {
                        Command.CommandType = CommandType.StoredProcedure;
                        Command.Parameters.Add(new SqlParameter("@LoginID", SqlDbType.NVarChar, 100)).Value = LoginID;
                        Command.Parameters.Add(new SqlParameter("@DialedNumber", SqlDbType.VarChar, 20)).Value = DialedNumber;
                        using (SqlDataReader Reader = Command.ExecuteReader())
                        {
                            if (Reader.HasRows)
                            {
                                // Only the first row is used; any further rows are ignored.
                                Reader.Read();
                                Info.CustomerID = Convert.ToInt32(Reader["CustomerID"]);
                                Info.Password = Convert.ToString(Reader["Password"]);
                                Info.Disable = Convert.ToBoolean(Reader["Disable"]);
                                Info.MaxConn = Convert.ToInt32(Reader["MaxConn"]);
                                // Convert.ToDateTime and the other Convert calls throw on DBNull.
                                // A null in any of these columns lands in the catch, which reports
                                // no match.
                                Info.EndDate = Convert.ToDateTime(Reader["EndDate"]);
                                Info.Connections = Convert.ToInt32(Reader["Connections"]);
                                Info.Balance = Convert.ToDecimal(Reader["Balance"]);

                                Info.ServiceID = Convert.ToInt32(Reader["ServiceID"]);
                                // A ServiceID of 0 returns at once with only the customer fields
                                // set; the service, fee and VoIP fields keep their defaults and
                                // DialedNumber stays unset. Returning here still disposes the
                                // reader, command and connection through the using blocks.
                                if (Info.ServiceID == 0)
                                {
                                    return Info;
                                }

                                Info.EAPType = Convert.ToInt32(Reader["EAPType"]);
                                Info.BillingModel = Convert.ToInt32(Reader["BillingModel"]);
                                Info.StartTime = Convert.ToString(Reader["StartTime"]);
                                Info.EndTime = Convert.ToString(Reader["EndTime"]);
                                Info.MinuteFee = Convert.ToDecimal(Reader["MinuteFee"]);
                                Info.MinTime = Convert.ToInt32(Reader["MinTime"]);
                                Info.MinTime2 = Convert.ToInt32(Reader["MinTime2"]);

                                Info.KByteFee = Convert.ToDecimal(Reader["KByteFee"]);
                                Info.MinuteFee2 = Convert.ToDecimal(Reader["MinuteFee2"]);

                                Info.ServiceDisable = Convert.ToBoolean(Reader["ServiceDisable"]);
                                Info.IP = Convert.ToString(Reader["IP"]);
                                Info.EnableSurcharges = Convert.ToBoolean(Reader["EnableSurcharges"]);
                                Info.IsVoIP = Convert.ToBoolean(Reader["IsVoIP"]);
                                // DialedNumber is copied only on this full path, not on the
                                // ServiceID 0 path.
                                Info.DialedNumber = DialedNumber;
                            }
                            else
                            {
                                // An empty LoginID tells the caller that no row matched, as it
                                // does after an exception.
                                Info.LoginID = "";
                            }
                        }

                    }
                    Conn.Close();
                }
            }
            catch (Exception ex)
            {
                RADIUS.Common.Settings.Instance.LogMessage("Error in GetLoginInfo: " + RADIUS.Common.Utilities.GetAllErrorMessages(ex), EventLogEntryType.Error);
                // A fresh object replaces any fields already filled before the failure, so a
                // caller never sees a half-read row.
                Info = new LoginInfo();
                Info.LoginID = "";
            }

            return Info;
        }

        /// <summary>
        /// Records a new connection through SetConnectedInfo and returns what ExecuteNonQuery
        /// reports. A failure also returns 0, the same value as a call that changed no rows.
        /// </summary>
        public int SetConnectedInfo(ConnectedInfo Info)
        {
			try 
			{
				int Cnt=0;
				using (SqlConnection Conn = new SqlConnection(ConnStr)) 
				{
					Conn.Open();
			
					using (SqlCommand Command = new SqlCommand("SetConnectedInfo", Conn)) 
					{
						Command.CommandType = CommandType.StoredProcedure;
						Command.Parameters.Add("@LoginID", SqlDbType.NVarChar, 100).Value = Info.LoginID;
						Command.Parameters.Add("@NasIP", SqlDbType.VarChar, 20).Value = Info.NasIP;
						Command.Parameters.Add("@NasPort", SqlDbType.VarChar, 10).Value = Info.NASPort;
						Command.Parameters.Add("@IP", SqlDbType.VarChar, 20).Value = Info.IP;
						Command.Parameters.Add("@AcctSessionID", SqlDbType.VarChar, 256).Value = Info.AcctSessionId;
						Command.Parameters.Add("@CalledStationID", SqlDbType.VarChar, 256).Value = Info.CalledStationID;
						Command.Parameters.Add("@StartTime", SqlDbType.DateTime).Value = Info.StartTime;
						Cnt = Command.ExecuteNonQuery();
					}
				
					Conn.Close();
				}
				return Cnt;
			}
			catch (Exception ex) 
			{
				RADIUS.Common.Settings.Instance.LogMessage("Error in SetConnectedInfo: " + RADIUS.Common.Utilities.GetAllErrorMessages(ex), EventLogEntryType.Error);
				return 0;
			}
        }

        /// <summary>
        /// Sends an interim accounting update through SetInterim; returns the ExecuteNonQuery
        /// count, or 0 after a logged failure.
        /// </summary>
        public int SetInterim(AccountingInfo Info)
        {
			try 
			{
				int Cnt;
				using (SqlConnection Conn = new SqlConnection(ConnStr)) 
				{
					Conn.Open();
			
					using (SqlCommand Command = new SqlCommand("SetInterim", Conn)) 
					{
						Command.CommandType = CommandType.StoredProcedure;
						Command.Parameters.Add("@LoginID", SqlDbType.NVarChar, 100).Value = Info.LoginID;
						Command.Parameters.Add("@NasIP", SqlDbType.VarChar, 20).Value = Info.NasIP;
						Command.Parameters.Add("@NasPort", SqlDbType.VarChar, 10).Value = Info.NasPort;
						Command.Parameters.Add("@AcctSessionID", SqlDbType.VarChar, 256).Value = Info.AcctSessionId;
						Command.Parameters.Add("@Minutes", SqlDbType.Int).Value = Info.TotalTime;
						// Download takes OutOctets and Upload takes InOctets, following the NAS
						// view in RADIUS accounting, where output octets are those sent to the
						// user. CheckForDisconnectedUsers reads them back the same way.
						Command.Parameters.Add("@Download", SqlDbType.Decimal).Value = Info.OutOctets;
						Command.Parameters.Add("@Upload", SqlDbType.Decimal).Value = Info.InOctets;
						// The update time comes from Info.StartTime, which here holds the time
						// carried by this interim record.
						Command.Parameters.Add("@UpdateTime", SqlDbType.DateTime).Value = Info.StartTime;
						Command.Parameters.Add("@BySeconds", SqlDbType.Int).Value = Info.BySeconds;
						Cnt = Command.ExecuteNonQuery();
					}
				
					Conn.Close();
				}
				return Cnt;
			}
			catch (Exception ex) 
			{
				RADIUS.Common.Settings.Instance.LogMessage("Error in SetInterim: " + RADIUS.Common.Utilities.GetAllErrorMessages(ex), EventLogEntryType.Error);
				return 0;
			}
        }

        public int SetDisconnect(AccountingInfo Info)
        {
			try 
			{
				int Cnt;

				using (SqlConnection Conn = new SqlConnection(ConnStr)) 
				{
					Conn.Open();
			
					using (SqlCommand Command = new SqlCommand("SetDisconnect", Conn)) 
					{
						Command.CommandType = CommandType.StoredProcedure;
						Command.Parameters.Add("@LoginID", SqlDbType.NVarChar, 100).Value = Info.LoginID;
						Command.Parameters.Add("@NasIP", SqlDbType.VarChar, 20).Value = Info.NasIP;
						Command.Parameters.Add("@NasPort", SqlDbType.VarChar, 10).Value = Info.NasPort;
						Command.Parameters.Add("@AcctSessionID", SqlDbType.VarChar, 256).Value = Info.AcctSessionId;
						// As in SetInterim, the time sent is Info.StartTime.
						Command.Parameters.Add("@StopTime", SqlDbType.DateTime).Value = Info.StartTime;
						Command.Parameters.Add("@Seconds", SqlDbType.Int).Value = Info.TotalTime;
						Cnt = Command.ExecuteNonQuery();
					}
				
					Conn.Close();
				}
				return Cnt;
			}
			catch (Exception ex) 
			{
				RADIUS.Common.Settings.Instance.LogMessage("Error in SetDisconnect: " + RADIUS.Common.Utilities.GetAllErrorMessages(ex), EventLogEntryType.Error);
				return 0;
			}
        }

        /// <summary>
        /// Sends the final accounting record through SetStop and writes billing details from the
        /// procedure's first result row back into Info. Info is changed only when that row exists
        /// and its CustomerID is not null. Otherwise Info keeps its earlier values, so callers must
        /// not assume these fields were refreshed.
        /// </summary>
        public void SetStop(ref AccountingInfo Info)
        {
			try 
			{
				using (SqlConnection Conn = new SqlConnection(ConnStr)) 
				{
					Conn.Open();
			
					using (SqlCommand Command = new SqlCommand("SetStop", Conn)) 
					{
						Command.CommandType = CommandType.StoredProcedure;
						Command.Parameters.Add("@LoginID", SqlDbType.NVarChar, 100).Value = Info.LoginID;
						Command.Parameters.Add("@VoIP", SqlDbType.Bit).Value = Info.IsVoIP;
						Command.Parameters.Add("@DialedNumber", SqlDbType.VarChar, 50).Value = Info.DialedNumber;
						Command.Parameters.Add("@CallingStationID", SqlDbType.VarChar, 50).Value = Info.CallingStationID;
						Command.Parameters.Add("@FramedIPAddress", SqlDbType.VarChar, 20).Value = Info.IP;
						Command.Parameters.Add("@AcctSessionId", SqlDbType.VarChar, 256).Value = Info.AcctSessionId;
						Command.Parameters.Add("@Cause", SqlDbType.Int).Value = Info.TerminationCause;
						Command.Parameters.Add("@Minutes", SqlDbType.Int).Value = Info.TotalTime;
						Command.Parameters.Add("@Download", SqlDbType.Decimal).Value = Info.OutOctets;
						Command.Parameters.Add("@Upload", SqlDbType.Decimal).Value = Info.InOctets;
						Command.Parameters.Add("@StopTime", SqlDbType.DateTime).Value = Info.StartTime;
						Command.Parameters.Add("@BySeconds", SqlDbType.Int).Value = Info.BySeconds;

						using (SqlDataReader Reader = Command.ExecuteReader()) 
						{
							// Read returning false (no row) and a null CustomerID both skip the
							// copy, so Info stays as it came in.
							if (Reader.Read() && Reader["CustomerID"] != DBNull.Value) 
							{
								Info.CustomerID = Convert.ToInt32(Reader["CustomerID"]);
								Info.ServiceID = Convert.ToInt32(Reader["ServiceID"]);
								Info.Bandwidth = Convert.ToInt32(Reader["Bandwidth"]);
								Info.KByteFee = Convert.ToDecimal(Reader["KByteFee"]);
								Info.Seconds1 = Convert.ToInt32(Reader["Seconds1"]);
								Info.Seconds2 = Convert.ToInt32(Reader["Seconds2"]);
								Info.MinuteFee1 = Convert.ToDecimal(Reader["MinuteFee1"]);
								Info.MinuteFee2 = Convert.ToDecimal(Reader["MinuteFee2"]);
								Info.EnableSurcharges = Convert.ToBoolean(Reader["EnableSurcharges"]);
							}
						}
					}
				
					Conn.Close();
				}
			}
			catch (Exception ex) 
			{
				// A conversion error partway through leaves Info with only the fields assigned
				// before it. The caller gets no sign of the failure beyond the log entry.
				RADIUS.Common.Settings.Instance.LogMessage("Error in SetStop: " + RADIUS.Common.Utilities.GetAllErrorMessages(ex), EventLogEntryType.Error);
			}
        }

        /// <summary>
        /// Runs DecreaseBalance for the customer with the usage amount, and returns the
        /// ExecuteNonQuery count, or 0 after a logged failure.
        /// </summary>
        public int UpdateBalance(int CustomerID, decimal UsageAmount)
        {
			try 
			{
				using (SqlConnection Conn = new SqlConnection(ConnStr)) 
				{
					Conn.Open();
			
					int Cnt;
					using (SqlCommand Command = new SqlCommand("DecreaseBalance", Conn)) 
					{
						Command.CommandType = CommandType.StoredProcedure;
						Command.Parameters.Add("@CustomerID", SqlDbType.Int).Value = CustomerID;
						Command.Parameters.Add("@UsageAmount", SqlDbType.Decimal).Value = UsageAmount;
						Cnt = Command.ExecuteNonQuery();
					}
				
					Conn.Close();
					return Cnt;
				}
			}
			catch (Exception ex) 
			{
				RADIUS.Common.Settings.Instance.LogMessage("Error in UpdateBalance: " + RADIUS.Common.Utilities.GetAllErrorMessages(ex), EventLogEntryType.Error);
				return 0;
			}
        }

        /// <summary>
        /// Loads the custom attributes from GetCustomAttributes into a dictionary keyed by read
        /// order: 1 for the first row, 2 for the second, and so on. Callers that walk the keys
        /// 1..Count get the rows in the order the procedure returned them. On failure the
        /// dictionary holds the rows read so far.
        /// </summary>
        public HybridDictionary LoadCustomAttribs(long ServiceID, long CustomerID, long PeriodID, bool forCoA)
        {
            HybridDictionary Items = new HybridDictionary();
            CustomAttrib Attrib;
            int Counter = 0;

			try 
			{
				using (SqlConnection Conn = new SqlConnection(ConnStr)) 
				{
					Conn.Open();

					using (SqlCommand Command = new SqlCommand("GetCustomAttributes", Conn)) 
					{
						Command.CommandType = CommandType.StoredProcedure;
						Command.Parameters.Add(new SqlParameter("@ServiceID", SqlDbType.BigInt)).Value = ServiceID;
						Command.Parameters.Add(new SqlParameter("@CustomerID", SqlDbType.BigInt)).Value = CustomerID;
						Command.Parameters.Add(new SqlParameter("@PeriodID", SqlDbType.BigInt)).Value = PeriodID;
						Command.Parameters.Add(new SqlParameter("@forCoA", SqlDbType.Bit)).Value = forCoA;                        

						using (SqlDataReader Reader = Command.ExecuteReader()) 
						{
							while (Reader.Read()) 
							{
								Counter++;

								// Enum.Parse takes either a member name or a numeric string from
								// EvaluateType. Text that matches neither throws, which ends the
								// whole load at that row.
								Attrib = new CustomAttrib(Reader["AttribName"].ToString(),
										Reader["AttribValue"].ToString(),
										Reader["EvaluateAttribName"].ToString(),
										(RADIUS.Common.Enums.EvaluationType)Enum.Parse(typeof(RADIUS.Common.Enums.EvaluationType), (Reader["EvaluateType"]).ToString()),
										Reader["EvaluateValue"].ToString());

								// Counter is incremented before Add, so keys start at 1 and never
								// repeat within one call.
								Items.Add(Counter, Attrib);
							}
						}
					}
                    Conn.Close();
				}
			}
			catch (Exception ex) 
			{
				RADIUS.Common.Settings.Instance.LogMessage("Error in LoadCustomAttribs: "+RADIUS.Common.Utilities.GetAllErrorMessages(ex), EventLogEntryType.Error);
			}

			return Items;
        }

        /// <summary>
        /// Loads the surcharges for one service, keyed 1..n like LoadCustomAttribs. Because of the
        /// ORDER BY, key 1 is the row with the lowest OrderId.
        /// </summary>
        public HybridDictionary LoadSurcharges(long ServiceID)
        {
            HybridDictionary Items = new HybridDictionary();
            Surcharge Item;
            int Counter = 0;

			try 
			{
				using (SqlConnection Conn = new SqlConnection(ConnStr)) 
				{
					Conn.Open();

					// SELECT * gives every column, but only Surcharge, SurchargeType,
					// EvaluateAttribName, EvaluateType and EvaluateValue are read.
					using (SqlCommand Command = new SqlCommand("SELECT * FROM Surcharges WHERE ServiceID=@ServiceID ORDER BY OrderId", Conn)) 
					{
						Command.Parameters.Add(new SqlParameter("@ServiceID", SqlDbType.BigInt)).Value = ServiceID;
                        
						using (SqlDataReader Reader = Command.ExecuteReader()) 
						{
							while (Reader.Read()) 
							{
								Counter++;

								Item = new Surcharge(Convert.ToDecimal(Reader["Surcharge"]),
									Convert.ToInt32(Reader["SurchargeType"]),
									Reader["EvaluateAttribName"].ToString(),
									(RADIUS.Common.Enums.EvaluationType)Enum.Parse(typeof(RADIUS.Common.Enums.EvaluationType), (Reader["EvaluateType"]).ToString()),
									Reader["EvaluateValue"].ToString());

								Items.Add(Counter, Item);
							}
						}
					}
                    Conn.Close();
				}
			}
			catch (Exception ex) 
			{
				RADIUS.Common.Settings.Instance.LogMessage("Error in LoadSurcharges: "+RADIUS.Common.Utilities.GetAllErrorMessages(ex), EventLogEntryType.Error);
			}

			return Items;
        }

        /// <summary>
        /// Inserts one PacketLog row per call. Besides date, packet type and target IP, it has one
        /// column for each name in Settings LogColumns, and each value is that attribute's string
        /// value from the packet. The column list, the VALUES list and the parameters come from
        /// three separate passes over the same LogColumns, in the same order, so they line up.
        /// </summary>
        public void WritePacketLog(RADIUS.Common.RadiusPacket Packet, string TargetIP)
        {
            string Query = @"INSERT INTO PacketLog ([Date],PacketType,TargetIP";

            foreach (string col in RADIUS.Common.Settings.Instance.LogColumns)
            {
                Query += ",[" + col + "]";
            }
            Query +=") VALUES (@Date,@PacketType,@TargetIP";
            foreach (string col in RADIUS.Common.Settings.Instance.LogColumns)
            {
                // Parameter names drop hyphens and spaces while column names keep them in
                // brackets: a column "User-Name" gives [User-Name] in the column list and
                // @UserName as its parameter. Two names that differ only by these characters would
                // produce the same parameter name.
                Query += ",@" + col.Replace("-", "").Replace(" ", "");
            }
            Query += ")";

			try 
			{
                using (SqlConnection Conn = new SqlConnection(ConnStr)) 
				{
					Conn.Open();
					using (SqlCommand Command = new SqlCommand(Query, Conn)) 
					{

						// The date is the server's local time, not UTC.
						Command.Parameters.Add(new SqlParameter("@Date", SqlDbType.DateTime)).Value = DateTime.Now;
						// The packet type is stored as the PacketType enum member name for
						// Packet.Code, not the number.
						Command.Parameters.Add(new SqlParameter("@PacketType", SqlDbType.VarChar, 50)).Value = Enum.GetName(typeof(RADIUS.Common.Enums.PacketType), Packet.Code);
						Command.Parameters.Add(new SqlParameter("@TargetIP", SqlDbType.VarChar, 20)).Value = TargetIP;

                        foreach (string col in RADIUS.Common.Settings.Instance.LogColumns)
                        {
                            // This must build the same parameter names as the VALUES loop above;
                            // changing the Replace calls in only one place breaks the insert.
                            Command.Parameters.Add(new SqlParameter("@" + col.Replace("-", "").Replace(" ", ""), SqlDbType.VarChar, 250)).Value = Packet.GetAttribStringValue(col, 0);
                        }

						Command.ExecuteNonQuery();
					}
					Conn.Close();
				}
			}
			catch (Exception ex) 
			{
                RADIUS.Common.Settings.Instance.LogMessage("Error in WritePacketLog: " + RADIUS.Common.Utilities.GetAllErrorMessages(ex), EventLogEntryType.Error);
			}
        }

        /// <summary>
        /// Writes a short message through WriteLogEntry and returns the value the procedure
        /// selects, as Int64. Convert.ToInt64 turns a null scalar (no result row) into 0, which
        /// also comes back after a logged failure.
        /// </summary>
        public Int64 WriteError(string Message, Int64 ErrorID)
        {
            Message = Message.Replace("\r\n","");
            if (Message.Length > 100)
            {
                // Keeps the result at exactly 100 characters to fit the VarChar(100) parameter: a
                // 150-character message becomes its first 97 characters plus "...".
                Message = Message.Substring(0, 97) + "...";
            }

			try 
			{
				Int64 NewID = 0;
				using (SqlConnection Conn = new SqlConnection(ConnStr)) 
				{
					Conn.Open();

					using (SqlCommand Command = new SqlCommand("WriteLogEntry", Conn)) 
					{
						Command.CommandType = CommandType.StoredProcedure;
						Command.Parameters.Add("@Message", SqlDbType.VarChar, 100).Value = Message;
						Command.Parameters.Add("@ErrorID", SqlDbType.Int).Value = ErrorID;
						// ErrorID is Int64 but goes to an Int parameter, so only values within the
						// Int32 range reach the procedure as given.
						NewID = Convert.ToInt64(Command.ExecuteScalar());
					}


					Conn.Close();
				}
				return NewID;
			}
			catch (Exception ex) 
			{
				RADIUS.Common.Settings.Instance.LogMessage("Error in WriteError: " + RADIUS.Common.Utilities.GetAllErrorMessages(ex), EventLogEntryType.Error);
				return 0;
			}
        }

        /// <summary>
        /// Same flow as the string overload, but it uses WriteLogEntryExt, allows 200 characters
        /// and also sends the client IP.
        /// </summary>
        public Int64 WriteError(RADIUS.Common.LogEvent le, Int64 ErrorID)
        {
            // The trimming is done on the LogEvent itself, so the caller's object keeps the
            // shortened message after the call. Only "\r\n" pairs are removed; a lone "\n" stays.
            le.Message = le.Message.Replace("\r\n", "");
            if (le.Message.Length > 200)
            {
                le.Message = le.Message.Substring(0, 197) + "...";
            }

            try
            {
                Int64 NewID = 0;
                using (SqlConnection Conn = new SqlConnection(ConnStr))
                {
                    Conn.Open();

                    using (SqlCommand Command = new SqlCommand("WriteLogEntryExt", Conn))
                    {
                        Command.CommandType = CommandType.StoredProcedure;
                        Command.Parameters.Add("@Message", SqlDbType.VarChar, 200).Value = le.Message;
                        Command.Parameters.Add("@Client", SqlDbType.VarChar, 30).Value = le.ClientIP;
                        Command.Parameters.Add("@ErrorID", SqlDbType.Int).Value = ErrorID;
                        NewID = Convert.ToInt64(Command.ExecuteScalar());
                    }


                    Conn.Close();
                }
                return NewID;
            }
            catch (Exception ex)
            {
                RADIUS.Common.Settings.Instance.LogMessage("Error in WriteError: " + RADIUS.Common.Utilities.GetAllErrorMessages(ex), EventLogEntryType.Error);
                return 0;
            }
        }

        /// <summary>
        /// Empties the ErrorLog table. It has no catch, so a failed connection or a permission
        /// error reaches the caller.
        /// </summary>
        public void TruncateErrorLog()
        {
            using (SqlConnection Conn = new SqlConnection(ConnStr))
            {
                Conn.Open();

                using (SqlCommand Command = new SqlCommand("TRUNCATE TABLE ErrorLog", Conn))
                {
                    Command.CommandType = CommandType.Text;
                    Command.ExecuteNonQuery();
                }


                Conn.Close();
            }
        }

        /// <summary>
        /// Returns the e-mail addresses to notify. Type 1 selects low-balance customers and type 2
        /// selects customers whose end date is near. Any other Type leaves the command text empty,
        /// so execution fails, the error is logged and the list comes back empty.
        /// </summary>
        public List<string> GetEmailsToNotify(int Type)
        {
            List<string> Emails = new List<string>();
            string CommandText=string.Empty;

            switch (Type)
            {
                case 1:
                    // Type 1: active, not deleted, not yet e-mailed customers on billing model 1
                    // with a non-empty e-mail, an end date still in the future and a balance below
                    // the Credit_Lessthan setting. The WHERE on S.BillingModel drops customers
                    // with no matching service, despite the LEFT JOIN.
                    CommandText = "select Email from Customers AS C LEFT JOIN Services AS S ON S.ID = C.ServiceID "+
				    " where C.Disable=0 AND C.Deleted=0 AND C.Email_Sent=0 AND S.BillingModel=1"
				    + " AND  Email<>'' AND C.EndDate>getdate() AND C.Balance<@CreditLessThan";
                    break;
                case 2:
                    // Type 2: the same customer filters on services with Duration above 0, with
                    // EndDate between now and now plus Days_Befor days. For example, with
                    // Days_Befor = 3, an EndDate two days ahead matches and one four days ahead
                    // does not.
                    CommandText = "select Email from Customers AS C LEFT JOIN Services AS S ON S.ID = C.ServiceID "+
				    " where C.Disable=0 AND C.Deleted=0 AND C.Email_Sent=0 AND S.Duration>0"
				    + " AND  Email<>'' AND C.EndDate>getdate() AND C.EndDate< dateadd(d,@DaysBefore,getdate())";
                    break;
            }

            try 
			{
                using (SqlConnection Conn = new SqlConnection(ConnStr)) 
				{
					Conn.Open();

                    using (SqlCommand Command = new SqlCommand(CommandText, Conn)) 
                    {
                        // Each type binds only the parameter its query uses. AddWithValue infers
                        // the SQL type from the setting's .NET type.
                        if (Type == 1)
                        {
                            Command.Parameters.AddWithValue("@CreditLessThan", RADIUS.Common.Settings.Instance.Notifications.Credit_Lessthan);
                        }
                        else if (Type == 2)
                        {
                            Command.Parameters.AddWithValue("@DaysBefore", RADIUS.Common.Settings.Instance.Notifications.Days_Befor);
                        }

                        using (SqlDataReader Reader = Command.ExecuteReader()) 
                        {
                            while (Reader.Read()) 
                            {
                                Emails.Add(Convert.ToString(Reader["Email"]));
                            }
                        }
                    }

					Conn.Close();
				}
            }
            catch (Exception ex) 
			{
				RADIUS.Common.Settings.Instance.LogMessage("Error in GetLowBalanceEmails: " + RADIUS.Common.Utilities.GetAllErrorMessages(ex), EventLogEntryType.Error);
			}

            return Emails;
        }

        /// <summary>
        /// Sets Email_Sent=1 for every customer whose e-mail is in the list, one parameter per
        /// address, so the notification queries above skip these customers afterwards.
        /// </summary>
        public void MarkEmailsSent(List<string> Emails)
        {
            // An empty list would produce "IN ()", which is not valid SQL, so it returns before
            // building the command.
            if (Emails.Count == 0)
            {
                return;
            }

            string[] ParamNames = new string[Emails.Count];
            for (int i = 0; i < Emails.Count; i++)
            {
                ParamNames[i] = "@Email" + i;
            }

            // For three addresses this produces "... WHERE Email IN (@Email0,@Email1,@Email2)".
            // Duplicate addresses just repeat a value and update the same rows.
            string CommandText = "UPDATE Customers Set Email_Sent=1 WHERE Email IN ("+(string.Join(",", ParamNames))+")";

            try 
			{
                using (SqlConnection Conn = new SqlConnection(ConnStr)) 
				{
					Conn.Open();
                    using (SqlCommand Command = new SqlCommand(CommandText, Conn)) 
                    {
                        for (int i = 0; i < Emails.Count; i++)
                        {
                            // A null entry becomes an empty string, and single quotes at either
                            // end of an address are removed before matching, so "'a@b'" matches a
                            // stored a@b.
                            Command.Parameters.AddWithValue(ParamNames[i], (Emails[i] ?? "").Trim('\''));
                        }
                        Command.ExecuteNonQuery();
                    }
					Conn.Close();
				}
            }
            catch (Exception ex) 
			{
				RADIUS.Common.Settings.Instance.LogMessage("Error in MarkEmailsSent: " + RADIUS.Common.Utilities.GetAllErrorMessages(ex), EventLogEntryType.Error);
			}
        }

        /// <summary>
        /// Asks DisconnectedUsers, with the interim interval and the current local time, for
        /// sessions to close. It builds one AccountingInfo per row, ready to pass to SetStop or
        /// SetDisconnect. On failure the list holds the rows read so far.
        /// </summary>
        public List<AccountingInfo> CheckForDisconnectedUsers(uint AcctInterimInterval)
        {
            List<AccountingInfo> Users=new List<AccountingInfo>();
			try 
			{
                using (SqlConnection Conn = new SqlConnection(ConnStr)) 
				{
					Conn.Open();
			
					using (SqlCommand Command = new SqlCommand("DisconnectedUsers", Conn)) 
					{
						Command.CommandType = CommandType.StoredProcedure;

                        Command.Parameters.Add("@AcctInterimInterval", SqlDbType.Int).Value = AcctInterimInterval;
                        Command.Parameters.Add(new SqlParameter("@CurrentDate", SqlDbType.DateTime)).Value = DateTime.Now;
                        using (SqlDataReader Reader = Command.ExecuteReader())
                        {
                            while (Reader.Read())
                            {
                                AccountingInfo Info = new AccountingInfo(Convert.ToString(Reader["LoginID"]), Convert.ToString(Reader["NasIP"]), Convert.ToString(Reader["NasPort"]), Convert.ToString(Reader["IP"]), Convert.ToString(Reader["AcctSessionID"]), Convert.ToDateTime(Reader["LastUpdated"]));
                                // The seconds flag comes from the global Radius setting, not from
                                // the row, so every returned entry uses the same unit.
                                Info.BySeconds = RADIUS.Common.Settings.Instance.Radius.BySeconds;
                                Info.TotalTime = Convert.ToUInt32(Reader["Minutes"]);
                                if (!Info.BySeconds)
                                {
                                    // When BySeconds is off, the stored Minutes value is
                                    // multiplied by 60: a row with Minutes = 5 gives TotalTime =
                                    // 300.
                                    Info.TotalTime *= 60;
                                }
                                Info.InOctets = Convert.ToUInt64(Reader["Upload"]);
                                Info.OutOctets = Convert.ToUInt64(Reader["Download"]);
                                // Every entry from this method carries termination cause 3,
                                // whatever ended the session.
                                Info.TerminationCause = 3;
                                Users.Add(Info);
                            }
                        }
					}
				
					Conn.Close();
				}

			}
			catch (Exception ex) 
			{
				RADIUS.Common.Settings.Instance.LogMessage("Error in CheckForDisconnectedUsers: " + RADIUS.Common.Utilities.GetAllErrorMessages(ex), EventLogEntryType.Error);
			}
            return Users;
        }

        /// <summary>
        /// Runs the Maintenance procedure with the current local time; errors are logged and not
        /// passed on.
        /// </summary>
        public void RunMaintenance()
        {
			try 
			{
                using (SqlConnection Conn = new SqlConnection(ConnStr)) 
				{
					Conn.Open();
			
					using (SqlCommand Command = new SqlCommand("Maintenance", Conn)) 
					{
                        Command.CommandType = System.Data.CommandType.StoredProcedure;

                        Command.Parameters.Add(new SqlParameter("@CurrentDate", SqlDbType.DateTime)).Value = DateTime.Now;

                        Command.ExecuteNonQuery();
					}
				
					Conn.Close();
				}
			}
			catch (Exception ex) 
			{
				RADIUS.Common.Settings.Instance.LogMessage("Error in RunMaintenance: " + RADIUS.Common.Utilities.GetAllErrorMessages(ex), EventLogEntryType.Error);
			}
        }

        /// <summary>
        /// Reads the sessions that ConnectedUsersToCheck returns for the current local time into
        /// ConnectedInfo objects with balance, fee, service window and expiration fields. Unlike
        /// GetLoginInfo, conversion goes through the Utilities Conv helpers. On failure the list
        /// holds the rows read before the error.
        /// </summary>
        public List<ConnectedInfo> GetConnectedUsersToCheck()
        {
            List<ConnectedInfo> Connections = new List<ConnectedInfo>();

			try 
			{
				using (SqlConnection Conn = new SqlConnection(ConnStr)) 
				{
					Conn.Open();

					using (SqlCommand Command = new SqlCommand("ConnectedUsersToCheck", Conn)) 
					{
						Command.CommandType = CommandType.StoredProcedure;
                        Command.Parameters.Add(new SqlParameter("@CurrentDate", SqlDbType.DateTime)).Value = DateTime.Now;

						using (SqlDataReader Reader = Command.ExecuteReader()) 
						{
							while (Reader.Read()) 
							{
                                ConnectedInfo Info = new ConnectedInfo();
                                Info.LoginID = RADIUS.Common.Utilities.ConvStr(Reader["LoginID"]);
                                Info.IP = RADIUS.Common.Utilities.ConvStr(Reader["IP"]);
                                Info.NasIP = RADIUS.Common.Utilities.ConvStr(Reader["NasIP"]);
                                Info.NASPort = RADIUS.Common.Utilities.ConvStr(Reader["NasPort"]);
                                Info.AcctSessionId = RADIUS.Common.Utilities.ConvStr(Reader["AcctSessionID"]);
                                Info.CalledStationID = RADIUS.Common.Utilities.ConvStr(Reader["CalledStationID"]);
                                Info.StartTime = RADIUS.Common.Utilities.ConvDate(Reader["StartTime"]);
                                Info.Balance = RADIUS.Common.Utilities.ConvDec(Reader["Balance"]);
                                Info.ServiceStart = RADIUS.Common.Utilities.ConvStr(Reader["ServiceStart"]);
                                Info.ServiceEnd = RADIUS.Common.Utilities.ConvStr(Reader["ServiceEnd"]);
                                Info.MinuteFee = RADIUS.Common.Utilities.ConvDec(Reader["MinuteFee"]);
                                Info.MinuteFee2 = RADIUS.Common.Utilities.ConvDec(Reader["MinuteFee2"]);
                                Info.KByteFee = RADIUS.Common.Utilities.ConvDec(Reader["KbyteFee"]);
                                Info.ExpirationDate = RADIUS.Common.Utilities.ConvDate(Reader["ExpirationDate"]);
                                Info.BillingModel = RADIUS.Common.Utilities.ConvInt(Reader["BillingModel"]);
                                Connections.Add(Info);
							}
						}
					}
				
					Conn.Close();
				}
			}
			catch (Exception ex) 
			{
				RADIUS.Common.Settings.Instance.LogMessage("Error in GetConnectedPrePaidUsers: " + RADIUS.Common.Utilities.GetAllErrorMessages(ex), EventLogEntryType.Error);
			}
            return Connections;
        }
    }
}
