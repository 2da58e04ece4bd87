''' <summary>
''' Holds the RADIUS attribute dictionary in one shared list. Load fills it from a tab-separated
''' text file in the application folder, and the GetAttrib and GetVSA lookups scan that list in
''' order and return the first matching Attribute, or Nothing. Load must run before any lookup, and
''' each Load discards earlier entries.
''' </summary>
Public Class Dictionary
    Public Shared Radius As New ArrayList
    Public Shared Function GetAttrib(ByVal Code As Integer) As Attribute
        For Each attrib As Attribute In Dictionary.Radius
            If attrib.Code = Code Then
                Return attrib
            End If
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Names match without regard to case, so "user-name" finds "User-Name"; a Nothing name returns
    ''' Nothing before any scan.
    ''' </summary>
    Public Shared Function GetAttrib(ByVal Name As String) As Attribute
        If IsNothing(Name) = True Then
            Return Nothing
        End If
        For Each attrib As Attribute In Dictionary.Radius
            If StrComp(attrib.Name, Name, vbTextCompare) = 0 Then
                Return attrib
            End If
        Next
        Return Nothing
    End Function

    Public Shared Function GetVSA(ByVal Vendor As Integer, ByVal Code As Integer) As Attribute
        For Each attrib As Attribute In Dictionary.Radius
            If attrib.Vendor = Vendor AndAlso attrib.VSACode = Code Then
                Return attrib
            End If
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Matches only when vendor, vendor code and name (case ignored) all agree, and the first such
    ''' entry wins.
    ''' </summary>
    Public Shared Function GetVSA(ByVal Vendor As Integer, ByVal Code As Integer, ByVal Name As String) As Attribute
        For Each attrib As Attribute In Dictionary.Radius
            If attrib.Vendor = Vendor AndAlso attrib.VSACode = Code AndAlso StrComp(attrib.Name, Name, vbTextCompare) = 0 Then
                Return attrib
            End If
        Next
        Return Nothing
    End Function

    Public Shared Sub Load()
        Radius.Clear()
        Dim MyReader As System.IO.StreamReader = Nothing
        Try
            MyReader = New System.IO.StreamReader(System.AppDomain.CurrentDomain.BaseDirectory & My.Resources._2865_RADIUS_Dictionary)
            Dim sLine As String
            While True
                sLine = MyReader.ReadLine
                If sLine Is Nothing Then Exit While
                sLine = Trim(sLine)
                ' Lines starting with # are comments, and blank lines are skipped.
                If Not Left(sLine, 1) = "#" And Not sLine = "" Then
                    Dim attr As Attribute = Nothing
                    Dim rule As Integer
                    Dim keyword As String = fetch(sLine, 1).ToUpper
                    If keyword = "ATTRIBUTE" Then
                        ' ATTRIBUTE lines hold name, code and type, then six usage columns from
                        ' field 5; the type is lower-cased.
                        attr = New Attribute(fetch(sLine, 2), CInt(fetch(sLine, 3)), _
                         fetch(sLine, 4).ToLower)
                        rule = 5
                    ElseIf keyword = "VENDOR-SPECIFIC-ATTRIBUTE" Then
                        ' VENDOR-SPECIFIC-ATTRIBUTE lines hold vendor, name, vendor code and type,
                        ' then usage columns from field 6; the code is fixed at 26, the RADIUS
                        ' Vendor-Specific type.
                        attr = New Attribute(fetch(sLine, 3), 26, _
                         fetch(sLine, 5).ToLower, CInt(fetch(sLine, 4)), CInt(fetch(sLine, 2)))
                        rule = 6
                    End If
                    ' A line of any other type defines nothing.
                    If attr Is Nothing Then Continue While
                    ' rule points at the first usage column, and the six packet types read
                    ' consecutive fields; Val turns a missing field into 0.
                    attr.UsedIn.Add(PacketType.Access_Request, Val(fetch(sLine, rule)))
                    attr.UsedIn.Add(PacketType.Access_Accept, Val(fetch(sLine, rule + 1)))
                    attr.UsedIn.Add(PacketType.Access_Reject, Val(fetch(sLine, rule + 2)))
                    attr.UsedIn.Add(PacketType.Access_Challenge, Val(fetch(sLine, rule + 3)))
                    attr.UsedIn.Add(PacketType.Accounting_Request, Val(fetch(sLine, rule + 4)))
                    attr.UsedIn.Add(PacketType.Accounting_Response, Val(fetch(sLine, rule + 5)))
                    Radius.Add(attr)
                End If
            End While
        Catch ex As System.IO.IOException
            ' After a read error, the list keeps the entries added before it.
            MessageBox.Show(ex.Message)
            Exit Sub
        Finally
            If Not MyReader Is Nothing Then
                MyReader.Close()
                MyReader = Nothing
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Returns the 1-based, tab-separated field at index, or an empty string if the line has fewer
    ''' fields. Each pass takes the text before the next tab and drops the spaces after it. The last
    ''' field has no tab, so it is returned whole only when it is the field asked for: in
    ''' "ATTRIBUTE&lt;tab&gt;User-Name&lt;tab&gt;1", index 3 gives "1".
    ''' </summary>
    Private Shared Function fetch(ByVal line As String, ByVal index As Integer) As String
        Dim i As Integer
        Dim pos As Integer
        Dim result As String = String.Empty
        Dim rest As String = line
        For i = 1 To index
            pos = InStr(rest, Chr(9), CompareMethod.Binary)
            If pos = 0 Then
                If i = index Then
                    result = rest
                    Exit For
                Else
                    result = ""
                    Exit For
                End If
            End If
            result = Left(rest, pos - 1)
            rest = LTrim(Mid(rest, pos + 1))
        Next
        Return result
    End Function
End Class
