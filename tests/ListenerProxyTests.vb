''' <summary>
''' Drives a ListenerProxy over real sockets on a free port. It covers starting and stopping with
''' their events and errors, and answering a framed message with OK or FAILED according to the
''' host's handler. It also covers splitting and joining frames from the stream, echoing PING, and
''' surviving a throwing handler. Dispose stops the listener so the port is released after each
''' test.
''' </summary>
Public Class ListenerProxyTests
    Implements IDisposable

    ''' <summary>
    ''' xUnit builds a new instance for each test, so each test gets its own proxy and port.
    ''' </summary>
    Private ReadOnly oProxy As New ListenerProxy
    Private ReadOnly nPort As Integer = FreePort()

    Public Sub Dispose() Implements IDisposable.Dispose
        oProxy.StopListening()
    End Sub

    <Fact>
    Public Sub StartsRefusesStopsAndStartsAgain()
        Dim nStarted, nStopped As Integer, strStopped As String = ""
        AddHandler oProxy.ListenerStarted, Sub() nStarted += 1
        AddHandler oProxy.ListenerStopped, Sub(strMessage As String)
                                               nStopped += 1
                                               strStopped = strMessage
                                           End Sub
        Assert.True(oProxy.StartListening(nPort), oProxy.LastError)
        Assert.True(oProxy.IsListening)
        Assert.Equal(nPort, oProxy.PortNumber)
        Assert.Equal(1, nStarted)

        ' A second start on the running proxy is refused, port 0 is rejected before binding, and a
        ' second proxy on the same port fails to bind.
        Assert.False(oProxy.StartListening(nPort))
        Assert.Equal("The listener is currently running!", oProxy.LastError)
        Dim oSecond As New ListenerProxy
        Assert.False(oSecond.StartListening(0))
        Assert.Equal("Invalid Port Number", oSecond.LastError)
        Assert.False(oSecond.StartListening(nPort))
        Assert.Equal("Error binding to port #" & nPort, oSecond.LastError)

        ' Stopping raises ListenerStopped once with the reason Halted by system, and the same
        ' proxy can then bind the port again.
        Assert.True(oProxy.StopListening())
        Assert.False(oProxy.IsListening)
        Assert.Equal(1, nStopped)
        Assert.Equal("Halted by system", strStopped)
        Assert.True(oProxy.StartListening(nPort), oProxy.LastError)
        Assert.Equal(2, nStarted)
    End Sub

    <Fact>
    Public Sub ReceivesTheMessageAndAnswersOK()
        Dim oReceived As ProxyHL7Message = Nothing
        Dim nAccepted, nDropped As Integer
        AddHandler oProxy.HL7MessageReceived, Sub(ByRef objHL7Message As ProxyHL7Message) oReceived = objHL7Message
        AddHandler oProxy.ConnectionAccepted, Sub() nAccepted += 1
        AddHandler oProxy.ConnectionDropped, Sub() nDropped += 1
        Assert.True(oProxy.StartListening(nPort), oProxy.LastError)

        Assert.Equal(BOM & "OK" & EOM, Exchange(nPort, 1, BOM & MESSAGE & EOM))
        Assert.Equal(MESSAGE, oReceived.ThisHL7Message)
        Assert.Equal("ADT", oReceived.HL7MSH_MessageType)
        Assert.Equal("A01", oReceived.HL7MSH_MessageEvent)
        Assert.Equal("MSG00001", oReceived.HL7MSH_ControlID)
        Assert.Equal("LAB", oReceived.HL7MSH_SendingApplication)
        Assert.Equal("CLINIC", oReceived.HL7MSH_ReceivingFacility)
        Assert.Equal("2.3", oReceived.HL7MSH_HL7Version)
        Assert.Equal(1, nAccepted)
        ' ConnectionDropped may arrive after the reply has been read, so the test waits for it
        ' rather than asserting at once.
        Assert.True(WaitFor(Function() nDropped = 1))
    End Sub

    <Fact>
    Public Sub KeepsAcceptingAfterAConnectionHandlerThrows()
        Dim nAccepted As Integer
        AddHandler oProxy.ConnectionAccepted, Sub()
                                                  nAccepted += 1
                                                  If nAccepted = 1 Then Throw New InvalidOperationException("host fault")
                                              End Sub
        Assert.True(oProxy.StartListening(nPort), oProxy.LastError)
        ' The first connection makes the handler throw; the next exchange shows the listener still
        ' accepts and answers.
        Exchange(nPort, 0)
        Assert.Equal(BOM & "OK" & EOM, Exchange(nPort, 1, BOM & MESSAGE & EOM))
    End Sub

    <Fact>
    Public Sub AnswersFailedWhenTheHostRefuses()
        ' Setting ThisAcknowledgement to ERROR makes the proxy answer FAILED instead of OK.
        AddHandler oProxy.HL7MessageReceived, Sub(ByRef objHL7Message As ProxyHL7Message) objHL7Message.ThisAcknowledgement = "ERROR"
        Assert.True(oProxy.StartListening(nPort), oProxy.LastError)
        Assert.Equal(BOM & "FAILED" & EOM, Exchange(nPort, 1, BOM & MESSAGE & EOM))
    End Sub

    <Fact>
    Public Sub CutsFramesOutOfTheStream()
        Dim nReceived As Integer
        AddHandler oProxy.HL7MessageReceived, Sub(ByRef objHL7Message As ProxyHL7Message) nReceived += 1
        Assert.True(oProxy.StartListening(nPort), oProxy.LastError)
        Assert.Equal(BOM & "OK" & EOM & BOM & "OK" & EOM, Exchange(nPort, 2, BOM & MESSAGE & EOM & BOM & MESSAGE & EOM))
        Assert.Equal(2, nReceived)
        ' The message is split after its 30th character across two writes and must still be read
        ' as one frame, raising the count from 2 to 3.
        Assert.Equal(BOM & "OK" & EOM, Exchange(nPort, 1, BOM & MESSAGE.Substring(0, 30), MESSAGE.Substring(30) & EOM))
        Assert.Equal(3, nReceived)
    End Sub

    <Fact>
    Public Sub SendsThePingBack()
        Assert.True(oProxy.StartListening(nPort), oProxy.LastError)
        Assert.Equal(BOM & "PING" & EOM, Exchange(nPort, 1, BOM & "PING" & EOM))
    End Sub
End Class
