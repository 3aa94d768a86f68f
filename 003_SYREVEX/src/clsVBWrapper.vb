''' <summary>
''' Recreates classic VB string, date and array helpers on top of .NET String, DateTime and Array
''' calls, keeping VB's 1-based positions and its "0 means not found" result. Most methods wrap
''' their work in Try/Catch and return a neutral value instead of throwing: an empty string, 0, the
''' unchanged date, or Truepart for IIF. Callers therefore get no error signal from Nothing or
''' out-of-range input. The methods share no state; the only internal calls are VBCRLF, VBCR and
''' VBLF going through the class's own Chr.
''' </summary>
Friend Class clsVBWrapper
    ''' <summary>
    ''' Binary maps to an ordinal case-sensitive search and Text to an ordinal case-insensitive one;
    ''' neither uses culture rules.
    ''' </summary>
    Public Enum CompareMethod
        CompMethodBinary
        CompMethodText
    End Enum
    Public Function Trim(ByVal value As String) As String
        Try
            Return value.Trim()
        Catch ex As Exception
            Return value
        End Try
    End Function

    ''' <summary>
    ''' start is 1-based and shifted down by one for IndexOf, so Instr(3, "abcabc", "c") searches
    ''' from index 2, finds index 2 and returns 3. A start below 1 or past the end makes IndexOf
    ''' throw, and the Catch turns that into 0, as it does for a Nothing string1 or string2.
    ''' </summary>
    Public Function Instr(ByVal start As Integer, _
            ByVal string1 As String, _
            ByVal string2 As String, _
            Optional ByVal enCompareMethod As CompareMethod = CompareMethod.CompMethodBinary) As Long
        Try
            Dim lngResult As Long
            If enCompareMethod = CompareMethod.CompMethodBinary Then
                lngResult = string1.IndexOf(string2, start - 1, StringComparison.Ordinal)
            Else
                lngResult = string1.IndexOf(string2, start - 1, StringComparison.OrdinalIgnoreCase)
            End If
            'VB's INSTR function returns 0 if it's not found
            If lngResult < 0 Then
                Return 0
            End If
            'VB's INSTR function indexes start at 1 so you have to add 1 to .NET's result
            Return lngResult + 1
        Catch ex As Exception
            Return 0
        End Try
    End Function

    ''' <summary>
    ''' Same as the overload above, with the search fixed to start at position 1. An empty string2
    ''' returns 1, because IndexOf finds an empty string at index 0.
    ''' </summary>
    Public Function Instr(ByVal string1 As String, _
            ByVal string2 As String, _
            Optional ByVal enCompareMethod As CompareMethod = CompareMethod.CompMethodBinary) As Long
        Try
            Dim lngResult As Long
            Dim lngStart As Integer = 0
            If enCompareMethod = CompareMethod.CompMethodBinary Then
                lngResult = string1.IndexOf(string2, lngStart, StringComparison.Ordinal)
            Else
                lngResult = string1.IndexOf(string2, lngStart, StringComparison.OrdinalIgnoreCase)
            End If
            'VB's INSTR function returns 0 if it's not found
            If lngResult < 0 Then
                Return 0
            End If
            'VB's INSTR function indexes start at 1 so you have to add 1 to .NET's result
            Return lngResult + 1
        Catch ex As Exception
            Return 0
        End Try
    End Function

    ''' <summary>
    ''' nStart is 1-based; values below 1 are clamped to the first character, so Mid("hello", 0) and
    ''' Mid("hello", 1) both return "hello". Mid("hello", 2) gives "ello", and any nStart past the
    ''' length gives "".
    ''' </summary>
    Public Function Mid(ByVal strInput As String, ByVal nStart As Long) As String
        Try
            Dim strResult As String = ""
            Dim lngStart As Long
            lngStart = nStart - 1
            If lngStart < 0 Then lngStart = 0
            If nStart > strInput.Length Then Return ""
            strResult = strInput.Substring(CInt(lngStart))
            Return strResult
        Catch ex As Exception
            Return ""
        End Try
    End Function

    Public Function Mid(ByVal strInput As String, ByVal nStart As Long, ByVal nLength As Long) As String
        Try
            Dim strResult As String = ""
            Dim lngStart As Long
            lngStart = nStart - 1
            If lngStart < 0 Then lngStart = 0
            If nStart > strInput.Length Then Return ""
            If nLength <= 0 Then Return ""
            ' This clamps the length so Substring never runs past the end. Mid("hello", 4, 10) has
            ' lngStart 3, and 3 + 10 > 5, so nLength becomes 2 and the result is "lo". The clamp
            ' of nStart does not shorten nLength, so Mid("hello", 0, 2) returns "he".
            If lngStart + nLength > strInput.Length Then nLength = strInput.Length - lngStart
            strResult = strInput.Substring(CInt(lngStart), CInt(nLength))
            Return strResult
        Catch ex As Exception
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Both arguments are Objects. nLength must convert to Long, otherwise the Catch returns "".
    ''' Right("hello", 2) computes start = 3 and returns "lo". A length at or above the string
    ''' length returns the whole string before the negative-length check is reached.
    ''' </summary>
    Public Function Right(ByVal strInput As Object, ByVal nLength As Object) As String
        Try
            Dim value As String = strInput.ToString
            Dim length As Long = CType(nLength, Long)
            Dim start As Long = value.Length - length
            If start < 0 Then
                start = 0
            End If
            If value.Length <= length Then
                Return value
            End If
            If length <= 0 Then
                Return ""
            End If
            Return value.Substring(CInt(start), CInt(length))
        Catch ex As Exception
            Return ""
        End Try

    End Function

    ''' <summary>
    ''' Left("hello", 3) returns "hel". A length of zero or less returns "", and a Nothing strInput
    ''' fails in ToString and also returns "".
    ''' </summary>
    Public Function Left(ByVal strInput As Object, ByVal nLength As Object) As String
        Try
            Dim value As String = strInput.ToString
            Dim length As Long = CType(nLength, Long)
            If value.Length <= length Then
                Return value
            End If
            If length <= 0 Then
                Return ""
            End If
            Return value.Substring(0, CInt(length))
        Catch ex As Exception
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Built through this class's Chr, giving carriage return followed by line feed.
    ''' </summary>
    Public Function VBCRLF() As String
        Return Chr(13) & Chr(10)
    End Function

    Public Function VBCR() As String
        Return Chr(13)
    End Function

    Public Function VBLF() As String
        Return Chr(10)
    End Function

    ''' <summary>
    ''' Convert.ToChar(Integer) throws for values outside 0 to 65535, so those return "" rather than
    ''' a character.
    ''' </summary>
    Public Function Chr(ByVal nAsciiValue As Object) As String
        Try
            Dim strResult As String = Convert.ToChar(CType(nAsciiValue, Integer))
            Return strResult
        Catch ex As Exception
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Convert.ToByte(Char) throws for characters above 255, so such characters return 0, as do an
    ''' empty or Nothing string. Asc("A") returns 65.
    ''' </summary>
    Public Function Asc(ByVal strInput As String) As Long
        Try
            Dim bResult As Byte = Convert.ToByte(strInput(0))
            Return bResult
        Catch ex As Exception
            Return 0
        End Try
    End Function

    Public Function MyNow() As DateTime
        Return DateTime.Now
    End Function

    ''' <summary>
    ''' Month and Year counts pass through CType to Integer, which rounds to the nearest even value:
    ''' 2.5 adds 2 months and 1.5 adds 2. Any other interval, such as Week or Quarter, returns
    ''' dtDate unchanged. A result outside the DateTime range is caught and also returns dtDate.
    ''' </summary>
    Public Function DateAdd( _
            ByVal Interval As DateInterval, _
            ByVal valueToAdd As Double, _
            ByVal dtDate As DateTime _
        ) As DateTime
        Try
            Select Case Interval
                Case DateInterval.Day
                    Return dtDate.AddDays(valueToAdd)
                Case DateInterval.Hour
                    Return dtDate.AddHours(valueToAdd)
                Case DateInterval.Minute
                    Return dtDate.AddMinutes(valueToAdd)
                Case DateInterval.Month
                    Return dtDate.AddMonths(CType(valueToAdd, Integer))
                Case DateInterval.Second
                    Return dtDate.AddSeconds(valueToAdd)
                Case DateInterval.Year
                    Return dtDate.AddYears(CType(valueToAdd, Integer))
                Case Else
                    Return dtDate
            End Select
        Catch ex As Exception
            Return dtDate
        End Try
    End Function

    ''' <summary>
    ''' There is no Try here, so a Nothing Expression or an empty FindValue lets String.Replace's
    ''' exception reach the caller.
    ''' </summary>
    Public Function MyReplace( _
            ByVal Expression As String, _
            ByVal FindValue As String, _
            ByVal ReplaceValue As String _
        ) As String
        Return Expression.Replace(FindValue, ReplaceValue)
    End Function

    ''' <summary>
    ''' Nothing elements add no text but keep their delimiter, so {"a", Nothing, "c"} joined with
    ''' "," gives "a,,c".
    ''' </summary>
    Public Function MyJoin(ByVal SourceArray() As Object, Optional ByVal Delimiter As String = " ") As String
        Try
            Dim nUpper As Integer
            Dim nLower As Integer
            Dim iCounter As Long
            Dim strResult As String = ""
            nUpper = SourceArray.GetUpperBound(0)
            nLower = SourceArray.GetLowerBound(0)
            For iCounter = nLower To nUpper
                If Not SourceArray(iCounter) Is Nothing Then
                    If iCounter = nLower Then
                        strResult = SourceArray(iCounter).ToString
                    Else
                        strResult = strResult & Delimiter & SourceArray(iCounter).ToString
                    End If
                Else
                    ' A Nothing first element leaves the result empty, so the next element is
                    ' still preceded by a delimiter.
                    If iCounter = nLower Then
                        strResult = ""
                    Else
                        strResult = strResult & Delimiter & ""
                    End If

                End If
            Next
            Return strResult
        Catch ex As Exception
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' String.Join treats Nothing elements as empty text. A Nothing array throws inside Join, and
    ''' the Catch returns "".
    ''' </summary>
    Public Function MyJoin(ByVal SourceArray() As String, Optional ByVal Delimiter As String = " ") As String
        Try
            Return String.Join(Delimiter, SourceArray)
        Catch ex As Exception
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Both parts are evaluated by the caller before the call, since they are ordinary arguments.
    ''' If blnValue cannot convert to Boolean, the Catch returns Truepart, not Falsepart.
    ''' </summary>
    Public Function IIF(ByVal blnValue As Object, ByVal Truepart As Object, ByVal Falsepart As Object) As Object
        Try
            If CType(blnValue, Boolean) Then
                Return Truepart
            End If
            Return Falsepart
        Catch ex As Exception
            Return Truepart
        End Try
    End Function

    Public Function Hex(ByVal nVal As Byte) As String
        Try
            ' Formats in lowercase hex and then uppercases it. The padding keeps two digits, so 10
            ' becomes "a", then "A", then "0A".
            Dim strResult As String = nVal.ToString("x").ToUpper
            If strResult.Length < 2 Then
                Return strResult.PadLeft(2, "0"c)
            Else
                Return strResult
            End If
        Catch ex As Exception
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' This measures the ToString form, so Len(123) returns 3, and Nothing fails in ToString and
    ''' returns 0.
    ''' </summary>
    Public Function Len(ByVal value As Object) As Long
        Try
            Return value.ToString.Length
        Catch ex As Exception
            Return 0
        End Try
    End Function

    Public Function Ucase(ByVal value As Object) As String
        Try
            ' ToUpper and ToLower use the current culture's casing rules.
            Return value.ToString.ToUpper()
        Catch ex As Exception
            Return ""
        End Try
    End Function

    Public Function LCase(ByVal value As Object) As String
        Try
            Return value.ToString.ToLower
        Catch ex As Exception
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Only dimension 0 is read, and there is no Try, so a Nothing array throws to the caller.
    ''' </summary>
    Public Function UBound(ByVal SourceArray() As Object) As Long
        Return SourceArray.GetUpperBound(0)
    End Function

    Public Function LBound(ByVal SourceArray() As Object) As Long
        Return SourceArray.GetLowerBound(0)
    End Function

End Class
