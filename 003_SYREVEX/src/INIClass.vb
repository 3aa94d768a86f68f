Option Explicit On

''' <summary>
''' An INI file held in memory: [section] headers followed by key=value lines. Sections and keys
''' keep the order they were read or added in, and both match without regard to case.
''' </summary>
Friend Class INIClass

    Friend Class INIKey
        Public Name As String
        Public Value As String
    End Class

    Private m_Sections As New Collections.Specialized.OrderedDictionary(StringComparer.OrdinalIgnoreCase)

    ''' <summary>
    ''' With blnCreateIfMissing a missing file starts an empty document; otherwise the file must
    ''' exist. Lines before the first header belong to the section "".
    ''' </summary>
    Public Sub New(ByVal strFileName As String, ByVal blnCreateIfMissing As Boolean)
        Dim strSection As String = ""
        Dim nPos As Integer
        If blnCreateIfMissing And Not IsFile(strFileName) Then Exit Sub
        For Each strLine As String In IO.File.ReadAllLines(strFileName)
            strLine = strLine.Trim
            nPos = strLine.IndexOf("=")
            If strLine.StartsWith("[") And strLine.EndsWith("]") Then
                strSection = strLine.Substring(1, strLine.Length - 2).Trim
                GetKeys(strSection, True)
            ElseIf nPos > 0 And Not strLine.StartsWith(";") Then
                SetKey(strLine.Substring(0, nPos).Trim, strSection, strLine.Substring(nPos + 1).Trim)
            End If
        Next
    End Sub

    Public Function GetKeys(ByVal strSection As String, Optional ByVal blnAdd As Boolean = False) As ArrayList
        If Not m_Sections.Contains(strSection) Then
            If Not blnAdd Then Return New ArrayList
            m_Sections.Add(strSection, New ArrayList)
        End If
        Return CType(m_Sections(strSection), ArrayList)
    End Function

    Public Function SetKey(ByVal strKey As String, ByVal strSection As String, ByVal strValue As String) As Boolean
        Try
            If strKey.Trim.Length = 0 Then Return False
            Dim colKeys As ArrayList = GetKeys(strSection, True)
            For Each objKey As INIKey In colKeys
                If String.Compare(objKey.Name, strKey, True) = 0 Then objKey.Value = strValue : Return True
            Next
            colKeys.Add(New INIKey With {.Name = strKey, .Value = strValue})
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    Public Function Save(ByVal strFileName As String) As Boolean
        Try
            Dim sbFile As New System.Text.StringBuilder
            For Each objSection As DictionaryEntry In m_Sections
                If CStr(objSection.Key).Length > 0 Then sbFile.AppendLine("[" & CStr(objSection.Key) & "]")
                For Each objKey As INIKey In CType(objSection.Value, ArrayList)
                    sbFile.AppendLine(objKey.Name & "=" & objKey.Value)
                Next
            Next
            IO.File.WriteAllText(strFileName, sbFile.ToString)
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

End Class
