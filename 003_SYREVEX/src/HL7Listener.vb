' Wraps an HL7SocketController in an object that holds settings and statistics, listens on one TCP
' port and turns socket callbacks into its own events, each tagged with this instance's GUID.
' Configuration such as port, framing strings, packet size and tags lives in a private
' clsListenerProperties instance. Start reads the port and state from it and creates the
' controller with a reference to this object; StopListener shuts the controller down and releases
' it. Incoming HL7 text must start with the BOM followed by MSH; it is then wrapped in a
' ListenerHL7Message with a default AA acknowledgement, offered to subscribers through
' HL7MessageReceived, counted, and its acknowledgement written back through the ByRef reply. Most
' failures are recorded with SetError rather than thrown, so callers should check IsError and
' LastError after a False result.
Imports System.Net

Friend Class HL7Listener
#Region " PUBLIC EVENTS"
    Public Event HL7MessageForwarded(ByVal ListenerGUID As String, ByVal oMessage As ListenerHL7Message, ByVal sToIP As String, ByVal nToPort As Integer)
    Public Event ConnectionAccepted(ByVal ListenerGUID As String)
    Public Event ConnectionEnded(ByVal ListenerGUID As String)
    ''' <summary>
    ''' Subscribers may assign HL7Reply; the value flows back to the socket controller through the
    ''' ByRef reply of the arrival handler.
    ''' </summary>
    Public Event HL7ErrorPacket(ByVal ListenerGUID As String, ByVal ErrorPacket As String, ByRef HL7Reply As String)
    ''' <summary>
    ''' Passed ByRef so a subscriber can change the acknowledgement code, turn off
    ''' SendThisAcknowledgement or set StopListenerFlag before the handler reads them back.
    ''' </summary>
    Public Event HL7MessageReceived(ByVal ListenerGUID As String, ByRef HL7MessageObject As ListenerHL7Message)
    ''' <summary>
    ''' Raised for replies on the raw text and binary data paths; acknowledgements to HL7 messages
    ''' raise HL7ReplySent instead.
    ''' </summary>
    Public Event ReplySent(ByVal ListenerGUID As String, ByVal strReply As String)
    Public Event HL7ReplySent(ByVal ListenerGUID As String, ByVal HL7Reply As String)
    ''' <summary>
    ''' strReply starts as whatever the socket controller passed and goes back to it after
    ''' subscribers return; a non-empty value also raises ReplySent.
    ''' </summary>
    Public Event DataArrival(ByVal ListenerGUID As String, ByVal SocketData As String, ByRef strReply As String)
    Public Event BinaryDataArrival(ByVal ListenerGUID As String, ByVal SocketData() As Byte, ByVal BufferSize As Integer, ByRef strReply As String)
    ''' <summary>
    ''' enStatusWhenStopped is the state before stopping, or ListenerError when stopping itself
    ''' failed.
    ''' </summary>
    Public Event ListenerStopped(ByVal ListenerGUID As String, ByVal strErrorMessage As String, ByVal enStatusWhenStopped As HL7ListenerState)
    Public Event ListenerStarted(ByVal ListenerGUID As String)
#End Region
#Region " PUBLIC ENUMS"
    ''' <summary>
    ''' CurrentState moves to Listening only in Start and back to ListenerIDLE only in StopListener;
    ''' ListenerError appears only as the status passed to ListenerStopped.
    ''' </summary>
    Public Enum HL7ListenerState
        ListenerIDLE = 0
        Listening = 1
        ListenerError = 2
    End Enum
#End Region
#Region " PRIVATE CLASS PROPERTIES"
    ''' <summary>
    ''' Holds every setting and counter for one listener, so the properties and the event handlers
    ''' share a single mutable record.
    ''' </summary>
    Private Class clsListenerProperties
        Public sTag1 As String = ""
        Public sTag2 As String = ""
        Public sTag3 As String = ""
        Public sTag4 As String = ""
        Public sTag5 As String = ""
        Public sTag6 As String = ""
        Public sDefaultIPV4Address As String = ""
        Public MyGUID As String
        Public MyShortName As String = ""
        Public ListenerName As String 'in case one is different from the other
        Public IsHL7Listener As Boolean
        Public blnReturnBinary As Boolean
        Public CurrentState As HL7ListenerState = HL7ListenerState.ListenerIDLE
        Public OutputFolder As String = ""
        ''' <summary>
        ''' Validated to 1 through 65535 by the PortNumber property; the default 0 makes Start fail
        ''' its port check until a port is set.
        ''' </summary>
        Public PortNumber As Long = 0
        Public UseMonitor As Boolean = False
        Public MonitorPort As Long = 0
        ''' <summary>
        ''' Default buffer size; the IP_PacketSize property keeps later values between 256 and
        ''' 1048576.
        ''' </summary>
        Public IPPacketSize As Long = 4098
        Public BOM As String
        Public EOM As String
        Public SOM As String
        Public blnIsError As Boolean
        Public strLastError As String = ""
        Public blnForwardToProxy As Boolean = False
        ''' <summary>
        ''' These counters are advanced only in MyListener_onHL7MessageArrival and are not reset
        ''' here; each message with a valid prefix adds one to lngMessagesReceived and then one to
        ''' exactly one of the other three.
        ''' </summary>
        Public lngMessagesReceived As Long = 0
        Public lngAcksSent As Long = 0
        Public lngNAKsSent As Long = 0
        Public lngNoAckSent As Long = 0
        ''' <summary>
        ''' Defaults put the object in HL7 mode, with frames opened by character 0x0B, closed by
        ''' 0x1C followed by a carriage return, and a carriage return between segments.
        ''' </summary>
        Public Sub New()
            Me.IPPacketSize = 4098
            Me.IsHL7Listener = True
            Me.BOM = oVB.Chr(&HB)
            Me.EOM = oVB.Chr(28) & oVB.Chr(13)
            Me.SOM = oVB.Chr(13)
        End Sub
    End Class
    Private myManager As clsListenerProperties = New clsListenerProperties
#End Region
#Region " PRIVATE OBJECTS"
    ''' <summary>
    ''' WithEvents ties the Handles clauses below to whichever controller is currently assigned;
    ''' setting it to Nothing detaches them.
    ''' </summary>
    Private WithEvents MyListener As HL7SocketController
    ''' <summary>
    ''' Set True by a successful _InternalActions call; Start checks it through IsRegistered.
    ''' </summary>
    Friend blnInternallyActivated As Boolean = False
#End Region
#Region " PUBLIC METHODS AND FUNCTIONS"
    'Critical Requirement. Old Implementation requires a constant 3 everywhere
    Public Function _InternalActions(ByVal objProperties As Object) As Object
        ' A Static local in an instance method, so the failed-attempt count is kept per listener
        ' object. Once it reaches 3, every later call fails without checking the key. A success
        ' sets blnInternallyActivated, and later calls then return True at once. A value that CDbl
        ' cannot convert also counts as a failed attempt.
        Static lngTries As Long
        If blnInternallyActivated Then Return True
        If lngTries >= 3 Then SetError("System Integrity Violated. Contact Customer Service") : Return False
        Try
            If VerifyActivationKey(CDbl(objProperties)) Then
                blnInternallyActivated = True
                Return True
            Else
                lngTries += 1
                Return False
            End If
        Catch xx As Exception
            lngTries += 1
            Return False
        End Try
    End Function
    Public ReadOnly Property IsRegistered() As Boolean
        Get
            Return blnInternallyActivated
        End Get
    End Property
    Public ReadOnly Property TotalHL7NoAckSent() As Long
        Get
            Try
                With myManager : Return .lngNoAckSent : End With
            Catch ex As Exception
            End Try
        End Get
    End Property
    Public ReadOnly Property TotalHL7NaksSent() As Long
        Get
            Try
                With myManager : Return .lngNAKsSent : End With
            Catch ex As Exception
            End Try
        End Get
    End Property
    Public ReadOnly Property TotalHL7AcksSent() As Long
        Get
            Try
                With myManager : Return .lngAcksSent : End With
            Catch ex As Exception
            End Try
        End Get
    End Property
    Public ReadOnly Property TotalHL7Messages() As Long
        Get
            Try
                With myManager : Return .lngMessagesReceived : End With
            Catch ex As Exception
            End Try
        End Get
    End Property
    Friend Property IsProxy() As Boolean
        Get
            Return Me.myManager.blnForwardToProxy
        End Get
        Set(ByVal value As Boolean)
            Me.myManager.blnForwardToProxy = value
        End Set
    End Property
    Public Property ListenerUserID() As String
        Get
            Return myManager.MyShortName
        End Get
        Set(ByVal Value As String)
            myManager.MyShortName = Value
        End Set
    End Property
    Public Property BOM() As String
        Get
            Return Me.myManager.BOM
        End Get
        Set(ByVal value As String)
            ' Accepts 1 to 24 characters; anything else records an error and throws, leaving the
            ' previous BOM in place.
            If value.Length > 0 And value.Length < 25 Then
                Me.myManager.BOM = value
            Else
                SetError("Invalid HL7 BOM (Begin Message) Character(s)")
                Throw New Exception("Invalid BOM (Begin Message) Character(s)")
            End If
        End Set
    End Property
    Public ReadOnly Property ListenerID() As String
        Get
            Return myManager.MyGUID
        End Get
    End Property
    Public ReadOnly Property ListenerState() As HL7ListenerState
        Get
            With myManager : Return .CurrentState : End With
        End Get
    End Property
    ''' <summary>
    ''' Stored inverted as IsHL7Listener, which the constructor sets True, so a new listener reports
    ''' False here.
    ''' </summary>
    Public Property IsNativeIPListener() As Boolean
        Get
            With myManager
                If .IsHL7Listener Then Return False Else Return True
            End With
        End Get
        Set(ByVal Value As Boolean)
            If Value Then
                myManager.IsHL7Listener = False
            Else
                myManager.IsHL7Listener = True
            End If
        End Set
    End Property
    Public Property ReceiveBinaryData() As Boolean
        Get
            Return Me.myManager.blnReturnBinary
        End Get
        Set(ByVal value As Boolean)
            Me.myManager.blnReturnBinary = value
        End Set
    End Property
    Public Property IP_PacketSize() As Long
        Get
            Return Me.myManager.IPPacketSize
        End Get
        Set(ByVal value As Long)
            ' The range is 256 to 1048576 bytes inclusive; for example 1048577 throws, while
            ' 1048576 is stored.
            If value < 256 Then Throw New Exception("IP_Packetsize must be between 256 Bytes and 1 MegaByte")
            If value > 1024 * 1024 Then Throw New Exception("IP_Packetsize must be between 256 Bytes and 1 MegaByte")
            Me.myManager.IPPacketSize = value
        End Set
    End Property
    Public Property SegmentDelimiter() As String
        Get
            Return Me.myManager.SOM
        End Get
        Set(ByVal value As String)
            ' Accepts 1 to 4 characters. Unlike BOM and EOM, an invalid value only records an
            ' error and does not throw, so a caller must check IsError to notice the rejection.
            If value.Length > 0 And value.Length < 5 Then
                Me.myManager.SOM = value
            Else
                SetError("Invalid HL7 Segment Delimiter")
            End If
        End Set
    End Property
    Public Property EOM() As String
        Get
            Return Me.myManager.EOM
        End Get
        Set(ByVal value As String)
            If value.Length > 0 And value.Length < 25 Then
                Me.myManager.EOM = value
            Else
                SetError("Invalid HL7 EOM (End of Message) Character(s)")
                Throw New Exception("Invalid EOM (End of Message) Character(s)")
            End If
        End Set
    End Property
    Public Property PortNumber() As Long
        Get
            With myManager : Return .PortNumber : End With
        End Get
        Set(ByVal value As Long)
            With myManager
                ' The port cannot change while Listening, because the controller was created with
                ' the old port; any value outside 1 to 65535, including 0, throws after recording
                ' the error.
                If .CurrentState = HL7ListenerState.Listening Then SetError("Invalid object state!") : Throw New Exception("Invalid Object State! Listener is Busy") : Exit Property
                If value <= 0 Or value > 65535 Then SetError("Invalid system port number! Must be between 1 and 65535") : Throw New Exception("Invalid system port number! Must be between 1 and 65535") : Exit Property
                .PortNumber = value
            End With
        End Set
    End Property
    Public ReadOnly Property IsError() As Boolean
        Get
            Return myManager.blnIsError
        End Get
    End Property
    Public ReadOnly Property LastError() As String
        Get
            With myManager : Return .strLastError : End With
        End Get
    End Property
    Public ReadOnly Property EasyInstallationFolder() As String
        Get
            Try
                Return ApplicationPath()
            Catch ex As Exception
                Return ""
            End Try
        End Get
    End Property

    Public Property Tag1() As String
        Get
            Return Me.myManager.sTag1
        End Get
        Set(ByVal value As String)
            Me.myManager.sTag1 = value
        End Set
    End Property

    Public Property Tag2() As String
        Get
            Return Me.myManager.sTag2
        End Get
        Set(ByVal value As String)
            Me.myManager.sTag2 = value
        End Set
    End Property
    Public Property Tag3() As String
        Get
            Return Me.myManager.sTag3
        End Get
        Set(ByVal value As String)
            Me.myManager.sTag3 = value
        End Set
    End Property
    Public Property Tag4() As String
        Get
            Return Me.myManager.sTag4
        End Get
        Set(ByVal value As String)
            Me.myManager.sTag4 = value
        End Set
    End Property
    Public Property Tag5() As String
        Get
            Return Me.myManager.sTag5
        End Get
        Set(ByVal value As String)
            Me.myManager.sTag5 = value
        End Set
    End Property
    Public Property ListenerName() As String
        Get
            With myManager : Return .ListenerName : End With
        End Get
        Friend Set(ByVal value As String)
            myManager.ListenerName = value
        End Set
    End Property
    ''' <summary>
    ''' Reads always return an empty string, and assignments are discarded.
    ''' </summary>
    Friend Property VendorPath() As String
        Get
            Return ""
        End Get
        Set(ByVal Value As String)
        End Set
    End Property
    ''' <summary>
    ''' myState is captured before StopServer so that ListenerStopped reports the state the listener
    ''' was in, for example Listening, rather than the ListenerIDLE it has just been set to.
    ''' </summary>
    Public Function StopListener(Optional ByVal strErrorMessage As String = "") As Boolean
        Dim myState As HL7ListenerState
        Try
            myState = Me.ListenerState 'Remember where we were
            ' With no controller there is nothing to stop; the event reports ListenerIDLE and the
            ' call still returns True.
            If MyListener Is Nothing Then
                RaiseEvent ListenerStopped(ListenerID, strErrorMessage, HL7ListenerState.ListenerIDLE)
                SetError(strErrorMessage)
                Return True
            End If
            With MyListener
                .StopServer()
                Me.myManager.CurrentState = HL7ListenerState.ListenerIDLE
            End With
            ' With the default empty message this clears any earlier error, so a normal stop
            ' leaves IsError False.
            SetError(strErrorMessage)
            RaiseEvent ListenerStopped(ListenerID, strErrorMessage, myState)
            ' Releasing the controller lets Start create a fresh one, and the idle check there
            ' passes because CurrentState was reset above.
            MyListener = Nothing
            Return True
        Catch xx As Exception
            SetError(xx.ToString)
            RaiseEvent ListenerStopped(ListenerID, LastError, HL7ListenerState.ListenerError)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Checks run in this order: registration, then port, then state. The first failure sets
    ''' LastError and returns False without touching any socket.
    ''' </summary>
    Public Function Start() As Boolean
        Try
            If Not IsRegistered Then SetError("Components must be registered with either a DEMO or RUNTIME license. See the product documentation for instructions about how to create licenses!") : Return False
            If Not ValidPortNumber(myManager.PortNumber) Then SetError("Invalid Port Number") : Return False
            If myManager.CurrentState <> HL7ListenerState.ListenerIDLE Then SetError("The HL7 Listener object is not idle") : Return False
            'Try to Bind to Port #. Dont start an Invalid Port
            MyListener = New HL7SocketController(myManager.PortNumber, Me)
            ' A False from the controller's Start leaves CurrentState at ListenerIDLE, so a later
            ' Start call can try again.
            If Not MyListener.Start() Then SetError("Error binding to port #" & CStr(myManager.PortNumber)) : Return False
            myManager.CurrentState = HL7ListenerState.Listening
            RaiseEvent ListenerStarted(ListenerID)
            Return True
        Catch xx As Exception
            SetError(xx.ToString)
            MyListener = Nothing
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Resolves this machine's name and keeps every address that is not IPv6, keyed by its text
    ''' form so the list comes back sorted. Any failure, including a duplicate key in
    ''' SortedList.Add, records the message and returns Nothing.
    ''' </summary>
    Public Function MyIPV4Addresses() As SortedList
        Try
            Dim oList As New SortedList
            ClearErrors()
            For Each i As IPAddress In Dns.GetHostAddresses(My.Computer.Name)
                If Not i.AddressFamily = Net.Sockets.AddressFamily.InterNetworkV6 Then oList.Add(i.ToString, i)
            Next
            Return oList
        Catch ex As Exception
            SetError(ex.Message)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Same as MyIPV4Addresses, but keeps only IPv6 addresses.
    ''' </summary>
    Public Function MyIPV6Addresses() As SortedList
        Try
            Dim oList As New SortedList
            ClearErrors()
            For Each i As IPAddress In Dns.GetHostAddresses(My.Computer.Name)
                If i.AddressFamily = Net.Sockets.AddressFamily.InterNetworkV6 Then oList.Add(i.ToString, i)
            Next
            Return oList
        Catch ex As Exception
            SetError(ex.Message)
            Return Nothing
        End Try
    End Function
    Friend ReadOnly Property DefaultIPV4Address() As String
        Get
            Return Me.myManager.sDefaultIPV4Address
        End Get
    End Property
    Public Function ClearErrors() As Boolean
        SetError("")
        Return True
    End Function
    ''' <summary>
    ''' An empty message clears IsError and any other text sets it, so SetError("") and ClearErrors
    ''' perform the same reset.
    ''' </summary>
    Friend Sub SetError(ByVal strErrorMessage As String)
        With myManager
            .blnIsError = (strErrorMessage.Length <> 0)
            .strLastError = strErrorMessage
        End With
    End Sub
    ''' <summary>
    ''' strReply passes ByRef through the event, so a subscriber's reply returns to the controller.
    ''' If it is still Nothing, Length throws and the empty catch skips ReplySent.
    ''' </summary>
    Private Sub MyListener_onBinaryDataArrival(ByVal SocketID As String, ByVal SocketData() As Byte, ByVal BufferSize As Integer, ByRef strReply As String) Handles MyListener.onBinaryDataArrival
        RaiseEvent BinaryDataArrival(ListenerID, SocketData, BufferSize, strReply)
        Try
            If strReply.Length > 0 Then RaiseEvent ReplySent(ListenerID, strReply)
        Catch ex As Exception
        End Try
    End Sub
    Private Sub MyListener_onConnectionAccept(ByVal SocketID As String) Handles MyListener.onConnectionAccept
        RaiseEvent ConnectionAccepted(ListenerID)
    End Sub
    ''' <summary>
    ''' Same reply flow as the binary handler, applied to text data.
    ''' </summary>
    Private Sub MyListener_onDataArrival(ByVal SocketID As String, ByVal SocketData As String, ByRef strReply As String) Handles MyListener.onDataArrival
        RaiseEvent DataArrival(ListenerID, SocketData, strReply)
        Try
            If strReply.Length > 0 Then RaiseEvent ReplySent(ListenerID, strReply)
        Catch ex As Exception
        End Try
    End Sub
    ''' <summary>
    ''' Builds a 19-character ID from a 14-digit local timestamp followed by a 5-digit counter. The
    ''' counter is incremented first, so the first call ends in 00001. After 99999 it wraps to 0, so
    ''' the next ID ends in 00000. As a Static local, the counter is kept per instance.
    ''' </summary>
    Private Function MakeControlID() As String
        Static lngHL7ID As Long
        Dim sResult As String = Date.Now.ToString("yyyyMMddHHmmss")
        lngHL7ID += 1
        If lngHL7ID > 99999 Then lngHL7ID = 0
        sResult &= lngHL7ID.ToString.PadLeft(5, "0"c)
        Return sResult
    End Function
    ''' <summary>
    ''' Applies the same framing, default AA acknowledgement and build steps as the arrival handler,
    ''' then adds BuildThisCallBack. Any exception returns Nothing rather than a partly built
    ''' object.
    ''' </summary>
    Friend Function MakeHL7MessageObject(ByVal sHL7Message As String) As ListenerHL7Message
        Try
            Dim oMessage As New ListenerHL7Message
            oMessage.ListenerProfileID = ListenerUserID
            oMessage.BOM = BOM
            oMessage.EOM = EOM
            oMessage.SegmentDelimiter = SegmentDelimiter
            oMessage.ThisHL7Message = sHL7Message
            oMessage.SendThisAcknowledgement = True
            ' BuildThisAcknowledgement runs only if populating the AA acknowledgement left no
            ' error on the message; otherwise it is skipped.
            oMessage.PopulateAcknowledgment("", "AA", "")
            If Not oMessage.IsError Then oMessage.BuildThisAcknowledgement()
            oMessage.BuildThisCallBack()
            Return oMessage
        Catch ex As Exception
            Return Nothing
        End Try
    End Function
    Private Sub MyListener_onHL7MessageArrival(ByVal SocketID As String, ByVal SocketData As String, ByRef strReply As String) Handles MyListener.onHL7MessageArrival
        Try
            Dim oHL7Message As New ListenerHL7Message, sTest As String
            oHL7Message.ListenerProfileID = ListenerUserID
            ' With the default one-character BOM this takes the first 4 characters, and the data
            ' counts as HL7 only if they equal the BOM followed by MSH, ignoring case. Otherwise,
            ' HL7ErrorPacket subscribers may supply the reply.
            sTest = oVB.Left(SocketData, BOM.Length + 3)
            If sTest.ToUpper <> (BOM & "MSH").ToUpper Then
                RaiseEvent HL7ErrorPacket(ListenerID, SocketData, strReply)
            Else 'Process this HL7 Message
                'Perform Basic Message Processing Here
                oHL7Message.BOM = BOM
                ' Framing values come from this listener, so the parsed message and its
                ' acknowledgement use the same delimiters.
                oHL7Message.EOM = EOM
                oHL7Message.SegmentDelimiter = SegmentDelimiter
                oHL7Message.ThisHL7Message = SocketData
                oHL7Message.SendThisAcknowledgement = True
                oHL7Message.PopulateAcknowledgment("", "AA", "")
                If Not oHL7Message.IsError Then oHL7Message.BuildThisAcknowledgement()
                ' Subscribers run before the counting below, so the counters reflect any change
                ' they made to the acknowledgement code or to SendThisAcknowledgement.
                RaiseEvent HL7MessageReceived(ListenerID, oHL7Message) ' the supervisor must use this event to modify the acknowledgement
                With myManager : .lngMessagesReceived += 1 : End With
                If oHL7Message.SendThisAcknowledgement Then
                    ' Only the code AA counts as an acknowledgement; any other code counts as a
                    ' NAK.
                    If oHL7Message.ACKMSA_AcknowledgementCode = "AA" Then myManager.lngAcksSent += 1 Else myManager.lngNAKsSent += 1
                Else
                    myManager.lngNoAckSent += 1
                End If
                'This BLOCK of code will remain if ADVANCED listener is NOT purchased
                '--------------------------------------------------------------------
                If oHL7Message.StopListenerFlag Then StopListener("Stopped by remote services") : oHL7Message.SendThisAcknowledgement = False : Exit Sub
                'End Block
                '--------------------------------------------------------------------------------
                If oHL7Message.SendThisAcknowledgement And oHL7Message.ThisAcknowledgement.Length > 0 Then
                    ' A reply is set only when an acknowledgement is still requested and not
                    ' empty. The StopListenerFlag branch exits before this point, so a listener
                    ' that is stopping sends no reply. Any exception in this handler is swallowed,
                    ' leaving strReply as it was passed in.
                    strReply = oHL7Message.ThisAcknowledgement
                    RaiseEvent HL7ReplySent(ListenerID, strReply)
                End If
            End If
        Catch ex As Exception
        End Try
    End Sub
    ''' <summary>
    ''' Relays the controller's forwarding notice with this listener's GUID in place of the socket
    ''' ID; exceptions from subscribers are swallowed.
    ''' </summary>
    Private Sub MyListener_onHL7MessageForwarded(ByVal SocketID As String, ByVal oMessage As ListenerHL7Message, ByVal sToIP As String, ByVal nToPort As Integer) Handles MyListener.onHL7MessageForwarded
        Try
            RaiseEvent HL7MessageForwarded(ListenerID, oMessage, sToIP, nToPort)
        Catch ex As Exception
        End Try
    End Sub
    ''' <summary>
    ''' Like ConnectionAccepted, this carries the listener GUID rather than the socket ID, so
    ''' subscribers cannot tell individual connections apart.
    ''' </summary>
    Private Sub MyListener_onSocketDisconnected(ByVal SocketID As String) Handles MyListener.onSocketDisconnected
        RaiseEvent ConnectionEnded(ListenerID)
    End Sub
#End Region
#Region " SUBS AND FUNCTIONS"
    ''' <summary>
    ''' Creates a listener with a new GUID but no activation, so Start fails until activation
    ''' succeeds; strPROXYPING stays Nothing here.
    ''' </summary>
    Public Sub New()
        myManager.MyGUID = modCreateGuid()
    End Sub
    Friend Sub New(ByVal objInternalActivationKey As Object)
        ' Builds strPROXYPING from three characters of code 2, the text PING, then three
        ' characters of code 3.
        strPROXYPING = "".PadLeft(3, Convert.ToChar(2)) & "PING"
        strPROXYPING &= "".PadLeft(3, Convert.ToChar(3))
        myManager.MyGUID = modCreateGuid()
        ' A failed activation does not throw; it only records an error, which the next Start call
        ' overwrites with its own registration error.
        If Not _InternalActions(objInternalActivationKey) Then SetError("Internal Access Failed. Contact Customer Service")
    End Sub
#End Region
    ''' <summary>
    ''' Assigned only by the Friend constructor.
    ''' </summary>
    Friend strPROXYPING As String
End Class
