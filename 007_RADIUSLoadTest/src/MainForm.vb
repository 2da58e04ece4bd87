''' <summary>
''' Main window: the simulator's settings, the send options, Start and Stop, and the totals of the
''' simulator's counters since Start, read once a second.
''' </summary>
Public Class MainForm
    Inherits Form

    Friend txtServerIP As New TextBox With {.Text = "127.0.0.1"}
    Friend txtAuthPort As New TextBox With {.Text = "1812"}
    Friend txtAcctPort As New TextBox With {.Text = "1813"}
    Friend txtSecret As New TextBox
    Friend txtUser As New TextBox
    Friend txtPassword As New TextBox
    Friend txtUsers As New TextBox With {.Text = "0"}
    ''' <summary>
    ''' Extra attributes, one Name=Value line each, looked up by name in the dictionary.
    ''' </summary>
    Friend txtAttributes As New TextBox With {.Multiline = True, .Height = 60}
    Friend chkAuth As New CheckBox With {.Text = "Send Access-Request", .Checked = True, .AutoSize = True}
    Friend chkStart As New CheckBox With {.Text = "Send Accounting Start", .Checked = True, .AutoSize = True}
    Friend chkStop As New CheckBox With {.Text = "Send Accounting Stop", .Checked = True, .AutoSize = True}
    Friend WithEvents btnStart As New Button With {.Text = "Start"}
    Friend WithEvents btnStop As New Button With {.Text = "Stop", .Enabled = False}
    Friend WithEvents tmrCounters As New Timer With {.Interval = 1000}
    Friend lblCounters(5) As Label
    Private Totals(5) As Long
    Private Simulator As RADIUS_Simulator
    Private LoadTester As Tester
    Private TestThread As Threading.Thread
    Private Table As New TableLayoutPanel With {.Dock = DockStyle.Fill, .ColumnCount = 2}

    Public Sub New()
        Text = "RADIUS Load Test"
        ClientSize = New Size(340, 500)
        AddRow("Server IP", txtServerIP)
        AddRow("Auth port", txtAuthPort)
        AddRow("Acct port", txtAcctPort)
        AddRow("Shared secret", txtSecret)
        AddRow("User", txtUser)
        AddRow("Password", txtPassword)
        AddRow("Number of users", txtUsers)
        AddRow("Attributes", txtAttributes)
        AddRow("", chkAuth)
        AddRow("", chkStart)
        AddRow("", chkStop)
        Dim Captions() As String = {"Auth requests", "Accepted", "Rejected", "Acct starts", "Acct stops", "Acct responses"}
        For i As Integer = 0 To 5
            lblCounters(i) = New Label With {.Text = "0"}
            AddRow(Captions(i), lblCounters(i))
        Next
        Table.Controls.Add(btnStart)
        Table.Controls.Add(btnStop)
        Controls.Add(Table)
    End Sub

    Private Sub AddRow(ByVal Caption As String, ByVal Field As Control)
        Table.Controls.Add(New Label With {.Text = Caption, .AutoSize = True})
        Field.Width = 180
        Table.Controls.Add(Field)
    End Sub

    Private Sub btnStart_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnStart.Click
        Dim Attribs As New Collection
        For Each Line As String In txtAttributes.Lines
            Dim Pair() As String = Line.Split(New Char() {"="c}, 2)
            If Pair.Length = 2 Then Attribs.Add(New AttribValue With {.Name = Trim(Pair(0)), .Value = Trim(Pair(1))})
        Next
        Dictionary.Load()
        Simulator = New RADIUS_Simulator(txtServerIP.Text, CInt(txtAuthPort.Text), CInt(txtAcctPort.Text), _
         txtUser.Text, txtPassword.Text, txtSecret.Text, Attribs)
        LoadTester = New Tester(Simulator, CInt(txtUsers.Text), txtUser.Text, txtPassword.Text, _
         chkAuth.Checked, chkStart.Checked, chkStop.Checked)
        ReDim Totals(5)
        TestThread = New Threading.Thread(AddressOf LoadTester.StartTesting) With {.IsBackground = True}
        TestThread.Start()
        btnStart.Enabled = False
        btnStop.Enabled = True
        tmrCounters.Start()
    End Sub

    Private Sub btnStop_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnStop.Click
        ' The loop ends after the packet in progress; the next tick sees it and enables Start.
        LoadTester.StopTesting()
        btnStop.Enabled = False
    End Sub

    Private Sub tmrCounters_Tick(ByVal sender As Object, ByVal e As EventArgs) Handles tmrCounters.Tick
        ' Each read returns the count since the previous read, so the totals add them up.
        Dim Counts() As Long = {Simulator.AuthRequestsCounter, Simulator.AuthAcceptCounter, Simulator.AuthRejectCounter, _
         Simulator.AccStartCounter, Simulator.AccStopCounter, Simulator.AccACKCounter}
        For i As Integer = 0 To 5
            Totals(i) += Counts(i)
            lblCounters(i).Text = Totals(i).ToString
        Next
        ' The loop also ends by itself when a send fails. The socket is left open: closing it while
        ' a reply is still awaited makes ReceiveCallback throw on a pool thread.
        If Not TestThread.IsAlive Then
            tmrCounters.Stop()
            btnStart.Enabled = True
            btnStop.Enabled = False
        End If
    End Sub
End Class
