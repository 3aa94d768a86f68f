Option Strict On
Option Explicit On
Option Infer Off

''' <summary>
''' UltraPort HL7 Listener toolkit class. This class contains everything needed to
''' start, stop, and receive HL7 Messages.
''' </summary>
''' <remarks>Create an instance of this ListenerProxy class in your application
''' to start the listener and receive any incoming HL7 Message in your process.
''' </remarks>
Public Class ListenerProxy

    Private Const conBaseName As String = "UltraPort HL7 Listener Toolkit"

    Private blnIsError As Boolean = False
    Private strLastError As String = ""
    Private strListenerGUID As String

    Private oListener As HL7Listener
    Private oIntPortNumber As Integer = 0
    Private oTag1 As String = ""
    Private objTag1 As Object = Nothing
    Private WithEvents MyListeners As New HL7Listeners

    ''' <summary>
    ''' Triggered when a connection to your listener is accepted by your computer.
    ''' </summary>
    Public Event ConnectionAccepted()
    ''' <summary>
    ''' Triggered when a connection to your listener is ended by the incoming
    ''' system.
    ''' </summary>
    Public Event ConnectionDropped()
    Public Event ListenerStarted()
    Public Event ListenerStopped(strMessage As String)
    Public Event HL7MessageReceived(ByRef objHL7Message As ProxyHL7Message)


    Public Overrides Function ToString() As String
        Return conBaseName
    End Function

    Public Property Tag() As String
        Get
            Return oTag1
        End Get
        Set(value As String)
            oTag1 = value
        End Set
    End Property

    Public Property TagObject() As Object
        Get
            Return objTag1
        End Get
        Set(value As Object)
            objTag1 = value
        End Set
    End Property

    Public ReadOnly Property PortNumber() As Integer
        Get
            Return oIntPortNumber
        End Get
    End Property

    Public ReadOnly Property IsListening() As Boolean
        Get
            Try
                ' If oListener is Nothing, the exception is caught and this reports False.
                If oListener.ListenerState = HL7Listener.HL7ListenerState.Listening Then
                    Return True
                End If
                Return False
            Catch ex As Exception
                Return False
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Attempts to start the listener on the specified port number
    ''' </summary>
    ''' <returns>Boolean.  True = listener started. False = an error occurred</returns>
    Public Function StartListening(ByVal intPortNumber As Integer) As Boolean

        Try

            ' A second start is refused while listening. The earlier error text is replaced by
            ' this message.
            If oListener.ListenerState = HL7Listener.HL7ListenerState.Listening Then
                SetError("The listener is currently running!")
                Return False   'listener already running...
            End If

            ClearErrors()

            If ValidPortNumber(intPortNumber) = False Then
                SetError("Invalid Port Number")
                Return False   ' no or invalid port number
            End If

            ' The port is recorded before Start, so PortNumber shows the requested port even when
            ' starting fails.
            oIntPortNumber = intPortNumber

            oListener.ClearErrors()
            oListener.PortNumber = intPortNumber

            If oListener.Start = False Then
                SetError(oListener.LastError)
                Return False  'listener failed to start
            End If

            Return True 'listener started

        Catch ex As Exception
            SetError(ex.Message)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Attempts to stop an active listener.
    ''' </summary>
    Public Function StopListening() As Boolean

        Try

            ClearErrors()

            If oListener.ListenerState = HL7Listener.HL7ListenerState.Listening Then
                oListener.StopListener("Halted by system")
            End If

            ' The reset runs even when nothing was listening, so StartListening always gets a
            ' freshly configured listener afterwards.
            ResetListener()

            Return True

        Catch ex As Exception
            SetError(ex.Message)
            Return False
        End Try

    End Function

    Private Sub ResetListener()
        Try

            ' All listeners are removed, so this instance never holds more than one.
            If MyListeners.ListenerCount > 0 Then
                MyListeners.RemoveAllListeners()
            End If

            oListener = Nothing
            GC.Collect()

            ' A fresh listener is built on every reset. If any step here throws, the error is
            ' swallowed and oListener may be left Nothing. Members that use it then fail inside
            ' their own Try blocks.
            strListenerGUID = MyListeners.AddListener("Default Listener")
            oListener = MyListeners.Listener(strListenerGUID)

            With oListener
                ' PadLeft on an empty string gives three copies of the pad character. So BOM is
                ' three characters of code 2 and EOM is three of code 3.
                .BOM = "".PadLeft(3, Convert.ToChar(2))
                .EOM = "".PadLeft(3, Convert.ToChar(3))
                .IsNativeIPListener = False
                .IP_PacketSize = 4096
                .IsProxy = True
            End With

        Catch ex As Exception

        End Try

    End Sub

    Private Sub SetError(ByVal strErrorMessage As String)
        Try
            ' IsError is True only for a non-empty message, so ClearErrors resets it. A Nothing
            ' message throws here and leaves both fields unchanged.
            blnIsError = (strErrorMessage.Length > 0)
            strLastError = strErrorMessage
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Returns the text from the last known error.
    ''' </summary>
    ''' <returns>String</returns>    
    Public ReadOnly Property LastError() As String
        Get
            Return strLastError
        End Get
    End Property

    ''' <summary>
    ''' Returns Boolean. True/False
    ''' Triggers if last object method returned an error or an error was detected by the object
    ''' </summary>
    ''' <returns>Boolean. Is true if there are errors.</returns>    
    Public ReadOnly Property IsError() As Boolean
        Get
            Return blnIsError
        End Get
    End Property

    ''' <summary>
    ''' Clears the error buffer
    ''' </summary>        
    Public Function ClearErrors() As Boolean
        SetError("")
        Return True
    End Function

    Public Sub New()
        MyListeners._InternalActions(ActivationKey)
        ResetListener()
    End Sub

    Private Sub MyListeners_ConnectionAccepted(ListenerGUID As String) Handles MyListeners.ConnectionAccepted
        ' Notify user of the connection

        RaiseEvent ConnectionAccepted()

    End Sub

    Private Sub MyListeners_ConnectionEnded(ListenerGUID As String) Handles MyListeners.ConnectionEnded
        ' Notify user connection was closed

        RaiseEvent ConnectionDropped()

    End Sub

    Private Sub MyListeners_HL7MessageReceived(ListenerGUID As String, ByRef HL7MessageObject As ListenerHL7Message) Handles MyListeners.HL7MessageReceived

        '
        ' Notify of a message being received
        '
        Static intCounter As Long
        Dim objProxyHL7Message As ProxyHL7Message

        ' The Static counter is kept per instance. A collection runs on the 101st message and then
        ' on every 101 after that.
        intCounter = intCounter + 1
        If intCounter > 100 Then
            ' Force garbage cleanup periodically
            intCounter = 0
            GC.Collect()
        End If

        objProxyHL7Message = New ProxyHL7Message

        With HL7MessageObject

            ' Frame markers are removed before the host sees the message. Every occurrence is
            ' replaced, including any inside the body.
            .ThisHL7Message = Replace(.ThisHL7Message, oListener.BOM, "")
            .ThisHL7Message = Replace(.ThisHL7Message, oListener.EOM, "")
            ' The reply defaults to OK before the host is called, so the host only has to act to
            ' report a failure.
            .ThisAcknowledgement = "OK"

            objProxyHL7Message.ThisHL7Message = .ThisHL7Message
            objProxyHL7Message.ThisAcknowledgement = "OK"
            objProxyHL7Message.SendThisAcknowledgement = True

            objProxyHL7Message.HL7MSH_ControlID = .HL7MSH_ControlID
            objProxyHL7Message.HL7MSH_Field15 = .HL7MSH_Field15
            objProxyHL7Message.HL7MSH_Field16 = .HL7MSH_Field16
            objProxyHL7Message.HL7MSH_HL7Version = .HL7MSH_HL7Version
            objProxyHL7Message.HL7MSH_MessageDate = .HL7MSH_MessageDate
            objProxyHL7Message.HL7MSH_MessageEvent = .HL7MSH_MessageEvent
            objProxyHL7Message.HL7MSH_MessageType = .HL7MSH_MessageType
            objProxyHL7Message.HL7MSH_ProcessingID = .HL7MSH_ProcessingID
            objProxyHL7Message.HL7MSH_ReceivingApplication = .HL7MSH_ReceivingApplication
            objProxyHL7Message.HL7MSH_ReceivingFacility = .HL7MSH_ReceivingFacility
            objProxyHL7Message.HL7MSH_Security = .HL7MSH_Security
            objProxyHL7Message.HL7MSH_SendingApplication = .HL7MSH_SendingApplication
            objProxyHL7Message.HL7MSH_SendingFacility = .HL7MSH_SendingFacility

        End With

        RaiseEvent HL7MessageReceived(objProxyHL7Message)

        With HL7MessageObject

            ' The sender always gets an acknowledgement. It is OK only when the host leaves
            ' SendThisAcknowledgement True and the text exactly "OK". Any other text, such as
            ' "ERROR", or clearing the flag, sends FAILED instead.
            If objProxyHL7Message.SendThisAcknowledgement = True And _
                objProxyHL7Message.ThisAcknowledgement = "OK" Then

                ' The reply is wrapped in the same BOM and EOM markers as incoming frames.
                .ThisAcknowledgement = oListener.BOM & "OK" & oListener.EOM
                .SendThisAcknowledgement = True

            Else

                .ThisAcknowledgement = oListener.BOM & "FAILED" & oListener.EOM
                .SendThisAcknowledgement = True

            End If

        End With

    End Sub

    Private Sub MyListeners_ListenerStarted(ListenerGUID As String) Handles MyListeners.ListenerStarted

        ' Notify listener started
        RaiseEvent ListenerStarted()

    End Sub

    Private Sub MyListeners_ListenerStopped(ListenerGUID As String, strErrorMessage As String, enListenerStateWhenStopped As HL7Listener.HL7ListenerState) Handles MyListeners.ListenerStopped

        ' Try to notify listener stopped....

        Try

            ' The host is told only when the listener was actually listening. Stops from any other
            ' state raise no event.
            If enListenerStateWhenStopped = HL7Listener.HL7ListenerState.Listening Then

                RaiseEvent ListenerStopped(strErrorMessage)

            End If

        Catch ex As Exception

        End Try

    End Sub

End Class
