''' <summary>
''' Tests ListenerHL7Message: parsing a header through PopulateAcknowledgment, building the framed
''' acknowledgement, and carrying the object through callback and callback-reply packets.
''' </summary>
Public Class ListenerHL7MessageTests

    ''' <summary>
    ''' Setting the text and then calling PopulateAcknowledgment with code AA is what parses the
    ''' header; the tests read IsError and the MSH fields only after it.
    ''' </summary>
    Private Function Parsed(ByVal strMessage As String) As ListenerHL7Message
        Dim oMessage As New ListenerHL7Message
        oMessage.ThisHL7Message = strMessage
        oMessage.PopulateAcknowledgment("", "AA", "")
        Return oMessage
    End Function

    <Fact>
    Public Sub TheAcknowledgementAnswersTheSenderWithItsOwnDelimiters()
        ' Here * separates fields and ! components, so ORU!R01 splits into type and event. The
        ' acknowledgement must keep both delimiters, swap SND/SF with RCV/RF, and be framed by
        ' Chr(11) at the start and Chr(28) plus CR at the end.
        Dim oMessage As ListenerHL7Message = Parsed("MSH*!~\&*SND*SF*RCV*RF*20261215**ORU!R01*CTRL9*P*2.5" & vbCr & "OBX*1")
        Assert.False(oMessage.IsError, oMessage.LastError)
        Assert.Equal("ORU", oMessage.HL7MSH_MessageType)
        Assert.Equal("R01", oMessage.HL7MSH_MessageEvent)
        Dim strAck As String = oMessage.BuildThisAcknowledgement()
        Assert.StartsWith(Chr(11) & "MSH*!~\&*RCV*RF*SND*SF*", strAck)
        Assert.Contains("*ACK*", strAck)
        Assert.EndsWith(vbCr & "MSA*AA*CTRL9*" & vbCr & Chr(28) & vbCr, strAck)
    End Sub

    <Fact>
    Public Sub ParsingRulesForBadAndSparseHeaders()
        Dim oMessage As ListenerHL7Message = Parsed("PID|1||12345")
        Assert.True(oMessage.IsError)
        Assert.StartsWith("MSH Segment must be 1st segment", oMessage.LastError)

        ' The message type field is empty between the bars, which leaves type and event empty
        ' without raising an error; the MSA still takes CTRL1.
        oMessage = Parsed("MSH|^~\&|SND|SF|RCV|RF|20261215|||CTRL1|P|2.3")
        Assert.False(oMessage.IsError, oMessage.LastError)
        Assert.Equal("", oMessage.HL7MSH_MessageType)
        Assert.Equal("", oMessage.HL7MSH_MessageEvent)
        Assert.Equal("CTRL1", oMessage.ACKMSA_ControlID)
    End Sub

    <Fact>
    Public Sub CallbackPacketsRestoreTheObject()
        Dim oSource As ListenerHL7Message = Parsed(MESSAGE)
        oSource.BuildThisAcknowledgement()
        Assert.True(oSource.BuildThisCallBack())
        Dim oLoaded As New ListenerHL7Message
        Assert.True(oLoaded.LoadObjectFromCallBack(oSource.ThisCallBack), oLoaded.LastError)
        Assert.Equal(MESSAGE, oLoaded.ThisHL7Message)
        Assert.Equal(oSource.ThisAcknowledgement, oLoaded.ThisAcknowledgement)
        Assert.Equal("A01", oLoaded.HL7MSH_MessageEvent)
        Assert.Equal("CLINIC", oLoaded.HL7MSH_ReceivingFacility)
        Assert.Equal("LAB", oLoaded.ACKMSH_ReceivingApplication)
        Assert.Equal("MSG00001", oLoaded.ACKMSA_ControlID)

        oSource.StopListenerFlag = True
        oSource.SendThisAcknowledgement = False
        oSource.ThisAcknowledgement = "REJECTED"
        Assert.True(oSource.BuildThisCallBackReply())
        Assert.True(oLoaded.LoadObjectFromCallBackReply(oSource.ThisCallBackReply))
        Assert.True(oLoaded.StopListenerFlag)
        Assert.False(oLoaded.SendThisAcknowledgement)
        Assert.Equal("REJECTED", oLoaded.ThisAcknowledgement)

        ' A reply packet is not a callback packet, so loading it the wrong way fails and sets
        ' LastError.
        Assert.False(oLoaded.LoadObjectFromCallBack(oSource.ThisCallBackReply))
        Assert.Equal("Invalid Callback Packet", oLoaded.LastError)
    End Sub
End Class
