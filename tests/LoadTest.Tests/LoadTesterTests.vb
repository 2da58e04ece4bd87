Imports System.Net
Imports System.Net.Sockets
Imports System.Security.Cryptography
Imports System.Text
Imports System.Threading
Imports RADIUS_Load_Test

''' <summary>
''' Each test talks to a Responder over loopback UDP, so the simulator's packets, counters and
''' authenticators are checked end to end.
''' </summary>
Public Class LoadTesterTests
    ''' <summary>
    ''' Must match the secret text given to the simulator in Responder.Simulator, or hidden
    ''' passwords and accounting authenticators fail to check.
    ''' </summary>
    Private Shared ReadOnly Secret() As Byte = Encoding.UTF8.GetBytes("s3cret")

    ''' <summary>
    ''' A RADIUS server on 127.0.0.1: accepts a user whose password equals the user name, answers
    ''' accounting requests whose authenticator is right, and signs replies with SignSecret.
    ''' </summary>
    Private Class Responder
        Implements IDisposable
        Public ReadOnly Requests As New List(Of Byte())
        ''' <summary>
        ''' Defaults to the shared key; setting another key makes the response authenticator of
        ''' every reply wrong for the simulator.
        ''' </summary>
        Public SignSecret() As Byte = Secret
        ''' <summary>
        ''' Port 0 lets the system pick a free loopback port, which Simulator reads back for both
        ''' the auth and the accounting port.
        ''' </summary>
        Private ReadOnly Udp As New UdpClient(New IPEndPoint(IPAddress.Loopback, 0))

        Public Sub New()
            ' Dispose closes the socket, Receive then throws, and Run returns through its Catch,
            ' which ends this thread.
            Dim t As New Thread(AddressOf Run) With {.IsBackground = True}
            t.Start()
        End Sub

        Public Function Simulator() As RADIUS_Simulator
            Dim Port As Integer = CType(Udp.Client.LocalEndPoint, IPEndPoint).Port
            Return New RADIUS_Simulator("127.0.0.1", Port, Port, "test", "test", "s3cret", New Collection)
        End Function

        Private Sub Run()
            Try
                While True
                    Dim From As New IPEndPoint(IPAddress.Any, 0)
                    ' Blocks until a packet arrives; From is filled with the sender so the reply
                    ' goes back to the simulator's socket.
                    Dim Req() As Byte = Udp.Receive(From)
                    ' The receive thread adds while tests read the list, so additions are
                    ' serialized on the list itself.
                    SyncLock Requests
                        Requests.Add(Req)
                    End SyncLock
                    Dim Attrs = Attributes(Req)
                    ' Bytes 4 to 19 are the request authenticator, after code, identifier and the
                    ' two-byte length.
                    Dim Auth() As Byte = Req.Skip(4).Take(16).ToArray()
                    Dim Code As Byte
                    ' Code 1 is Access-Request: it is accepted (2) only when the unhidden
                    ' User-Password (attribute 2) equals the User-Name (attribute 1), otherwise
                    ' rejected (3).
                    If Req(0) = 1 Then
                        Code = If(Unhide(Attrs(2), Auth) = Encoding.UTF8.GetString(Attrs(1)), 2, 3)
                    Else
                        ' Any other code is treated as accounting, whose authenticator is MD5 of
                        ' the packet with those 16 bytes zeroed, followed by the secret; a
                        ' mismatch gets code 3 instead of 5.
                        Dim Zeroed() As Byte = Req.Clone()
                        Array.Clear(Zeroed, 4, 16)
                        Code = If(Md5(Zeroed, Secret).SequenceEqual(Auth), 5, 3)
                    End If
                    ' The reply repeats the request identifier and has no attributes, so its
                    ' big-endian length field is 0, 20.
                    Dim Resp() As Byte = {Code, Req(1), 0, 20}
                    ' The response authenticator is MD5 over code, identifier, length, the request
                    ' authenticator and the signing key, filling out the 20 bytes.
                    Resp = Resp.Concat(Md5(Resp, Auth, SignSecret)).ToArray()
                    Udp.Send(Resp, Resp.Length, From)
                End While
            Catch ex As Exception
                ' Closed.
            End Try
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            Udp.Close()
        End Sub
    End Class

    Private Shared Function Md5(ByVal ParamArray Parts()() As Byte) As Byte()
        ' Hashes the parts concatenated in argument order, so callers pass secret and data in the
        ' order the RFC computation needs.
        Return MD5CryptoServiceProvider.Create().ComputeHash(Parts.SelectMany(Function(p) p).ToArray())
    End Function

    ''' <summary>
    ''' RFC 2865 5.2: each 16-byte block is XORed with MD5(secret + previous block or authenticator).
    ''' </summary>
    Private Shared Function Unhide(ByVal Hidden() As Byte, ByVal Auth() As Byte) As String
        ' Works block by block, so Hidden must be a whole number of 16-byte blocks, as the lengths
        ' checked in the password test are.
        Dim Plain(Hidden.Length - 1) As Byte
        For i As Integer = 0 To Hidden.Length - 1 Step 16
            ' The first key uses the request authenticator and later keys the previous hidden
            ' block; for a 20-byte password the second key is MD5(secret + hidden bytes 0 to 15).
            Dim Key() As Byte = Md5(Secret, If(i = 0, Auth, Hidden.Skip(i - 16).Take(16).ToArray()))
            For j As Integer = 0 To 15
                Plain(i + j) = Hidden(i + j) Xor Key(j)
            Next
        Next
        ' Trailing zero bytes are the padding to 16; trimming them gives back the original text.
        Return Encoding.UTF8.GetString(Plain).TrimEnd(ChrW(0))
    End Function

    Private Shared Function Attributes(ByVal Packet() As Byte) As Dictionary(Of Integer, Byte())
        Dim Result As New Dictionary(Of Integer, Byte())
        ' Attributes start after the 20-byte header; each is type, length (counting those two
        ' bytes) and value, so the value takes length minus 2 bytes.
        Dim i As Integer = 20
        While i < Packet.Length
            ' Keyed by type, so a repeated type keeps only its last value.
            Result(Packet(i)) = Packet.Skip(i + 2).Take(Packet(i + 1) - 2).ToArray()
            i += Packet(i + 1)
        End While
        Return Result
    End Function

    Private Shared Sub RunFor(ByVal Load As Tester, ByVal Milliseconds As Integer)
        ' StartTesting loops until StopTesting; Join waits for the loop to end, so nothing more is
        ' sent once RunFor returns.
        Dim t As New Thread(AddressOf Load.StartTesting)
        t.Start()
        Thread.Sleep(Milliseconds)
        Load.StopTesting()
        t.Join()
    End Sub

    <Fact>
    Public Sub AuthenticationLoad_AcceptsTheUsersAndRejectsWrongPasswords()
        Using r As New Responder
            Dim Sim As RADIUS_Simulator = r.Simulator()
            ' Ten users for 300 ms must cycle more than once, so more than ten requests are
            ' expected, and the sent names must be exactly test0 through test9.
            RunFor(New Tester(Sim, 10, "test", "test", True, False, False), 300)
            Dim Sent As Long = Sim.AuthRequestsCounter
            Assert.True(Sent > 10)
            ' The responder accepts only a password equal to the user name, so all accepted means
            ' each user's password carries the same suffix as its name.
            Assert.Equal(Sent, Sim.AuthAcceptCounter)
            Assert.Equal(0L, Sim.AuthRejectCounter)
            Dim Names = r.Requests.Select(Function(p) Encoding.UTF8.GetString(Attributes(p)(1))).Distinct()
            Assert.Equal(Enumerable.Range(0, 10).Select(Function(i) "test" & i).OrderBy(Function(n) n), Names.OrderBy(Function(n) n))

            ' With this password each hidden password differs from its user name, so every request
            ' is rejected.
            RunFor(New Tester(Sim, 10, "test", "wrong", True, False, False), 100)
            ' Counters give the count since their previous read, so these reads cover only the
            ' second run.
            Sent = Sim.AuthRequestsCounter
            Assert.True(Sent > 0)
            Assert.Equal(0L, Sim.AuthAcceptCounter)
            Assert.Equal(Sent, Sim.AuthRejectCounter)
        End Using
    End Sub

    <Fact>
    Public Sub AccountingLoad_SendsStartsAndStopsThatAreAnswered()
        Using r As New Responder
            Dim Sim As RADIUS_Simulator = r.Simulator()
            RunFor(New Tester(Sim, 10, "test", "test", False, True, True), 300)
            Dim Starts As Long = Sim.AccStartCounter
            Assert.True(Starts > 0)
            Assert.Equal(Starts, Sim.AccStopCounter)
            ' Each start and each stop gets its own answer, so responses are twice the starts.
            Assert.Equal(2 * Starts, Sim.AccACKCounter)
            Assert.Equal(0L, Sim.AuthRequestsCounter)
            ' Acct-Status-Type: Start then Stop.
            Assert.Equal(New Byte() {0, 0, 0, 1}, Attributes(r.Requests(0))(40))
            ' The value is a four-byte big-endian integer, so Stop (2) arrives as 0, 0, 0, 2.
            Assert.Equal(New Byte() {0, 0, 0, 2}, Attributes(r.Requests(1))(40))
            ' The Start and Stop of one pass carry one Acct-Session-Id.
            Assert.Equal(Encoding.UTF8.GetBytes("1"), Attributes(r.Requests(0))(44))
            ' Acct-Session-Id (44) is sent as text, and the first pass uses "1".
            Assert.Equal(Encoding.UTF8.GetBytes("1"), Attributes(r.Requests(1))(44))
        End Using
    End Sub

    <Fact>
    Public Sub MainWindow_StartsStopsAndStartsAgain()
        ' Show creates the window so its one-second timer can tick while messages are pumped
        ' below.
        Using r As New Responder, Window As New MainForm
            Window.Show()
            Dim Sim As RADIUS_Simulator = r.Simulator()
            ' Server IP keeps its default loopback address; only ports, secret and user fields are
            ' set to match the responder.
            Window.txtAuthPort.Text = Sim.AuthPort
            Window.txtAcctPort.Text = Sim.AccPort
            Window.txtSecret.Text = "s3cret"
            Window.txtUser.Text = "test"
            Window.txtPassword.Text = "test"
            Window.txtUsers.Text = "10"
            ' Two rounds check that Start works again after a Stop.
            For Each Round As Integer In {1, 2}
                Window.btnStart.PerformClick()
                Thread.Sleep(200)
                Window.btnStop.PerformClick()
                Dim Until As Date = Now.AddSeconds(5)
                ' Stop only asks the loop to end; a timer tick re-enables Start once the test
                ' thread has ended, and DoEvents lets that tick run here within a five-second
                ' limit.
                While Not Window.btnStart.Enabled AndAlso Now < Until
                    System.Windows.Forms.Application.DoEvents()
                    Thread.Sleep(20)
                End While
                Assert.True(Window.btnStart.Enabled)
                ' No new request within the next 100 ms shows the loop really stopped.
                Dim Count As Integer = r.Requests.Count
                Thread.Sleep(100)
                Assert.Equal(Count, r.Requests.Count)
                ' Auth requests, accepted, starts, stops and responses all count.
                Assert.Equal(Window.lblCounters(0).Text, Window.lblCounters(1).Text)
                Assert.Equal("0", Window.lblCounters(2).Text)
                Assert.Equal(2 * CLng(Window.lblCounters(3).Text), CLng(Window.lblCounters(5).Text))
                Assert.True(CLng(Window.lblCounters(4).Text) > 0)
            Next
        End Using
    End Sub

    <Fact>
    Public Sub ExtraAttributes_AreEncodedByDictionaryTypeAndSentWhereUsed()
        Dictionary.Load()
        ' Vendor 9, vendor code 3, marked as used only in Access-Request.
        Dim Vsa As New Attribute("Vendor-Text", 26, StringLookup.LookupTable.vQ4LxrVOLL(&H29CA), 3, 9)
        Vsa.UsedIn.Add(PacketType.Access_Request, 1)
        ' The dictionary is shared static state, so this entry stays until the Clear at the end of
        ' the test.
        Dictionary.Radius.Add(Vsa)
        Using r As New Responder
            Dim Sim As RADIUS_Simulator = r.Simulator()
            For Each NameValue As String() In {({"NAS-Identifier", "lt"}), ({"NAS-Port", "3600"}), _
              ({"Framed-IP-Address", "127.0.0.9"}), ({"State", "0A1B"}), ({"Vendor-Text", "hello"})}
                Sim.Attributes.Add(New AttribValue With {.Name = NameValue(0), .Value = NameValue(1)})
            Next
            Sim.SendAuthRequest()
            Sim.SendAccStart(1)
            Dim Auth = Attributes(r.Requests(0))
            Assert.Equal(Encoding.UTF8.GetBytes("lt"), Auth(32))
            ' NAS-Port is a four-byte big-endian integer: 14 × 256 + 16 = 3600.
            Assert.Equal(New Byte() {0, 0, 14, 16}, Auth(5))
            Assert.Equal(New Byte() {127, 0, 0, 9}, Auth(8))
            ' State is written as hex text, so "0A1B" becomes bytes 10 and 27.
            Assert.Equal(New Byte() {10, 27}, Auth(24))
            ' Code 26 value: four-byte vendor ID 9, then vendor code 3 and length 7, counting
            ' those two bytes plus the five of "hello".
            Assert.Equal(New Byte() {0, 0, 0, 9, 3, 7}.Concat(Encoding.UTF8.GetBytes("hello")), Auth(26))
            ' State and the vendor attribute are not used in accounting requests.
            Dim Acct = Attributes(r.Requests(1))
            ' Only User-Name, NAS-IP-Address, NAS-Identifier, NAS-Port, Framed-IP-Address,
            ' Acct-Status-Type and Acct-Session-Id remain, in this order.
            Assert.Equal(New Integer() {1, 4, 32, 5, 8, 40, 44}, Acct.Keys)
            Assert.Equal(1L, Sim.AuthAcceptCounter)
            Assert.Equal(1L, Sim.AccACKCounter)

            ' An unknown name stops the packet before it is sent.
            Sim.Attributes.Add(New AttribValue With {.Name = "No-Such-Attribute", .Value = "x"})
            ' The failed lookup surfaces from SendAuthRequest as an ApplicationException.
            Assert.Throws(Of ApplicationException)(Sub() Sim.SendAuthRequest())
            Assert.Equal(2, r.Requests.Count)
        End Using
        ' Clears the shared dictionary so later tests start from a fresh Load.
        Dictionary.Radius.Clear()
    End Sub

    <Fact>
    Public Sub DictionaryLoad_SkipsLinesOfOtherTypes()
        Dim File As String = AppDomain.CurrentDomain.BaseDirectory & "2865_RADIUS_Dictionary.txt"
        Dim Original As String = IO.File.ReadAllText(File)
        Try
            ' Prepends a VENDOR line to the dictionary file beside the test binaries; Finally
            ' restores the text whatever the assertion does.
            IO.File.WriteAllText(File, "VENDOR" & vbTab & "Cisco" & vbTab & "9" & vbLf & Original)
            Dictionary.Load()
            ' User-Name still loads with code 1, so the extra line neither broke nor shifted
            ' parsing.
            Assert.Equal(1, Dictionary.GetAttrib("User-Name").Code)
        Finally
            IO.File.WriteAllText(File, Original)
            Dictionary.Radius.Clear()
        End Try
    End Sub

    <Fact>
    Public Sub PasswordHiding_ChainsBlocksAndPadsWithZeros()
        Dim Sim As New RADIUS_Simulator()
        ' Authenticator bytes 1 to 16 make the result repeatable.
        Dim Auth() As Byte = Enumerable.Range(1, 16).Select(Function(i) CByte(i)).ToArray()
        Dim Hidden() As Byte = Sim.EncryptPass(Encoding.UTF8.GetBytes("a-twenty-byte-secret"), Secret, Auth)
        ' 20 bytes are padded with zeros to two 16-byte blocks.
        Assert.Equal(32, Hidden.Length)
        Assert.Equal("a-twenty-byte-secret", Unhide(Hidden, Auth))
        ' An empty password still yields one full block.
        Assert.Equal(16, Sim.EncryptPass(New Byte() {}, Secret, Auth).Length)
    End Sub

    <Fact>
    Public Sub Replies_WithAWrongResponseAuthenticator_AreNotCounted()
        Using r As New Responder
            ' Replies are signed with another key, so their response authenticators do not verify.
            r.SignSecret = Encoding.UTF8.GetBytes("other")
            Dim Sim As RADIUS_Simulator = r.Simulator()
            Sim.SendAuthRequest()
            Sim.SendAccStart(1)
            Assert.Equal(1L, Sim.AuthRequestsCounter)
            ' The sent request is counted, but neither reply counts as accept, reject or response.
            Assert.Equal(0L, Sim.AuthAcceptCounter + Sim.AuthRejectCounter + Sim.AccACKCounter)
        End Using
    End Sub
End Class
