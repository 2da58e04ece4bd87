''' <summary>
''' One entry of the dictionary file. Vendor-specific entries have Code 26 and carry the vendor ID
''' and their own code in Vendor and VSACode.
''' </summary>
Public Class Attribute
    Public Name As String
    Public Code As Integer
    Public Type As String
    Public VSACode As Integer
    Public Vendor As Integer
    ''' <summary>
    ''' Usage value per PacketType; 1 means the attribute is sent in that packet type.
    ''' </summary>
    Public UsedIn As New Hashtable

    Public Sub New(ByVal Name As String, ByVal Code As Integer, ByVal Type As String)
        Me.Name = Name
        Me.Code = Code
        Me.Type = Type
    End Sub

    Public Sub New(ByVal Name As String, ByVal Code As Integer, ByVal Type As String, _
      ByVal VSACode As Integer, ByVal Vendor As Integer)
        Me.New(Name, Code, Type)
        Me.VSACode = VSACode
        Me.Vendor = Vendor
    End Sub
End Class

''' <summary>
''' An attribute to send with every packet: a dictionary name and its value as text.
''' </summary>
Public Class AttribValue
    Public Name As String
    Public Value As String
End Class
