' Accepts HL7 client connections through an EasyHL7AsyncServer and keeps each accepted
' EasyHL7Socket in a SortedList keyed by its SocketID. It re-raises the sockets' events as its own
' events. The server's ConnectionAccept handler calls Add, which stores the socket and attaches
' the private relay handlers. SocketDisconnected closes the socket and drops it from the list.
' Callers reach sockets only by ID, and failures are swallowed: lookups return Nothing and
' operations return False.
Option Strict Off
Option Explicit On

Friend Class HL7SocketController

    Private oParentHL7 As HL7Listener
    ''' <summary>
    ''' Maps SocketID to EasyHL7Socket. Because the list is sorted by key, the positions used by
    ''' ItembyIndex shift whenever a socket is added or removed.
    ''' </summary>
    Private m_SocketCol As New SortedList
    Private WithEvents m_ServerSocket As EasyHL7AsyncServer

    'Events
    Public Event onHL7MessageForwarded(ByVal SocketID As String, ByVal oMessage As ListenerHL7Message, ByVal sToIP As String, ByVal nToPort As Integer)
    ''' <summary>
    ''' strReply is ByRef on the events and on every relay handler below, so a subscriber's
    ''' assignment travels back to the socket that raised the event.
    ''' </summary>
    Public Event onHL7MessageArrival(ByVal SocketID As String, ByVal SocketData As String, ByRef strReply As String)
    Public Event socketClosingDataArrival(ByVal SocketID As String, ByVal SocketData As String)
    Public Event onConnectionAccept(ByVal SocketID As String)
    Public Event onSocketDisconnected(ByVal SocketID As String)
    Public Event onDataArrival(ByVal SocketID As String, ByVal SocketData As String, ByRef strReply As String)
    Public Event onBinaryDataArrival(ByVal SocketID As String, ByVal SocketData() As Byte, ByVal BufferSize As Integer, ByRef strReply As String)
    Public Sub New(ByVal tmp_Port As Int64, ByVal oParent As HL7Listener)
        oParentHL7 = oParent
        m_ServerSocket = New EasyHL7AsyncServer(tmp_Port, oParent)
    End Sub

    Public Function Start() As Boolean
        Try
            Return m_ServerSocket.Start
        Catch ex As Exception
            Return False
        End Try
    End Function


    Public Sub StopServer()
        Try
            Dim oSocket As EasyHL7Socket
            m_ServerSocket.Close()

            'Close All Sockets
            Dim lCount As Long
            For lCount = 0 To Count - 1
                Try
                    oSocket = Me.ItembyIndex(lCount)
                    If Not oSocket Is Nothing Then
                        oSocket.Close()
                        oSocket = Nothing
                    End If
                Catch ex As Exception
                End Try
            Next


            'Remove All Sockets
            For lCount = 0 To Count - 1
                ' The bound Count - 1 is evaluated once, when the loop starts. Each pass therefore
                ' removes the current first entry: with 3 sockets, RemoveAt(0) runs three times
                ' and the list ends empty.
                Try
                    oSocket = m_SocketCol.GetByIndex(0)
                    m_SocketCol.RemoveAt(0)
                    oSocket = Nothing
                Catch ex As Exception

                End Try
            Next

        Catch ex As Exception
        End Try
        ' The list is replaced even if the steps above failed, so the controller is left holding
        ' no sockets.
        m_SocketCol = Nothing
        m_SocketCol = New SortedList
    End Sub

    Public Function Send(ByVal tmp_SocketID As String, ByVal tmp_Data As String, Optional ByVal tmp_Return As Boolean = False) As Boolean
        ' An unknown ID makes the lookup yield Nothing, and the resulting exception is caught, so
        ' Send returns False instead of throwing.
        Try
            If tmp_Return = True Then
                CType(m_SocketCol(tmp_SocketID), EasyHL7Socket).Send(tmp_Data & oVB.VBCRLF)
            Else
                CType(m_SocketCol(tmp_SocketID), EasyHL7Socket).Send(tmp_Data)
            End If
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    Public Sub Close(ByVal tmp_SocketID As String)
        Try
            ' An unknown ID is ignored. The socket stays in the list until its socketDisconnected
            ' event runs SocketDisconnected.
            CType(m_SocketCol(tmp_SocketID), EasyHL7Socket).Close()
        Catch ex As Exception

        End Try
    End Sub

    Public Function Add(ByVal tmp_Socket As EasyHL7Socket) As Boolean
        Try
            ' SortedList.Add throws on a duplicate SocketID. A repeated ID therefore returns False
            ' before any handler is attached, and the socket already stored keeps its place.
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


    Default Public ReadOnly Property Item(ByVal Key As String) As EasyHL7Socket
        Get
            Try
                ' SortedList's indexer returns Nothing for an absent key, and Exists relies on
                ' this.
                Return CType(m_SocketCol(Key), EasyHL7Socket)
            Catch ex As Exception
                Return Nothing
            End Try
        End Get
    End Property

    Public ReadOnly Property ItembyIndex(ByVal Key As Integer) As EasyHL7Socket
        Get
            Try
                ' The position is turned into the key at that sorted index. An out-of-range index
                ' throws in GetKey and becomes Nothing.
                Return CType(m_SocketCol(m_SocketCol.GetKey(Key)), EasyHL7Socket)
            Catch ex As Exception
                Return Nothing
            End Try
        End Get
    End Property

    Public Function Exists(ByVal SocketID As String) As Boolean
        Try
            If Me(SocketID) Is Nothing Then
                Return False
            Else
                Return True
            End If
        Catch ex As Exception
            Return False
        End Try
    End Function

    Public ReadOnly Property Count() As Long
        Get
            Try
                Return m_SocketCol.Count
            Catch ex As Exception
                Return 0
            End Try
        End Get
    End Property

    'Events
    Private Sub SocketBinaryDataArrival(ByVal SocketID As String, ByVal SocketData() As Byte, ByVal BufferSize As Integer, ByRef strReply As String)
        RaiseEvent onBinaryDataArrival(SocketID, SocketData, BufferSize, strReply)
    End Sub
    Private Sub m_ServerSocket_ConnectionAccept(ByVal tmp_Socket As EasyHL7Socket) Handles m_ServerSocket.ConnectionAccept
        Call Add(tmp_Socket)
        ' onConnectionAccept is raised whatever Add returned.
        RaiseEvent onConnectionAccept(tmp_Socket.SocketID)
    End Sub
    Private Sub SocketDisconnected(ByVal SocketID As String)
        ' Close must run before Remove because it finds the socket by ID, and after Remove that
        ' lookup would find nothing.
        Call Close(SocketID)
        m_SocketCol.Remove(SocketID)
        RaiseEvent onSocketDisconnected(SocketID)
    End Sub
    Private Sub SocketDataArrival(ByVal SocketID As String, ByVal SocketData As String, ByRef strReply As String)
        ' Zero-length text is dropped here, so onDataArrival subscribers never receive empty data.
        ' Binary arrivals have no such check.
        If SocketData.Length > 0 Then
            RaiseEvent onDataArrival(SocketID, SocketData, strReply)
        End If
    End Sub
    Private Sub HL7MessageForwarded(ByVal SocketID As String, ByVal oMessage As ListenerHL7Message, ByVal sToIP As String, ByVal nToPort As Integer)
        RaiseEvent onHL7MessageForwarded(SocketID, oMessage, sToIP, nToPort)
    End Sub
    Private Sub HL7MessageArrival(ByVal SocketID As String, ByVal SocketData As String, ByRef strReply As String)
        ' Applies the same empty-text check to whole HL7 messages.
        If SocketData.Length > 0 Then
            RaiseEvent onHL7MessageArrival(SocketID, SocketData, strReply)
        End If
    End Sub

End Class
