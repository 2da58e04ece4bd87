' Stand-in for the obfuscator's hidden string table: it returns a marker built from the index,
' never the hidden text.
Namespace StringLookup
    Public Class LookupTable
        Public Shared Function vQ4LxrVOLL(ByVal Index As Integer) As String
            Return "[" & Index & "]"
        End Function
    End Class
End Namespace
