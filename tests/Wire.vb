Imports System.Net
Imports System.Net.Sockets

' The socket classes wait by spinning, so test classes run one at a time to keep Mono's thread pool free
' for the connects they wait on.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Speaks the proxy framing to a listener on 127.0.0.1 with a plain TcpClient.
''' </summary>
Friend Module Wire
    Public ReadOnly BOM As String = New String(Chr(2), 3)
    Public ReadOnly EOM As String = New String(Chr(3), 3)
    Public Const MESSAGE As String = "MSH|^~\&|LAB|NORTHSIDE|EHR|CLINIC|20261215103000||ADT^A01|MSG00001|P|2.3" & vbCr & "PID|1||12345" & vbCr

    Public Function FreePort() As Integer
        Dim oProbe As New TcpListener(IPAddress.Loopback, 0)
        oProbe.Start()
        FreePort = CType(oProbe.LocalEndpoint, IPEndPoint).Port
        oProbe.Stop()
    End Function

    ''' <summary>
    ''' Writes each piece as its own write, then reads until nReplies frames have come back or
    ''' three seconds have passed, and closes the connection.
    ''' </summary>
    Public Function Exchange(ByVal nPort As Integer, ByVal nReplies As Integer, ByVal ParamArray astrPieces() As String) As String
        Dim strReply As String = ""
        Using oClient As New TcpClient("127.0.0.1", nPort)
            Dim oStream As NetworkStream = oClient.GetStream()
            For Each strPiece As String In astrPieces
                Dim abData() As Byte = Text.Encoding.Default.GetBytes(strPiece)
                oStream.Write(abData, 0, abData.Length)
                Threading.Thread.Sleep(100)
            Next
            oClient.ReceiveTimeout = 3000
            Dim abBuffer(1023) As Byte
            Dim dtEnd As Date = Date.Now.AddSeconds(3)
            Try
                While (strReply.Length - strReply.Replace(EOM, "").Length) \ EOM.Length < nReplies And Date.Now < dtEnd
                    Dim n As Integer = oStream.Read(abBuffer, 0, abBuffer.Length)
                    If n = 0 Then Exit While
                    strReply &= Text.Encoding.Default.GetString(abBuffer, 0, n)
                End While
            Catch ex As IO.IOException
            End Try
        End Using
        Return strReply
    End Function

    ''' <summary>
    ''' Polls for up to three seconds.
    ''' </summary>
    Public Function WaitFor(ByVal fnDone As Func(Of Boolean)) As Boolean
        Dim dtEnd As Date = Date.Now.AddSeconds(3)
        While Not fnDone() And Date.Now < dtEnd
            Threading.Thread.Sleep(10)
        End While
        Return fnDone()
    End Function
End Module
