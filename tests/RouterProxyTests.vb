Imports System.Net
Imports System.Net.Sockets

''' <summary>
''' Sends through a RouterProxy to a ListenerProxy started in the constructor, whose handler keeps
''' the last received message for the asserts. Covers the address and port-only overloads, a refused
''' acknowledgement, pings, and cancelling the wait for a reply. It also covers messages and
''' destinations the router rejects before sending.
''' </summary>
Public Class RouterProxyTests
    Implements IDisposable

    Private ReadOnly oProxy As New ListenerProxy
    Private ReadOnly oRouter As New RouterProxy
    Private ReadOnly nPort As Integer = FreePort()
    Private oReceived As ProxyHL7Message

    Public Sub New()
        AddHandler oProxy.HL7MessageReceived, Sub(ByRef objHL7Message As ProxyHL7Message) oReceived = objHL7Message
        Assert.True(oProxy.StartListening(nPort), oProxy.LastError)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        oProxy.StopListening()
    End Sub

    <Fact>
    Public Sub SendsToTheGivenAddress()
        Dim strSent As String = ""
        AddHandler oRouter.HL7MessageSent, Sub(sProfileID As String, strHL7Message As String) strSent = strHL7Message
        Assert.True(oRouter.SendHL7Message("127.0.0.1", nPort, MESSAGE), oRouter.LastError)
        Assert.Equal(MESSAGE, strSent)
        Assert.Equal(MESSAGE, oReceived.ThisHL7Message)
        Assert.Equal("ADT", oReceived.HL7MSH_MessageType)
        Assert.Equal("MSG00001", oReceived.HL7MSH_ControlID)
        Assert.Equal("NORTHSIDE", oReceived.HL7MSH_SendingFacility)

        oReceived = Nothing
        ' A message already framed with MessageBOM and MessageEOM arrives with the same body, so
        ' the router does not frame it a second time.
        Assert.True(oRouter.SendHL7Message("127.0.0.1", nPort, oRouter.MessageBOM & MESSAGE & oRouter.MessageEOM), oRouter.LastError)
        Assert.Equal(MESSAGE, oReceived.ThisHL7Message)
    End Sub

    <Fact>
    Public Sub SendsToThisMachine()
        Assert.True(oRouter.SendHL7Message(nPort, MESSAGE), oRouter.LastError)
        Assert.Equal("MSG00001", oReceived.HL7MSH_ControlID)
        ' Without an address the router connects to one of this machine's own addresses, which
        ' LastConnectedToIP records.
        Assert.True(oRouter.MyComputerIPAddresses.ContainsKey(oRouter.LastConnectedToIP))
    End Sub

    <Fact>
    Public Sub AFailedAcknowledgementReturnsFalse()
        AddHandler oProxy.HL7MessageReceived, Sub(ByRef objHL7Message As ProxyHL7Message) objHL7Message.SendThisAcknowledgement = False
        Assert.False(oRouter.SendHL7Message("127.0.0.1", nPort, MESSAGE))
        Assert.EndsWith("Returned a failed acknowledgement!", oRouter.LastError)
    End Sub

    <Fact>
    Public Sub PingsInBothForms()
        Assert.True(oRouter.PingTheRouter("127.0.0.1", nPort), oRouter.LastError)
        Assert.True(oRouter.PingTheRouter(nPort), oRouter.LastError)
        ' Nothing listens on a fresh free port, so the ping fails.
        Assert.False(oRouter.PingTheRouter("127.0.0.1", FreePort()))
    End Sub

    <Fact>
    Public Sub ACancelledWaitStopsBeforeTheTimeout()
        ' This listener accepts connections but never reads or replies, so every send waits for an
        ' acknowledgement that never comes.
        Dim oSilent As New TcpListener(IPAddress.Loopback, 0)
        oSilent.Start()
        Try
            Dim nSilentPort As Integer = CType(oSilent.LocalEndpoint, IPEndPoint).Port
            Dim oClock As Stopwatch = Stopwatch.StartNew()
            Assert.False(oRouter.SendHL7Message("127.0.0.1", nSilentPort, MESSAGE))
            Dim nTimedOut As Long = oClock.ElapsedMilliseconds
            Assert.Equal("Timed out waiting for remote host acknowledgement", oRouter.LastError)

            ' A handler that sets blnCancelWaiting ends the wait early; the test needs the send to
            ' return in under a quarter of the full timeout measured just before.
            AddHandler oRouter.WaitingForResponse, Sub(sProfileID As String, ByRef blnCancelWaiting As Boolean) blnCancelWaiting = True
            oClock.Restart()
            Assert.False(oRouter.SendHL7Message("127.0.0.1", nSilentPort, MESSAGE))
            Assert.Equal("Cancelled waiting for Acknowledgement from remote host", oRouter.LastError)
            Assert.True(oClock.ElapsedMilliseconds < nTimedOut / 4, oClock.ElapsedMilliseconds & " ms against " & nTimedOut)
        Finally
            oSilent.Stop()
        End Try
    End Sub

    <Fact>
    Public Sub RefusesWhatItCannotSend()
        ' Each refusal happens before anything is sent, which the final Null check on oReceived
        ' confirms; 127.0.1 has only three parts and is rejected as an address.
        Assert.False(oRouter.SendHL7Message("127.0.0.1", nPort, "MSH|^~\&|SHORT"))
        Assert.Equal("Invalid HL7 Message", oRouter.LastError)
        Assert.False(oRouter.SendHL7Message(nPort, "PID|1||12345|DOE^JANE|19800101"))
        Assert.Equal("Invalid HL7 message. Must begin with MSH", oRouter.LastError)
        Assert.False(oRouter.SendHL7Message("127.0.1", nPort, MESSAGE))
        Assert.Equal("Invalid destination IP address!", oRouter.LastError)
        Assert.False(oRouter.SendHL7Message("127.0.0.1", 0, MESSAGE))
        Assert.Equal("Invalid port number.", oRouter.LastError)
        Assert.Null(oReceived)
    End Sub
End Class
