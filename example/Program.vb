''' <summary>
''' A host program of the toolkit: "listen PORT" receives HL7 messages with a ListenerProxy;
''' "send PORT FILE [IP]" and "ping PORT [IP]" talk to it with a RouterProxy.
''' </summary>
Module Program
    ''' <summary>
    ''' WithEvents lets the Handles clauses below follow whichever ListenerProxy is assigned here;
    ''' it stays Nothing unless the listen command runs.
    ''' </summary>
    Private WithEvents oListener As ListenerProxy

    Function Main(ByVal args() As String) As Integer
        Dim oRouter As New RouterProxy
        Dim blnResult As Boolean
        ' Fewer than two arguments selects no case, so control falls to the usage text and exit
        ' code 2; 0 means success and 1 a failed operation.
        Select Case If(args.Length >= 2, args(0), "")
            Case "listen"
                ' CInt throws on a port that is not a number rather than reaching the usage text.
                Return Listen(CInt(args(1)))
            Case "send"
                ' send without FILE leaves the Select and prints the usage.
                If args.Length < 3 Then Exit Select
                ' Segments may stand on CR, LF or CRLF lines; HL7 separates them with CR.
                Dim strMessage As String = String.Join(vbCr, IO.File.ReadAllLines(args(2)))
                ' A fourth argument is the destination address; without it the overload that takes
                ' only a port is used, as in ping below.
                If args.Length > 3 Then
                    blnResult = oRouter.SendHL7Message(args(3), CInt(args(1)), strMessage)
                Else
                    blnResult = oRouter.SendHL7Message(CInt(args(1)), strMessage)
                End If
                Console.WriteLine(blnResult & " " & oRouter.LastError)
                Return If(blnResult, 0, 1)
            Case "ping"
                If args.Length > 2 Then
                    blnResult = oRouter.PingTheRouter(args(2), CInt(args(1)))
                Else
                    blnResult = oRouter.PingTheRouter(CInt(args(1)))
                End If
                Console.WriteLine(blnResult & " " & oRouter.LastError)
                Return If(blnResult, 0, 1)
        End Select
        Console.WriteLine("Usage: Example listen PORT | send PORT FILE [IP] | ping PORT [IP]")
        Return 2
    End Function

    Private Function Listen(ByVal nPort As Integer) As Integer
        oListener = New ListenerProxy
        If Not oListener.StartListening(nPort) Then
            Console.WriteLine(oListener.LastError)
            Return 1
        End If
        Console.WriteLine("Listening on port " & nPort & "; enter a line to stop")
        Console.ReadLine()
        oListener.StopListening()
        Return 0
    End Function

    Private Sub oListener_ConnectionAccepted() Handles oListener.ConnectionAccepted
        Console.WriteLine("Connection accepted")
    End Sub

    Private Sub oListener_ConnectionDropped() Handles oListener.ConnectionDropped
        Console.WriteLine("Connection dropped")
    End Sub

    ''' <summary>
    ''' Only prints the header; the acknowledgement and the send flag are left as the proxy set
    ''' them.
    ''' </summary>
    Private Sub oListener_HL7MessageReceived(ByRef objHL7Message As ProxyHL7Message) Handles oListener.HL7MessageReceived
        With objHL7Message
            Console.WriteLine("Received " & .HL7MSH_MessageType & "^" & .HL7MSH_MessageEvent & " control id " & .HL7MSH_ControlID &
                              " from " & .HL7MSH_SendingApplication & " at " & .HL7MSH_SendingFacility)
        End With
    End Sub
End Module
