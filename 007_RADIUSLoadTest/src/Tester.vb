''' <summary>
''' Drives a RADIUS load test, repeatedly sending authentication and accounting start and stop
''' packets through one shared simulator until StopTesting sets the abort flag. Each pass can pick a
''' random numbered user, and the flags set in the constructor choose which packets it sends.
''' </summary>
Public Class Tester
    Private Simulator As RADIUS_Simulator
    Private TotalUsers As Integer
    Private Username As String
    Private Password As String
    Private SendAuth As Boolean
    Private SendStart As Boolean
    Private SendStop As Boolean
    Private TestingAborted As Boolean
    Private Iteration As Integer = 1
    Public Sub New(ByVal RadiusSim As RADIUS_Simulator, _
      ByVal TotalUsers As Integer, ByVal User As String, _
      ByVal Password As String, ByVal SendAuth As Boolean, _
      ByVal SendStart As Boolean, ByVal SendStop As Boolean)
        Simulator = RadiusSim
        Me.TotalUsers = TotalUsers
        Username = User
        Me.Password = Password
        Me.SendAuth = SendAuth
        Me.SendStart = SendStart
        Me.SendStop = SendStop
    End Sub

    Public Sub StartTesting()
        Dim rand As New Random
        Dim userNumber As String
        While Not TestingAborted
            If TotalUsers <> 0 Then
                ' rand.Next(TotalUsers) gives 0 to TotalUsers-1, so with 3 users and user "test"
                ' each pass uses test0, test1 or test2 with a matching password suffix. With 0
                ' users, the simulator keeps its current credentials.
                userNumber = rand.Next(TotalUsers).ToString
                Simulator.UserID = Username & userNumber
                Simulator.Password = Me.Password & userNumber
            End If
            If TestingAborted Then Exit While
            Try
                If SendAuth = True Then
                    Simulator.SendAuthRequest()
                End If
                ' The flag is checked between sends, so StopTesting ends the loop before the next
                ' packet goes out.
                If TestingAborted Then Exit While
                If SendStart = True Then
                    Simulator.SendAccStart(Iteration)
                End If
                If SendStop = True Then
                    Simulator.SendAccStop(Iteration)
                End If
                ' Iteration advances once a pass, so each start and stop pair shares one number
                ' and starts sent without stops get numbers of their own.
                Iteration = Iteration + 1
            Catch ex As System.Threading.ThreadInterruptedException
                Exit While
            Catch ex As Exception
                MsgBox("Error while sending RADIUS Packet: " & ex.Message)
                Exit While
            End Try
        End While
    End Sub

    Public Sub StopTesting()
        TestingAborted = True
    End Sub
End Class
