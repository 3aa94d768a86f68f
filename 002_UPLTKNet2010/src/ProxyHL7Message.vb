''' <summary>
''' The HL7 message that ListenerProxy hands to the host in HL7MessageReceived. The host reads
''' the message and its MSH fields, and sets the acknowledgement to send back.
''' </summary>
Public Class ProxyHL7Message
    Private sHL7MessageBody As String = ""
    ''' <summary>
    ''' Starts empty. In the proxy tests a handler that never sets it still has OK sent back, while
    ''' one that sets ERROR has FAILED sent.
    ''' </summary>
    Private strACKMessage As String = ""
    ''' <summary>
    ''' True by default; the router tests show that a handler setting it to False makes the sender's
    ''' send return False with a failed-acknowledgement error.
    ''' </summary>
    Private blnSendACK As Boolean = True
    ''' <summary>
    ''' Every header field starts as an empty string, so a getter returns "" rather than Nothing
    ''' until the toolkit sets it.
    ''' </summary>
    Private sHL7MSH_Field15 As String = ""
    Private sHL7MSH_Field16 As String = ""
    Private sHL7MSH_ControlID As String = ""
    Private sHL7MSH_MessageDate As String = ""
    Private sHL7MSH_SendingApplication As String = ""
    Private sHL7MSH_SendingFacility As String = ""
    Private sHL7MSH_ReceivingApplication As String = ""
    Private sHL7MSH_ReceivingFacility As String = ""
    Private sHL7MSH_Security As String = ""
    Private sHL7MSH_ProcessingID As String = ""
    Private sHL7MSH_HL7Version As String = ""
    Private sHL7MSH_MessageType As String = ""
    Private sHL7MSH_MessageEvent As String = ""

    ''' <summary>
    ''' Your HL7 Message
    ''' </summary>
    Public Property ThisHL7Message() As String
        Get
            Return sHL7MessageBody
        End Get
        Set(ByVal value As String)
            ' Storing a new body does not re-read the header, so the HL7MSH_ properties keep
            ' describing the message as it was received.
            sHL7MessageBody = value
        End Set
    End Property
    ''' <summary>
    ''' Your Acknowledgement for your HL7 Message: "OK" accepts it
    ''' </summary>
    Public Property ThisAcknowledgement() As String
        Get
            Return strACKMessage
        End Get
        Set(ByVal value As String)
            strACKMessage = value
        End Set
    End Property
    ''' <summary>
    ''' Settable from both sides, unlike the MSH properties below, because the host answers through
    ''' it.
    ''' </summary>
    Public Property SendThisAcknowledgement() As Boolean
        Get
            Return blnSendACK
        End Get
        Set(ByVal value As Boolean)
            blnSendACK = value
        End Set
    End Property
    ''' <summary>
    ''' The MSH properties have Friend setters: a host outside this assembly can read them, but only
    ''' code inside the toolkit fills them in.
    ''' </summary>
    Public Property HL7MSH_Field15() As String
        Get
            Return sHL7MSH_Field15
        End Get
        Friend Set(ByVal value As String)
            sHL7MSH_Field15 = value
        End Set
    End Property
    Public Property HL7MSH_Field16() As String
        Get
            Return sHL7MSH_Field16
        End Get
        Friend Set(ByVal value As String)
            sHL7MSH_Field16 = value
        End Set
    End Property
    Public Property HL7MSH_ControlID() As String
        Get
            Return sHL7MSH_ControlID
        End Get
        Friend Set(ByVal value As String)
            sHL7MSH_ControlID = value
        End Set
    End Property
    Public Property HL7MSH_MessageDate() As String
        Get
            Return sHL7MSH_MessageDate
        End Get
        Friend Set(ByVal value As String)
            sHL7MSH_MessageDate = value
        End Set
    End Property
    Public Property HL7MSH_SendingApplication() As String
        Get
            Return sHL7MSH_SendingApplication
        End Get
        Friend Set(ByVal value As String)
            sHL7MSH_SendingApplication = value
        End Set
    End Property
    Public Property HL7MSH_SendingFacility() As String
        Get
            Return sHL7MSH_SendingFacility
        End Get
        Friend Set(ByVal value As String)
            sHL7MSH_SendingFacility = value
        End Set
    End Property
    Public Property HL7MSH_ReceivingApplication() As String
        Get
            Return sHL7MSH_ReceivingApplication
        End Get
        Friend Set(ByVal value As String)
            sHL7MSH_ReceivingApplication = value
        End Set
    End Property
    Public Property HL7MSH_ReceivingFacility() As String
        Get
            Return sHL7MSH_ReceivingFacility
        End Get
        Friend Set(ByVal value As String)
            sHL7MSH_ReceivingFacility = value
        End Set
    End Property
    Public Property HL7MSH_Security() As String
        Get
            Return sHL7MSH_Security
        End Get
        Friend Set(ByVal value As String)
            sHL7MSH_Security = value
        End Set
    End Property
    Public Property HL7MSH_ProcessingID() As String
        Get
            Return sHL7MSH_ProcessingID
        End Get
        Friend Set(ByVal value As String)
            sHL7MSH_ProcessingID = value
        End Set
    End Property
    ''' <summary>
    ''' Kept as it stands, for example "2.3"; nothing in this class checks its value.
    ''' </summary>
    Public Property HL7MSH_HL7Version() As String
        Get
            Return sHL7MSH_HL7Version
        End Get
        Friend Set(ByVal value As String)
            sHL7MSH_HL7Version = value
        End Set
    End Property
    ''' <summary>
    ''' Only the type part of the message type field; for ADT^A01 the tests read ADT here and A01
    ''' from HL7MSH_MessageEvent.
    ''' </summary>
    Public Property HL7MSH_MessageType() As String
        Get
            Return sHL7MSH_MessageType
        End Get
        Friend Set(ByVal value As String)
            sHL7MSH_MessageType = value
        End Set
    End Property
    Public Property HL7MSH_MessageEvent() As String
        Get
            Return sHL7MSH_MessageEvent
        End Get
        Friend Set(ByVal value As String)
            sHL7MSH_MessageEvent = value
        End Set
    End Property
End Class
