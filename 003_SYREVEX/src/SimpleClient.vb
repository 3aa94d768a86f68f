' Provides a TCP client that drives an AsyncSocket and gives it a mostly blocking surface.
' OpenConnection spins until the socket reports connected or ConnectionTimeOut elapses. SendData
' forwards text. WaitForDataPacket blocks until a data event has stored a packet in
' strLastDataPacket. Socket events are re-raised with this object's own ID (strRouterID, generated
' in the constructor and exposed as ObjectID) instead of the socket's ID. OpenConnection refuses
' to run until _InternalActions has accepted an activation value. Errors are recorded through
' SetError and read via IsError and LastError rather than thrown, except by the ConnectionTimeOut
' and IP_PacketSize setters.
Option Strict On
Option Explicit On

Imports System
Imports System.Collections
Imports System.Net
Imports System.Net.Sockets
Imports System.Threading

Imports System.IO.Ports

Friend Class SimpleClient

    Private WithEvents MySocket As AsyncSocket
    ''' <summary>
    ''' Set by each WaitForDataPacket call and read by the worker thread as its time limit in
    ''' milliseconds.
    ''' </summary>
    Private nMillisecondWait As Long = 100
    Private MyIPConnection As IPAddress
    Private MyPortNumber As Integer = 0

    Private blnIsError As Boolean = False
    ''' <summary>
    ''' Read as a millisecond count by OpenConnection's polling loop.
    ''' </summary>
    Private nConnectionTimeOut As Double = 300 '300 MilliSeconds
    Private nProcessTimeOut As Double = 500 '500 MilliSeconds
    Private strError As String = ""
    Private strRouterID As String = ""
    Private nPacketSize As Integer = 2048

    ''' <summary>
    ''' Not cleared automatically: callers must set LastDataPacket to "" before waiting for a new
    ''' reply, or WaitForDataPacket returns True at once with the old packet.
    ''' </summary>
    Private strLastDataPacket As String = "" 'Store the last Message returned
    Private strLastIPConnected As String = ""
    Private strTag1 As String = ""
    Private strTag2 As String = ""
    Private strTag3 As String = ""
    ''' <summary>
    ''' Checked by both OpenConnection overloads and set only by a successful _InternalActions call.
    ''' </summary>
    Private blnInternallyActivated As Boolean = False
    Private objTag As Object

    'If the handler sets bCancelWaiting to True, the waiting stops
    Event WaitingForDataPacket(ByRef bCancelWaiting As Boolean)

    Public Function _InternalActions(ByVal objProperties As Object) As Object

        ' In an instance method the Static counter persists per instance, so after three failures
        ' every later call is refused, even with a valid value.
        Static g As Long = 0

        ' Once activated, any argument returns True.
        If blnInternallyActivated Then Return True

        If g >= 3 Then
            SetError("System Integrity Violated. Contact Customer Service")
            Return False
        End If

        Try
            ' CDbl throws on a non-numeric argument, and the Catch counts that as a failed
            ' attempt, just like a rejected value.
            If VerifyActivationKey(CDbl(objProperties)) Then
                blnInternallyActivated = True
                Return True
            Else
                g += 1
                Return False
            End If
        Catch ex As Exception
            g += 1
            Return False
        End Try

    End Function


    Public Property TagObject() As Object
        Get
            Return objTag
        End Get
        Set(ByVal value As Object)
            objTag = value
        End Set
    End Property

    Public Property Tag1() As String
        Get
            Return strTag1
        End Get
        Set(ByVal value As String)
            strTag1 = value
        End Set
    End Property
    Public Property Tag2() As String
        Get
            Return strTag2
        End Get
        Set(ByVal value As String)
            strTag2 = value
        End Set
    End Property
    Public Property Tag3() As String
        Get
            Return strTag3
        End Get
        Set(ByVal value As String)
            strTag3 = value
        End Set
    End Property

    Public Property ObjectID() As String
        Get
            Return strRouterID
        End Get
        Set(ByVal value As String)
            strRouterID = value
        End Set
    End Property

    ''' <summary>
    ''' Runs on the worker thread started by WaitForDataPacket. It busy-polls until a packet is
    ''' stored, nMillisecondWait elapses, or a handler cancels. With the default 1000 ms,
    ''' WaitingForDataPacket fires about 50 times before the loop gives up.
    ''' </summary>
    Private Sub _WaitForDataPacket()

        Try

            Dim dtTime As DateTime = DateTime.Now

            ' Starting the next-event time at the start makes the first event fire on the very
            ' first pass.
            Dim dtNextEventTime As DateTime = dtTime

            Dim dtEndTime As DateTime = dtTime.AddMilliseconds(nMillisecondWait)

            Dim bCancel As Boolean = False

            While dtTime < dtEndTime

                ' The receive callback stores packets from another thread, so this check ends the
                ' wait as soon as data appears.
                If strLastDataPacket.Length > 0 Then Exit Sub

                dtTime = DateTime.Now
                'raise an event every Twenty MiliSeconds
                If dtTime >= dtNextEventTime Then
                    RaiseEvent WaitingForDataPacket(bCancel)
                    If bCancel Then
                        Exit Sub
                    End If
                    dtNextEventTime = dtTime.AddMilliseconds(20)
                End If

            End While

        Catch ex As Exception

        End Try


    End Sub

    Public Function WaitForDataPacket(Optional ByVal nMilliseconds As Long = 1000) As Boolean

        Try

            nMillisecondWait = nMilliseconds

            If strLastDataPacket.Length > 0 Then Return True

            Dim ThrdWaitForDataPacket As Thread
            ThrdWaitForDataPacket = New Thread(AddressOf _WaitForDataPacket)
            ThrdWaitForDataPacket.IsBackground = True
            ThrdWaitForDataPacket.Start()

            ' The caller sleeps in 1 ms steps until the worker ends, so the call blocks for up to
            ' nMilliseconds. Handlers of WaitingForDataPacket run on the worker thread, not on the
            ' caller's thread.
            While ThrdWaitForDataPacket.IsAlive
                System.Threading.Thread.Sleep(1)
            End While

            ThrdWaitForDataPacket = Nothing

            Return strLastDataPacket.Length > 0

        Catch ex As Exception
            Return False
        End Try


    End Function

    Public Property LastDataPacket() As String
        Get
            Return strLastDataPacket
        End Get
        Set(ByVal value As String)
            strLastDataPacket = value
        End Set
    End Property

    Public Property ConnectionTimeOut() As Double
        Get
            Return nConnectionTimeOut
        End Get
        Set(ByVal Value As Double)
            ' Rejects zero, negative values and fractions below 1.
            If Value < 1 Then
                Throw New Exception("Invalid Connection Timeout")
            Else
                nConnectionTimeOut = Value
            End If
        End Set
    End Property

    ''' <summary>
    ''' Resolves this machine's own name and keeps the IPv6 addresses, keyed by their text, so the
    ''' list is in string order. Returns Nothing if the lookup fails.
    ''' </summary>
    Public Function MyIPV6Addresses() As SortedList

        Try

            Dim tmpIPAddress As IPAddress
            Dim myIPResults As New SortedList

            ClearErrors()

            For Each tmpIPAddress In Dns.GetHostAddresses(My.Computer.Name)
                If tmpIPAddress.AddressFamily = AddressFamily.InterNetworkV6 Then
                    ' SortedList.Add throws on an existing key, which would send control to the
                    ' Catch and return Nothing.
                    myIPResults.Add(tmpIPAddress.ToString, tmpIPAddress)
                End If
            Next

            Return myIPResults

        Catch ex As Exception
            SetError(ex.Message)
            Return Nothing
        End Try

    End Function

    Public Function MyIPV4Addresses() As SortedList

        Try

            Dim tmpIPAddress As IPAddress
            Dim myIPResults As New SortedList

            ClearErrors()

            For Each tmpIPAddress In Dns.GetHostAddresses(My.Computer.Name)
                ' Every family except IPv6 is kept here, not only IPv4.
                If tmpIPAddress.AddressFamily <> AddressFamily.InterNetworkV6 Then
                    myIPResults.Add(tmpIPAddress.ToString, tmpIPAddress)
                End If
            Next

            Return myIPResults

        Catch ex As Exception
            SetError(ex.Message)
            Return Nothing
        End Try

    End Function

    Public Sub ClearErrors()
        SetError("")
    End Sub

    Friend Sub SetError(ByVal strMessage As String)
        Try
            blnIsError = strMessage.Length <> 0
            strError = strMessage
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Returns True when there is nothing to close. Close leaves a fresh unconnected socket in
    ''' MySocket, so OpenConnection can reuse it.
    ''' </summary>
    Public Function Disconnect() As Boolean

        Try
            ClearErrors()
            If MySocket Is Nothing Then Return True
            If Not MySocket.Connected Then Return True
            MySocket.Close()
            Return True
        Catch ex As Exception
            SetError(ex.Message)
            Return False
        End Try

    End Function

    Public Function SendData(ByVal strData As String) As Boolean

        Try

            ClearErrors()

            If MySocket Is Nothing Then
                SetError("Router connection not initialized")
                Return False
            End If

            With MySocket
                If Not .Connected Then
                    SetError("Router not connected to host!")
                    Return False
                End If
                ' True means the send was started, not delivered; a later send failure is recorded
                ' on MySocket's error state, not this object's.
                .Send(strData)
                Return True
            End With

        Catch ex As Exception
            SetError(ex.Message)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Tries each address in the list's sorted key order through the string overload and stops at
    ''' the first that connects. An empty list returns False without setting a new error, and a
    ''' failed attempt leaves its error in LastError.
    ''' </summary>
    Public Function OpenConnection(ByVal IPAddresses As SortedList, ByVal nPortNumber As Integer) As Boolean
        Try
            If Not blnInternallyActivated Then
                SetError("Object not correctly registered!")
                Return False
            End If

            Dim I As Integer
            Dim objIP As IPAddress

            For I = 0 To IPAddresses.Count - 1
                objIP = CType(IPAddresses.GetByIndex(I), IPAddress)
                If OpenConnection(objIP.ToString, nPortNumber) Then
                    Return True
                End If
            Next

            Return False

        Catch ex As Exception
            SetError(ex.Message)
            Return False
        End Try
    End Function

    Public Property LastConnectionIP() As String
        Get
            Return strLastIPConnected
        End Get
        Set(ByVal value As String)
            strLastIPConnected = value
        End Set
    End Property

    Public Function OpenConnection(ByVal IPAddressString As String, ByVal nPortNumber As Integer) As Boolean

        Try
            ClearErrors()
            If Not blnInternallyActivated Then
                SetError("Object not correctly registered!")
                Return False
            End If

            ' The socket is created once and reused. Packet size and ID are copied only here, so
            ' changing IP_PacketSize after the first connect does not reach it.
            If MySocket Is Nothing Then
                MySocket = New AsyncSocket
                MySocket.nPacketSize = nPacketSize
                MySocket.m_SocketID = strRouterID
            End If

            ' Malformed text makes Parse throw, and the Catch below records its message.
            MyIPConnection = IPAddress.Parse(IPAddressString)

            If IPAddress.TryParse(IPAddressString, MyIPConnection) = False Then
                SetError("Invalid formatted IPv4 IP Address")
                Return False
            End If

            MyPortNumber = nPortNumber

            With MySocket

                .ClearErrors()

                ' Close swaps in a new underlying socket, so reconnecting a live connection starts
                ' clean.
                If .Connected Then .Close()

                .ClearErrors()

                .Connect(IPAddressString, nPortNumber)

                ' Only errors raised while starting the connect are seen here. A refusal reported
                ' in the connect callback is recorded on MySocket and shows here as a timeout.
                If .IsError Then
                    SetError(.LastError)
                    Return False
                End If

                If Not .Connected Then
                    ' Busy-waits without sleeping; with the default of 300, the caller spins for
                    ' up to 300 ms while the callback sets Connected.
                    Dim dtEndTime As DateTime = DateTime.Now.AddMilliseconds(ConnectionTimeOut)
                    While DateTime.Now <= dtEndTime
                        If .Connected Then Exit While
                    End While
                End If

                ' Only a successful connect updates LastConnectionIP; a failure keeps the previous
                ' address.
                If .Connected Then strLastIPConnected = IPAddressString

                Return .Connected

            End With

        Catch ex As Exception
            SetError(ex.Message)
            Return False
        End Try

    End Function

    Public Property IP_PacketSize() As Integer
        Get
            Return nPacketSize
        End Get
        Set(ByVal Value As Integer)
            ' Accepted range is 256 through 1,048,576 (&H100000) bytes, both ends inclusive.
            If Value < 256 Then
                Throw New Exception("IP_Packetsize must be between 256 Bytes and 1 MegaByte")
            ElseIf Value > &H100000 Then
                Throw New Exception("IP_Packetsize must be between 256 Bytes and 1 MegaByte")
            Else
                nPacketSize = Value
            End If
        End Set
    End Property

    Public ReadOnly Property Connected() As Boolean
        Get

            Try
                ' MySocket is Nothing before the first OpenConnection, and the resulting exception
                ' becomes False.
                Return MySocket.Connected
            Catch ex As Exception
                Return False
            End Try

        End Get
    End Property

    Public ReadOnly Property LastError() As String
        Get
            Return strError
        End Get
    End Property

    Public ReadOnly Property IsError() As Boolean
        Get
            Return blnIsError
        End Get
    End Property

    Public Sub New()
        ' Each instance gets its own ID here, and that ID is the one passed with every re-raised
        ' socket event.
        strRouterID = modAlraRixCommon.modCreateGuid()
    End Sub

    Event socketDisconnected(ByVal RouterID As String)
    Event socketDataArrival(ByVal RouterID As String, ByVal SocketData As String)
    Event socketConnected(ByVal RouterID As String)

    Private Sub MySocket_socketConnected(ByVal SocketID As String) Handles MySocket.socketConnected

        Try
            RaiseEvent socketConnected(strRouterID)
        Catch ex As Exception

        End Try

    End Sub

    Private Sub MySocket_socketDataArrival(ByVal SocketID As String, ByVal SocketData As String) Handles MySocket.socketDataArrival

        ' Only non-empty data replaces the stored packet, while the event is forwarded either way.
        If SocketData.Length > 0 Then
            strLastDataPacket = SocketData
        End If

        ' Raised on the socket's receive-callback thread, so handlers that touch a UI must marshal
        ' back themselves.
        RaiseEvent socketDataArrival(strRouterID, SocketData)

    End Sub

    Private Sub MySocket_socketDisconnected(ByVal SocketID As String) Handles MySocket.socketDisconnected

        Try
            RaiseEvent socketDisconnected(strRouterID)
        Catch ex As Exception

        End Try

    End Sub

End Class
