Option Strict Off
Option Explicit On

Imports System.Runtime.InteropServices
Imports System.Text
Imports System.Net.Sockets
Imports System.Net

''' <summary>
''' Wraps one TCP socket, either accepted by an HL7Listener or created for an outbound Connect, and
''' turns what it receives into events. Each event that takes strReply ByRef lets the handler return
''' text, and any non-empty text is sent back on the same socket.
''' </summary>
Friend Class EasyHL7Socket
    Private oParent As HL7Listener
    ''' <summary>
    ''' Chooses the framing. True means received text is buffered and split into BOM...EOM messages;
    ''' False means each received chunk is raised as it is. Only the constructor taking a parent
    ''' sets it, so the parameterless constructor leaves it False.
    ''' </summary>
    Private blnIsHL7Listener As Boolean = False

    Public Shadows Event socketDisconnected(ByVal SocketID As String)
    Public Shadows Event HL7ErrorPacket(ByVal SocketID As String, ByVal SocketData As String, ByRef strReply As String)

    Public Shadows Event HL7MessageArrival(ByVal SocketID As String, ByVal SocketData As String, ByRef strReply As String)

    Public Shadows Event socketClosingDataArrival(ByVal SocketID As String, ByVal SocketData As String)

    Public Shadows Event socketDataArrival(ByVal SocketID As String, ByVal SocketData As String, ByRef strReply As String)

    Public Shadows Event socketBinaryDataArrival(ByVal SocketID As String, ByVal SocketData As Byte(), ByVal BufferSize As Integer, ByRef strReply As String)

    Public Shadows Event socketConnected(ByVal SocketID As String)


    Public Event ReplySent(ByVal SocketID As String, ByVal ReplyData As String)

    Public Event HL7ReplySent(ByVal SocketID As String, ByVal HL7Reply As String)

    Public Event HL7MessageForwarded(ByVal SocketID As String, ByVal oMessage As ListenerHL7Message, ByVal sToIP As String, ByVal nToPort As Integer)

    Private m_LastActivity As Date
    Private m_SocketID As String
    Private m_tmpSocket As Socket
    ''' <summary>
    ''' Received text not yet consumed as a complete message. onDataArrival appends to it and
    ''' ProcessDataReceived trims it.
    ''' </summary>
    Private m_recBuffer As String = ""


    Public Sub New(ByVal tmp_Socket As Socket, ByVal tmp_SocketID As String, ByVal obParent As HL7Listener)

        oParent = obParent
        ' A native IP listener passes raw chunks straight through, so HL7 framing is turned off;
        ' any other parent gets framing.
        If obParent.IsNativeIPListener Then
            blnIsHL7Listener = False
        Else
            blnIsHL7Listener = True
        End If
        ' Starts the activity stamp one day in the past, so LastActivity reads as stale until the
        ' first send, connect or receive.
        m_LastActivity = oVB.DateAdd(DateInterval.Day, -1, oVB.MyNow())
        m_SocketID = tmp_SocketID
        m_tmpSocket = tmp_Socket
    End Sub

    ''' <summary>
    ''' Starts receiving on an accepted socket once its owner has wired the events, so that no
    ''' data arrives before it is handled.
    ''' </summary>
    Friend Sub StartReceiving()
        Dim tmp_StateObject As StateObject
        Dim workSocket As Socket

        workSocket = m_tmpSocket
        ' The buffer size comes from the parent's IP_PacketSize, so one receive returns at most
        ' that many bytes and a message may span several callbacks.
        tmp_StateObject = New StateObject(oParent.IP_PacketSize)
        tmp_StateObject.WorkSocket = workSocket

        workSocket.BeginReceive(tmp_StateObject.Buffer, 0, tmp_StateObject.BufferSize, SocketFlags.None, New System.AsyncCallback(AddressOf onDataArrival), tmp_StateObject)

    End Sub

    ''' <summary>
    ''' Outbound constructor: it sets no parent and no ID, and creates an unconnected IPv4 TCP
    ''' socket for Connect to use.
    ''' </summary>
    Public Sub New()
        m_LastActivity = oVB.DateAdd(DateInterval.Day, -1, oVB.MyNow())

        m_tmpSocket = New Socket _
            (AddressFamily.InterNetwork, SocketType.Stream, _
            ProtocolType.Tcp)
    End Sub


    Public Sub Send(ByVal tmp_Data As String)
        Dim bytData As Byte()
        Dim tmp_StateObject As StateObject
        Dim workSocket As Socket
        Try


            ' Encoding.Default is used here and in onDataArrival, so text goes out and comes back
            ' with the same code page. The StateObject only carries the socket to the callback;
            ' the bytes sent come from bytData.
            bytData = System.Text.Encoding.Default.GetBytes(tmp_Data)
            tmp_StateObject = New StateObject(bytData.Length + 2)

            m_LastActivity = oVB.MyNow()
            workSocket = m_tmpSocket
            tmp_StateObject.WorkSocket = workSocket

            ' Returns before the send finishes. Any exception raised while starting the send is
            ' caught and ignored, so the caller gets no failure signal.
            workSocket.BeginSend(bytData, 0, bytData.Length, SocketFlags.None, New System.AsyncCallback(AddressOf onSendComplete), tmp_StateObject)
        Catch ex As Exception
        End Try
    End Sub

    Public Function Close() As Boolean
        Try
            ' Ends both directions before closing. If either call throws, for example on an
            ' already closed socket, the result is False.
            m_tmpSocket.Shutdown(SocketShutdown.Both)
            m_tmpSocket.Close()
            Close = True
        Catch ex As Exception
            Close = False
        End Try


    End Function

    Public Sub Connect(ByVal hostIP As String, ByVal hostPort As Integer)
        Dim tmp_EndPoint As System.Net.IPEndPoint
        Dim workSocket As Socket
        ' IPAddress.Parse throws on text that is not an address. This line is outside the Try, so
        ' that exception reaches the caller; only BeginConnect errors are caught.
        tmp_EndPoint = New System.Net.IPEndPoint(System.Net.IPAddress.Parse(hostIP), hostPort)
        workSocket = m_tmpSocket

        Try
            ' The socket itself is the async state, so onConnectionComplete can call EndConnect on
            ' it.
            workSocket.BeginConnect(tmp_EndPoint, New System.AsyncCallback(AddressOf onConnectionComplete), workSocket)
            m_LastActivity = oVB.MyNow()
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Loops, taking each complete BOM...EOM message out of m_recBuffer and raising
    ''' HL7MessageArrival for it. It stops when there is no BOM, or when the EOM has not arrived
    ''' yet, which leaves the partial message for the next receive. Instr is 1-based and returns 0
    ''' when nothing is found.
    ''' </summary>
    Private Sub ProcessDataReceived()
        Dim lngBegin As Long
        Dim lngEnd As Long
        Dim strMessage As String
        Dim strReply As String

        Try
            strMessage = ""
            strReply = ""
            While 1 = 1
                strReply = ""

                lngBegin = oVB.Instr(m_recBuffer, oParent.BOM, clsVBWrapper.CompareMethod.CompMethodBinary)
                If lngBegin > 0 Then
                    ' The EOM search starts at the BOM position, so an EOM earlier in the buffer
                    ' is ignored.
                    lngEnd = oVB.Instr(lngBegin, m_recBuffer, oParent.EOM, clsVBWrapper.CompareMethod.CompMethodBinary)
                    If lngEnd > 1 Then
                        'EOM Found
                        strMessage = oVB.Mid(m_recBuffer, lngBegin, (lngEnd - lngBegin) + oVB.Len(oParent.EOM))
                        ' In proxy mode, a message equal to strPROXYPING is echoed back without
                        ' raising HL7MessageArrival. Every other message takes the same path as in
                        ' non-proxy mode.
                        If oParent.IsProxy Then
                            If strMessage = oParent.strPROXYPING Then
                                strReply = oParent.strPROXYPING
                                Me.Send(strReply)
                                RaiseEvent HL7ReplySent(m_SocketID, strReply)
                            Else
                                RaiseEvent HL7MessageArrival(m_SocketID, strMessage, strReply)
                                Try
                                    If strReply.Length > 0 Then
                                        Me.Send(strReply)
                                        RaiseEvent HL7ReplySent(m_SocketID, strReply)
                                    End If
                                Catch ex As Exception

                                End Try
                            End If
                        Else
                            RaiseEvent HL7MessageArrival(m_SocketID, strMessage, strReply)
                            Try
                                If strReply.Length > 0 Then
                                    Me.Send(strReply)
                                    RaiseEvent HL7ReplySent(m_SocketID, strReply)
                                End If
                            Catch ex As Exception

                            End Try
                        End If
                        ' Worked example: with the BOM at 3 and a 3-character EOM at 20, the
                        ' message is Mid(buf, 3, 20), which covers characters 3 to 22. The buffer
                        ' then keeps everything from character 23 on, and characters 1 and 2
                        ' before the BOM are dropped.
                        m_recBuffer = oVB.Mid(m_recBuffer, (lngEnd + oVB.Len(oParent.EOM)))
                        ' Leftover text longer than the BOM that contains no BOM can never start a
                        ' message, so it goes to HL7ErrorPacket and is discarded. Shorter leftover
                        ' text is kept in case it is the first part of a BOM split across reads.
                        If m_recBuffer.Length > oVB.Len(oParent.BOM) And oVB.Instr(1, m_recBuffer, oParent.BOM, clsVBWrapper.CompareMethod.CompMethodBinary) = 0 Then
                            RaiseEvent HL7ErrorPacket(m_SocketID, m_recBuffer, strReply)
                            m_recBuffer = ""
                            If strReply.Length > 0 Then
                                Me.Send(strReply)
                                RaiseEvent ReplySent(m_SocketID, strReply)
                            End If
                        End If
                    Else
                        'EOM Not Found (yet)
                        Exit While
                    End If
                ElseIf m_recBuffer.Length > 4096 Then
                    ' With no BOM and more than 4096 characters, only the tail is kept, so a BOM
                    ' split across reads can still be found. For a 5000-character buffer and a
                    ' 1-character BOM this is Mid(buf, 4995), which keeps the last 6 characters.
                    m_recBuffer = oVB.Mid(m_recBuffer, CLng(m_recBuffer.Length - (oParent.BOM.Length * 5)))
                    Exit While
                Else
                    Exit While
                End If
            End While
        Catch ex As Exception

        End Try

    End Sub
    'Data Arrives from Socket (Async)
    Private Sub onDataArrival(ByVal ar As IAsyncResult)
        Dim n As Integer
        Dim tmp_StateObject As StateObject
        Dim workSocket As Socket
        Dim strReply As String
        Dim strMessage As String
        Dim baMessage() As Byte

        Try


            tmp_StateObject = CType(ar.AsyncState, StateObject)
            workSocket = tmp_StateObject.WorkSocket
            strReply = ""

            ' A return of 0 means the peer has closed its side.
            n = workSocket.EndReceive(ar)
            If n > 0 Then
                ' If the parent is no longer Listening, the socket is closed and no further
                ' receive is posted, so the connection ends without raising socketDisconnected.
                If oParent.ListenerState <> HL7Listener.HL7ListenerState.Listening Then
                    ' they turned off the listener so we should bug off!
                    Try

                        workSocket.Shutdown(SocketShutdown.Both)
                        workSocket.Close()
                        Me.Close()
                        Exit Sub
                    Catch ex As Exception
                        Exit Sub
                    End Try
                End If

                m_LastActivity = oVB.MyNow()

                If blnIsHL7Listener Then
                    'HL7 Comm (we an simply check for EOM then pass packet)
                    Dim s As String

                    s = System.Text.Encoding.Default.GetString(tmp_StateObject.Buffer, 0, n)
                    m_recBuffer = m_recBuffer & s
                    ProcessDataReceived()
                Else
                    'Normal Socket Comm (Buffer Size is Unknown)
                    If oParent.ReceiveBinaryData Then
                        ' Copies exactly n bytes, because the shared buffer is reused by the next
                        ' receive.
                        ReDim baMessage(n - 1)
                        Array.Copy(tmp_StateObject.Buffer, baMessage, n)
                        RaiseEvent socketBinaryDataArrival(m_SocketID, baMessage, n, strReply)
                    Else
                        strMessage = System.Text.Encoding.Default.GetString(tmp_StateObject.Buffer, 0, n)
                        RaiseEvent socketDataArrival(m_SocketID, strMessage, strReply)
                    End If

                    If strReply.Length > 0 Then
                        Me.Send(strReply)
                        RaiseEvent ReplySent(m_SocketID, strReply)
                    End If
                End If


            Else

                'Socket closing
                'HL7 Comm.... Process Whatevers left
                If blnIsHL7Listener AndAlso m_recBuffer.Length > 0 Then
                    ' On close, an unterminated partial HL7 message is handed over rather than
                    ' dropped.
                    RaiseEvent socketClosingDataArrival(m_SocketID, m_recBuffer)
                End If
                m_recBuffer = ""
                RaiseEvent socketDisconnected(m_SocketID)
                Exit Sub

            End If

            ' Posts the next receive with the same StateObject and buffer. This chaining is the
            ' only thing that keeps reading going, so any path that leaves before this line stops
            ' the read loop.
            workSocket.BeginReceive(tmp_StateObject.Buffer, 0, tmp_StateObject.BufferSize, SocketFlags.None, New System.AsyncCallback(AddressOf onDataArrival), tmp_StateObject)


        Catch ex As Exception
            ' Any exception, including one thrown by an event handler during this callback, ends
            ' the read loop and is reported as a disconnect.
            RaiseEvent socketDisconnected(m_SocketID)
        End Try
    End Sub
    'Data Sent Complete (Async)
    Private Sub onSendComplete(ByVal ar As IAsyncResult)
        Dim tmp_StateObject As StateObject
        Dim workSocket As Socket

        tmp_StateObject = CType(ar.AsyncState, StateObject)
        workSocket = tmp_StateObject.WorkSocket
        Try
            ' Send failures are ignored, and the activity stamp is updated either way.
            workSocket.EndSend(ar)
        Catch ex As Exception
        End Try

        m_LastActivity = oVB.MyNow()
    End Sub
    'Connection Complete (Async)
    Private Sub onConnectionComplete(ByVal ar As IAsyncResult)
        Try
            ' Takes the socket back from the async state; it is the object Connect passed in.
            m_tmpSocket = CType(ar.AsyncState, Socket)
            m_tmpSocket.EndConnect(ar)
            m_LastActivity = oVB.MyNow()
            ' Passes the literal text "null" as the socket ID rather than m_SocketID.
            RaiseEvent socketConnected("null")
            'Begin the Data Arrival Loop

            Dim tmp_StateObject As StateObject
            Dim workSocket As Socket

            workSocket = m_tmpSocket
            ' The first receive of an outbound connection, built the same way as in
            ' StartReceiving.
            tmp_StateObject = New StateObject(oParent.IP_PacketSize)
            tmp_StateObject.WorkSocket = workSocket

            workSocket.BeginReceive(tmp_StateObject.Buffer, 0, tmp_StateObject.BufferSize, SocketFlags.None, New System.AsyncCallback(AddressOf onDataArrival), tmp_StateObject)
        Catch ex As Exception
            ' A refused connect, or a socket with no listener to receive for, ends here.
            RaiseEvent socketDisconnected(m_SocketID)
        End Try
    End Sub

    ''' <summary>
    ''' The time of the last send, completed send, connect attempt, connection or received data;
    ''' until then it is one day before construction.
    ''' </summary>
    Public ReadOnly Property LastActivity() As Date
        Get
            Return m_LastActivity
        End Get
    End Property

    Public ReadOnly Property SocketID() As String
        Get
            Return m_SocketID
        End Get
    End Property

End Class
