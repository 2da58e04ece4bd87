/*
 * Listens for RADIUS datagrams on a UDP port and hands each one to a PacketHandler on the thread
 * pool. Run binds a UdpClient to an address from the network settings, then loops with one
 * asynchronous receive pending at a time, blocking on ReceiveDone until OnReceive signals that the
 * receive finished. Stop sets the stopped flag and sets ReceiveDone so a waiting Run loop can
 * exit. ReceiveContext carries the client and remote endpoint through the async state.
 */
using System;
using System.Text;
using System.ServiceProcess;
using System.Configuration.Install;

using System.Net;
using System.Net.Sockets;
using System.Threading;
using System.Security.Cryptography;
using System.Diagnostics;

namespace Melretro.RADIUS.Listeners
{
internal class UdpListener
{
/// <summary>
/// Shared by Run, OnReceive and Stop; Run resets it after each wait so the next WaitOne blocks
/// again.
/// </summary>
public System.Threading.ManualResetEvent ReceiveDone;
private int port;
private bool stopped;
public int GetPort() { return port; } public void SetPort(int value) { port = value; }
public bool GetStopped() { return stopped; } public void SetStopped(bool value) { stopped = value; }
public UdpListener()
{
ReceiveDone = new System.Threading.ManualResetEvent(false);
}
public UdpListener(int listenPort)
{
ReceiveDone = new System.Threading.ManualResetEvent(false);
SetPort(listenPort);
}
public void Run()
{
// Stores an MD5 hash of a fixed ASCII string in Security.Signal before any packet can arrive.
InitializeSignal();
System.Net.IPEndPoint localEndPoint = GetLocalEndPoint();
System.Net.Sockets.UdpClient client = null;
try
{
client = new System.Net.Sockets.UdpClient(localEndPoint);
}
catch (System.Exception createError)
{
Melretro.RADIUS.Common.Settings.Instance.LogMessage("خطا در ایجاد شنونده رادیوس برای پورت " + localEndPoint.ToString() + "\r\n" + Melretro.RADIUS.Common.Utilities.GetAllErrorMessages(createError), System.Diagnostics.EventLogEntryType.Error);
// If the bind fails, nothing is listening, so Run ends without entering the loop.
return;
}
System.Net.IPEndPoint remoteEndPoint = new System.Net.IPEndPoint(System.Net.IPAddress.Any, GetPort());
ReceiveContext context;
while (!GetStopped())
{
try
{
while (!GetStopped())
{
context = new ReceiveContext(client, remoteEndPoint);
client.BeginReceive(new System.AsyncCallback(OnReceive), context);
// Blocks until OnReceive or Stop sets the event, so this loop never starts a second receive while
// one is pending.
ReceiveDone.WaitOne();
ReceiveDone.Reset();
}
}
catch (System.Threading.ThreadInterruptedException)
{
// Interrupting the listening thread ends the outer loop and falls through to closing the client.
break;
}
catch (System.Net.Sockets.SocketException socketError)
{
Melretro.RADIUS.Common.Settings.Instance.LogMessage("خطای شبکه: " + Melretro.RADIUS.Common.Utilities.GetAllErrorMessages(socketError), System.Diagnostics.EventLogEntryType.Error);
}
catch (System.Exception error)
{
try
{
Melretro.RADIUS.Common.Settings.Instance.LogMessage(Melretro.RADIUS.Common.Utilities.GetAllErrorMessages(error) + "\r\nپورت: " + localEndPoint.Address.ToString() + ":" + localEndPoint.Port.ToString(), System.Diagnostics.EventLogEntryType.Error);
client.Close();
// Any other error replaces the client with a new one bound to the same endpoint, and Run returns
// if that fails.
client = new System.Net.Sockets.UdpClient(localEndPoint);
}
catch (System.Exception createError)
{
Melretro.RADIUS.Common.Settings.Instance.LogMessage("خطا در ایجاد شنونده رادیوس برای پورت " + localEndPoint.ToString() + "\r\n" + Melretro.RADIUS.Common.Utilities.GetAllErrorMessages(createError), System.Diagnostics.EventLogEntryType.Error);
return;
}
finally
{
ReceiveDone.Reset();
}
}
}
// Any exception from this call is ignored, so Close still runs.
try { client.EndReceive(null, ref remoteEndPoint); }
catch (System.Exception) { ; }
client.Close();
}
public void Stop()
{
SetStopped(true);
ReceiveDone.Set();
}
public void OnReceive(System.IAsyncResult result)
{
ReceiveContext context = (ReceiveContext)result.AsyncState;
System.Net.Sockets.UdpClient client = context.GetClient();
System.Net.IPEndPoint remoteEndPoint = context.GetRemoteEndPoint();
byte[] data;
try
{
data = client.EndReceive(result, ref remoteEndPoint);
}
catch (System.Threading.ThreadInterruptedException) { return; }
catch (System.ObjectDisposedException) { return; }
catch (System.Net.Sockets.SocketException socketError)
{
Melretro.RADIUS.Common.Settings.Instance.LogMessage(Melretro.RADIUS.Common.Utilities.GetAllErrorMessages(socketError), System.Diagnostics.EventLogEntryType.Error);
return;
}
finally { ReceiveDone.Set();  }
Melretro.RADIUS.PacketHandler handler = new Melretro.RADIUS.PacketHandler(client, data, remoteEndPoint);
// Processing runs on a pool thread, so a slow packet does not delay the next receive.
System.Threading.ThreadPool.QueueUserWorkItem(new System.Threading.WaitCallback(handler.RunProcessing));
}
private void InitializeSignal() //Shared secret
{
Melretro.RADIUS.Common.Security.Signal = new System.Security.Cryptography.MD5CryptoServiceProvider().ComputeHash(System.Text.Encoding.ASCII.GetBytes("quz_b@ns!st@n_fq"));
}
private System.Net.IPEndPoint GetLocalEndPoint()
{
System.Net.IPAddress address = null;
if ((Melretro.RADIUS.Common.Settings.Instance.Network.ServerIP != "") && (!System.Net.IPAddress.TryParse(Melretro.RADIUS.Common.Settings.Instance.Network.ServerIP, out address)))
{
System.Diagnostics.Trace.WriteLine("خطا تعیین آدرس سرور" + Melretro.RADIUS.Common.Settings.Instance.Network.ServerIP);
}
// An empty or unparseable ServerIP leaves address null, so the first IPv4 address of the host is
// used instead.
if (address == null)
{
foreach (System.Net.IPAddress ipad in System.Net.Dns.GetHostAddresses(System.Net.Dns.GetHostName()))
if (ipad.AddressFamily == System.Net.Sockets.AddressFamily.InterNetwork)
{
address = ipad;
break;
}
}
System.Diagnostics.Trace.WriteLine("شنودگر (listener) رادیوس روی آدرس " + address.ToString() + " و پورت " + GetPort().ToString());
System.Diagnostics.Trace.Flush();
return new IPEndPoint(address, GetPort());
}
public class ReceiveContext
{
private System.Net.Sockets.UdpClient client;
private System.Net.IPEndPoint remoteEndPoint;
public System.Net.Sockets.UdpClient GetClient() { return client; } public void SetClient(System.Net.Sockets.UdpClient value) { client = value; }
public System.Net.IPEndPoint GetRemoteEndPoint() { return remoteEndPoint; } public void SetRemoteEndPoint(System.Net.IPEndPoint value) { remoteEndPoint = value; }
public ReceiveContext() { }
public ReceiveContext(System.Net.Sockets.UdpClient udpClient, System.Net.IPEndPoint endPoint)
{
SetClient(udpClient);
SetRemoteEndPoint(endPoint);	
}
}
}
}
