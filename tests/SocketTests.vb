Imports System.Net
Imports System.Net.Sockets

Public Class SocketTests
    <Fact>
    Public Sub AsyncSocketReportsThePeersClose()
        ' Port 0 lets the OS choose a free port, which is read back from LocalEndpoint for the
        ' connect.
        Dim oServer As New TcpListener(IPAddress.Loopback, 0)
        oServer.Start()
        Try
            Dim oSocket As New AsyncSocket()
            Dim blnDisconnected As Boolean
            ' The handler sets a flag that WaitFor polls for up to three seconds.
            AddHandler oSocket.socketDisconnected, Sub(SocketID As String) blnDisconnected = True
            Assert.True(oSocket.Connect("127.0.0.1", CType(oServer.LocalEndpoint, IPEndPoint).Port))
            ' Closing the accepted connection at once makes the peer close, which the socket
            ' should report as a disconnect.
            oServer.AcceptTcpClient().Close()
            Assert.True(WaitFor(Function() blnDisconnected))
        Finally
            oServer.Stop()
        End Try
    End Sub

    <Fact>
    Public Sub AnOutgoingEasyHL7SocketReportsARefusedConnect()
        Dim oSocket As New EasyHL7Socket()
        Dim blnDisconnected As Boolean
        AddHandler oSocket.socketDisconnected, Sub(SocketID As String) blnDisconnected = True
        ' FreePort stops its probe listener, so nothing listens on that port and the connect is
        ' refused.
        oSocket.Connect("127.0.0.1", FreePort())
        Assert.True(WaitFor(Function() blnDisconnected))
    End Sub

    <Fact>
    Public Sub TheServerBindsAgainAfterClose()
        Dim oServer As New EasyHL7AsyncServer(FreePort(), New HL7Listener())
        Assert.True(oServer.Start())
        oServer.Close()
        ' The second Start succeeds only if Close released the bound port.
        Assert.True(oServer.Start())
        oServer.Close()
    End Sub
End Class
