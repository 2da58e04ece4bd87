Imports System.Net
Imports System.Net.Sockets
Imports System.Threading
Imports System.Security.Cryptography
Imports System.Text

Public Class RADIUS_Simulator

    Private Class ReceiveState
        Public _socket As Socket = Nothing 'клиентский сокет
        Public Const BufferSize As Integer = 1024 'размер приемного буфера
        ''' <summary>
        ''' BufferSize is the upper bound, so the array holds 1025 bytes while each receive asks for
        ''' 1024.
        ''' </summary>
        Public _buffer(BufferSize) As Byte 'приемный буфер
    End Class

    Private RecvDone As New ManualResetEvent(False) 'флаг окончания приема пакета (implements thread synchronization between threads)
    ''' <summary>
    ''' Each instance has one UDP socket, unbound until the first SendTo binds it to an ephemeral
    ''' local port where the replies arrive.
    ''' </summary>
    Private Sock As New Socket(AddressFamily.InterNetwork, SocketType.Dgram, ProtocolType.Udp) 'udp сокет
    Private RBuf(1024) As Byte 'буфер приема
    Private ByteCount As Integer 'число принятых байтов
    Private ReceiveError As Exception 'the receive's socket error, for SendData to throw
    Private Password_Array() As Byte
    Private ServerSecret_Array() As Byte 'secret key хранится и передается как байтовый массив
    Private RequestAuthenticator(15) As Byte
    Private mServerIP As IPAddress
    Private uIdentifier As Integer = 0
    Private AcctSessionID As Integer = 0           'unique accounting session identifier
    Private mAcctSessionTime As Short = 0          'time in seconds since session is active
    Private tAcctSessionTime As Double = 0         'AcctSessionTime accuracy
    Private mServerIP_String As String 'radius server ip address (string)
    Private mAuthPort As Integer 'radius server auth udp port
    Private mAcctPort As Integer 'radius server acct udp port
    Private mServerSecret As String 'shared secret key
    Private mUserID As String 'UserName(1)
    Private mPassword As String 'UserPassword(2)
    Private mAuthRequestsCounter As Long
    Private mAccStartCounter As Long
    Private mAccStopCounter As Long
    Private mAuthAcceptCounter As Long
    Private mAuthRejectCounter As Long
    Private mAccACKCounter As Long
    Private mAttributesList As New Collection 'коллекция атрибутов (AttribValue объекты)
    Private UserName_Attribute() As Byte
    Private NasIPAddress_Attribute() As Byte


    ''' <summary>
    ''' RadiusServer IP адрес
    ''' </summary>
    ''' <value>String</value>
    ''' <returns>String</returns>
    ''' <remarks></remarks>
  Public Property ServerIP() As String
        Get
            Return mServerIP_String
        End Get
        Set(ByVal Value As String)
            mServerIP_String = Value
            ' Parse raises FormatException for text that is not an IP address, after the string
            ' has already been stored.
            mServerIP = IPAddress.Parse(mServerIP_String)
        End Set
    End Property

    ''' <summary>
    ''' Radius Server AuthPort
    ''' </summary>
    ''' <value>Integer</value>
    ''' <returns>Integer</returns>
    ''' <remarks></remarks>
  Public Property AuthPort() As Integer
        Get
            Return mAuthPort
        End Get
        Set(ByVal Value As Integer)
            mAuthPort = Value
        End Set
    End Property

    ''' <summary>
    ''' Radius Server AcctPort
    ''' </summary>
    ''' <value>Integer</value>
    ''' <returns>Integer</returns>
    ''' <remarks></remarks>
  Public Property AccPort() As Integer
        Get
            Return mAcctPort
        End Get
        Set(ByVal Value As Integer)
            mAcctPort = Value
        End Set
    End Property

    ''' <summary>
    ''' Radius Server Secret
    ''' </summary>
    ''' <value>String secret</value>
    ''' <returns>String secret</returns>
    ''' <remarks></remarks>
  Public Property ServerSecret() As String
        Get
            Return mServerSecret
        End Get
        Set(ByVal Value As String)
            mServerSecret = Value
            ServerSecret_Array = StringToBytes(mServerSecret)
        End Set
    End Property

    ''' <summary>
    ''' Radius username
    ''' </summary>
    ''' <value>String userName</value>
    ''' <returns>String userName</returns>
    ''' <remarks></remarks>
  Public Property UserID() As String
        Get
            Return mUserID
        End Get
        Set(ByVal Value As String)
            mUserID = Value
            ' Cutting back to the two header bytes lets a repeated set replace the name instead of
            ' appending to it.
            ReDim Preserve UserName_Attribute(1)
            UserName_Attribute = ConcatArrays(UserName_Attribute, StringToBytes(mUserID))
            ' The length byte counts the header, so "user01" gives 8. A total above 255 makes the
            ' Byte assignment raise OverflowException.
            UserName_Attribute(1) = UserName_Attribute.Length
        End Set
    End Property

    ''' <summary>
    ''' Radius user password
    ''' </summary>
    ''' <value>String password</value>
    ''' <returns></returns>
    ''' <remarks></remarks>
  Public Property Password() As String
        Get
            Return mPassword
        End Get
        Set(ByVal Value As String)
            mPassword = Value
            Password_Array = StringToBytes(mPassword)
        End Set
    End Property

    'public услуги для Статистики
    'AuthRequests counter
    ''' <summary>
    ''' AuthRequests Counter
    ''' </summary>
    ''' <value>Long</value>
    ''' <returns>Long</returns>
    ''' <remarks></remarks>
  Public ReadOnly Property AuthRequestsCounter() As Long
        Get
            ' Reading returns the count since the previous read and resets it to zero, so each
            ' read covers one interval. The other counters below behave the same way.
            Dim tmp As Long
            tmp = mAuthRequestsCounter
            mAuthRequestsCounter = 0
            Return tmp
        End Get
    End Property

    'Accounting start counter
    ''' <summary>
    '''  Accounting start counter
    ''' </summary>
    ''' <value>Long</value>
    ''' <returns>Long</returns>
    ''' <remarks></remarks>
  Public ReadOnly Property AccStartCounter() As Long
        Get
            Dim tmp As Long
            tmp = mAccStartCounter
            mAccStartCounter = 0
            Return tmp
        End Get
    End Property

    'Accounting stop counter
    ''' <summary>
    ''' Accounting stop counter
    ''' </summary>
    ''' <value>Long</value>
    ''' <returns>Long</returns>
    ''' <remarks></remarks>
  Public ReadOnly Property AccStopCounter() As Long
        Get
            Dim tmp As Long
            tmp = mAccStopCounter
            mAccStopCounter = 0
            Return tmp
        End Get
    End Property

    'AuthAccept counter
    ''' <summary>
    ''' AuthAccept counter
    ''' </summary>
    ''' <value>Long</value>
    ''' <returns>Long</returns>
    ''' <remarks></remarks>
  Public ReadOnly Property AuthAcceptCounter() As Long
        Get
            Dim tmp As Long
            tmp = mAuthAcceptCounter
            mAuthAcceptCounter = 0
            Return tmp
        End Get
    End Property

    'AuthReject counter
    ''' <summary>
    ''' AuthReject counter
    ''' </summary>
    ''' <value>Long</value>
    ''' <returns>Long</returns>
    ''' <remarks></remarks>
  Public ReadOnly Property AuthRejectCounter() As Long
        Get
            Dim tmp As Long
            tmp = mAuthRejectCounter
            mAuthRejectCounter = 0
            Return tmp
        End Get
    End Property

    'Accounting ACK counter
    ''' <summary>
    ''' Accounting ACK counter
    ''' </summary>
    ''' <value>Long</value>
    ''' <returns>Long</returns>
    ''' <remarks></remarks>
  Public ReadOnly Property AccACKCounter() As Long
        Get
            Dim tmp As Long
            tmp = mAccACKCounter
            mAccACKCounter = 0
            Return tmp
        End Get
    End Property


    'AttributesList Property
    ''' <summary>
    ''' RADIUS sessions attribute list
    ''' </summary>
    ''' <value>Collection of Attribvalue objects</value>
    ''' <returns>Collection of Attribvalue objects</returns>
    ''' <remarks></remarks>
  Public Property Attributes() As Collection
        Get
            Return mAttributesList
        End Get
        Set(ByVal Value As Collection)
            mAttributesList = Value
        End Set
    End Property

    ''' <summary>
    ''' creates new RADIUS_Simulator class instance
    ''' </summary>
    ''' <remarks></remarks>
  Public Sub New()
        ' Type 1 with length 2, whose value is added by the UserID setter. The second array is
        ' type 4 with length 6, sized for the four IPv4 address bytes appended in the other
        ' constructor.
        UserName_Attribute = New Byte() {1, 2}
        NasIPAddress_Attribute = New Byte() {4, 6}
    End Sub

    ''' <summary>
    ''' creates new RADIUS_Simulator class instance
    ''' </summary>
    ''' <param name="ServerAddress">RADIUS server address</param>
    ''' <param name="AuthPortNum">RADIUS server Auth port</param>
    ''' <param name="AccPortNum">RADIUS server Acct port</param>
    ''' <param name="UID">RADIUS server username</param>
    ''' <param name="PWD">RADIUS server password</param>
    ''' <param name="Secret">RADIUS server secret</param>
    ''' <param name="Attribs">username attributes</param>
    ''' <remarks></remarks>
  Public Sub New(ByVal ServerAddress As String, _
                   ByVal AuthPortNum As Integer, _
                   ByVal AccPortNum As Integer, _
                   ByVal UID As String, _
                   ByVal PWD As String, _
                   ByVal Secret As String, _
                   ByVal Attribs As Collection)

        UserName_Attribute = New Byte() {1, 2}
        NasIPAddress_Attribute = New Byte() {4, 6}
        ServerIP = ServerAddress
        AuthPort = AuthPortNum
        AccPort = AccPortNum
        UserID = UID
        Password = PWD
        ServerSecret = Secret
        Attributes = Attribs
        ' GetLocalAddress returns Nothing when the host has no IPv4 address.
        NasIPAddress_Attribute = ConcatArrays(NasIPAddress_Attribute, GetLocalAddress.GetAddressBytes())
    End Sub

    ''' <summary>
    ''' Get Local IP address
    ''' </summary>
    ''' <returns>first IPv4 address of the local host</returns>
    ''' <remarks></remarks>
  Public Shared Function GetLocalAddress() As IPAddress
        Dim LocalAddress As IPAddress = Nothing
        Dim HostIPs() As IPAddress = _
                  Dns.GetHostAddresses(Dns.GetHostName())
        Dim IP As IPAddress

        ' IPv6 addresses are skipped and the first IPv4 address wins; if there is none, Nothing is
        ' returned.
        For Each IP In HostIPs
            If IP.AddressFamily = AddressFamily.InterNetwork Then
                LocalAddress = IP
                Exit For
            End If
        Next

        Return LocalAddress
    End Function

    ''' <summary>
    ''' sends authentication request packet
    ''' </summary>
    ''' <remarks></remarks>
  Public Sub SendAuthRequest()
        If mAcctSessionTime = 0 Then tAcctSessionTime = DateAndTime.Timer
        SendRadiusPacket(PacketType.Access_Request, 0)
    End Sub

    ''' <summary>
    ''' sends accounting start packet
    ''' </summary>
    ''' <param name="AcctSessionID">Radius session ID</param>
    ''' <remarks></remarks>
  Public Sub SendAccStart(ByVal AcctSessionID As Integer)
        If mAcctSessionTime = 0 Then tAcctSessionTime = DateAndTime.Timer
        Me.AcctSessionID = AcctSessionID
        SendRadiusPacket(PacketType.Accounting_Request, AcctStatusType.Start)
    End Sub

    ''' <summary>
    ''' sends accounting stop packet
    ''' </summary>
    ''' <param name="AcctSessionID">Radius session ID</param>
    ''' <remarks></remarks>
  Public Sub SendAccStop(ByVal AcctSessionID As Integer)
        If mAcctSessionTime = 0 Then tAcctSessionTime = DateAndTime.Timer
        Me.AcctSessionID = AcctSessionID
        SendRadiusPacket(PacketType.Accounting_Request, AcctStatusType.Stop)
    End Sub

    ''' <summary>
    ''' sends radius packet (auth-request or account-info)
    ''' </summary>
    ''' <param name="data">radius packet data</param>
    ''' <param name="destPort">radius server destination udp port</param>
    ''' <param name="IsAcctStart">True - accounting start packet</param>
    ''' <remarks></remarks>
  Private Sub SendData(ByVal data() As Byte, _
                              ByVal destPort As Integer, _
                              ByVal IsAcctStart As Boolean)

        ' Counted before the send, so a request whose send fails is still counted.
        Select Case data(0)
            Case PacketType.Access_Request
                mAuthRequestsCounter = mAuthRequestsCounter + 1
            Case PacketType.Accounting_Request
                ' IsAcctStart True counts a Start; anything else counts a Stop.
                If IsAcctStart Then mAccStartCounter = mAccStartCounter + 1 Else mAccStopCounter = mAccStopCounter + 1
        End Select

        Dim ipep As New IPEndPoint(mServerIP, destPort)

        Try
            Sock.SendTo(data, ipep)
        Catch ex As SocketException
            Throw New Exception(StringLookup.LookupTable.vQ4LxrVOLL(&H28CA), ex)
        End Try
        RBuf = New Byte() {}
        Dim Remote As EndPoint = New IPEndPoint(IPAddress.Any, destPort)

        Try
            ' Reset before the receive starts, so a signal left over from an earlier reply cannot
            ' end this wait.
            RecvDone.Reset()
            ReceiveError = Nothing

            Dim so As New ReceiveState
            so._socket = Sock
            Sock.BeginReceiveFrom(so._buffer, 0, ReceiveState.BufferSize, SocketFlags.None, Remote, AddressOf ReceiveCallback, so)

            ' Waits up to 10 seconds. A timeout is wrapped by the general catch below and reaches
            ' the caller.
            If Not RecvDone.WaitOne(10000, False) Then Throw New Exception(StringLookup.LookupTable.vQ4LxrVOLL(&H28F0))
            If ReceiveError IsNot Nothing Then Throw ReceiveError

        Catch ex As Threading.ThreadInterruptedException
            Throw ex
        Catch ex As Exception
            Throw New Exception(StringLookup.LookupTable.vQ4LxrVOLL(&H2902), ex)
        End Try

        Dim AR(15) As Byte
        Dim PacketCode As Integer = RBuf(0)
        Dim PacketID As Integer = RBuf(1)
        Dim Length As Integer = RBuf(2) * 256 + RBuf(3)
        ' AR keeps the received authenticator and must be copied out before the overwrite below.
        Array.Copy(RBuf, 4, AR, 0, 16)

        ' ByteCount is the datagram size set by the callback and Length is the size from the
        ' header. On a mismatch the reply is dropped uncounted. Example: header bytes 0x00, 0x26
        ' give 38, so exactly 38 bytes must have arrived.
        If ByteCount <> Length Then
            Trace.Write(StringLookup.LookupTable.vQ4LxrVOLL(&H292E))
            Exit Sub
        End If

        ' This overwrites the reply's authenticator field of RBuf in
        ' place. The expected response authenticator is MD5 of the reply with the request
        ' authenticator in that field, followed by the shared secret.
        Array.Copy(RequestAuthenticator, 0, RBuf, 4, 16)

        Dim md5 As New MD5CryptoServiceProvider

        ' A reply whose signature does not match returns without touching any counter, so it shows
        ' in no statistic.
        If Not CompareArrays(md5.ComputeHash(ConcatArrays(RBuf, ServerSecret_Array)), AR) Then Exit Sub

        Select Case PacketCode
            Case PacketType.Access_Accept
                mAuthAcceptCounter = mAuthAcceptCounter + 1
            Case PacketType.Access_Reject
                mAuthRejectCounter = mAuthRejectCounter + 1
            Case PacketType.Accounting_Response
                mAccACKCounter = mAccACKCounter + 1
        End Select
    End Sub

    Private Sub ReceiveCallback(ByVal ar As IAsyncResult)

        Dim so As ReceiveState = ar.AsyncState
        Dim Remote As EndPoint = New IPEndPoint(IPAddress.Any, 0)


        Try

            ' Runs on a pool thread. ByteCount and RBuf must be set before RecvDone is signalled,
            ' because SendData reads them as soon as its wait ends.
            ByteCount = so._socket.EndReceiveFrom(ar, Remote)
            RBuf = so._buffer
            ' Trims RBuf to the bytes actually received, which makes the length check in SendData
            ' meaningful.
            ReDim Preserve RBuf(ByteCount - 1)

            RecvDone.Set()

        Catch ex As SocketException
            ' Thrown here it would end the process; SendData throws it to its caller.
            ReceiveError = New Exception(StringLookup.LookupTable.vQ4LxrVOLL(&H295A), ex)
            RecvDone.Set()
        End Try
    End Sub

    ''' <summary>
    ''' closes udp radius socket
    ''' </summary>
    ''' <remarks></remarks>
  Public Sub Disconnect()
        ' Sock is created once per instance and never recreated, so the instance cannot send after
        ' this.
        Sock.Shutdown(SocketShutdown.Both)
        Sock.Close()
    End Sub

    ''' <summary>
    ''' Int32 to byte aray
    ''' </summary>
    ''' <param name="int">Int32 variable</param>
    ''' <returns>byte array</returns>
    ''' <remarks></remarks>
  Private Function IntToBytes(ByVal int As Integer) As Byte()
        ' The result is big-endian, so 9 gives 00 00 00 09.
        Dim res() As Byte = System.BitConverter.GetBytes(int)
        Array.Reverse(res)
        Return res
    End Function

    ''' <summary>
    ''' UInt32 to byte aray
    ''' </summary>
    ''' <param name="int">UInt32 variable</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
  Private Function UIntToBytes(ByVal int As String) As Byte()
        ' UInt32.Parse throws on text that is not numeric or is out of range. The bytes are
        ' reversed to big-endian, so "3600" gives 00 00 0E 10.
        Dim res() As Byte = System.BitConverter.GetBytes(UInt32.Parse(int))
        Array.Reverse(res)
        Return res
    End Function

    ''' <summary>
    ''' encrypts user password
    ''' </summary>
    ''' <param name="Pass">password</param>
    ''' <param name="Secret">radius shared secret</param>
    ''' <param name="RA">request authenticator</param>
    ''' <returns>encrypted password</returns>
    ''' <remarks></remarks>
  Public Function EncryptPass(ByVal Pass() As Byte, _
                               ByVal Secret() As Byte, _
                               ByVal RA() As Byte) As Byte()
        Dim Cipher As Byte() = Nothing
        Dim Key As Byte() = Nothing

        Dim md5 As New MD5CryptoServiceProvider()

        If Pass.Length = 0 OrElse (Pass.Length Mod 16) > 0 Then
            ' ReDim Preserve pads with zeros to the next multiple of 16, and an empty password
            ' becomes 16 zero bytes. Example: 20 bytes become 32. Only the parameter is rebound,
            ' so Password_Array stays unpadded.
            ReDim Preserve Pass((((Pass.Length \ 16) + 1) * 16) - 1)
        End If
        Key = md5.ComputeHash(ConcatArrays(Secret, RA))

        ' Each 16-byte block is XORed with a key. The first key is MD5(secret + authenticator) and
        ' each later key is MD5(secret + previous cipher block). The output is as long as the
        ' padded input, e.g. 32 bytes for a 20-byte password.
        For i As Integer = 0 To (Pass.Length \ 16) - 1
            Cipher = ConcatArrays(Cipher, ArrayXOR(ArrayPart(Pass, i * 16, 16), Key))
            Key = md5.ComputeHash(ConcatArrays(Secret, ArrayPart(Cipher, i * 16, 16)))
        Next


        Return Cipher
    End Function

    ''' <summary>
    ''' 2 array 2 array xor summ
    ''' </summary>
    ''' <param name="a"></param>
    ''' <param name="b"></param>
    ''' <returns>byte array</returns>
    ''' <remarks></remarks>
  Public Function ArrayXOR(ByVal a() As Byte, ByVal b() As Byte) As Byte()
        ' b must be at least as long as a.
        Dim res(a.Length - 1) As Byte
        For i As Integer = 0 To a.Length - 1
            res(i) = a(i) Xor b(i)
        Next
        Return res
    End Function

    ''' <summary>
    ''' Part of array copy
    ''' </summary>
    ''' <param name="ByteArray">byte array</param>
    ''' <param name="StartIndex">start index</param>
    ''' <param name="Length">length</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
  Public Shared Function ArrayPart(ByVal ByteArray() As Byte, _
                                     ByVal StartIndex As Integer, _
                                     ByVal Length As Integer) As Byte()
        Dim Result(Length - 1) As Byte
        Array.Copy(ByteArray, StartIndex, Result, 0, Length)
        Return Result
    End Function

    ''' <summary>
    ''' compares two byte arrays
    ''' </summary>
    ''' <param name="a"></param>
    ''' <param name="b"></param>
    ''' <returns>True or False</returns>
    ''' <remarks></remarks>
  Private Function CompareArrays(ByVal a() As Byte, ByVal b() As Byte) As Boolean
        Dim iLength As Integer = a.Length
        ' Arrays of different length never match. The loop below stops at the first differing
        ' byte.
        If iLength <> b.Length Then Return False

        For i As Integer = 0 To iLength - 1
            If (a(i) <> b(i)) Then
                Return False
            End If
        Next
        Return True
    End Function

    ''' <summary>
    ''' concatenates two or more byte arrays
    ''' </summary>
    ''' <param name="Args">array of byte arrays</param>
    ''' <returns>single byte array</returns>
    ''' <remarks></remarks>
  Private Function ConcatArrays(ByVal ParamArray Args() As Array) As Byte()

        Dim bArray() As Byte
        Dim size As Integer
        'объявляем общий размер массива
        'объявляем массив нужного размера
        For Each bArray In Args
            ' Nothing arguments are skipped, so a Nothing accumulator can start a list. If every
            ' argument is Nothing, the result is an empty array.
            If Not (bArray Is Nothing) Then
                size += bArray.Length
            End If
        Next

        Dim ResArray(size - 1) As Byte
        Dim index As Integer = 0

        For Each bArray In Args
            If Not (bArray Is Nothing) Then
                For i As Integer = 0 To bArray.Length - 1
                    ResArray(index + i) = bArray(i)
                Next
                index = index + bArray.Length
            End If
        Next

        Return ResArray

    End Function

    ''' <summary>
    ''' Creates Radius packet
    ''' </summary>
    ''' <param name="PacketType">Radius Packet type (Auth/Acct)</param>
    ''' <param name="AcctStatus"> Acct Status Type</param>
    ''' <remarks></remarks>
  Private Sub SendRadiusPacket(ByVal PacketType As PacketType, ByVal AcctStatus As Byte)

        Dim ResData() As Byte = Nothing 'результирующий пакет
        Dim DestPort As Integer
        Dim ConfiguredAttributes() As Byte = Nothing 'временный массив - для сбора атрибутов

        'записываем RADIUS атрибуты
        If Dictionary.Radius.Count <> 0 Then
            ' Reached only when the dictionary has entries; otherwise the configured attributes
            ' are left out.
            For Each aVal As AttribValue In Attributes

                'создаем объект атрибут
                Dim attrib As Attribute = Dictionary.GetAttrib(aVal.Name)
                ' An unknown attribute name aborts the whole packet before anything is sent.
                If attrib Is Nothing Then Throw New ApplicationException(String.Format(StringLookup.LookupTable.vQ4LxrVOLL(&H2986), aVal.Name))
                ' Only attributes whose UsedIn entry for this packet type equals 1 are added.
                If CInt(attrib.UsedIn(PacketType)) = 1 Then

                    Select Case attrib.Type
                        'байтовый массив
                        Case StringLookup.LookupTable.vQ4LxrVOLL(&H29CA)
                            ResData = StringToBytes(aVal.Value)
                            'IP address
                        Case StringLookup.LookupTable.vQ4LxrVOLL(&H29DA)
                            ResData = IPAddress.Parse(aVal.Value).GetAddressBytes
                            ' Keeps exactly four bytes for the value.
                            ReDim Preserve ResData(3)
                            'UInt32 integer
                        Case StringLookup.LookupTable.vQ4LxrVOLL(&H29EA)
                            ResData = UIntToBytes(aVal.Value)
                            'HEX integer
                        Case StringLookup.LookupTable.vQ4LxrVOLL(&H29FC)
                            ResData = HexToBytes(aVal.Value)
                    End Select

                    'собираем заголовок атрибут
                    Dim AttribHeader As Byte() = {attrib.Code, ResData.Length + 2}
                    'добавляем значение атрибут
                    'для VSA Атрибутов:
                    If attrib.Code = 26 Then
                        'увеличиваем длину на 6 байт: 4 байта (Vendor ID)+2байта (VSA Type + VSA Length)
                        AttribHeader(1) = AttribHeader(1) + 6
                        'двойная упаковка VSA
                        AttribHeader = ConcatArrays(AttribHeader, IntToBytes(attrib.Vendor), MakeArray(attrib.VSACode, ResData.Length + 2))
                    End If

                    ' For type 26 the header already holds code, outer length, a big-endian vendor
                    ' ID and the inner type and length. Example: a 5-byte value gives an outer
                    ' length of 13 and an inner length of 7.
                    ResData = ConcatArrays(AttribHeader, ResData)

                    'добавляем аттрибут в результирующий список аттрибутов
                    ConfiguredAttributes = ConcatArrays(ConfiguredAttributes, ResData)
                End If
            Next
        End If

        Dim CodeAndIdentifier(1) As Byte 'байтовый пакет начальной последовательности пакета
        Dim md As New MD5CryptoServiceProvider

        ' Every packet puts its attributes in this order: user name, the address attribute, the
        ' configured attributes, then the password or the status and session attributes appended
        ' below.
        Dim PacketAttributes As Byte() = ConcatArrays(UserName_Attribute, NasIPAddress_Attribute, ConfiguredAttributes)

        'пакет Радиус авторизации
        Select Case PacketType
            Case PacketType.Access_Request
                ' Access requests get 16 random bytes instead. The same array hides the password
                ' and later checks the reply, so calls on one instance must not overlap.
                Dim rng As New RNGCryptoServiceProvider

                'генерируем Request Authenticator: случайно сгенерированное значение
                rng.GetBytes(RequestAuthenticator)

                'шифруем пароль
                Dim Password_Attribute_EncArray() As Byte = EncryptPass(Password_Array, ServerSecret_Array, RequestAuthenticator)
                'собираем пакет
                Dim Password_Attribute() As Byte = New Byte() {2, Password_Attribute_EncArray.Length + 2}

                'добавились атрибуты
                'username, password
                Password_Attribute = ConcatArrays(Password_Attribute, Password_Attribute_EncArray) 'заголовок + пароль

                PacketAttributes = ConcatArrays(PacketAttributes, Password_Attribute)

                CodeAndIdentifier(0) = PacketType.Access_Request
                DestPort = mAuthPort

                'пакет Радиус аккаунтинга
            Case PacketType.Accounting_Request
                ' Type 40 with length 6, holding a four-byte big-endian value whose last byte is
                ' the status.
                Dim AcctStatusType_Attribute() As Byte = New Byte() {40, 6, 0, 0, 0, AcctStatus}
                Dim AcctSessionID_Attribute() As Byte

                'зануляем RequestAuthenticator
                ReDim RequestAuthenticator(15)

                ' Start and Stop packets carry the passed ID unchanged, so the matching Stop is
                ' passed the same number as its Start.

                ' Type 44, with length equal to the digit count plus 2. Each digit is one UTF-8
                ' byte, so the string length equals the byte count. Example: 42 gives {44, 4, "4",
                ' "2"}.
                AcctSessionID_Attribute = New Byte() {&H2C, AcctSessionID.ToString.Length + 2}
                AcctSessionID_Attribute = ConcatArrays(AcctSessionID_Attribute, StringToBytes(AcctSessionID.ToString))

                PacketAttributes = ConcatArrays(PacketAttributes, AcctStatusType_Attribute, AcctSessionID_Attribute)

                CodeAndIdentifier(0) = PacketType.Accounting_Request
                DestPort = mAcctPort
        End Select

        ' The header is 20 bytes: code, identifier, two length bytes and the 16-byte
        ' authenticator. The reverse puts the length in network order on little-endian hosts.
        ' Example: 38 attribute bytes give 58, sent as {0, 58}. CShort raises OverflowException
        ' above 32767.
        Dim LengthBytes() As Byte = System.BitConverter.GetBytes(CShort(20 + PacketAttributes.Length))
        Array.Reverse(LengthBytes)

        ' Identifiers run 1 to 254 and then 0; 255 is never sent.
        uIdentifier = uIdentifier + 1
        If uIdentifier > 254 Then uIdentifier = 0
        CodeAndIdentifier(1) = uIdentifier

        ' compute Request Athenticator 16 bytes
        ' rfc2138.pdf
        If PacketType = PacketType.Accounting_Request Then
            ' This runs after the length and identifier are set, because both are covered by the
            ' hash. The result replaces the zeros and is reused when the reply is checked.
            RequestAuthenticator = md.ComputeHash(ConcatArrays(CodeAndIdentifier, LengthBytes, RequestAuthenticator, PacketAttributes, ServerSecret_Array))
        End If

        'radius пакет
        Dim Packet() As Byte = ConcatArrays(CodeAndIdentifier, LengthBytes, RequestAuthenticator, PacketAttributes)

        SendData(Packet, DestPort, AcctStatus = AcctStatusType.Start)

    End Sub

    ''' <summary>
    ''' returns the bytes passed to it as an array
    ''' </summary>
    ''' <param name="Args">bytes</param>
    ''' <returns>byte array</returns>
    ''' <remarks></remarks>
  Private Function MakeArray(ByVal ParamArray Args() As Byte) As Byte()
        Return Args
    End Function

    ''' <summary>
    ''' conversion of an hexidecimal-encoded character string to a byte array
    ''' </summary>
    ''' <param name="HexString"></param>
    ''' <returns>byte array</returns>
    ''' <remarks></remarks>
  Private Function HexToBytes(ByVal HexString As String) As Byte()
        ' An empty string returns Nothing.
        Dim Result() As Byte = Nothing
        If HexString.Length > 0 Then
            Dim StringPosition As Integer = 1
            Dim DataLength As Integer = HexString.Length \ 2
            ReDim Result(DataLength - 1)

            For i As Integer = 0 To DataLength - 1
                ' Mid is 1-based and reads two hex digits per byte, ignoring an odd final digit.
                ' Example: "0A1B" gives {10, 27}.
                Result(i) = Convert.ToByte(Mid(HexString, StringPosition, 2), 16)
                StringPosition += 2
            Next
        End If
        Return Result
    End Function

    ''' <summary>
    ''' encodes string into bytearray UTF8 encoding
    ''' </summary>
    ''' <param name="str">string</param>
    ''' <returns>byte array</returns>
    ''' <remarks></remarks>
  Private Function StringToBytes(ByVal str As String) As Byte()
        Return Encoding.UTF8.GetBytes(str)
    End Function

    ''' <summary>
    ''' encodes bytearray into string UTF8 encoding
    ''' </summary>
    ''' <param name="bytes">byte array</param>
    ''' <returns>string</returns>
    ''' <remarks></remarks>
  Private Function BytesToString(ByVal bytes() As Byte) As String
        Return Encoding.UTF8.GetString(bytes)
    End Function

End Class
