''' <summary>
''' Holds one connection's asynchronous read state: the socket, a receive buffer and a text
''' accumulator. ReDim makes Buffer BufferSize + 1 bytes long.
''' </summary>
Friend Class StateObject
    'Controls refer to IP Packet size
    Dim IPPacketSize As Integer = 0
    Public WorkSocket As System.Net.Sockets.Socket = Nothing
    Public BufferSize As Integer
    Public Buffer() As Byte
    Public StrBuilder As New System.Text.StringBuilder
    Public Sub New(ByVal intPacketSize As Integer)
        BufferSize = intPacketSize
        ReDim Buffer(BufferSize)
    End Sub
End Class
