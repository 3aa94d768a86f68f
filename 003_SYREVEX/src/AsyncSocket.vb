' Wraps a TCP socket in an event-driven interface. Connect starts an outgoing connection, or the
' constructor takes a socket that is already connected; either way a receive loop is armed. The
' loop raises socketDataArrival for each chunk, decoded with the default encoding, and
' socketDisconnected when the peer closes or a receive fails. Each receive reuses a buffer of
' nPacketSize bytes, so longer messages arrive as several events. Send and connect failures are
' recorded through SetError rather than thrown, and are read back via IsError and LastError.
Option Strict On
Option Explicit On

Imports System
Imports System.Net
Imports System.Net.Sockets

Imports System.IO
Imports System.Text
Imports System.IO.Ports

Friend Class AsyncSocket

    ''' <summary>
    ''' Only SetError writes these two fields, and it writes them together, so IsError is True
    ''' exactly when LastError is non-empty.
    ''' </summary>
    Private blnIsError As Boolean = False
    Private strError As String = ""
    ''' <summary>
    ''' Friend so the owner can set it before Connect; it only affects receives started after the
    ''' change.
    ''' </summary>
    Friend nPacketSize As Integer = 2048
    Friend m_SocketID As String
    Private m_tmpSocket As Socket
    Private m_recBuffer As String

    Public Sub ClearErrors()
        SetError("")
    End Sub
    ''' <summary>
    ''' A Nothing message throws on Length and is swallowed, which leaves the previous error state
    ''' unchanged.
    ''' </summary>
    Friend Sub SetError(ByVal strMessage As String)
        Try
            blnIsError = (strMessage.Length <> 0)
            strError = strMessage
        Catch ex As Exception
        End Try
    End Sub

    Public Sub New(ByVal tmp_Socket As Socket, ByVal tmp_SocketID As String, ByVal intPacketSize As Integer)

        'wrap an already connected socket and start receiving with the given packet size

        m_SocketID = tmp_SocketID
        m_tmpSocket = tmp_Socket
        nPacketSize = intPacketSize
        Dim state As StateObject = New StateObject(intPacketSize)
        state.WorkSocket = tmp_Socket
        ' The first receive is armed inside the constructor, so data can start arriving as soon as
        ' the object exists.
        tmp_Socket.BeginReceive(state.Buffer, 0, state.BufferSize, SocketFlags.None, AddressOf onDataArrival, state)

    End Sub

    ''' <summary>
    ''' Creates only an unconnected IPv4 TCP socket; Connect must succeed before Send or any
    ''' receiving.
    ''' </summary>
    Public Sub New()
        m_tmpSocket = New Socket(AddressFamily.InterNetwork, SocketType.Stream, ProtocolType.Tcp)

    End Sub

    Public Sub Send(ByVal tmp_Data As String)

        Try
            Dim state As StateObject = New StateObject(nPacketSize)
            state.WorkSocket = m_tmpSocket
            ' Uses the same default code page as the decoding in onDataArrival, so both sides of
            ' this class agree on the encoding.
            Dim data() As Byte = Encoding.Default.GetBytes(tmp_Data)
            ' Returns before the bytes are written; a send failure is recorded later by
            ' onSendComplete, not here.
            m_tmpSocket.BeginSend(data, 0, data.Length, SocketFlags.None, AddressOf onSendComplete, state)
        Catch ex As Exception
            SetError(ex.Message)
        End Try

    End Sub

    Public Sub Close()
        Try
            ' Shutdown throws on a socket that never connected, so its error is ignored and Close
            ' still runs.
            m_tmpSocket.Shutdown(SocketShutdown.Both)
        Catch ex As Exception
        End Try
        m_tmpSocket.Close()
        ' A closed Socket cannot be reused, so a fresh one is created to let this instance Connect
        ' again.
        m_tmpSocket = New Socket(AddressFamily.InterNetwork, SocketType.Stream, ProtocolType.Tcp)
    End Sub

    Public Function Connect(ByVal hostIP As String, ByVal hostPort As Integer) As Boolean

        Dim endPoint As IPEndPoint = New IPEndPoint(IPAddress.Parse(hostIP), hostPort)

        Try
            m_tmpSocket.BeginConnect(endPoint, AddressOf onConnectionComplete, m_tmpSocket)
            ' True only means the attempt was started; callers poll Connected or wait for
            ' socketConnected.
            Return True
        Catch ex As Exception
            SetError(ex.Message)
            Return False
        End Try

    End Function

    Private Sub onDataArrival(ByVal ar As IAsyncResult)

        Dim num As Integer
        Dim objsocket As Socket
        Dim state As StateObject
        Dim strData As String
        Try
            state = CType(ar.AsyncState, StateObject)
            objsocket = state.WorkSocket
            ' EndReceive returns the byte count, and zero means the peer shut down its side.
            num = objsocket.EndReceive(ar) 'means that the call is completed
            If num > 0 Then
                strData = Encoding.Default.GetString(state.Buffer, 0, num)
                RaiseEvent socketDataArrival(m_SocketID, strData)
            Else
                ' The peer closed the connection, which ends the loop.
                RaiseEvent socketDisconnected(m_SocketID)
                Exit Sub
            End If
            ' Re-arming here keeps exactly one receive outstanding, and the buffer is only
            ' overwritten after the previous data was turned into a string.
            objsocket.BeginReceive(state.Buffer, 0, state.BufferSize, SocketFlags.None, AddressOf onDataArrival, state)

        Catch exception1 As Exception

            ' Any failure, including receiving on a socket closed by Close, is reported as a
            ' disconnect and ends the loop.
            RaiseEvent socketDisconnected(m_SocketID)

        End Try

    End Sub

    Public Event socketDataArrival(ByVal SocketID As String, ByVal SocketData As String)
    Public Event socketDisconnected(ByVal SocketID As String)
    Public Event socketConnected(ByVal SocketID As String)

    'Use this in the case of sending document and interested if they get to the other side
    Private Sub onSendComplete(ByVal ar As IAsyncResult)
        Dim state As StateObject = CType(ar.AsyncState, StateObject)
        Dim objsocket As Socket = state.WorkSocket
        Try
            objsocket.EndSend(ar)
        Catch ex As Exception
            SetError(ex.Message)
        End Try
    End Sub

    Private Sub onConnectionComplete(ByVal ar As IAsyncResult)
        Try
            m_tmpSocket = CType(ar.AsyncState, Socket)
            If Not m_tmpSocket Is Nothing Then
                m_tmpSocket.EndConnect(ar)

                ' SimpleClient's handler ignores this ID and raises its own, so the fixed text
                ' does not reach its callers.
                RaiseEvent socketConnected("null")

                ' start receiving data then
                Dim objsocket As Socket
                Dim state As StateObject

                objsocket = m_tmpSocket
                state = New StateObject(nPacketSize)
                state.WorkSocket = objsocket
                objsocket.BeginReceive(state.Buffer, 0, state.BufferSize, SocketFlags.None, AddressOf onDataArrival, state)

            End If

        Catch exception1 As Exception

            SetError(exception1.Message)

        End Try


    End Sub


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

    Public ReadOnly Property Connected() As Boolean
        Get
            Try
                ' Socket.Connected reflects the last operation, so it can stay True after the peer
                ' is gone until a send or receive fails.
                Return m_tmpSocket.Connected
            Catch ex As Exception
            End Try
            Return False
        End Get
    End Property

    Public ReadOnly Property SocketID() As String
        Get
            Return m_SocketID
        End Get
    End Property

End Class
