' Converts text to and from comma-separated lists of character codes, decimal ("65,66") or "0x"
' hex ("0x41,0x42"), and checks a time-based numeric key. ActivationKey returns the absolute
' number of seconds between now and a fixed moment, and VerifyActivationKey accepts a value within
' one second of a fresh key, so a key only verifies right after it is made. The list functions
' split with SafeSplit, skip empty items and return "" if any item fails to convert.
Option Explicit On

Module modInternalUseOnly

    Friend Function ActivationKey() As Double
        Dim ndif As Double
        ' DateDiff counts whole seconds; flipping the sign makes the result a distance, whichever
        ' side of the moment the clock is on.
        ndif = CDbl(DateDiff("s", Now, CDate("2001-09-11 08:45:00")))
        If ndif < 0 Then ndif = ndif * -1
        ActivationKey = ndif
    End Function

    Friend Function VerifyActivationKey(ByVal nDBL As Double) As Boolean
        Dim nVal As Double
        nVal = (ActivationKey() - nDBL)
        If nVal < 0 Then nVal = nVal * -1
        ' A key made at second N verifies at N or N+1 and fails once the clock is two seconds on.
        If nVal <= 1 Then
            VerifyActivationKey = True
        Else
            VerifyActivationKey = False
        End If
    End Function

    Public Function MakeChrString(ByVal strInput As String) As String
        Dim i As Long
        Dim strWork As String = ""
        ' "AB" gives "65,66", with no trailing comma, and "" gives "".
        For i = 1 To oVB.Len(strInput)
            If i = 1 Then
                strWork = CStr(oVB.Asc(oVB.Mid(strInput, i, 1)))
            Else
                strWork = strWork & "," & CStr(oVB.Asc(oVB.Mid(strInput, i, 1)))
            End If
        Next i
        MakeChrString = strWork
    End Function

    Public Function MakeHexString(ByVal strInput As String) As String
        Dim i As Long
        Dim strWork As String = ""
        For i = 1 To oVB.Len(strInput)
            If i = 1 Then
                ' "AB" gives "0x41,0x42"; a code above 255 makes ToHexStr return "", leaving an
                ' empty item.
                strWork = ToHexStr(CStr(oVB.Asc(oVB.Mid(strInput, i, 1))))
            Else
                strWork = strWork & "," & ToHexStr(CStr(oVB.Asc(oVB.Mid(strInput, i, 1))))
            End If
        Next i
        MakeHexString = strWork
    End Function

    Public Function ToHexStr(ByVal pv_sDecimal As String) As String
        Try
            ToHexStr = ""
            Dim ldecimal As Long
            ldecimal = CLng(pv_sDecimal)
            ' CByte limits values to 0 to 255, and anything else or non-numeric text returns "".
            ' Hex pads to two digits, so "255" gives "0xFF" and "10" gives "0x0A".
            Dim strWork As String = oVB.Hex(CByte(ldecimal))
            ToHexStr = "0x" & strWork
        Catch
            ToHexStr = ""
        End Try
    End Function

    Public Function ChrStringFromHexString(ByVal strInput As String)
        Dim astr As String()
        Dim strRet As String
        Dim i As Long

        Try
            ChrStringFromHexString = ""
            If strInput = "" Then Exit Function
            astr = CType(SafeSplit(strInput, ",", -1, CompareMethod.Binary), String())
            strRet = ""
            For i = 0 To oVB.UBound(astr)
                If Not astr(i) = "" Then
                    ' Text compare also converts "0X"; "&H" makes CLng read hex, so "0x41,0x42"
                    ' gives "65,66".
                    astr(i) = Replace(astr(i), "0x", "&H", 1, -1, CompareMethod.Text)
                    If strRet = "" Then
                        strRet = CLng(astr(i))
                    Else
                        strRet = strRet & "," & CLng(astr(i))
                    End If
                End If
            Next i
            ChrStringFromHexString = strRet
        Catch
            ChrStringFromHexString = ""
        End Try
    End Function

    Public Function HexStringFromChrString(ByVal strInput As String)
        Dim astr As String()
        Dim strRet As String
        Dim i As Long

        Try
            HexStringFromChrString = ""
            If strInput = "" Then Exit Function
            astr = CType(SafeSplit(strInput, ",", -1, CompareMethod.Binary), String())
            strRet = ""
            For i = 0 To oVB.UBound(astr)
                ' An out-of-range code gives "" from ToHexStr: dropped if first, an empty item
                ' later, so "300,65" gives "0x41".
                If Not astr(i) = "" Then
                    If strRet = "" Then
                        strRet = ToHexStr(astr(i))
                    Else
                        strRet = strRet & "," & ToHexStr(astr(i))
                    End If
                End If
            Next i
            HexStringFromChrString = strRet
        Catch
            HexStringFromChrString = ""
        End Try
    End Function

    Public Function StringFromChrString(ByVal strInput As String) As String
        Dim astr As String()
        Dim i As Long
        Dim strDest As String

        Try
            StringFromChrString = ""
            If strInput = "" Then Exit Function
            astr = CType(SafeSplit(strInput, ",", -1, CompareMethod.Binary), String())
            strDest = ""
            For i = 0 To oVB.UBound(astr)
                If Not astr(i) = "" Then
                    ' "72,105" gives "Hi"; one unconvertible item makes the whole result "".
                    strDest = strDest & oVB.Chr(CLng(astr(i)))
                End If
            Next i
            StringFromChrString = strDest
        Catch
            StringFromChrString = ""
        End Try
    End Function

    Public Function StringFromHexString(ByVal strInput As String) As String
        Dim astr As String()
        Dim i As Long
        Dim strDest As String

        Try
            StringFromHexString = ""
            If strInput = "" Then Exit Function
            astr = CType(SafeSplit(strInput, ",", -1, CompareMethod.Binary), String())
            strDest = ""
            For i = 0 To oVB.UBound(astr)
                ' Items are trimmed, so spaces after commas are allowed, and FromHexStr takes them
                ' with or without "0x".
                If astr(i).Length > 0 Then
                    strDest = strDest + FromHexStr(astr(i).Trim)
                End If
            Next i
            StringFromHexString = strDest
        Catch
            StringFromHexString = ""
        End Try
    End Function

    Public Function FromHexStr(ByVal pv_sHexCHR As String) As String
        Try
            If pv_sHexCHR.Length = 0 Then FromHexStr = "" : Exit Function
            Dim ldecimal As Long
            Dim strWork As String
            ' The check and Replace are case-sensitive: "0x41" and "41" both become "&H41" and
            ' then "A", while "0X41" fails CLng and gives "".
            If modAlraRixCommon.oVB.Instr(pv_sHexCHR, "0x", clsVBWrapper.CompareMethod.CompMethodBinary) > 0 Then
                strWork = pv_sHexCHR.Replace("0x", "&H")
            Else
                strWork = "&H" & pv_sHexCHR
            End If
            ldecimal = CLng(strWork)
            strWork = oVB.Chr(ldecimal)
            FromHexStr = strWork
        Catch
            FromHexStr = ""
        End Try
    End Function

End Module
