''' <summary>
''' RADIUS packet codes (RFC 2865, RFC 2866), written straight into the first byte of a packet.
''' </summary>
Public Enum PacketType As Byte
    Access_Request = 1
    Access_Accept = 2
    Access_Reject = 3
    Accounting_Request = 4
    Accounting_Response = 5
    Access_Challenge = 11
End Enum

''' <summary>
''' Values of Acct-Status-Type (code 40, RFC 2866).
''' </summary>
Public Enum AcctStatusType As Byte
    Start = 1
    [Stop] = 2
End Enum
