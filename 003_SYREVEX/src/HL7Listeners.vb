' Manages a collection of HL7 listener objects keyed by their IDs: it creates and removes them and
' re-raises each listener's events to the client application, keeping running traffic totals as it
' does. AddListener builds a listener and Add stores it and attaches the private on... handlers.
' Each handler updates the shared MyManager counters and raises the matching public event. Errors
' are reported through SetError and LastError rather than thrown: most public methods call
' ClearErrors first and return Nothing, False, 0 or an empty string on failure. _InternalActions
' must succeed before any listener can be added, because Add refuses to insert while
' blnInternallyActivated is False.
Imports System.Net


Friend Class HL7Listeners


    Public Event HL7MessageForwarded(ByVal ListenerGUID As String, ByVal oMessage As ListenerHL7Message, ByVal sToIP As String, ByVal nToPort As Integer)
    Public Event ConnectionAccepted(ByVal ListenerGUID As String)
    Public Event ConnectionEnded(ByVal ListenerGUID As String)
    ''' <summary>
    ''' The reply is ByRef. The private handler receives it ByRef from the child listener and passes
    ''' the same variable on here, so a reply the client sets in its handler goes back to the
    ''' listener that raised the event.
    ''' </summary>
    Public Event HL7ErrorPacket(ByVal ListenerGUID As String, ByVal ErrorPacket As String, ByRef HL7Reply As String)
    Public Event HL7MessageReceived(ByVal ListenerGUID As String, ByRef HL7MessageObject As ListenerHL7Message)
    ''' <summary>
    ''' As with HL7ErrorPacket, strReply travels ByRef from the child listener through onDataArrival
    ''' to the client and back.
    ''' </summary>
    Public Event DataArrival(ByVal ListenerGUID As String, ByVal SocketData As String, ByRef strReply As String)
    Public Event BinaryDataArrival(ByVal ListenerGUID As String, ByVal SocketData() As Byte, ByVal BufferSize As Integer, ByRef strReply As String)
    Public Event ListenerStarted(ByVal ListenerGUID As String)
    Public Event ListenerStopped(ByVal ListenerGUID As String, ByVal strErrorMessage As String, ByVal enListenerStateWhenStopped As HL7Listener.HL7ListenerState)
    Public Event HL7ReplySent(ByVal ListenerGUID As String, ByVal HL7Reply As String)
    Public Event ReplySent(ByVal ListenerGUID As String, ByVal strReply As String)



    Private _MessagesReceived As Long
    Private _AcksSent As Long
    Private _NaksSent As Long
    Private _NoAcksSent As Long

    ''' <summary>
    ''' Keyed by each listener's ListenerID string. Because a SortedList orders by key, the 0-based
    ''' positions used by the index overloads of Listener and RemoveListener follow key order, not
    ''' the order in which listeners were added.
    ''' </summary>
    Private m_ListenersCol As New SortedList

    Private MyManager As New MyManagerType

    ''' <summary>
    ''' Holds the single shared set of totals, the error state and the tag strings for all listeners
    ''' in this collection. The byte and connection totals are Doubles.
    ''' </summary>
    Private Class MyManagerType
        Public lngActiveListeners As Long = 0
        Public StrLastError As String = ""
        Public BlnIsError As Boolean = False
        Public lngMessagesReceived As Long = 0
        Public lngAcksSent As Long = 0
        Public lngNaksSent As Long = 0
        Public lngNoAckSent As Long = 0
        Public lngInvalidMessages As Long = 0
        Public dblConnectionsOpened As Double = 0D
        Public dblConnectionsClosed As Double = 0D
        Public dblBytesReceived As Double = 0D
        Public dblBytesSent As Double = 0D

        Public sTag1 As String = ""
        Public sTag2 As String = ""
        Public sTag3 As String = ""
        Public sTag4 As String = ""
        Public sTag5 As String = ""

    End Class


    ''' <summary>
    ''' Adds the array's full length to the byte total, not BufferSize. If the length can't be read,
    ''' the catch sets the running total back to zero rather than leaving it unchanged. The event is
    ''' raised either way.
    ''' </summary>
    Private Sub onBinaryDataArrival(ByVal ListenerGUID As String, ByVal SocketData() As Byte, ByVal BufferSize As Integer, ByRef strReply As String)
        Try
            ' Update the object dblBytesReceived property:
            With MyManager
                .dblBytesReceived += SocketData.Length
            End With
        Catch ex As Exception
            With MyManager
                .dblBytesReceived = 0D
            End With
        End Try

        RaiseEvent BinaryDataArrival(ListenerGUID, SocketData, BufferSize, strReply)

    End Sub

    ''' <summary>
    ''' Counts every accepted connection across all listeners. TotalOpenConnections later subtracts
    ''' the closed count from this total.
    ''' </summary>
    Private Sub onConnectionAccepted(ByVal ListenerID As String)


        Try
            With MyManager
                .dblConnectionsOpened += 1D
            End With
        Catch ex As Exception
            With MyManager
                .dblConnectionsOpened = 0
            End With
        End Try


        RaiseEvent ConnectionAccepted(ListenerID)

    End Sub

    Private Sub onConnectionEnded(ByVal ListenerID As String)

        Try
            ' Update the object dblConnectionsClosed property:
            With MyManager
                .dblConnectionsClosed += 1D
            End With
        Catch ex As Exception
            With MyManager
                .dblConnectionsClosed = 0
            End With
        End Try


        RaiseEvent ConnectionEnded(ListenerID)

    End Sub

    ''' <summary>
    ''' An error packet counts toward both the received bytes and the invalid message total. The
    ''' catch resets only the byte total, so the invalid count keeps its value.
    ''' </summary>
    Private Sub onHL7ErrorPacket(ByVal ListenerID As String, ByVal ErrorPacket As String, ByRef HL7Reply As String)
        ' Forward the event to our client app if it handled the event

        Try
            ' Update the object dblBytesReceived property:
            With MyManager
                .dblBytesReceived += ErrorPacket.Length
                .lngInvalidMessages += 1
            End With
        Catch ex As Exception
            With MyManager
                .dblBytesReceived = 0D
            End With
        End Try

        RaiseEvent HL7ErrorPacket(ListenerID, ErrorPacket, HL7Reply)

    End Sub

    Private Sub onHL7MessageReceived(ByVal ListenerID As String, ByRef HL7MessageObject As ListenerHL7Message)
        ' Track totals at this level as well:
        Try
            ' Static, so the counter persists between calls on this instance. It climbs to 101,
            ' then resets to 0 and forces a collection, so GC.Collect runs on the 101st, 202nd,
            ' 303rd message and so on.
            Static lngErrorTrapCount As Long = 0
            lngErrorTrapCount += 1
            If lngErrorTrapCount > 100 Then
                lngErrorTrapCount = 0
                GC.Collect()
            End If

            With MyManager
                ' The object will forward en error event if the message was not parsed correctly...
                .lngMessagesReceived += 1
                .dblBytesReceived += HL7MessageObject.ThisHL7Message.Length
            End With

            ' Forward the incoming message event to end user:
            RaiseEvent HL7MessageReceived(ListenerID, HL7MessageObject)

            ' Track HL7 Acks/Naks/NoAck sent:
            With HL7MessageObject
                ' This is read after the event has been raised, so whatever the client's handler
                ' left in the ByRef message object decides the counts. Only the code "AA" counts
                ' as an ack. Any other code, including an empty one, counts as a nak.
                If .SendThisAcknowledgement = True Then
                    If .ACKMSA_AcknowledgementCode = "AA" Then
                        MyManager.lngAcksSent += 1
                    Else
                        MyManager.lngNaksSent += 1
                    End If

                    ' Update the object dblBytesSent property:
                    MyManager.dblBytesSent += .ThisAcknowledgement.Length


                Else
                    ' With no acknowledgement to send, the ack, nak and sent-byte totals are left
                    ' untouched.
                    MyManager.lngNoAckSent += 1
                End If
            End With


        Catch ex As Exception
            ' Do nothing
        End Try

    End Sub

    ''' <summary>
    ''' Counts string length in characters as received bytes, which matches byte count only for
    ''' single-byte text.
    ''' </summary>
    Private Sub onDataArrival(ByVal ListenerID As String, ByVal SocketData As String, ByRef strReply As String)

        Try
            ' Update the object dblBytesReceived property:
            With MyManager
                .dblBytesReceived += SocketData.Length
            End With
        Catch ex As Exception
            With MyManager
                .dblBytesReceived = 0D
            End With
        End Try


        RaiseEvent DataArrival(ListenerID, SocketData, strReply)

    End Sub

    Private Sub onListenerStarted(ByVal ListenerID As String)
        ' Update the status of the user's collection:
        RaiseEvent ListenerStarted(ListenerID)

        ' The counter is kept incrementally, so it can drift. If it ever exceeds the number of
        ' listeners in the collection, e.g. 3 active with only 2 stored, it is rebuilt from each
        ' listener's actual state. ListenerCount also clears the error state as a side effect.
        With MyManager
            .lngActiveListeners += 1
            If .lngActiveListeners > ListenerCount() Then
                prvRefreshListenerCount()
            End If
        End With

    End Sub

    ''' <summary>
    ''' Rebuilds the active count by polling each stored listener through the Integer overload of
    ''' Listener and counting those in the Listening state. Any exception leaves the previous count
    ''' in place.
    ''' </summary>
    Private Sub prvRefreshListenerCount()
        Try
            Dim objTmpListener As HL7Listener
            Dim lngActiveListenerCount As Long = 0

            For ctr As Integer = 0 To ListenerCount() - 1
                ' Pick each Listener in our collection and check its listening state:
                objTmpListener = Listener(ctr)
                If objTmpListener IsNot Nothing Then
                    If objTmpListener.ListenerState = HL7Listener.HL7ListenerState.Listening Then
                        lngActiveListenerCount += 1
                    End If
                End If
            Next ctr

            ' Update the count:
            MyManager.lngActiveListeners = lngActiveListenerCount
        Catch ex As Exception
            ' Do nothing
        End Try
    End Sub

    ''' <summary>
    ''' Only a listener whose state when stopped was Listening reduces the active count, so a stop
    ''' from any other state has no effect. A count that drops below zero is rebuilt by polling.
    ''' </summary>
    Private Sub onListenerStopped(ByVal ListenerID As String, ByVal stErrorMessage As String, ByVal enListenerState As HL7Listener.HL7ListenerState)
        ' Update the status of the user's collection:
        RaiseEvent ListenerStopped(ListenerID, stErrorMessage, enListenerState)

        With MyManager
            If enListenerState = HL7Listener.HL7ListenerState.Listening Then
                .lngActiveListeners -= 1
                If .lngActiveListeners < 0 Then
                    prvRefreshListenerCount()
                End If
            End If

        End With

    End Sub

    Private Sub onHL7ReplySent(ByVal ListenerGUID As String, ByVal HL7Reply As String)
        Try
            ' Do nothing for now
        Catch ex As Exception
            ' Do nothing
        End Try
        RaiseEvent HL7ReplySent(ListenerGUID, HL7Reply)

    End Sub

    Private Sub onReplySent(ByVal ListenerGUID As String, ByVal strReply As String)
        Try
            ' Do nothing for now
        Catch ex As Exception
            ' Do nothing
        End Try
        RaiseEvent ReplySent(ListenerGUID, strReply)
    End Sub

    ''' <summary>
    ''' Insertion comes before wiring, so handlers are attached only once the key is accepted.
    ''' SortedList.Add throws on a duplicate ListenerID, and the catch turns that into LastError and
    ''' a False result.
    ''' </summary>
    Private Function Add(ByVal tmp_Listener As HL7Listener) As Boolean
        ' Add Listener object to our internal collection
        ' and trap its events for forwarding to the user's application:
        Try
            ' Do not attempt to add to the collection if our security object has not executed:
            If blnInternallyActivated = False Then
                Throw New Exception("The EasyHL7IP object is not registered correctly")
            End If

            m_ListenersCol.Add(tmp_Listener.ListenerID, tmp_Listener)

            ' Attach the events triggered by this Listener object and forward them to the user's application:

            AddHandler tmp_Listener.ReplySent, AddressOf onReplySent
            AddHandler tmp_Listener.HL7ReplySent, AddressOf onHL7ReplySent

            AddHandler tmp_Listener.ConnectionAccepted, AddressOf onConnectionAccepted
            AddHandler tmp_Listener.ConnectionEnded, AddressOf onConnectionEnded
            AddHandler tmp_Listener.DataArrival, AddressOf onDataArrival
            AddHandler tmp_Listener.BinaryDataArrival, AddressOf onBinaryDataArrival
            AddHandler tmp_Listener.HL7ErrorPacket, AddressOf onHL7ErrorPacket
            AddHandler tmp_Listener.HL7MessageReceived, AddressOf onHL7MessageReceived
            AddHandler tmp_Listener.ListenerStarted, AddressOf onListenerStarted
            AddHandler tmp_Listener.ListenerStopped, AddressOf onListenerStopped
            Return True

        Catch ex As Exception
            SetError(ex.Message)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Resolves the computer's own name through DNS and keeps only InterNetworkV6 entries. The list
    ''' is keyed by the address text, so it is ordered by string comparison. A repeated address
    ''' would make SortedList.Add throw, and the whole call would then return Nothing.
    ''' </summary>
    Public Function MyIPV6Addresses() As SortedList
        ' /******************************************************************************/
        ' Will return an indexed SortedList of the IPv6 addresses of all NIC on the local PC.
        ' This SortedList is indexed by the IP address.
        ' Each entry is a IPAddress object.
        ' If an error occurs, the function returns a Nothing object and sets the LastError value
        ' /******************************************************************************/

        Try
            Dim objIPAddress As System.Net.IPAddress
            Dim colIPAddresses As New SortedList

            ClearErrors()

            ' Get all IPv6 addresses for the local PC:
            For Each objIPAddress In System.Net.Dns.GetHostAddresses(My.Computer.Name)
                If objIPAddress.AddressFamily = System.Net.Sockets.AddressFamily.InterNetworkV6 Then
                    ' Add to the list:
                    colIPAddresses.Add(objIPAddress.ToString, objIPAddress)
                End If
            Next

            ' Return the result:
            Return colIPAddresses

        Catch ex As Exception
            SetError(ex.Message)
            Return Nothing
        End Try

    End Function

    Public Function MyIPV4Addresses() As SortedList
        ' /******************************************************************************/
        ' Will return an indexed SortedList of the IPv4 addresses of all NIC on the local PC.
        ' This SortedList is indexed by the IP address.
        ' Each entry is a IPAddress object.
        ' If an error occurs, the function returns a Nothing object and sets the LastError value
        ' /******************************************************************************/

        Try
            Dim objIPAddress As System.Net.IPAddress
            Dim colIPAddresses As New SortedList

            ClearErrors()

            ' Get all non-IPv6 addresses for the local PC:
            For Each objIPAddress In System.Net.Dns.GetHostAddresses(My.Computer.Name)
                ' Every address whose family is not InterNetworkV6 is kept, so this list can
                ' include families other than InterNetwork.
                If objIPAddress.AddressFamily <> System.Net.Sockets.AddressFamily.InterNetworkV6 Then
                    ' Add to the list:
                    colIPAddresses.Add(objIPAddress.ToString, objIPAddress)
                End If
            Next

            ' Return the result:
            Return colIPAddresses

        Catch ex As Exception
            SetError(ex.Message)
            Return Nothing
        End Try

    End Function

    Friend Function VendorPath() As String
        Return ""

    End Function


    ''' <summary>
    ''' IsError follows the message: a non-empty message sets it and an empty one clears it.
    ''' ClearErrors relies on this by passing an empty string.
    ''' </summary>
    Friend Sub SetError(ByVal strErrorMessage As String)
        With MyManager
            .BlnIsError = (strErrorMessage.Length <> 0)
            .StrLastError = strErrorMessage
        End With

    End Sub

    Public Function ClearErrors() As Boolean
        SetError("")
        Return True
    End Function

    ''' <summary>
    ''' The non-generic SortedList indexer returns Nothing for a missing key, which gives Nothing
    ''' with no error set. A null key throws instead, and the full exception text becomes LastError.
    ''' </summary>
    Public Function Listener(ByVal strListenerGUID As String) As HL7Listener
        Try
            Return DirectCast(m_ListenersCol(strListenerGUID), HL7Listener)
        Catch ex As Exception
            SetError(ex.ToString)
            Return Nothing
        End Try

    End Function

    Public Function Listener(ByVal ListenerIndex As Integer) As HL7Listener
        ' 0 based index
        Try
            ' Only the upper bound is tested here. A negative index makes GetByIndex throw, and
            ' the catch reports that case with the same message.
            If ListenerIndex >= m_ListenersCol.Count Then
                SetError("Invalid ListenerIndex")
                Return Nothing
            Else
                Return DirectCast(m_ListenersCol.GetByIndex(ListenerIndex), HL7Listener)
            End If
        Catch ex As Exception
            SetError("Invalid ListenerIndex")
            Return Nothing
        End Try

    End Function

    Public Function Listener(ByVal ListenerIndex As Long) As HL7Listener
        ' 0 based index
        Try
            ' Values of Count or above are rejected before CInt. A large negative value fails in
            ' CInt or GetByIndex and lands in the catch.
            If ListenerIndex >= m_ListenersCol.Count Then
                SetError("Invalid ListenerIndex")
                Return Nothing
            Else
                Return DirectCast(m_ListenersCol.GetByIndex(CInt(ListenerIndex)), HL7Listener)
            End If
        Catch ex As Exception
            SetError("Invalid ListenerIndex")
            Return Nothing
        End Try

    End Function

    Public Function ListenerCount() As Long
        Try
            ClearErrors()
            Return m_ListenersCol.Count
        Catch ex As Exception
            SetError(ex.Message)
            Return 0
        End Try
    End Function

    ''' <summary>
    ''' Without blnRefresh this returns the incrementally maintained count from the start and stop
    ''' events. With it, every listener's state is polled first.
    ''' </summary>
    Public Function ActiveListenerCount(Optional ByVal blnRefresh As Boolean = False) As Long

        Try
            ClearErrors()
            If blnRefresh = True Then
                prvRefreshListenerCount()
            End If
            Return MyManager.lngActiveListeners

        Catch ex As Exception
            SetError(ex.Message)
            Return 0
        End Try

    End Function

    Public Function RemoveListener(ByVal strListenerGUID As String) As Boolean
        Dim tmpListener As HL7Listener

        Try
            ClearErrors()

            ' A missing key gives Nothing, which is reported as an invalid ID. The listener is
            ' asked to stop before removal, and any failure to stop is ignored so the removal
            ' still happens.
            tmpListener = DirectCast(m_ListenersCol(strListenerGUID), HL7Listener)
            If tmpListener Is Nothing Then SetError("Invalid ListenerID") : Return False
            Try
                With tmpListener
                    .StopListener("")
                End With
            Catch ex As Exception
                ' Do nothing
            End Try

            tmpListener = Nothing
            m_ListenersCol.Remove(strListenerGUID)
            Return True
        Catch ex As Exception
            SetError(ex.Message)
            Return False
        End Try

    End Function

    Public Function RemoveAllListeners() As Boolean
        ' Will remove all Server objects from the collection:
        ' RemoveListener will automatically stop the Listener object if it finds the objects as listening:

        Try
            ClearErrors()


            ' The literal 0 is an Integer, so each pass uses the index overload on whatever is now
            ' first in key order. The first failed removal returns False and leaves the rest of
            ' the listeners in the collection.
            Do While m_ListenersCol.Count > 0
                ' Repetitively use the 1st object in the collection.
                If RemoveListener(0) = False Then
                    Return False
                End If

                If ListenerCount() = 0 Then Exit Do

            Loop
            Return True

        Catch ex As Exception
            SetError(ex.Message)
            Return False
        End Try
    End Function


    Public Function RemoveListener(ByVal ListenerIndex As Integer) As Boolean

        Try
            Dim ListenerKey As String
            Dim tmpListener As HL7Listener

            ClearErrors()

            ' Negative indexes pass this test but make GetKey throw, and the outer catch reports
            ' them as an invalid index.
            If ListenerIndex >= m_ListenersCol.Count Then
                SetError("Invalid ListenerIndex")
                Return False
            End If

            ' Get the key of the requested location:
            ListenerKey = m_ListenersCol.GetKey(ListenerIndex).ToString
            If ListenerKey.Length = 0 Then
                ' Invalid index:
                SetError("Invalid ListenerIndex")
                Return False
            End If

            ' Initialize our HL7Listener:
            tmpListener = DirectCast(m_ListenersCol.GetByIndex(ListenerIndex), HL7Listener)
            Try
                With tmpListener
                    .StopListener("")
                End With
            Catch ex As Exception
                ' Do nothing
            End Try

            tmpListener = Nothing
            ' Removal is by the key read from the position, after the listener was asked to stop.
            ' Stop failures are swallowed, as in the string overload.
            m_ListenersCol.Remove(ListenerKey)
            Return True
        Catch ex As Exception
            SetError("Invalid ListenerIndex")
            Return False
        End Try

    End Function

    Public Function AddListener(Optional ByVal stListenerName As String = "Default Listener") As String
        ' Will create a new Listener class and return its ID if added to the "collection"
        ' The ListenerID property parameters should be set after the action has completed:

        Try
            ClearErrors()

            ' The ID is read straight after construction so it can be returned once Add succeeds.
            ' An unregistered listener is dropped, and its own LastError is copied here so the
            ' caller sees the reason.
            Dim tmpListener As New HL7Listener(ActivationKey())
            Dim stListenerIDTmp As String = tmpListener.ListenerID

            With tmpListener
                If Not .IsRegistered Then
                    SetError(.LastError)
                    tmpListener = Nothing
                    Return ""
                End If
            End With

            ' Carry the app specific name to the class so that it can appear in events:
            tmpListener.ListenerName = stListenerName

            ' This action must be followed by a start action:
            If Add(tmpListener) Then
                ' Return the Unique ID:
                Return stListenerIDTmp

            Else
                tmpListener = Nothing
                Return ""
            End If

        Catch ex As Exception
            SetError(ex.Message)
            Return ""
        End Try


    End Function


    Public ReadOnly Property InvalidHL7MessagesReceived() As Long
        Get
            Return MyManager.lngInvalidMessages
        End Get
    End Property

    Public ReadOnly Property HL7MessagesReceived() As Long
        Get
            With MyManager
                Return .lngMessagesReceived
            End With
        End Get
    End Property

    Public ReadOnly Property TotalNoAckSent() As Long
        Get
            With MyManager
                Return .lngNoAckSent
            End With
        End Get
    End Property

    Public ReadOnly Property TotalHL7NaksSent() As Long
        Get
            With MyManager
                Return .lngNaksSent
            End With
        End Get
    End Property

    Public ReadOnly Property TotalHL7AcksSent() As Long
        Get
            With MyManager
                Return .lngAcksSent
            End With
        End Get
    End Property

    Public ReadOnly Property TotalBytesSent() As Double
        Get
            With MyManager
                Return .dblBytesSent
            End With
        End Get
    End Property

    Public ReadOnly Property TotalBytesReceived() As Double
        Get
            With MyManager
                Return .dblBytesReceived
            End With
        End Get
    End Property

    Public ReadOnly Property TotalSocketsOpened() As Double
        Get
            With MyManager
                Return .dblConnectionsOpened
            End With
        End Get
    End Property

    Public ReadOnly Property TotalSocketsClosed() As Double
        Get
            With MyManager
                Return .dblConnectionsClosed
            End With
        End Get
    End Property

    Public ReadOnly Property TotalOpenConnections() As Long
        Get
            Try
                Dim lngValue As Long
                With MyManager
                    ' Open connections are the opened total minus the closed total, converted with
                    ' CLng. A negative difference, e.g. 5 opened and 7 closed after the opened
                    ' total was reset, goes through the IIF helper with 0 as the alternative.
                    lngValue = CLng(.dblConnectionsOpened - .dblConnectionsClosed)
                End With
                lngValue = CLng(modAlraRixCommon.oVB.IIF(lngValue < 0, 0, lngValue))
                Return lngValue
            Catch ex As Exception
                Return 0
            End Try
        End Get
    End Property

    Public ReadOnly Property IsError() As Boolean
        Get
            Return MyManager.BlnIsError
        End Get
    End Property

    Public ReadOnly Property LastError() As String
        Get
            Return MyManager.StrLastError
        End Get
    End Property

    ''' <summary>
    ''' Tag1 to Tag5 are free strings kept for the client on MyManager. No other shown code reads or
    ''' writes them.
    ''' </summary>
    Public Property Tag1() As String
        Get
            Return MyManager.sTag1
        End Get
        Set(ByVal value As String)
            MyManager.sTag1 = value
        End Set
    End Property
    Public Property Tag2() As String
        Get
            Return MyManager.sTag2
        End Get
        Set(ByVal value As String)
            MyManager.sTag2 = value
        End Set
    End Property
    Public Property Tag3() As String
        Get
            Return MyManager.sTag3
        End Get
        Set(ByVal value As String)
            MyManager.sTag3 = value
        End Set
    End Property
    Public Property Tag4() As String
        Get
            Return MyManager.sTag4
        End Get
        Set(ByVal value As String)
            MyManager.sTag4 = value
        End Set
    End Property
    Public Property Tag5() As String
        Get
            Return MyManager.sTag5
        End Get
        Set(ByVal value As String)
            MyManager.sTag5 = value
        End Set
    End Property

    ''' <summary>
    ''' Add tests this before storing any listener. Only _InternalActions sets it to True.
    ''' </summary>
    Friend blnInternallyActivated As Boolean

    ''' <summary>
    ''' Returns True at once when already activated. Otherwise objProperties goes through CDbl and
    ''' VerifyActivationKey. A failed check or a failed conversion counts as one attempt in the
    ''' Static per-instance counter, and from the third failure on every call is refused with an
    ''' error, without checking the key again.
    ''' </summary>
    Public Function _InternalActions(ByVal objProperties As Object) As Object
        ' This method is for internal use only and CAN NOT be used in a real application
        ' its sole goal is to provide a means to activate the module for registration purposes
        Static intErrorTrap As Long = 0

        If blnInternallyActivated Then
            Return True
        End If

        If intErrorTrap >= 3 Then
            SetError("System Integrity Violated. Contact Customer Service")
            Return False
        End If

        Try
            If VerifyActivationKey(CDbl(objProperties)) Then
                blnInternallyActivated = True
                Return True
            Else
                intErrorTrap += 1
                Return False
            End If
        Catch ex As Exception
            intErrorTrap += 1
            Return False
        End Try

    End Function

End Class
