' Sends HL7 messages or ping probes to a router over a SimpleClient connection and reports whether
' the router acknowledged them. Each send strips any outer MessageBOM/MessageEOM framing, requires
' the text to start with MSH and rewraps it in the BOM/EOM markers. It then opens a fresh client,
' sends, waits for one reply and compares it with SuccessACK; for a ping the reply must be the
' ping text echoed back. The local variant tries this computer's own IPv4 addresses and the remote
' variant a given address, and both remember the address that last worked in strLastIPConnected.
' Failures are recorded by SetError and read back through IsError and LastError, and a
' WaitingForResponse handler can cancel the wait.
Namespace Net2010
    Public Class RouterProxy
        ''' <summary>
        ''' A new client is created for every send and set to Nothing once the exchange ends;
        ''' WithEvents routes its wait callbacks to oRouter_WaitingForDataPacket.
        ''' </summary>
        Dim WithEvents oRouter As SimpleClient
        ''' <summary>
        ''' strBOM and strEOM frame outgoing payloads and are set in the constructor; strInternalBOM
        ''' and strInternalEOM hold the framing that is stripped from caller input.
        ''' </summary>
        Dim strBOM As String = ""
        Dim strEOM As String = ""
        Dim strInternalBOM As String = ""
        Dim strInternalEOM As String = ""
        Dim strLastError As String = ""
        ''' <summary>
        ''' Holds this computer's IPv4 addresses for local sends; several failure paths clear it, so
        ''' the next local send reads the addresses again.
        ''' </summary>
        Dim LocalIPList As System.Collections.SortedList
        Dim blnIsError As Boolean = False
        ''' <summary>
        ''' Reset to False at the start of every send and set through the WaitingForResponse handler
        ''' to stop waiting for a reply.
        ''' </summary>
        Dim blnCancelProxy As Boolean = False
        Dim intPortNumber As Integer = 0
        Dim nConnectionTimeout As Double = 300
        Dim strLastIPConnected As String = ""
        Public Event HL7MessageSent(ByVal sProfileID As String, ByVal strHL7Message As String)
        Public Event WaitingForResponse(ByVal sProfileID As String, ByRef blnCancelWaiting As Boolean)
        Property ConnectionTimeOut() As Double
            Get
                Return nConnectionTimeout
            End Get
            Set(ByVal Value As Double)
                ' Values below 1, including 0 and negative numbers, throw and leave the stored
                ' timeout unchanged.
                If Value < 1 Then Throw New Exception("Invalid Connection Timeout")
                nConnectionTimeout = Value
            End Set
        End Property
        Public Sub New()
            ' Outgoing markers are three character-2s before each payload and three character-3s
            ' after it; MessageBOM and MessageEOM hold the single start character and the
            ' two-character end sequence that are removed from caller input.
            strBOM = "".PadLeft(3, Convert.ToChar(2))
            strEOM = "".PadLeft(3, Convert.ToChar(3))
            MessageBOM = Chr(11)
            MessageEOM = Chr(28) & vbCr

        End Sub

        ''' <summary>
        ''' Returns the same value as RouterID; it is passed as the client's ObjectID and as the
        ''' profile ID in both events.
        ''' </summary>
        Private Property ProfileID() As String
            Get
                Return strRouterID
            End Get
            Set(ByVal value As String)
                RouterID = value
            End Set
        End Property
        Friend Property RouterID() As String
            Get
                Return strRouterID
            End Get
            Set(ByVal Value As String)
                strRouterID = Value
            End Set
        End Property

        ''' <summary>
        ''' Uses a temporary SimpleClient only for its address list; on failure it records the error
        ''' and returns Nothing, without clearing earlier errors first.
        ''' </summary>
        ReadOnly Property MyComputerIPAddresses() As System.Collections.SortedList
            Get
                Try
                    Dim client As New SYREVEX.SimpleClient
                    Dim oList As System.Collections.SortedList = client.MyIPV4Addresses()
                    client = Nothing
                    Return oList
                Catch ex As Exception
                    Me.SetError(ex.Message)
                    Return Nothing
                End Try
            End Get
        End Property
        ReadOnly Property LastConnectedToIP() As String
            Get
                Return strLastIPConnected
            End Get
        End Property
        ''' <summary>
        ''' Pings over the local-address path. The ping frame replaces any message, and success
        ''' means the router sent back the same text.
        ''' </summary>
        Public Function PingTheRouter(ByVal nPortNumber As Integer) As Boolean
            Try
                ClearErrors()
                Return _SendHL7MessageLocal(nPortNumber, Me._ProxyPingData(), True)
            Catch ex As Exception
                Me.SetError(ex.Message)
                Return False
            End Try
        End Function
        Public Function PingTheRouter(ByVal strSendToIP As String, ByVal nPortNumber As Integer) As Boolean
            Try
                ClearErrors()
                Return _SendHL7MessageRemote(strSendToIP, nPortNumber, _ProxyPingData(), True)
            Catch ex As Exception
                Me.SetError(ex.Message)
                Return False
            End Try
        End Function
        ''' <summary>
        ''' Each public send clears old errors first, so IsError and LastError describe only this
        ''' call; an exception that escapes the private method is also caught here.
        ''' </summary>
        Public Function SendHL7Message(ByVal nPortNumber As Integer, ByVal strHL7Message As String) As Boolean
            Try
                ClearErrors()
                Return _SendHL7MessageLocal(nPortNumber, strHL7Message, False)
            Catch ex As Exception
                Me.SetError(ex.Message)
                Return False
            End Try
        End Function
        Public Function SendHL7Message(ByVal strSendToIp As String, ByVal nPortNumber As Integer, ByVal strHL7Message As String) As Boolean
            Try
                ClearErrors()
                Return _SendHL7MessageRemote(strSendToIp, nPortNumber, strHL7Message, False)
            Catch ex As Exception
                Me.SetError(ex.Message)
                Return False
            End Try
        End Function
        Private Function IsValidIP(ByVal strIPAddress As String) As Boolean
            Try
                Dim strSplit() As String = Split(strIPAddress, ".")
                Dim nLen As Integer = UBound(strSplit)
                Dim nCurrentPosition As Integer
                Dim intValue As Integer = 0
                If nLen <> 3 Then Return False
                For nCurrentPosition = 0 To UBound(strSplit)
                    intValue = CInt(strSplit(nCurrentPosition))
                    If intValue < 0 Or intValue > 255 Then Return False
                Next
                Return True
            Catch ex As Exception
                Return False
            End Try
        End Function
        Private Function _SendHL7MessageRemote(ByVal strSendToIp As String, ByVal intPortNumber As Integer, ByVal strHL7Message As String, Optional ByVal blnIsAPing As Boolean = False) As Boolean
            Try
                Dim nExamine As Integer
                Dim blnValidConnection As Boolean = False
                ' The minimum length of 20 is checked on the raw text before any framing is
                ' removed, and the check is skipped for pings.
                Dim strData As String = strHL7Message
                blnCancelProxy = False
                If blnIsAPing = False Then
                    If Len(strData) < 20 Then
                        SetError("Invalid HL7 Message")
                        Return False
                    End If
                End If
                If IsValidIP(strSendToIp) = False Then
                    SetError("Invalid destination IP address!")
                    Return False
                End If
                ' ValidPortNumber is checked only after the address passes IsValidIP.
                If ValidPortNumber(intPortNumber) = False Then
                    SetError("Invalid port number.")
                    Return False
                End If
                If blnIsAPing = False Then
                    ' Example: Chr(11) & "MSH|..." & Chr(28) & vbCr has its start marker at
                    ' position 1, so the text from position 2 is kept; the text is then cut at the
                    ' last end sequence, leaving MSH|... . Any text before the first start marker
                    ' or after the last end sequence is dropped as well.
                    nExamine = InStr(strData, MessageBOM)
                    If nExamine > 0 Then
                        strData = Mid(strData, nExamine + Len(MessageBOM))
                    End If
                    nExamine = InStrRev(strData, MessageEOM)
                    If nExamine > 0 Then
                        strData = Left(strData, nExamine - 1)
                    End If
                    If Left(strData, 3).ToUpper <> "MSH" Then
                        SetError("Invalid HL7 message. Must begin with MSH")
                        Return False
                    End If
                    ' The frame sent is BOM, then the bare message, then EOM; SuccessACK uses the
                    ' same markers around OK.
                    strData = BOM & strData & EOM
                Else
                    strData = _ProxyPingData()
                End If
                ClearErrors()
                ' A client left over from an earlier call is disconnected and dropped, so each
                ' send uses a new connection.
                If Not (oRouter Is Nothing) Then
                    Try
                        oRouter.Disconnect()
                    Catch ex As Exception

                    End Try
                    oRouter = Nothing
                End If
                oRouter = New SimpleClient
                oRouter._InternalActions(modInternalUseOnly.ActivationKey)
                oRouter.ConnectionTimeOut = ConnectionTimeOut
                oRouter.ObjectID = ProfileID
                ' This replaces the ConnectionTimeOut value assigned two lines above, so this
                ' client uses 1000.
                oRouter.ConnectionTimeOut = 1000
                ' A remembered address is kept only when it equals the requested one; a different
                ' destination clears it, and the Else branch then connects to strSendToIp.
                If Len(strLastIPConnected) > 0 Then
                    Try
                        If strLastIPConnected <> strSendToIp Then
                            strLastIPConnected = ""
                        End If
                    Catch ex As Exception
                        strLastIPConnected = ""
                    End Try
                End If
                ' If we have a successful connection to an IP Address last time, lets keep 
                ' using it until it fails!
                If Len(strLastIPConnected) > 0 Then
                    ' Try to reconnect back to what worked last time.
                    If Not oRouter.OpenConnection(strLastIPConnected, intPortNumber) Then
                        ' On failure the remembered address is forgotten, so the next call goes
                        ' through the Else branch.
                        SetError("Connection failed to IP: " & strLastIPConnected & ":" & intPortNumber.ToString())
                        strLastIPConnected = ""
                        oRouter.Disconnect()
                        oRouter = Nothing
                        ' Clearing LocalIPList here affects only later local sends, which read the
                        ' address list again.
                        LocalIPList = Nothing
                        GC.Collect()
                        Return False
                    Else
                        blnValidConnection = True
                    End If
                Else
                    ' The address is recorded before the attempt and cleared again on failure, so
                    ' it stays set only after a connection opens.
                    strLastIPConnected = strSendToIp
                    If Not oRouter.OpenConnection(strLastIPConnected, intPortNumber) Then
                        SetError("Connection failed to IP: " & strLastIPConnected & ":" & intPortNumber.ToString())
                        strLastIPConnected = ""
                        oRouter.Disconnect()
                        oRouter = Nothing
                        LocalIPList = Nothing
                        GC.Collect()
                        Return False
                    Else
                        blnValidConnection = True
                    End If
                    If blnValidConnection = False Then
                        SetError("Error connecting to Remote Host: " & strSendToIp & ":" & intPortNumber.ToString())
                        oRouter = Nothing
                        LocalIPList = Nothing
                        strLastIPConnected = ""
                        Return False
                    End If
                End If
                With oRouter
                    .LastDataPacket = ""
                    If .SendData(strData) = False Then
                        .Disconnect()
                        oRouter = Nothing
                        SetError("Error sending data to " & strLastIPConnected & ":" & intPortNumber.ToString())
                        Return False
                    End If
                    ' WaitForDataPacket returns False both on timeout and on cancel;
                    ' blnCancelProxy tells the two apart because the wait callback copies it into
                    ' the client's cancel flag.
                    If .WaitForDataPacket(2000) = False Then
                        If blnCancelProxy Then
                            Me.SetError("Cancelled waiting for Acknowledgement from remote host")
                            .Disconnect()
                            oRouter = Nothing
                            Return False
                        Else
                            Me.SetError("Timed out waiting for remote host acknowledgement")
                            .Disconnect()
                            oRouter = Nothing
                            Return False
                        End If
                    End If
                    If blnIsAPing = False Then
                        ' The reply must equal BOM & "OK" & EOM exactly; any other packet,
                        ' including the FailedACK text, counts as a failure.
                        If .LastDataPacket <> SuccessACK() Then
                            Me.SetError("The Ultraport Router Returned a failed acknowledgement!")
                            .Disconnect()
                            oRouter = Nothing
                            Return False
                        End If
                    Else
                        ' For a ping, strData holds the ping frame, so the router must echo it
                        ' back unchanged.
                        If .LastDataPacket <> strData Then
                            Me.SetError("The Ultraport Router Returned a failed PING acknowledgement!")
                            .Disconnect()
                            oRouter = Nothing
                            Return False
                        End If
                    End If
                    .Disconnect()
                    oRouter = Nothing
                End With
                ' HL7MessageSent carries the caller's original text, framing included, not the
                ' rewrapped frame.
                If blnIsAPing = False Then
                    RaiseEvent HL7MessageSent(Me.ProfileID, strHL7Message)
                End If
                ' A successful send returns only after about 50 more milliseconds have passed.
                ForceWait50()
                Return True
            Catch ex As Exception
                Me.SetError(ex.Message)
                ' After an unexpected exception this disconnects the client if it is still
                ' connected, then drops the client and the address list; errors during this
                ' cleanup are ignored, so the original message stays in LastError.
                Try
                    If oRouter Is Nothing = False Then
                        If oRouter.Connected = True Then
                            oRouter.Disconnect()
                        End If
                        oRouter = Nothing
                    End If
                Catch ex2 As Exception

                End Try
                LocalIPList = Nothing
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Sleeps in 1 ms steps until 100 ms after its start have passed, measured against
        ''' Date.Now.
        ''' </summary>
        Private Sub _ForceWait100()
            Try
                Dim dtForceThreadWaitTime As Date = Date.Now.AddMilliseconds(100)
                Do While DateTime.Now < dtForceThreadWaitTime
                    System.Threading.Thread.Sleep(1)
                Loop
            Catch ex As Exception

            End Try
        End Sub
        ''' <summary>
        ''' Runs _ForceWait100 on a background thread and polls until that thread ends, so the
        ''' caller is blocked for about 100 ms; it returns False only if creating or starting the
        ''' thread throws.
        ''' </summary>
        Private Function ForceWait100() As Boolean
            Try
                Dim oWaitThread As System.Threading.Thread
                oWaitThread = New System.Threading.Thread(AddressOf Me._ForceWait100)
                oWaitThread.IsBackground = True
                oWaitThread.Start()
                Do While oWaitThread.IsAlive = True
                    System.Threading.Thread.Sleep(1)
                Loop
                oWaitThread = Nothing
                Return True
            Catch ex As Exception
                Return False
            End Try
        End Function

        Private Sub _ForceWait50()
            Try
                Dim dtForceThreadWaitTime As Date = Date.Now.AddMilliseconds(50)
                Do While DateTime.Now < dtForceThreadWaitTime
                    System.Threading.Thread.Sleep(1)
                Loop
            Catch ex As Exception

            End Try
        End Sub
        ''' <summary>
        ''' Works like ForceWait100 but waits about 50 ms, through _ForceWait50.
        ''' </summary>
        Private Function ForceWait50() As Boolean
            Try
                Dim oWaitThread As System.Threading.Thread
                oWaitThread = New System.Threading.Thread(AddressOf Me._ForceWait50)
                oWaitThread.IsBackground = True
                oWaitThread.Start()
                Do While oWaitThread.IsAlive = True
                    System.Threading.Thread.Sleep(1)
                Loop
                oWaitThread = Nothing
                Return True
            Catch ex As Exception
                Return False
            End Try
        End Function
        Private Function _SendHL7MessageLocal(ByVal intPortNumber As Integer, ByVal strHL7Message As String, Optional ByVal blnIsAPing As Boolean = False) As Boolean
            Try
                Dim nExamine As Integer
                Dim blnValidConnection As Boolean = False
                Dim strData As String = strHL7Message
                blnCancelProxy = False
                If blnIsAPing = False Then
                    If Len(strData) < 20 Then
                        SetError("Invalid HL7 Message")
                        Return False
                    End If
                End If
                If ValidPortNumber(intPortNumber) = False Then
                    SetError("Invalid port number.")
                    Return False
                End If
                If blnIsAPing = False Then
                    nExamine = InStr(strData, MessageBOM)
                    If nExamine > 0 Then
                        strData = Mid(strData, nExamine + Len(MessageBOM))
                    End If
                    nExamine = InStrRev(strData, MessageEOM)
                    If nExamine > 0 Then
                        strData = Left(strData, nExamine - 1)
                    End If
                    If Left(strData, 3).ToUpper <> "MSH" Then
                        SetError("Invalid HL7 message. Must begin with MSH")
                        Return False
                    End If
                    strData = BOM & strData & EOM
                Else
                    strData = _ProxyPingData()
                End If
                ClearErrors()
                If Not (oRouter Is Nothing) Then
                    Try
                        oRouter.Disconnect()
                    Catch ex As Exception

                    End Try
                    oRouter = Nothing
                End If
                oRouter = New SimpleClient
                oRouter._InternalActions(modInternalUseOnly.ActivationKey)
                oRouter.ConnectionTimeOut = ConnectionTimeOut
                oRouter.ObjectID = ProfileID
                oRouter.ConnectionTimeOut = 1000
                ' The address list is read once and reused across local sends until a failure path
                ' clears it.
                If LocalIPList Is Nothing Then
                    LocalIPList = oRouter.MyIPV4Addresses()
                End If
                If Len(strLastIPConnected) > 0 Then
                    Try
                        Dim strExist As String = CStr(LocalIPList.Item(strLastIPConnected))
                        If Len(strExist) = 0 Then
                            strLastIPConnected = ""
                        End If
                    Catch ex As Exception
                        strLastIPConnected = ""
                    End Try
                End If
                ' If we have a successful connection to an IP Address last time, lets keep 
                ' using it until it fails!
                If Len(strLastIPConnected) > 0 Then
                    ' Try to reconnect back to what worked last time.
                    If Not oRouter.OpenConnection(strLastIPConnected, intPortNumber) Then
                        ' With only one local address there is nothing else to try; with more, the
                        ' client is dropped and the loop below retries every address, including
                        ' the one that just failed.
                        If LocalIPList.Count = 1 Then
                            ' This is a single IP computer. adapters failed, get out of here
                            SetError("Connection failed to IP: " & strLastIPConnected & ":" & intPortNumber.ToString())
                            strLastIPConnected = ""
                            oRouter.Disconnect()
                            oRouter = Nothing
                            LocalIPList = Nothing
                            GC.Collect()
                            Return False
                        End If
                        oRouter.Disconnect()
                        oRouter = Nothing
                    Else
                        blnValidConnection = True
                    End If
                End If
                If blnValidConnection = False Then
                    Dim strLocalIPAddress As String
                    ' Tries the addresses in the list's sorted order and keeps the first one that
                    ' opens; clients created here keep the ConnectionTimeOut property value and do
                    ' not get the 1000 override.
                    For nExamine = 0 To LocalIPList.Count - 1
                        oRouter = New SimpleClient
                        oRouter._InternalActions(modInternalUseOnly.ActivationKey)
                        oRouter.ConnectionTimeOut = ConnectionTimeOut
                        oRouter.ObjectID = ProfileID
                        ' GetByIndex reads the value, whereas the check above looks up the
                        ' remembered address by key.
                        strLocalIPAddress = LocalIPList.GetByIndex(nExamine).ToString()
                        If oRouter.OpenConnection(strLocalIPAddress, intPortNumber) Then
                            blnValidConnection = True
                            strLastIPConnected = strLocalIPAddress
                            Exit For
                        End If
                        oRouter = Nothing
                        ' Not a valid connection
                    Next
                    If blnValidConnection = False Then
                        SetError("Error connecting to LocalHost:" & intPortNumber.ToString())
                        oRouter = Nothing
                        LocalIPList = Nothing
                        Return False
                    End If
                End If
                With oRouter
                    .LastDataPacket = ""
                    If .SendData(strData) = False Then
                        .Disconnect()
                        oRouter = Nothing
                        SetError("Error sending data to " & strLastIPConnected & ":" & intPortNumber.ToString())
                        Return False
                    End If
                    ' Local sends pass 5000 here, while remote sends pass 2000.
                    If .WaitForDataPacket(5000) = False Then
                        If blnCancelProxy Then
                            SetError("Cancelled waiting for Acknowledgement from remote host")
                            .Disconnect()
                            oRouter = Nothing
                            Return False
                        Else
                            SetError("Timed out waiting for remote host acknowledgement")
                            .Disconnect()
                            oRouter = Nothing
                            Return False
                        End If
                    End If
                    If blnIsAPing = False Then
                        If .LastDataPacket <> SuccessACK() Then
                            Me.SetError("The Ultraport Router Returned a failed acknowledgement!")
                            .Disconnect()
                            oRouter = Nothing
                            Return False
                        End If
                    Else
                        If .LastDataPacket <> strData Then
                            Me.SetError("The Ultraport Router Returned a failed PING acknowledgement!")
                            .Disconnect()
                            oRouter = Nothing
                            Return False
                        End If
                    End If
                    .Disconnect()
                    oRouter = Nothing
                End With
                If blnIsAPing = False Then
                    RaiseEvent HL7MessageSent(Me.ProfileID, strHL7Message)
                End If
                ForceWait50()
                Return True
            Catch ex As Exception
                Me.SetError(ex.Message)
                Try
                    If oRouter Is Nothing = False Then
                        If oRouter.Connected = True Then
                            oRouter.Disconnect()
                        End If
                        oRouter = Nothing
                    End If
                Catch ex2 As Exception

                End Try
                LocalIPList = Nothing
                Return False
            End Try
        End Function

        ''' <summary>
        ''' An empty string clears the error state. Nothing makes Length throw, and the Catch then
        ''' records that exception's message with IsError set to True.
        ''' </summary>
        Private Sub SetError(ByVal strError As String)
            Try
                strLastError = strError
                If strLastError.Length = 0 Then
                    blnIsError = False
                Else
                    blnIsError = True
                End If
            Catch ex As Exception
                blnIsError = True
                strLastError = ex.Message()
            End Try
        End Sub
        Public Sub ClearErrors()
            Me.SetError("")
        End Sub
        Public ReadOnly Property IsError() As Boolean
            Get
                Return blnIsError
            End Get
        End Property
        Public ReadOnly Property LastError() As String
            Get
                Return strLastError
            End Get
        End Property

        ''' <summary>
        ''' Failure reply text in the same BOM/EOM framing as SuccessACK.
        ''' </summary>
        Friend ReadOnly Property FailedACK() As String
            Get
                Return BOM() & "FAILED" & EOM()
            End Get
        End Property
        Friend ReadOnly Property SuccessACK() As String
            Get
                Return BOM() & "OK" & EOM()
            End Get
        End Property
        ''' <summary>
        ''' The setter silently ignores values of length 0 or of length 5 and more, keeping the
        ''' previous value; the same 1-to-4 rule applies to MessageBOM, BOM and EOM.
        ''' </summary>
        Public Property MessageEOM() As String
            Get
                Return strInternalEOM
            End Get
            Set(ByVal value As String)
                Try
                    If Len(value) > 0 And Len(value) < 5 Then
                        strInternalEOM = value
                    End If
                Catch ex As Exception

                End Try

            End Set
        End Property
        Public Property MessageBOM() As String
            Get
                Return strInternalBOM
            End Get
            Set(ByVal value As String)
                Try
                    If Len(value) > 0 And Len(value) < 5 Then
                        strInternalBOM = value
                    End If
                Catch ex As Exception

                End Try

            End Set
        End Property
        Friend Property EOM() As String
            Get
                Return strEOM
            End Get
            Set(ByVal value As String)
                Try
                    If Len(value) > 0 And Len(value) < 5 Then
                        strEOM = value
                    End If
                Catch ex As Exception

                End Try

            End Set
        End Property
        Friend Property BOM() As String
            Get
                Return strBOM
            End Get
            Set(ByVal value As String)
                Try
                    If Len(value) > 0 And Len(value) < 5 Then
                        strBOM = value
                    End If
                Catch ex As Exception

                End Try

            End Set
        End Property
        ''' <summary>
        ''' The ping frame is BOM, then PING, then EOM; PingTheRouter sends it and expects it back
        ''' unchanged.
        ''' </summary>
        Friend ReadOnly Property _ProxyPingData() As String
            Get
                Return BOM() & "PING" & EOM()
            End Get
        End Property

        ''' <summary>
        ''' The tag properties only store values for the caller; nothing else in the class reads
        ''' them.
        ''' </summary>
        Public Property TagLong3() As Long
            Get
                Return _TagLong3
            End Get
            Set(ByVal Value As Long)
                _TagLong3 = Value
            End Set
        End Property
        Public Property TagLong2() As Long
            Get
                Return _TagLong2
            End Get
            Set(ByVal Value As Long)
                _TagLong2 = Value
            End Set
        End Property
        Public Property TagLong() As Long
            Get
                Return _TagLong1
            End Get
            Set(ByVal Value As Long)
                _TagLong1 = Value
            End Set
        End Property
        Public Property Tag3() As String
            Get
                Return _Tag3
            End Get
            Set(ByVal Value As String)
                _Tag3 = Value
            End Set
        End Property
        Public Property Tag2() As String
            Get
                Return _Tag2
            End Get
            Set(ByVal Value As String)
                _Tag2 = Value
            End Set
        End Property
        Public Property Tag() As String
            Get
                Return _Tag1
            End Get
            Set(ByVal Value As String)
                _Tag1 = Value
            End Set
        End Property
        Dim _Tabchr As String = Chr(9)
        Dim _Tag1 As String = ""
        Dim _Tag2 As String = ""
        Dim _Tag3 As String = ""
        Dim _TagLong1 As Long = 0
        Dim _TagLong2 As Long = 0
        Dim _TagLong3 As Long = 0
        ''' <summary>
        ''' Set once per instance by modAlraRixCommon.modCreateGuid and exposed through RouterID and
        ''' ProfileID.
        ''' </summary>
        Dim strRouterID As String = modAlraRixCommon.modCreateGuid()

        ''' <summary>
        ''' The client calls this while it waits for a reply. The WaitingForResponse handler may set
        ''' blnCancelProxy ByRef, and copying it into bCancelWaiting tells the client to stop
        ''' waiting.
        ''' </summary>
        Private Sub oRouter_WaitingForDataPacket(ByRef bCancelWaiting As Boolean) Handles oRouter.WaitingForDataPacket
            RaiseEvent WaitingForResponse(Me.ProfileID, blnCancelProxy)
            bCancelWaiting = blnCancelProxy
        End Sub
    End Class

End Namespace
