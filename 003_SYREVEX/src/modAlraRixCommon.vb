' Shared helpers for string filtering, padding and quoting, path and file checks, unique file
' names, INI access through INIClass and small numeric checks. Many functions catch their own
' exceptions and return a neutral value such as "", False, 0 or a caller's default, so callers
' must test results rather than expect errors. SequenceNumber and MakeQueueFileName keep Static
' counters that last for the life of the process.
Option Explicit On

Module modAlraRixCommon

    ''' <summary>
    ''' Whitelists for Numformat and AlphaNumformat; binary compare means only these exact
    ''' characters, plus any caller extras, pass.
    ''' </summary>
    Private Const cNumbers As String = "0123456789"
    Private Const cAlphaNumeric As String = "0123456789ABCDEFGHIJKLMNOPQRSTUVWXYZabcdefghijklmnopqrstuvwxyz"
    Public Const MAXLONG As Integer = 2147483647
    ''' <summary>
    ''' Public, so other modules use this same instance, as modInternalUseOnly does.
    ''' </summary>
    Public oVB As New clsVBWrapper

    Public Function SequenceNumber() As Long
        ' Static keeps the counter across calls, giving 1 up to 99999 and then 1 again.
        Static nRunningSequence As Long = 0
        nRunningSequence += 1
        If nRunningSequence > 99999 Then nRunningSequence = 1
        SequenceNumber = nRunningSequence
    End Function

    Public Function GetFileName(ByVal strPathName As String) As String
        Try
            Dim Start As Long
            ' Only backslash counts as a separator: for "C:\a\b.txt" InStrRev gives 5 and Mid from
            ' 6 yields "b.txt"; a name without one is returned as is.
            Start = InStrRev(strPathName, "\")
            If Start = 0 Then GetFileName = strPathName : Exit Function
            GetFileName = oVB.Mid(strPathName, Start + 1)
        Catch ex As Exception
            GetFileName = ""
        End Try
    End Function

    Public Function Yield() As Boolean
        Try
            ' Sleep(0) gives up the rest of the current time slice to other ready threads without
            ' a fixed delay.
            System.Threading.Thread.Sleep(0)
            Yield = True
        Catch
            System.Threading.Thread.Sleep(0)
            Yield = False
        End Try
    End Function

    Public Function MakeQueueFileName(ByVal strExtension As String) As String
        Static lCount As Long = 0
        Static CurrentDT As String = ""
        Dim sCurrentDT As String
        Try
            sCurrentDT = Format(oVB.MyNow, "yyyyMMddHHmmss")
            ' A new second restarts the counter at 1; calls within the same second count up and
            ' wrap from 9999 to 1, so the counter stays in 1..9998.
            If sCurrentDT <> CurrentDT Then ' If the date part is different
                CurrentDT = sCurrentDT
                lCount = 1
            Else
                lCount += 1
                If lCount >= 9999 Then lCount = 1
            End If

            ' Fourteen timestamp digits, then the counter padded to 4 digits: the second call in a
            ' second ends in "0002.dat" for "dat"; an empty extension adds no dot.
            Return (sCurrentDT & PadLeft(lCount, "0", 4) & oVB.IIF(strExtension.Length > 0, "." & strExtension, ""))

        Catch Ex As Exception
            ' If formatting fails, a hyphen-free GUID replaces the timestamp part, with the same
            ' extension rule.
            MakeQueueFileName = modCreateGuid() & oVB.IIF(strExtension.Length > 0, "." & strExtension, "")
        End Try
    End Function

    Public Function eh_Esc(ByVal strData As String, Optional ByVal strEsc As String = "\") As Object
        ' "abc" with the default escape gives "\abc\".
        eh_Esc = strEsc & strData & strEsc
    End Function

    Public Function MakeDirectory(ByVal strFullPath As String) As Boolean
        Try
            ' An empty path leaves the default False; an existing folder counts as success.
            If strFullPath.Length = 0 Then Exit Function
            If IsFolder(strFullPath) = True Then MakeDirectory = True : Exit Function
            ' CreateDirectory also creates missing parent folders; Exists confirms the result.
            System.IO.Directory.CreateDirectory(strFullPath)
            MakeDirectory = System.IO.Directory.Exists(strFullPath)
        Catch
            MakeDirectory = False
        End Try
    End Function

    Public Function Numformat(ByVal x As String, Optional ByVal cExtraChrs As String = "") As String
        Dim retVal As Integer
        Dim i As Integer
        Dim cHelp As String

        For i = 1 To oVB.Len(x)
            cHelp = oVB.Mid(x, i, 1)
            retVal = CInt(oVB.Instr(cNumbers + cExtraChrs, cHelp, clsVBWrapper.CompareMethod.CompMethodBinary))
            If retVal > 0 Then Numformat = Numformat + cHelp
        Next
        ' Unlike AlphaNumformat, nothing kept gives "0": "ab" gives "0", while "1-2" with extra
        ' "-" gives "1-2".
        If Numformat = "" Then Numformat = "0"
    End Function

    Public Function AlphaNumformat(ByVal x As String, Optional ByVal cExtraChrs As String = "") As String
        Dim i As Integer
        Dim cHelp As String

        AlphaNumformat = ""
        For i = 1 To oVB.Len(x)
            cHelp = oVB.Mid(x, i, 1)
            ' With no extras, "a-b_1" gives "ab1", and nothing kept gives "".
            If CInt(oVB.Instr(cAlphaNumeric + cExtraChrs, cHelp, clsVBWrapper.CompareMethod.CompMethodBinary)) > 0 Then AlphaNumformat = AlphaNumformat & cHelp
        Next
    End Function

    Public Function PadRight(ByVal strIN, ByVal Padchr, ByVal nPad) As String
        Dim strWork As String
        strWork = CStr(strIN)
        ' A string longer than nPad comes back unchanged, never truncated; equal length adds no
        ' padding.
        If oVB.Len(strWork) > nPad Then
            PadRight = strWork
        Else
            Dim strPadder As New String(CStr(Padchr), CInt(nPad - oVB.Len(strWork)))
            PadRight = strWork & strPadder
        End If
    End Function

    Public Function PadLeft(ByVal strIN, ByVal Padchr, ByVal nPad) As String
        Dim strWork As String
        strWork = CStr(strIN)
        If oVB.Len(strWork) > nPad Then
            PadLeft = strWork
        Else
            ' PadLeft(7, "0", 4) builds "000" and returns "0007", as MakeQueueFileName uses it.
            Dim strPadder As New String(CStr(Padchr), CInt(nPad - oVB.Len(strWork)))
            PadLeft = strPadder & strWork
        End If
    End Function

    Public Function SafeSplit(ByVal sExpression As String, ByVal sDelimiter As String, Optional ByVal nLimit As Long = -1, Optional ByVal Compare As CompareMethod = CompareMethod.Binary) As Object
        On Error GoTo MY_ERROR
        ' Empty input and any Split error both return a one-element array whose only item is
        ' Nothing, which compares equal to "" in callers' checks.
        If Len(sExpression) = 0 Then
            SafeSplit = New String(0) {}
        Else
            ' A limit of -1 means no limit; the Object result is cast back to String() by callers.
            SafeSplit = Split(sExpression, sDelimiter, CInt(nLimit), Compare)
        End If
        Exit Function
MY_ERROR:
        SafeSplit = New String(0) {}
    End Function

    Public Sub KillRS(ByRef adoRS As Object)
        ' Close is late-bound; errors are ignored, and ByRef lets the caller's variable become
        ' Nothing.
        On Error Resume Next
        If Not adoRS Is Nothing Then adoRS.Close()
        adoRS = Nothing
        If Err.Number <> 0 Then Err.Clear()
    End Sub

    Public Function KillFile(ByVal strFileName As String) As Boolean
        Try
            ' File.Delete does not throw for a missing file, so that case returns True; False
            ' means the delete failed.
            System.IO.File.Delete(strFileName)
            KillFile = True
        Catch
            KillFile = False
        End Try
    End Function

    Public Function ApplicationPath() As String
        Try
            ' The trailing backslash lets a file name be appended directly, as TemporaryFileName
            ' does.
            ApplicationPath = AddBackSlash(System.IO.Path.GetDirectoryName(System.Reflection.Assembly.GetExecutingAssembly().Location.ToString))
        Catch
            ApplicationPath = ""
        End Try
    End Function

    Public Function IsFolder(ByVal strFolderName As String) As Boolean
        IsFolder = False
        Try
            ' An empty name returns False without touching the file system; IsFile follows the
            ' same rule.
            If Len(strFolderName) = 0 Then Exit Function
            IsFolder = My.Computer.FileSystem.DirectoryExists(strFolderName)
        Catch
        End Try
    End Function

    Public Function IsFile(ByVal strFileName As String) As Boolean
        IsFile = False
        Try
            If Len(strFileName) = 0 Then Exit Function
            IsFile = My.Computer.FileSystem.FileExists(strFileName)
        Catch
        End Try
    End Function

    Public Function AddBackSlash(ByVal strPath As String) As String
        ' "C:\x" becomes "C:\x\", while "" stays "" so no root path is invented.
        If Len(strPath) > 0 And Right(strPath, 1) <> "\" Then
            AddBackSlash = strPath & "\"
        Else
            AddBackSlash = strPath
        End If
    End Function

    ' ********************************************************************************
    ' trimnull() * cut the string off at the first null character
    ' ********************************************************************************
    Public Function TrimNull(ByVal strItem As String) As String
        Dim Pos As Long
        Try
            Pos = InStr(strItem, Chr(0))
            If Pos > 0 Then
                TrimNull = Left$(strItem, Pos - 1)
            Else
                TrimNull = strItem
            End If
        Catch
            TrimNull = strItem
        End Try
    End Function

    ' *********************************************************************
    ' dquote() * wrap value in double quotes
    ' *********************************************************************
    Public Function DQuote(ByVal x) As String
        DQuote = oVB.Chr(34) & x & oVB.Chr(34)
    End Function

    ' *********************************************************************
    ' squote() * single quote string and replace any embedded ' with '' for ODBC/SQL
    ' *********************************************************************
    Public Function SQuote(ByVal x) As String
        Dim Pos As Long

        ' Appending "" turns Nothing into "", giving "''"; "O'Brien" becomes "'O''Brien'".
        SQuote = x & ""
        Pos = InStr(SQuote, "'")

        If (Pos > 0) Then
            SQuote = Replace(SQuote, "'", "''")
        End If
        SQuote = "'" & SQuote & "'"
    End Function

    Public Function modCreateGuid() As String
        Try
            ' Gives 32 uppercase hex characters; the fallback is the seconds-since-midnight Timer
            ' value, which can repeat.
            modCreateGuid = System.Guid.NewGuid.ToString.Replace("-", "").ToUpper
        Catch Ex As Exception
            modCreateGuid = Microsoft.VisualBasic.Timer.ToString.ToUpper
        End Try
    End Function

    Public Function TemporaryFileName() As String
        Dim strWork As String = ""
        Try
            ' GetTempFileName also creates an empty file; the fallback only builds a path and
            ' creates nothing.
            strWork = System.IO.Path.GetTempFileName
        Catch
            strWork = ApplicationPath() & modCreateGuid() & ".tmp"
        End Try
        TemporaryFileName = strWork
    End Function

    Public Function SetMyString(ByVal strSection As String, ByVal strSubSection As String, ByVal strValue As String, ByVal strFileName As String) As Boolean
        Dim objIni As INIClass
        SetMyString = False
        Try
            objIni = New INIClass(strFileName, True)
            With objIni
                ' A failed SetKey returns False without saving; otherwise Save's result is
                ' returned.
                If Not .SetKey(strSubSection, strSection, strValue) Then Exit Function
                SetMyString = .Save(strFileName)
            End With
        Catch
            SetMyString = False
        End Try
    End Function

    Public Function GetMyString(ByVal strSection As String, ByVal strSubsection As String, ByVal strIniFile As String, Optional ByVal strDefault As String = "") As String
        Dim myCollection As Collections.ArrayList
        Dim objIni As INIClass
        Dim m_IterationCollection As IEnumerator
        Dim objItem As Object
        Dim strRet As String = strDefault
        Try

            If IsFile(strIniFile) = False Then GetMyString = strDefault : Exit Function

            objIni = New INIClass(strIniFile, False)
            With objIni

                myCollection = .GetKeys(strSection)
                m_IterationCollection = myCollection.GetEnumerator
                While m_IterationCollection.MoveNext()
                    objItem = m_IterationCollection.Current
                    ' Names match ignoring case and the first match wins; no match leaves
                    ' strDefault.
                    If UCase(objItem.Name.ToString) = UCase(strSubsection) Then
                        strRet = objItem.value
                        Exit While
                    End If
                End While

            End With
            GetMyString = strRet
        Catch
            GetMyString = strDefault
        End Try
    End Function

    Public Function ValidPortNumber(ByVal nPort As Integer) As Boolean
        Try
            If nPort > 0 And nPort <= 65535 Then
                ValidPortNumber = True
            Else
                ValidPortNumber = False
            End If
        Catch
            ValidPortNumber = False
        End Try
    End Function

    Public Function MakePercent(ByVal nFunc1 As Long, ByVal nFunc2 As Long) As Long
        Try
            Dim ndbl As Double
            ' Division is done as Double, so 1 of 3 gives 33.33 and then 33; a zero divisor gives
            ' infinity or NaN, which CLng rejects, so the Catch returns 0.
            ndbl = ((nFunc1 / nFunc2) * 100)
            MakePercent = CLng(ndbl)
        Catch
            MakePercent = 0
        End Try
    End Function
End Module
