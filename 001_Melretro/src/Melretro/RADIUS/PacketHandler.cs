/*
 * Handles one received RADIUS datagram as both server and proxy. The constructor captures the
 * socket, the bytes and the sender. ProcessPacket, called directly or through RunProcessing,
 * validates the header and parses the attributes. It then checks the authenticators against the
 * sender's shared secret, and either answers through the business layer or forwards the packet. A
 * request sent upstream gets a Class attribute holding this host's address and a request ID, which
 * a static dictionary shared by all handlers maps to the NAS's address, port and authenticator.
 * When the reply comes back with that Class, the entry is taken out, used to verify the reply, and
 * used to send it on to the NAS.
 */
using System;
using System.Diagnostics;
using System.Net;
using System.Net.Sockets;
using System.Security.Cryptography;
using System.Collections.Generic;
using Melretro.RADIUS.Common;
using Melretro.RADIUS.Common.Enums;
using System.Runtime.CompilerServices;
using Melretro.RADIUS.Service;

namespace Melretro.RADIUS
{
	internal class PacketHandler
	{

		private byte[] packetData;
		private EndPoint remoteEndPoint;
		private Socket socket;

		/// <summary>
		/// Shared by every handler and changed only under lock(pendingRequests). It supplies the
		/// request IDs placed in the Class attribute.
		/// </summary>
		private static uint requestCounter;
		/// <summary>
		/// Maps a request ID to where the proxied request came from. An entry is removed when its
		/// reply arrives, or replaced when the counter reuses its ID.
		/// </summary>
		private static Dictionary<uint, RequestOrigin> pendingRequests;
		internal static DateTime ExpiresAt;
		/// <summary>
		/// A copy taken before the user name is trimmed. It is logged on warnings when TraceInfo
		/// has not already logged the packet.
		/// </summary>
		private RadiusPacket originalPacket;


		[MethodImpl(MethodImplOptions.NoInlining)]
		public PacketHandler(UdpClient client, byte[] data, EndPoint remote)
		{
			// Once ExpiresAt has passed, the constructor returns before storing the socket, data
			// and sender, and before counting the packet.
			if (DateTime.Compare(DateTime.Now, ExpiresAt) > 0)
			{
				return;
			}
			socket = client.Client;
			packetData = data;
			remoteEndPoint = remote;

			// The total and per-second counters go up for every packet stored here, before any
			// validation.
			Settings.Instance.Counters.Total.Increment();
			Settings.Instance.Counters.PerSecond.Increment();
		}

		/// <summary>
		/// The object parameter fits the WaitCallback shape used for thread-pool queuing. The state
		/// is not read.
		/// </summary>
		[MethodImpl(MethodImplOptions.NoInlining)]
		public void RunProcessing(object state)
		{
			ProcessPacket();
		}



		[MethodImpl(MethodImplOptions.NoInlining)]
		public void ProcessPacket()
		{
			Melretro.RADIUS.Common.Enums.PacketType packetType;
			int packetLength = 0;
			int i = 0;
			int attribType = 0;
			int attribLength = 0;
			byte[] attribValue = null;
			Melretro.RADIUS.Common.Attribute attrib = null;
			int msgAuthOffset = 0;
			RequestOrigin proxyContext = null;

			// The header needs the code, the identifier and the two length bytes before the length
			// can be read.
			if (packetData.Length < 4)
			{
				Utilities.WriteTraceLogError(new LogEvent((IPEndPoint)remoteEndPoint, "Invalid RADIUS packet! Packet must be at least 4 bytes long! Packet dump: " + BitConverter.ToString(packetData)));
				return;
			}
			// The length is big-endian in bytes 2-3, so bytes 0x00 0x2C give 44. Below 20 it
			// cannot hold the header, and a datagram shorter than the stated length is rejected,
			// while extra trailing bytes pass.
			packetLength = (Convert.ToInt32(packetData[2]) * 256) + packetData[3];
			if (packetLength < 20)
			{
				Utilities.WriteTraceLogError(new LogEvent((IPEndPoint)remoteEndPoint, "Invalid RADIUS packet! Packet length value must be at least 20! Packet dump: " + BitConverter.ToString(packetData)));
				return;
			}
			if (packetData.Length < packetLength)
			{
				Utilities.WriteTraceLogError(new LogEvent((IPEndPoint)remoteEndPoint, "Invalid RADIUS packet! Packet length value does not match actual packet length! Packet dump: " + BitConverter.ToString(packetData)));
				return;
			}

			// The code byte is parsed through its decimal text, so byte 4 becomes "4" and then the
			// enum member with that value.
			packetType = (Melretro.RADIUS.Common.Enums.PacketType)Enum.Parse(typeof(Melretro.RADIUS.Common.Enums.PacketType), packetData[0].ToString());

			// The authenticator is bytes 4 to 19, the 16 octets that follow code, identifier and
			// length.
			var packet = new RadiusPacket(packetType, Convert.ToInt32(packetData[1]), ByteUtils.ArrayPart(packetData, 4, 16));

			switch (packetType)
			{
				case Melretro.RADIUS.Common.Enums.PacketType.Access_Request:
					Settings.Instance.Counters.Authentication.Increment();
					break;
				case Melretro.RADIUS.Common.Enums.PacketType.Accounting_Request:
					Settings.Instance.Counters.Accounting.Increment();
					break;
			}

			// The NAS is looked up by source IP alone. Its shared secret is needed for every check
			// below, so unknown senders are dropped.
			packet.Client = Settings.Instance.Clients.GetClient(((IPEndPoint)remoteEndPoint).Address.ToString());
			if (packet.Client == null)
			{
				Utilities.WriteTraceLogError(new LogEvent((IPEndPoint)remoteEndPoint, "RADIUS client is not configured for this NAS."));
				return;
			}


			// i points at each attribute's length byte, one past its type byte, so the first
			// attribute has its type at 20, its length at 21 and its value from 22. Adding the
			// length moves to the next length byte: a 6-byte attribute at i = 21 leads to i = 27.
			for (i = 21; i < packetLength; i += attribLength)
			{
				try
				{

					attribType = packetData[i - 1];
					if (attribType < 1)
					{
						throw new ApplicationException("Wrong attribute length! Attribute length can not be less than 1!");
					}
					attribLength = packetData[i];
					if (attribLength < 2)
					{
						throw new ApplicationException("Wrong attribute value! Attribute value length cannot be less than 2!");
					}
					// The attribute's last byte is at i + attribLength - 2, which must stay below
					// packetLength. With packetLength 30, an attribute at i = 21 may be at most 10
					// bytes long.
					if (i + attribLength - 1 > packetLength)
					{
						throw new ApplicationException("Wrong attribute length! Attribute exceeds packet length!");
					}
					// The value leaves out the type and length bytes, hence the - 2.
					attribValue = ByteUtils.ArrayPart(packetData, i + 1, attribLength - 2);

					if (attribType == (int)Melretro.RADIUS.Common.Enums.AttributeCodes.Message_Authenticator)
					{
						if (attribLength != 18)
						{
							throw new ApplicationException("Wrong attribute length! Message-Authenticator length must be 18!");
						}
						// Remembers where the 16-byte value starts so it can be zeroed for the
						// HMAC check later.
						msgAuthOffset = i + 1;
					}

					switch (attribType)
					{
						case (int)Melretro.RADIUS.Common.Enums.AttributeCodes.Vendor_Specific:
							// 8 covers the outer type and length, the 4-byte vendor ID, the vendor
							// type and the vendor length.
							if (attribLength < 8)
							{
								throw new ApplicationException("Wrong attribute length! Vendor-Specific attribute length cannot be less than 8!");
							}
							int vendorId = ByteUtils.Byte2int(ByteUtils.ArrayPart(attribValue, 0, 4));
							int vendorType = Convert.ToInt32(attribValue[4]);
							// The vendor length byte at value offset 5 is not read. The data
							// length comes from the outer length instead, so an outer length of 14
							// leaves 6 data bytes starting at value offset 6.
							int vendorValueLength = attribLength - 8;
							attribValue = ByteUtils.ArrayPart(attribValue, 6, vendorValueLength);

							switch (vendorId)
							{
								// For these vendor IDs, the text up to the first '=' also selects
								// the dictionary entry, so "name=value" looks up "name".
								case 9:
								case 6618:
								case 16459:
									string vendorText = ByteUtils.ByteToString(attribValue);
									if (vendorText.IndexOf(@"=") != -1)
									{
										attrib = Dictionary.GetAttrib(vendorId, vendorType, vendorText.Substring(0, vendorText.IndexOf(@"=")));
									}
									else
									{
										attrib = Dictionary.GetAttrib(vendorId, vendorType);
									}
									break;
								default:
									attrib = Dictionary.GetAttrib(vendorId, vendorType);
									break;
							}

							// A dictionary name containing "h323-" marks the packet as VoIP and
							// records the vendor ID used later for the Accept-Reason and
							// Reject-Reason replies.
							if ((attrib != null) && attrib.Name.ToLower().IndexOf("h323-") != -1)
							{
								packet.H323VendorID = vendorId;
								packet.IsVoIP = true;
							}
							break;
						default:
							attrib = Dictionary.GetAttrib(attribType);
							break;
					}

					attrib.Values.Add(attribValue);
					packet.SetAttrib(attrib, false);

				}
				catch (Exception ex)
				{
					// A bad attribute is written to the event log and the trace with its offset
					// and a packet dump, and parsing goes on with the next one.
					string message = string.Format("{0}. Attribute index: {1}. Packet dump: {2}", Utilities.GetAllErrorMessages(ex), i, BitConverter.ToString(packetData));
					Settings.Instance.RadiusLog.WriteEntry(message, EventLogEntryType.Error);
					Utilities.WriteTraceLogError(new LogEvent((IPEndPoint)remoteEndPoint, message));
					// When the length byte read was zero, i would never advance, so parsing stops
					// here.
					if (attribLength == 0)
					{
						break;
					}
				}
			}



			if (Settings.Instance.Log.LogMode.TraceInfo)
			{
				packet.LogPacket(RadiusPacket.DirectionEnum.Incoming, ((IPEndPoint)remoteEndPoint).Address.ToString());
			}

			// Cloned before the user name is trimmed, so warning logs show the packet as it was
			// received.
			originalPacket = packet.Clone();
			packet.SetAttrib(packet.GetUserNameAttribName(), packet.UserName.Trim(), true);

			// An Access-Request authenticator is a random value that cannot be recomputed, so only
			// other codes get this check.
			if (packet.Code != Melretro.RADIUS.Common.Enums.PacketType.Access_Request)
			{
				// authData is the same array as packetData. The zeroing or copying below therefore
				// also changes the bytes used by the Message-Authenticator check and by the packet
				// dumps.
				byte[] authData = packetData;
				switch (packet.Code)
				{
					case Melretro.RADIUS.Common.Enums.PacketType.Accounting_Request:
						// An Accounting-Request authenticator is the MD5 of the packet with these
						// 16 bytes set to zero, followed by the secret.
						Array.Clear(authData, 4, 16);
						break;
					case Melretro.RADIUS.Common.Enums.PacketType.Accounting_Response:
					case Melretro.RADIUS.Common.Enums.PacketType.Access_Accept:
					case Melretro.RADIUS.Common.Enums.PacketType.Access_Reject:
					case Melretro.RADIUS.Common.Enums.PacketType.Access_Challenge:
						// Replies from an upstream server must carry the Class this proxy added: 4
						// bytes of its local address, then the 4-byte request ID.
						byte[] classValue = packet.GetAttribValue(Melretro.RADIUS.Common.Enums.AttributeCodes.Class, -1);
						if (classValue != null)
						{
							byte[] localAddress = ((IPEndPoint)socket.LocalEndPoint).Address.GetAddressBytes();
							uint requestId = ByteUtils.Byte2uInt(ByteUtils.ArrayPart(classValue, 4, 4));
							lock (pendingRequests)
							{
								if (!ByteUtils.AreEqual(localAddress, ByteUtils.ArrayPart(classValue, 0, 4)) || (pendingRequests.ContainsKey(requestId) == false))
								{
									Utilities.WriteTraceLogError(new LogEvent((IPEndPoint)remoteEndPoint, "Invalid incoming response!"));
									return;
								}
								// Taking the entry out means each request ID is answered once. A
								// repeated reply then fails the lookup above.
								proxyContext = pendingRequests[requestId];
								pendingRequests.Remove(requestId);
							}
							// A response authenticator covers the request authenticator the server
							// received, so that value replaces the one in the reply before
							// hashing.
							Array.Copy(proxyContext.Authenticator, 0, authData, 4, 16);
						}
						else
						{
							Utilities.WriteTraceLogError(new LogEvent((IPEndPoint)remoteEndPoint, "Invalid incoming response: no ClassAttr was received!"));
							return;
						}
						break;
				}

				MD5CryptoServiceProvider md5 = new MD5CryptoServiceProvider();
				// packet.Client is still the sender's entry here, so the secret is the one shared
				// with whoever sent this packet.
				authData = md5.ComputeHash(ByteUtils.MergeArrays(new Array[] { authData, packet.Client.SecretBytes }));
				if (!ByteUtils.AreEqual(authData, packet.Authenticator))
				{
					Utilities.WriteTraceLogError(new LogEvent((IPEndPoint)remoteEndPoint, "Shared Secret is not correct or invalid incoming packet! Packet dump: " + BitConverter.ToString(packetData)));
					return;
				}
			}

			if (packet.Attributes[Melretro.RADIUS.Common.Enums.AttributeCodes.Message_Authenticator] != null)
			{
				byte[] msgAuthData = packetData;
				// HMAC-MD5 is taken over the packet with the Message-Authenticator value zeroed,
				// keyed by the sender's secret. Replies also get the upstream request's
				// authenticator put back, and an Accounting-Request keeps the zeroed authenticator
				// from above.
				Array.Clear(msgAuthData, msgAuthOffset, 16);
				if (packet.Code != Melretro.RADIUS.Common.Enums.PacketType.Access_Request && proxyContext != null)
				{
					Array.Copy(proxyContext.Authenticator, 0, msgAuthData, 4, 16);
				}
				HMACMD5 hmac = new HMACMD5(packet.Client.SecretBytes);

				if (!ByteUtils.AreEqual(hmac.ComputeHash(msgAuthData), packet.GetAttribValue(Melretro.RADIUS.Common.Enums.AttributeCodes.Message_Authenticator, 0)))
				{
					Utilities.WriteTraceLogError(new LogEvent((IPEndPoint)remoteEndPoint, "Message-Authenticator verification failed! Packet dump: " + BitConverter.ToString(packetData)));
					return;
				}

				hmac = null;
			}

			IPEndPoint proxyEndPoint = null;
			if (Settings.Instance.Radius.EnableProxy)
			{
				// Only requests are matched against proxy rules; replies always go back by their
				// Class.
				if ((packet.Code == Melretro.RADIUS.Common.Enums.PacketType.Access_Request) || (packet.Code == Melretro.RADIUS.Common.Enums.PacketType.Accounting_Request))
				{
					// Rules are tried in order, and the first match that yields an endpoint ends
					// the search.
					foreach (ProxyInfo.ProxyRule rule in ProxyInfo.Rules)
					{
						string ruleValue = packet.GetAttribStringValue(rule.AttribName, 0);
						bool matched = false;
						if (string.IsNullOrEmpty(ruleValue) == false)
						{
							// ValuePos chooses the comparison: 0 whole value, 1 prefix, 2 suffix,
							// all ignoring case.
							switch (rule.ValuePos)
							{
								case 0:
									matched = string.Equals(ruleValue, rule.AttribValue, StringComparison.InvariantCultureIgnoreCase);
									break;
								case 1:
									matched = ruleValue.StartsWith(rule.AttribValue, StringComparison.InvariantCultureIgnoreCase);
									break;
								case 2:
									matched = ruleValue.EndsWith(rule.AttribValue, StringComparison.InvariantCultureIgnoreCase);
									break;
							}
						}
						else if ((rule.AttribName == "{ProxyRule:TERMINATOR}") && (rule.AttribValue == ((IPEndPoint)remoteEndPoint).Address.ToString()))
						{
							matched = true;
						}
						else if ((rule.AttribName == "{ProxyRule:SERVER}") && (rule.AttribValue == "*"))
						{
							matched = true;
						}

						if (matched)
						{

							switch (packet.Code)
							{
								case Melretro.RADIUS.Common.Enums.PacketType.Access_Request:
									proxyEndPoint = new IPEndPoint(IPAddress.Parse(rule.AuthServer), rule.AuthPort);
									break;
								case Melretro.RADIUS.Common.Enums.PacketType.Accounting_Request:
									proxyEndPoint = new IPEndPoint(IPAddress.Parse(rule.AccServer), rule.AccPort);
									break;
							}
							if (proxyEndPoint != null)
							{
								break;
							}
						}
					}
				}
			}

			switch (packet.Code)
			{
				case Melretro.RADIUS.Common.Enums.PacketType.Access_Request:
					if (proxyEndPoint != null)
					{
						ForwardRequest(packet, proxyEndPoint);
					}
					else
					{
						BusLayer.Business business = new BusLayer.Business();
						try
						{
							// Authenticate returns 0 for reject, 1 for accept and 2 for challenge.
							// Any other value sends no reply.
							switch (business.Authenticate(packet))
							{
								case 0:
									SendReject(packet);
									break;
								case 1:
									SendAccept(packet);
									break;
								case 2:
									SendChallenge(packet);
									break;
							}
						}
						catch (Exception ex)
						{
							// An authentication error sends nothing back. The received packet is
							// logged here only when warnings are traced and TraceInfo has not
							// already logged it.
							if (Settings.Instance.Log.LogMode.TraceWarning && (Settings.Instance.Log.LogMode.TraceInfo == false))
							{
								originalPacket.LogPacket(RadiusPacket.DirectionEnum.Incoming, ((IPEndPoint)remoteEndPoint).Address.ToString());
							}
							string error = "ERROR during packet processing: " + Utilities.GetAllErrorMessages(ex);
							Settings.Instance.RadiusLog.WriteEntry(error, EventLogEntryType.Error);
							Utilities.WriteTraceLogError(new LogEvent((IPEndPoint)remoteEndPoint, error));
						}
						finally
						{
							business = null;
						}
					}
					break;
				case Melretro.RADIUS.Common.Enums.PacketType.Accounting_Request:
					if (proxyEndPoint != null)
					{
						ForwardAccounting(packet, proxyEndPoint);
					}
					else
					{
						BusLayer.Business accountingBusiness = new BusLayer.Business();
						try
						{
							// Acct-Status-Type chooses the business call; anything other than
							// Start or Stop goes to AccountingOther.
							switch (packet.GetAttribIntegerValue(Melretro.RADIUS.Common.Enums.AttributeCodes.Acct_Status_Type, 0))
							{
								case (uint)Melretro.RADIUS.Common.Enums.AcctStatusType.Start:
									accountingBusiness.AccountingStart(packet);
									break;
								case (uint)Melretro.RADIUS.Common.Enums.AcctStatusType.Stop:
									accountingBusiness.AccountingStop(packet);
									break;
								default:
									accountingBusiness.AccountingOther(packet);
									break;
							}
						}
						catch (Exception ex2)
						{
							if (Settings.Instance.Log.LogMode.TraceWarning && (Settings.Instance.Log.LogMode.TraceInfo == false))
							{
								originalPacket.LogPacket(RadiusPacket.DirectionEnum.Incoming, ((IPEndPoint)remoteEndPoint).Address.ToString());
							}
							string accountingError = "ERROR during packet processing: " + Utilities.GetAllErrorMessages(ex2);
							Settings.Instance.RadiusLog.WriteEntry(accountingError, EventLogEntryType.Error);
							Utilities.WriteTraceLogError(new LogEvent((IPEndPoint)remoteEndPoint, accountingError));
						}
						finally
						{
							accountingBusiness = null;
							// The Accounting-Response is sent from finally, so the NAS is answered
							// even when storing the record failed.
							SendAccountingResponse(packet);
						}
					}
					break;
				default:
					// Replies reach this branch with proxyContext taken from the Class lookup
					// above, which tells ForwardToNas where to send them.
					ForwardToNas(packet, proxyContext);
					break;
			}
			packet = null;
		}


		[MethodImpl(MethodImplOptions.NoInlining)]
		private void SendAccept(RadiusPacket packet)
		{
			// VoIP requests get vendor attribute 103 with "Accept-Reason=0" under the vendor ID
			// found while parsing.
			if (packet.IsVoIP && packet.H323VendorID != 0)
			{
				packet.SetAttrib(packet.H323VendorID, 103, "Accept-Reason=0", true);
			}
			SendPacket(packet, Melretro.RADIUS.Common.Enums.PacketType.Access_Accept, (IPEndPoint)remoteEndPoint);
			Settings.Instance.Counters.Accepted.Increment();
		}

		[MethodImpl(MethodImplOptions.NoInlining)]
		private void SendReject(RadiusPacket packet)
		{
			if (Settings.Instance.Log.LogMode.TraceWarning && (Settings.Instance.Log.LogMode.TraceInfo == false))
			{
				originalPacket.LogPacket(RadiusPacket.DirectionEnum.Incoming, ((IPEndPoint)remoteEndPoint).Address.ToString());
			}

			// The Reply-Message set by authentication is mapped to a reason number for the VoIP
			// reply. Unknown texts get 7, and "Invalid User" and "Invalid Password" both give 1.
			byte rejectReason;
			switch (packet.GetAttribStringValue(Melretro.RADIUS.Common.Enums.AttributeCodes.Reply_Message, -1))
			{
				case "Invalid User":
				case "Invalid Password":
					rejectReason = 1;
					break;
				case "Insufficient Credit":
					rejectReason = 8;
					break;
				case "clientaccess expired.":
					rejectReason = 7;
					break;
				case "Account Expired":
					rejectReason = 5;
					break;
				case "session is in use.":
					rejectReason = 9;
					break;
				case "Exceeding Concurrent Connections":
					rejectReason = 3;
					break;
				case "Allowed connection time exceeded. Relogin is not allowed anymore today.":
					rejectReason = 8;
					break;
				case "client quota usage is over.":
					rejectReason = 12;
					break;
				default:
					rejectReason = 7;
					break;
			}

			if (packet.IsVoIP && packet.H323VendorID != 0)
			{
				packet.SetAttrib(packet.H323VendorID, 103, "Reject-Reason=" + rejectReason, true);
			}

			SendPacket(packet, Melretro.RADIUS.Common.Enums.PacketType.Access_Reject, (IPEndPoint)remoteEndPoint);

			// Every rejection is written to the error trace with the user name and the reply text.
			Utilities.WriteTraceLogError(new LogEvent((IPEndPoint)remoteEndPoint, "Access-Reject sent to user: " + packet.UserName + " Reply: " + ByteUtils.ByteToString(packet.GetAttribValue(Melretro.RADIUS.Common.Enums.AttributeCodes.Reply_Message))));

			Settings.Instance.Counters.Rejected.Increment();
		}

		[MethodImpl(MethodImplOptions.NoInlining)]
		private void SendChallenge(RadiusPacket packet)
		{
			SendPacket(packet, Melretro.RADIUS.Common.Enums.PacketType.Access_Challenge, (IPEndPoint)remoteEndPoint);
		}

		[MethodImpl(MethodImplOptions.NoInlining)]
		private void SendAccountingResponse(RadiusPacket packet)
		{
			SendPacket(packet, Melretro.RADIUS.Common.Enums.PacketType.Accounting_Response, (IPEndPoint)remoteEndPoint);
		}

		[MethodImpl(MethodImplOptions.NoInlining)]
		private void ForwardRequest(RadiusPacket packet, EndPoint target)
		{
			BusLayer.Business business = new BusLayer.Business();
			business.OnForwardRequest(packet, ((IPEndPoint)target).Address.ToString());

			// Later checks override earlier ones, so when several attributes are present, eap wins
			// over mschap2, which wins over mschap1, then chap, then pap.
			string authType = "pap";
			if (packet.GetAttribValue(Melretro.RADIUS.Common.Enums.AttributeCodes.CHAP_Password) != null)
			{
				authType = "chap";
			}
			if (packet.GetAttribValue("MS-CHAP-Challenge") != null)
			{
				authType = "mschap1";
			}
			if (packet.GetAttribValue("MS-CHAP2-Response") != null)
			{
				authType = "mschap2";
			}
			if (packet.GetAttribValue(Melretro.RADIUS.Common.Enums.AttributeCodes.EAP_Message) != null)
			{
				authType = "eap";
			}

			string password = "";
			// A PAP password is hidden with the NAS's secret. It is revealed here while
			// packet.Client is still the NAS, then hidden again below with the upstream server's
			// secret over the same authenticator.
			if (authType == "pap")
			{
				password = Security.DecryptPass(packet.GetAttribValue(Melretro.RADIUS.Common.Enums.AttributeCodes.User_Password), packet.Client.SecretBytes, packet.Authenticator);
			}

			// From here on, packet.Client is the upstream server's entry, so that server's secret
			// is used for the packet.
			packet.Client = Settings.Instance.Clients.GetClient(((IPEndPoint)target).Address.ToString());
			if (packet.Client == null)
			{
				if (Settings.Instance.Log.LogMode.TraceWarning && (Settings.Instance.Log.LogMode.TraceInfo == false))
				{
					originalPacket.LogPacket(RadiusPacket.DirectionEnum.Incoming, ((IPEndPoint)remoteEndPoint).Address.ToString());
				}
				Utilities.WriteTraceLogError(new LogEvent((IPEndPoint)remoteEndPoint, "Proxy RADIUS client is not configured for this NAS: " + ((IPEndPoint)target).Address.ToString()));
				return;
			}

			if (authType == "pap")
			{
				packet.SetAttrib(Melretro.RADIUS.Common.Enums.AttributeCodes.User_Password, Security.EncryptPass(ByteUtils.StringToByte(password), packet.Client.SecretBytes, packet.Authenticator), true);
			}

			uint requestId;
			// Records the NAS's address, port and request authenticator so the reply can be
			// verified and returned to it.
			var context = new RequestOrigin(((IPEndPoint)remoteEndPoint).Address.GetAddressBytes(), ((IPEndPoint)remoteEndPoint).Port, packet.Authenticator);
			lock (pendingRequests)
			{
				// Under the lock, the counter wraps back to 1 at int.MaxValue, so IDs run from 1
				// to 2147483646 and fit Convert.ToInt32. Any old entry with a reused ID is dropped
				// first, so Add cannot find a duplicate key.
				requestCounter++;
				if (requestCounter == int.MaxValue)
				{
					requestCounter = 1;
				}
				pendingRequests.Remove(requestCounter);
				pendingRequests.Add(requestCounter, context);
				requestId = requestCounter;
			}

			byte[] localAddress = ((IPEndPoint)socket.LocalEndPoint).Address.GetAddressBytes();
			// Sized to 4 bytes so the Class value is 8 bytes, the layout ProcessPacket reads back.
			localAddress = ByteUtils.RedimPreserve(localAddress, 4);
			byte[] classValue;
			classValue = ByteUtils.MergeArrays(new Array[] { localAddress, ByteUtils.Int2Byte(Convert.ToInt32(requestId)) });
			packet.SetAttrib(Melretro.RADIUS.Common.Enums.AttributeCodes.Class, classValue, false);

			// Sent with its request code unchanged and the NAS's authenticator kept.
			SendPacket(packet, packet.Code, (IPEndPoint)target);
		}


		[MethodImpl(MethodImplOptions.NoInlining)]
		private void ForwardAccounting(RadiusPacket packet, EndPoint target)
		{
			BusLayer.Business business = new BusLayer.Business();
			business.OnForwardAccounting(packet, ((IPEndPoint)target).Address.ToString());

			packet.Client = Settings.Instance.Clients.GetClient(((IPEndPoint)target).Address.ToString());
			if (packet.Client == null)
			{
				if (Settings.Instance.Log.LogMode.TraceWarning && (Settings.Instance.Log.LogMode.TraceInfo == false))
				{
					originalPacket.LogPacket(RadiusPacket.DirectionEnum.Incoming, ((IPEndPoint)remoteEndPoint).Address.ToString());
				}

				Utilities.WriteTraceLogError(new LogEvent((IPEndPoint)remoteEndPoint, "Proxy RADIUS client is not configured for this NAS: " + ((IPEndPoint)target).Address.ToString()));
				return;
			}

			uint requestId;
			var context = new RequestOrigin(((IPEndPoint)remoteEndPoint).Address.GetAddressBytes(), ((IPEndPoint)remoteEndPoint).Port, packet.Authenticator);
			lock (pendingRequests)
			{
				requestCounter++;
				if (requestCounter == int.MaxValue)
				{
					requestCounter = 1;
				}
				pendingRequests.Remove(requestCounter);
				pendingRequests.Add(requestCounter, context);
				requestId = requestCounter;
			}

			byte[] localAddress = ((IPEndPoint)socket.LocalEndPoint).Address.GetAddressBytes();
			localAddress = ByteUtils.RedimPreserve(localAddress, 4);
			byte[] classValue;
			classValue = ByteUtils.MergeArrays(new Array[] { localAddress, ByteUtils.Int2Byte(Convert.ToInt32(requestId)) });
			packet.SetAttrib(Melretro.RADIUS.Common.Enums.AttributeCodes.Class, classValue, false);

			// The authenticator is zeroed before sending. Whatever packet.Authenticator holds
			// after SendPacket is stored in the context, and ProcessPacket copies it into the
			// reply before checking it.
			Array.Clear(packet.Authenticator, 0, 16);
			SendPacket(packet, packet.Code, (IPEndPoint)target);
			context.Authenticator = packet.Authenticator;
		}


		[MethodImpl(MethodImplOptions.NoInlining)]
		private void ForwardToNas(RadiusPacket packet, RequestOrigin context)
		{
			// The NAS address is rebuilt from the 4 stored bytes, so only IPv4 origins can be
			// addressed.
			var nasEndPoint = new IPEndPoint(IPAddress.Parse(FormatAddress(context.OriginIP)), context.OriginPort);
			BusLayer.Business business = new BusLayer.Business();
			business.OnForwardToNAS(packet, nasEndPoint.Address.ToString());

			// Drops the last Class value and puts back the authenticator the NAS sent, so the
			// reply matches the NAS's own request.
			packet.RemoveLastAttribValue(Melretro.RADIUS.Common.Enums.AttributeCodes.Class);
			packet.Authenticator = context.OriginalAuthenticator;

			// The NAS's client entry supplies the secret used when the reply is sent.
			packet.Client = Settings.Instance.Clients.GetClient(nasEndPoint.Address.ToString());
			if (packet.Client == null)
			{
				if (Settings.Instance.Log.LogMode.TraceWarning && (Settings.Instance.Log.LogMode.TraceInfo == false))
				{
					originalPacket.LogPacket(RadiusPacket.DirectionEnum.Incoming, ((IPEndPoint)remoteEndPoint).Address.ToString());
				}
				Utilities.WriteTraceLogError(new LogEvent((IPEndPoint)remoteEndPoint, "Proxy RADIUS client is not configured for this NAS: " + nasEndPoint.Address.ToString()));
				return;
			}

			SendPacket(packet, packet.Code, nasEndPoint);
		}

		[MethodImpl(MethodImplOptions.NoInlining)]
		private void SendPacket(RadiusPacket packet, Melretro.RADIUS.Common.Enums.PacketType packetType, IPEndPoint endPoint)
		{
			// The code is set here, so each Send method only chooses the reply type. A socket
			// error is logged rather than thrown, and nothing is retried.
			packet.Code = packetType;
			try
			{
				packet.SendPacket(socket, endPoint);
			}
			catch (SocketException ex)
			{
				string error = "SEND ERROR sendig " + packetType.ToString() + ". Error: " + Utilities.GetAllErrorMessages(ex);
				Settings.Instance.RadiusLog.WriteEntry(error, EventLogEntryType.Error);
				Utilities.WriteTraceLogError(new LogEvent((IPEndPoint)remoteEndPoint, error));
			}
		}

		[MethodImpl(MethodImplOptions.NoInlining)]
		private string FormatAddress(byte[] address)
		{
			return address[0] + "." + address[1] + "." + address[2] + "." + address[3];
		}

		[MethodImpl(MethodImplOptions.NoInlining)]
		static PacketHandler()
		{
			pendingRequests = new Dictionary<uint, RequestOrigin>();
			requestCounter = 0;
		}
	}
}
