' Accepts TCP connections for the HL7 listener on a given port and hands each one off as an
' EasyHL7Socket. Start opens the listening socket and arms one asynchronous accept.
' onIncomingConnection completes that accept, wraps the connection, raises ConnectionAccept,
' starts receiving and then arms the next accept, so only one accept is pending at a time. Close
' sets m_Close before closing the socket, so a callback that arrives during shutdown drops its
' connection and does not arm another accept.
Option Explicit On
Imports System.Net
Imports System.Net.Sockets

Friend Class EasyHL7AsyncServer
    Dim oParentHL7 As HL7Listener
    Dim m_SocketPort As Long
    Dim oMainSocket As System.Net.Sockets.Socket
    Public Event ConnectionAccept(ByVal tmp_Socket As EasyHL7Socket)
    Dim m_Close As Boolean
    Public Sub New(ByVal tmp_Port As Long, ByVal obHL7Listener As HL7Listener)
        oParentHL7 = obHL7Listener
        m_SocketPort = tmp_Port
    End Sub
    Public Function Start() As Boolean
        ' The endpoint is built before the Try, so a port that CInt or IPEndPoint rejects throws
        ' to the caller instead of making Start return False.
        Dim ipLocal As New System.Net.IPEndPoint(System.Net.IPAddress.Any, CInt(m_SocketPort))
        m_Close = False
        oMainSocket = New System.Net.Sockets.Socket(System.Net.Sockets.AddressFamily.InterNetwork, System.Net.Sockets.SocketType.Stream, System.Net.Sockets.ProtocolType.Tcp)
        Try
            oMainSocket.Bind(ipLocal)
            oMainSocket.Listen(100)
            oMainSocket.BeginAccept(New AsyncCallback(AddressOf onIncomingConnection), oMainSocket)
            Return True
        Catch ex As Exception
            oMainSocket.Close()
            Return False
        End Try
    End Function
    Public Sub Close()
        m_Close = True
        Try
            If oMainSocket Is Nothing = False Then
                oMainSocket.Close()
                oMainSocket = Nothing
            End If
        Catch ex As Exception

        End Try
    End Sub
    Private Sub onIncomingConnection(ByVal ar As IAsyncResult)
        Try
            Dim oIncoming As System.Net.Sockets.Socket
            Dim oMainSocket As System.Net.Sockets.Socket = CType(ar.AsyncState, System.Net.Sockets.Socket)
            oIncoming = oMainSocket.EndAccept(ar)
            ' Connections that complete after Close has run are shut down here instead of being
            ' handed on.
            If m_Close = True Then
                oIncoming.Shutdown(SocketShutdown.Both)
                oIncoming.Close()
            Else
                Dim LocalSocketID As String = GetGUID()
                Dim oSocket As New EasyHL7Socket(oIncoming, LocalSocketID, oParentHL7)
                ' The event is raised before StartReceiving, so handlers hold the socket before
                ' any data is read.
                RaiseEvent ConnectionAccept(oSocket)
                oSocket.StartReceiving()
            End If

            oMainSocket.BeginAccept(New AsyncCallback(AddressOf onIncomingConnection), oMainSocket)
        Catch ex As Exception
            ' A failure with one connection must not stop the server accepting the next one.
            If Not m_Close Then
                Try
                    CType(ar.AsyncState, System.Net.Sockets.Socket).BeginAccept(New AsyncCallback(AddressOf onIncomingConnection), ar.AsyncState)
                Catch
                End Try
            End If
        End Try

    End Sub
    Private Function GetGUID() As String
        ' Example result: 32 uppercase hexadecimal digits with the hyphens removed.
        Return System.Guid.NewGuid.ToString.Replace("-", "").ToUpper
    End Function
End Class
