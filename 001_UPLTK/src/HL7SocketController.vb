' Keeps a registry of accepted EasyHL7Socket connections for one EasyHL7AsyncServer and re-raises
' each socket's events as events of the controller. When the server raises ConnectionAccept, the
' socket is stored in a SortedList under its SocketID, its handlers are attached, and
' onConnectionAccept fires. Data, HL7 and forward events are then relayed, with the ByRef reply
' string handed back through the chain. A disconnect closes the socket, drops it from the list and
' raises onSocketDisconnected. StateObject separately bundles a socket, a byte buffer and a
' StringBuilder.
Imports System
Imports System.Net.Sockets
Imports System.Text

Friend Class HL7SocketController

    Private oParentHL7 As HL7Listener
    ''' <summary>
    ''' Keys are SocketID strings, so ItembyIndex order follows sorted key order, not arrival order.
    ''' </summary>
    Private m_SocketCol As New SortedList
    ''' <summary>
    ''' WithEvents lets m_ServerSocket_ConnectionAccept bind to the server through its Handles
    ''' clause.
    ''' </summary>
    Private WithEvents m_ServerSocket As EasyHL7AsyncServer

    Public Event onHL7MessageForwarded(ByVal SocketID As String, ByVal oMessage As ListenerHL7Message, ByVal sToIP As String, ByVal nToPort As Integer)
    Public Event onHL7MessageArrival(ByVal SocketID As String, ByVal SocketData As String, ByRef strReply As String)
    Public Event socketClosingDataArrival(ByVal SocketID As String, ByVal SocketData As String)
    Public Event onConnectionAccept(ByVal SocketID As String)
    Public Event onSocketDisconnected(ByVal SocketID As String)
    Public Event onDataArrival(ByVal SocketID As String, ByVal SocketData As String, ByRef strReply As String)
    Public Event onBinaryDataArrival(ByVal SocketID As String, ByVal SocketData() As Byte, ByVal BufferSize As Integer, ByRef strReply As String)

    Sub New(ByVal tmp_Port As Long, ByVal oParent As HL7Listener)
        oParentHL7 = oParent
        ' The server is only constructed here; Start must be called before connections are
        ' accepted.
        m_ServerSocket = New EasyHL7AsyncServer(tmp_Port, oParent)
    End Sub
    ''' <summary>
    ''' Any exception from the server's Start is reported as False rather than thrown.
    ''' </summary>
    Public Function Start() As Boolean
        Try
            Return m_ServerSocket.Start
        Catch ex As Exception
            Return False
        End Try
    End Function
    Public Sub StopServer()
        Try
            Dim tmpSocket As EasyHL7Socket
            Dim intSockets As Long
            Dim i As Long
            ' The server is closed before the registered sockets are walked and closed one by one.
            m_ServerSocket.Close()
            For i = 0 To Me.Count - 1
                Try
                    tmpSocket = ItembyIndex(i)
                    If Not (tmpSocket Is Nothing) Then
                        tmpSocket.Close()
                        tmpSocket = Nothing
                    End If
                Catch ex As Exception
                End Try
            Next
            ' The count is read once because each RemoveAt(0) shrinks the list; with 3 entries the
            ' loop runs for i = 0 to 2 and always removes whatever is first.
            intSockets = Count - 1
            For i = 0 To intSockets
                Try
                    tmpSocket = m_SocketCol.GetByIndex(0)
                    m_SocketCol.RemoveAt(0)
                    tmpSocket = Nothing
                Catch ex As Exception
                End Try
            Next
        Catch ex As Exception
        End Try
        ' Replacing the list leaves the controller with an empty registry after stopping.
        m_SocketCol = Nothing
        m_SocketCol = New SortedList
    End Sub
    ''' <summary>
    ''' An unknown ID makes SortedList return Nothing, the call on Nothing throws, and the catch
    ''' turns that into False. With tmp_Return set, oVB.VBCRLF is appended to the data.
    ''' </summary>
    Public Function Send(ByVal tmp_SocketID As String, ByVal tmp_Data As String, _
                         Optional ByVal tmp_Return As Boolean = False) As Boolean
        Try
            'send the header
            If tmp_Return = True Then
                CType(m_SocketCol.Item(tmp_SocketID), EasyHL7Socket).Send(tmp_Data & oVB.VBCRLF)
            Else
                CType(m_SocketCol.Item(tmp_SocketID), EasyHL7Socket).Send(tmp_Data)
            End If
            Send = True
        Catch ex As Exception
            Send = False
        End Try
    End Function

    ''' <summary>
    ''' Failures, including an unknown ID, are swallowed, and the entry stays listed; removal
    ''' happens in SocketDisconnected.
    ''' </summary>
    Public Sub Close(ByVal tmp_SocketID As String)
        Try
            DirectCast(m_SocketCol.Item(tmp_SocketID), EasyHL7Socket).Close()
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' A duplicate SocketID makes SortedList.Add throw, so False is returned before any handler is
    ''' attached and the socket is not tracked.
    ''' </summary>
    Public Function Add(ByVal tmp_Socket As EasyHL7Socket) As Boolean
        Try
            m_SocketCol.Add(tmp_Socket.SocketID, tmp_Socket)
            AddHandler tmp_Socket.socketDisconnected, AddressOf SocketDisconnected
            AddHandler tmp_Socket.socketDataArrival, AddressOf SocketDataArrival
            AddHandler tmp_Socket.HL7MessageArrival, AddressOf HL7MessageArrival
            AddHandler tmp_Socket.socketBinaryDataArrival, AddressOf SocketBinaryDataArrival
            AddHandler tmp_Socket.HL7MessageForwarded, AddressOf HL7MessageForwarded
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Gives Nothing for an unknown key and for any exception, such as a Nothing key; Exists relies
    ''' on this.
    ''' </summary>
    Default ReadOnly Property Item(ByVal Key As String) As EasyHL7Socket
        Get
            Try
                Item = m_SocketCol.Item(Key)
            Catch ex As Exception
                Item = Nothing
            End Try
        End Get
    End Property

    ''' <summary>
    ''' The zero-based index runs over sorted key order; an out-of-range index gives Nothing.
    ''' </summary>
    ReadOnly Property ItembyIndex(ByVal Key As Integer) As EasyHL7Socket
        Get
            Try
                Return m_SocketCol.Item(m_SocketCol.GetKey(Key))
            Catch ex As Exception
                Return Nothing
            End Try
        End Get
    End Property
    Public Function Exists(ByVal SocketID As String) As Boolean
        Try
            If Me.Item(SocketID) Is Nothing Then
                Return False
            Else
                Return True
            End If
        Catch ex As Exception
            Return False
        End Try
    End Function
    ReadOnly Property Count() As Long
        Get
            Try
                Return m_SocketCol.Count
            Catch ex As Exception
                Return 0
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Binary data is relayed without the empty check used for text.
    ''' </summary>
    Private Sub SocketBinaryDataArrival(SocketID As String, SocketData() As Byte, BufferSize As Integer, ByRef strReply As String)
        RaiseEvent onBinaryDataArrival(SocketID, SocketData, BufferSize, strReply)
    End Sub

    ''' <summary>
    ''' Add's result is ignored, so onConnectionAccept fires even when the socket was not
    ''' registered.
    ''' </summary>
    Private Sub m_ServerSocket_ConnectionAccept(ByVal tmp_Socket As EasyHL7Socket) Handles m_ServerSocket.ConnectionAccept
        Me.Add(tmp_Socket)
        RaiseEvent onConnectionAccept(tmp_Socket.SocketID)
    End Sub

    ''' <summary>
    ''' Close runs first while the socket is still listed; SortedList.Remove on a missing key does
    ''' nothing.
    ''' </summary>
    Private Sub SocketDisconnected(ByVal SocketID As String)
        Me.Close(SocketID)
        m_SocketCol.Remove(SocketID)
        RaiseEvent onSocketDisconnected(SocketID)
    End Sub
    Private Sub SocketDataArrival(ByVal SocketID As String, ByVal SocketData As String, ByRef strReply As String)
        ' Empty payloads are dropped; strReply is ByRef, so a reply set by an onDataArrival
        ' handler passes back to the socket's event.
        If SocketData.Length > 0 Then RaiseEvent onDataArrival(SocketID, SocketData, strReply)
    End Sub
    Private Sub HL7MessageForwarded(ByVal SocketID As String, ByVal oMessage As ListenerHL7Message, _
        ByVal sToIP As String, ByVal nToPort As Integer)
        RaiseEvent onHL7MessageForwarded(SocketID, oMessage, sToIP, nToPort)
    End Sub
    Private Sub HL7MessageArrival(ByVal SocketID As String, ByVal SocketData As String, ByRef strReply As String)
        If SocketData.Length > 0 Then RaiseEvent onHL7MessageArrival(SocketID, SocketData, strReply)
    End Sub

End Class

Friend Class StateObject

    Private IPPacketSize As Integer = 0

    Public WorkSocket As System.Net.Sockets.Socket = Nothing
    Public BufferSize As Integer
    Public Buffer() As Byte

    Public StrBuilder As New StringBuilder
    Sub New(ByVal intPacketSize As Integer)
        BufferSize = intPacketSize
        ' ReDim takes an upper bound, so the array holds BufferSize + 1 bytes; 1024 gives indexes
        ' 0 to 1024.
        ReDim Buffer(BufferSize)
    End Sub

End Class
