' Holds one HL7 message together with an acknowledgement derived from it, and serializes that
' state into delimited callback packets and files. PopulateAcknowledgment reads the message's MSH
' segment into the HL7MSH_ properties. It then fills the ACKMSH_/ACKMSA_ properties by swapping
' sender and receiver. BuildThisAcknowledgement renders those properties as ACK text framed by
' BOM, SegmentDelimiter and EOM, so it should run after PopulateAcknowledgment has set the
' delimiters. BuildThisCallBack and LoadObjectFromCallBack round-trip the whole state through
' ThisCallBack, while BuildThisCallBackReply and LoadObjectFromCallBackReply carry only the stop
' flag, the send flag and the acknowledgement. Failures are mostly recorded through IsError and
' LastError and reported as False or an empty string rather than thrown.
Option Explicit On
Imports System.IO
Imports System.Text

''' <summary>
''' HL7 Class used to Create or Modify your HL7 Message and Acknowledgment.
''' , Parse your HL7 Messages,Create a new Acknowledgment  and add it to
''' your HL7 Message.
''' </summary>
''' <remarks>Not intended for end-user consumption</remarks>
Friend Class ListenerHL7Message
    ''' <summary>
    ''' Construction-failure state, kept apart from IsError and LastError; it is written only
    ''' through SetConstructionError.
    ''' </summary>
    Private blnConstructionError As Boolean = False
    Private strConstructionError As String = ""
    ''' <summary>
    ''' Builds a control ID from the local time as 14 digits (year, month, day, hour, minute,
    ''' second) followed by modAlraRixCommon.SequenceNumber, left-padded with zeros to at least 5
    ''' characters.
    ''' </summary>
    Private Function MakeControlID() As String
        Rem ***************************************************
        Rem * Create a unique ID based on YYYYMMMDDHHMMSS and 
        Rem * currentclock ticks
        Rem ***************************************************
        Dim strReturnValue As String
        strReturnValue = DateTime.Now.ToString("yyyyMMddHHmmss")
        ' PadLeft only pads and never truncates. A sequence value of 42 becomes "00042", giving a
        ' 19-character ID, while a value longer than 5 digits is appended whole.
        strReturnValue = strReturnValue & modAlraRixCommon.SequenceNumber().ToString.PadLeft(5, "0"c)
        Return strReturnValue
    End Function
    ''' <summary>
    ''' Backing state for IsError and LastError. Most public operations call ClearErrors first, so
    ''' these fields describe only the most recent call.
    ''' </summary>
    Private blnIsError As Boolean = False
    Private strLastError As String = ""
    Private blnSendThisAck As Boolean = False
    ''' <summary>
    ''' IsError becomes True exactly when the message is non-empty. If Nothing is passed, reading
    ''' Length throws before either field is assigned, and the Catch leaves the previous state
    ''' unchanged.
    ''' </summary>
    Private Sub SetError(ByVal strErrorMessage As String)
        Try
            blnIsError = strErrorMessage.Length <> 0
            strLastError = strErrorMessage
        Catch ex As Exception

        End Try
    End Sub
    Public Sub ClearErrors()
        Call SetError("")
    End Sub
    ''' <summary>
    ''' Records a construction error using the same non-empty rule as SetError. It always sets
    ''' blnSendThisAck to False, even when the message is empty, and that flag is separate from
    ''' blnSendACK behind SendThisAcknowledgement.
    ''' </summary>
    Friend Sub SetConstructionError(ByVal strErrorMessage As String)
        Try
            blnConstructionError = strErrorMessage.Length <> 0
            strConstructionError = strErrorMessage
            blnSendThisAck = False
        Catch ex As Exception

        End Try

    End Sub
    ''' <summary>
    ''' Packs the five HL7 delimiters into one string in MSH order: field, component, repeat,
    ''' escape, subcomponent. With the defaults this gives "|^~\&amp;".
    ''' </summary>
    Friend Property ParsingCharacters() As String
        Get
            Return FieldDelimiter & ComponentDelimiter & RepeatDelimiter & EscapeDelimiter & SubComponentDelimiter
        End Get
        Set(ByVal value As String)
            ' The setter accepts exactly 5 characters and throws otherwise. LoadObjectFromCallBack
            ' relies on this, and the exception reaches its Catch, which records the message in
            ' LastError.
            If value.Length <> 5 Then
                Throw New Exception("Invalid Parsing Characters")
            End If
            FieldDelimiter = Left(value, 1)
            SubComponentDelimiter = Right(value, 1)
            ComponentDelimiter = Mid(value, 2, 1)
            RepeatDelimiter = Mid(value, 3, 1)
            EscapeDelimiter = Mid(value, 4, 1)

        End Set
    End Property
    ''' <summary>
    ''' Parses a packet made by BuildThisCallBackReply. It returns False on a short packet or on any
    ''' exception without calling SetError, so LastError is not updated here.
    ''' </summary>
    Public Function LoadObjectFromCallBackReply(ByVal strCallBackReply As String) As Boolean
        Try
            Dim strWork As String
            Dim sTemp() As String
            ' Drops the first CallBackBOM.Length characters and removes every CallBackEOM
            ' occurrence, including any inside the acknowledgement text.
            strWork = Replace(Mid(strCallBackReply, CallBackBOM.Length + 1), CallBackEOM, "")
            sTemp = strWork.Split(CallBackFD)

            ' A well-formed reply splits into stop flag, send flag, acknowledgement and a trailing
            ' empty element. This gives an upper bound of 3, so at least 2 is required.
            If sTemp.GetUpperBound(0) < 2 Then
                Return False
            End If
            ' The raw reply is stored only after the shape check passes.
            ThisCallBackReply = strCallBackReply

            ' CBool parses the "True"/"False" text written by Boolean.ToString. Any other text
            ' throws, and the function returns False after the stop flag may already have been
            ' set.
            StopListenerFlag = CBool(sTemp(0))
            SendThisAcknowledgement = CBool(sTemp(1))
            ThisAcknowledgement = sTemp(2)
            Return True
        Catch ex As Exception
            Return False
        End Try

    End Function
    ''' <summary>
    ''' Restores the full object state from a packet made by BuildThisCallBack. It returns False and
    ''' sets LastError to "Invalid Callback Packet" when any group has too few fields.
    ''' </summary>
    Public Function LoadObjectFromCallBack(ByVal strCallBack As String) As Boolean
        Try
            Dim strWork As String
            Dim sTemp() As String
            Dim sMessPart() As String
            strWork = Replace(Mid(strCallBack, CallBackBOM.Length + 1), CallBackEOM, "")
            ClearErrors()
            ' Top-level groups separated by CallBackSD are: message, acknowledgement, listener
            ' profile, message MSH fields, ACK MSH fields, MSA fields, and a trailing empty
            ' element. The message and acknowledgement must not contain CallBackSD, or every later
            ' group shifts.
            sTemp = strWork.Split(CallBackSD)
            ' Six groups plus the trailing empty one give an upper bound of 6, so at least 5 is
            ' required.
            If sTemp.GetUpperBound(0) < 5 Then
                Call SetError("Invalid Callback Packet")
                Return False
            End If
            ' ThisCallBack, ThisHL7Message and ThisAcknowledgement are assigned before the inner
            ' groups are checked, so a False return can leave them, and any groups already read,
            ' updated.
            ThisCallBack = strCallBack
            ThisHL7Message = sTemp(0)
            ThisAcknowledgement = sTemp(1)

            ' The profile group was written as 7 fields plus a trailing CallBackFD, giving an
            ' upper bound of 7. The check requires at least 6.
            sMessPart = sTemp(2).Split(CallBackFD)
            If sMessPart.GetUpperBound(0) < 6 Then
                Call SetError("Invalid Callback Packet")
                Return False
            End If
            ListenerProfileID = sMessPart(0)
            BOM = sMessPart(1)
            EOM = sMessPart(2)
            SegmentDelimiter = sMessPart(3)
            ' A value that is not 5 characters throws in the ParsingCharacters setter and is
            ' reported through the Catch below.
            ParsingCharacters = sMessPart(4)
            SendThisAcknowledgement = CBool(sMessPart(5))
            StopListenerFlag = CBool(sMessPart(6))
            'HL7 MSH 

            sMessPart = sTemp(3).Split(CallBackFD)
            ' The 13 MSH fields plus the trailing delimiter give an upper bound of 13. The index
            ' order here must match the concatenation order in BuildThisCallBack.
            If sMessPart.GetUpperBound(0) < 12 Then
                Call SetError("Invalid Callback Packet")
                Return False
            End If
            HL7MSH_SendingApplication = sMessPart(0)
            HL7MSH_SendingFacility = sMessPart(1)
            HL7MSH_ReceivingApplication = sMessPart(2)
            HL7MSH_ReceivingFacility = sMessPart(3)
            HL7MSH_MessageDate = sMessPart(4)
            HL7MSH_Security = sMessPart(5)
            HL7MSH_MessageType = sMessPart(6)
            HL7MSH_MessageEvent = sMessPart(7)
            HL7MSH_ControlID = sMessPart(8)
            HL7MSH_ProcessingID = sMessPart(9)
            HL7MSH_HL7Version = sMessPart(10)
            HL7MSH_Field15 = sMessPart(11)
            HL7MSH_Field16 = sMessPart(12)

            'ACK MSH
            sMessPart = sTemp(4).Split(CallBackFD)
            ' The 11 ACK MSH fields plus the trailing delimiter give an upper bound of 11, checked
            ' against 10.
            If sMessPart.GetUpperBound(0) < 10 Then
                Call SetError("Invalid Callback Packet")
                Return False
            End If
            ACKMSH_SendingApplication = sMessPart(0)
            ACKMSH_SendingFacility = sMessPart(1)
            ACKMSH_ReceivingApplication = sMessPart(2)
            ACKMSH_ReceivingFacility = sMessPart(3)
            ACKMSH_DateTime = sMessPart(4)
            ACKMSH_Security = sMessPart(5)
            ACKMSH_MessageType = sMessPart(6)
            ACKMSH_MessageEvent = sMessPart(7)
            ACKMSH_ControlID = sMessPart(8)
            ACKMSH_ProcessingID = sMessPart(9)
            ACKMSH_HL7Version = sMessPart(10)
            'MSA
            sMessPart = sTemp(5).Split(CallBackFD)
            ' The 3 MSA fields plus the trailing delimiter give an upper bound of 3, checked
            ' against 2.
            If sMessPart.GetUpperBound(0) < 2 Then
                Call SetError("Invalid Callback Packet")
                Return False
            End If
            ACKMSA_AcknowledgementCode = sMessPart(0)
            ACKMSA_ControlID = sMessPart(1)
            ACKMSA_ErrorMessage = sMessPart(2)

            Return True
        Catch ex As Exception
            ' Exceptions, such as a CBool failure or a rejected ParsingCharacters value, are
            ' converted into LastError and a False result.
            Call SetError(ex.Message)
            Return False
        End Try

    End Function
    ''' <summary>
    ''' Serializes every property into ThisCallBack, starting with CallBackBOM and ending with
    ''' CallBackEOM. ThisCallBack is cleared first, so it is empty if the build fails.
    ''' </summary>
    Public Function BuildThisCallBack() As Boolean
        Dim strWork As String
        Dim strTemp As String
        ThisCallBack = ""
        Try

            strWork = ""
            strTemp = ""
            strWork = CallBackBOM & ThisHL7Message & CallBackSD & ThisAcknowledgement & CallBackSD
            ' Each field group ends with a CallBackFD before its CallBackSD. This adds the empty
            ' trailing element that the upper-bound checks in LoadObjectFromCallBack allow for.
            strTemp = ListenerProfileID & CallBackFD _
                        & BOM & CallBackFD _
                        & EOM & CallBackFD _
                        & SegmentDelimiter & CallBackFD _
                        & ParsingCharacters & CallBackFD _
                        & SendThisAcknowledgement.ToString & CallBackFD _
                        & StopListenerFlag.ToString & CallBackFD _
                        & CallBackSD

            strWork = strWork & strTemp
            ' This field order is the index order that LoadObjectFromCallBack reads back, so
            ' adding or reordering a field here needs the same change there.
            strTemp = HL7MSH_SendingApplication & CallBackFD _
              & HL7MSH_SendingFacility & CallBackFD _
              & HL7MSH_ReceivingApplication & CallBackFD _
              & HL7MSH_ReceivingFacility & CallBackFD _
              & HL7MSH_MessageDate & CallBackFD _
              & HL7MSH_Security & CallBackFD _
              & HL7MSH_MessageType & CallBackFD _
              & HL7MSH_MessageEvent & CallBackFD _
              & HL7MSH_ControlID & CallBackFD _
              & HL7MSH_ProcessingID & CallBackFD _
              & HL7MSH_HL7Version & CallBackFD _
              & HL7MSH_Field15 & CallBackFD _
              & HL7MSH_Field16 & CallBackFD _
              & CallBackSD
            strWork = strWork & strTemp

            'Ack MSH
            strTemp = ACKMSH_SendingApplication & CallBackFD _
                     & ACKMSH_SendingFacility & CallBackFD _
                     & ACKMSH_ReceivingApplication & CallBackFD _
                     & ACKMSH_ReceivingFacility & CallBackFD _
                     & ACKMSH_DateTime & CallBackFD _
                     & ACKMSH_Security & CallBackFD _
                     & ACKMSH_MessageType & CallBackFD _
                     & ACKMSH_MessageEvent & CallBackFD _
                     & ACKMSH_ControlID & CallBackFD _
                     & ACKMSH_ProcessingID & CallBackFD _
                     & ACKMSH_HL7Version & CallBackFD _
                     & CallBackSD
            strWork = strWork & strTemp

            ' The MSA group closes the packet, followed by CallBackSD and then CallBackEOM.
            strTemp = ACKMSA_AcknowledgementCode & CallBackFD _
                        & ACKMSA_ControlID & CallBackFD _
                        & ACKMSA_ErrorMessage & CallBackFD _
                        & CallBackSD & CallBackEOM
            strWork = strWork & strTemp
            ThisCallBack = strWork
            Return True
        Catch ex As Exception
            Call SetError(ex.Message)
            Return False
        End Try

    End Function
    ''' <summary>
    ''' Produces the short reply packet in the form BOM, stop flag, FD, send flag, FD,
    ''' acknowledgement, FD, EOM, which LoadObjectFromCallBackReply parses.
    ''' </summary>
    Public Function BuildThisCallBackReply() As Boolean
        Dim strWork As String
        ThisCallBackReply = ""
        Try
            strWork = ""
            ClearErrors()
            strWork = CallBackBOM & _
                      Me.StopListenerFlag.ToString & CallBackFD & _
                      Me.SendThisAcknowledgement.ToString & CallBackFD & _
                      Me.ThisAcknowledgement & CallBackFD & _
                      CallBackEOM
            ThisCallBackReply = strWork
            Return True
        Catch ex As Exception
            Call SetError(ex.Message)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' ListenerProfileID is stored in sListenerUserID.
    ''' </summary>
    Public Property ListenerProfileID() As String
        Get
            Return sListenerUserID
        End Get
        Set(ByVal value As String)
            sListenerUserID = value
        End Set
    End Property
    ''' <summary>
    ''' Carried in both callback packets and restored by both Load methods.
    ''' </summary>
    Public Property StopListenerFlag() As Boolean
        Get
            Return blnStopListener
        End Get
        Set(ByVal value As Boolean)
            blnStopListener = value
        End Set
    End Property
    ''' <summary>
    ''' Your HL7 Message
    ''' </summary>

    Public Property ThisHL7Message() As String
        Get
            Return sHL7MessageBody
        End Get
        Set(ByVal value As String)
            sHL7MessageBody = value
        End Set
    End Property

    ''' <summary>
    ''' Available for your use to place your Acknowledgement for your HL7 Message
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
    ''' Backed by blnSendACK, which defaults to True. SetConstructionError does not change it.
    ''' </summary>
    Public Property SendThisAcknowledgement() As Boolean
        Get
            Return blnSendACK
        End Get
        Set(ByVal value As Boolean)
            blnSendACK = value
        End Set
    End Property
    Public Property BOM() As String
        Get
            Return strBOM
        End Get
        Set(ByVal value As String)
            strBOM = value
        End Set
    End Property


    Public Property ComponentDelimiter() As String
        Get
            Return strComponentDelimiter
        End Get
        Set(ByVal value As String)
            strComponentDelimiter = value
        End Set
    End Property


    Public Property EOM() As String
        Get
            Return strEOM
        End Get
        Set(ByVal value As String)
            strEOM = value
        End Set
    End Property


    Public Property EscapeDelimiter() As String
        Get
            Return strEscapeDelimiter
        End Get
        Set(ByVal value As String)
            strEscapeDelimiter = value
        End Set
    End Property


    Public Property FieldDelimiter() As String
        Get
            Return strFieldDelimiter
        End Get
        Set(ByVal value As String)
            strFieldDelimiter = value
        End Set
    End Property

    Public Property RepeatDelimiter() As String
        Get
            Return strRepeatDelimiter
        End Get
        Set(ByVal value As String)
            strRepeatDelimiter = value
        End Set
    End Property

    ''' <summary>
    ''' SegmentDelimiter is backed by strSOM. PopulateAcknowledgment splits segments on it, and
    ''' BuildThisAcknowledgement ends each segment with it.
    ''' </summary>
    Public Property SegmentDelimiter() As String
        Get
            Return strSOM
        End Get
        Set(ByVal value As String)
            strSOM = value
        End Set
    End Property


    Public Property SubComponentDelimiter() As String
        Get
            Return strSubComponentDelimiter
        End Get
        Set(ByVal value As String)
            strSubComponentDelimiter = value
        End Set
    End Property
    ''' <summary>
    ''' The ACKMSH_ properties hold the fields of the acknowledgement's MSH segment.
    ''' PopulateAcknowledgment fills them, and BuildThisAcknowledgement renders them.
    ''' </summary>
    Public Property ACKMSH_SendingApplication() As String
        Get
            Return sSendingApplication
        End Get
        Set(ByVal value As String)
            sSendingApplication = value
        End Set
    End Property
    Public Property ACKMSH_SendingFacility() As String
        Get
            Return sSendingFacility
        End Get
        Set(ByVal value As String)
            sSendingFacility = value
        End Set
    End Property
    Public Property ACKMSH_ReceivingApplication() As String
        Get
            Return sReceivingApplication
        End Get
        Set(ByVal value As String)
            sReceivingApplication = value
        End Set
    End Property
    Public Property ACKMSH_ReceivingFacility() As String
        Get
            Return sReceivingFacility
        End Get
        Set(ByVal value As String)
            sReceivingFacility = value
        End Set
    End Property
    ''' <summary>
    ''' Backed by sMessageDate, which starts as the construction time. ClearAcknowledgement then
    ''' sets it to empty, and PopulateAcknowledgment sets it to the current time.
    ''' </summary>
    Public Property ACKMSH_DateTime() As String
        Get
            Return sMessageDate
        End Get
        Set(ByVal value As String)
            sMessageDate = value
        End Set
    End Property
    Public Property ACKMSH_Security() As String
        Get
            Return sSecurityType
        End Get
        Set(ByVal value As String)
            sSecurityType = value
        End Set
    End Property
    Public Property ACKMSH_MessageType() As String
        Get
            Return sMessageType
        End Get
        Set(ByVal value As String)
            sMessageType = value
        End Set
    End Property
    Public Property ACKMSH_MessageEvent() As String
        Get
            Return sMessageEvent
        End Get
        Set(ByVal value As String)
            sMessageEvent = value
        End Set
    End Property
    Public Property ACKMSH_ControlID() As String
        Get
            Return sAckControlID
        End Get
        Set(ByVal value As String)
            sAckControlID = value
        End Set
    End Property
    Public Property ACKMSH_ProcessingID() As String
        Get
            Return sProcessingID
        End Get
        Set(ByVal value As String)
            sProcessingID = value
        End Set
    End Property
    Public Property ACKMSH_HL7Version() As String
        Get
            Return sVersionID
        End Get
        Set(ByVal value As String)
            sVersionID = value
        End Set
    End Property
    ''' <summary>
    ''' The MSA acknowledgement code. The backing field defaults to "AA", and PopulateAcknowledgment
    ''' sets it from HL7AckType.
    ''' </summary>
    Public Property ACKMSA_AcknowledgementCode() As String
        Get
            Return sMSAType
        End Get
        Set(ByVal value As String)
            sMSAType = value
        End Set
    End Property
    ''' <summary>
    ''' The MSA control ID. PopulateAcknowledgment sets it to the original message's MSH-10 so the
    ''' acknowledgement refers back to that message.
    ''' </summary>
    Public Property ACKMSA_ControlID() As String
        Get
            Return sControlID
        End Get
        Set(ByVal value As String)
            sControlID = value
        End Set
    End Property
    Public Property ACKMSA_ErrorMessage() As String
        Get
            Return sErrorText
        End Get
        Set(ByVal value As String)
            sErrorText = value
        End Set
    End Property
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
    ''' The HL7MSH_ properties can be read publicly but set only within the assembly. They are
    ''' filled by PopulateAcknowledgment and LoadObjectFromCallBack.
    ''' </summary>
    Public Property HL7MSH_Field15() As String
        Get
            Return sHL7MessageMSH15
        End Get
        Friend Set(ByVal value As String)
            sHL7MessageMSH15 = value
        End Set
    End Property
    Public Property HL7MSH_Field16() As String
        Get
            Return sHL7MessageMSH16
        End Get
        Friend Set(ByVal value As String)
            sHL7MessageMSH16 = value
        End Set
    End Property
    Public Property HL7MSH_ControlID() As String
        Get
            Return sHL7MessageControlID
        End Get
        Friend Set(ByVal value As String)
            sHL7MessageControlID = value
        End Set
    End Property
    Public Property HL7MSH_MessageDate() As String
        Get
            Return sHL7MessageDate
        End Get
        Friend Set(ByVal value As String)
            sHL7MessageDate = value
        End Set
    End Property
    Public Property HL7MSH_SendingApplication() As String
        Get
            Return sHL7MessageSA
        End Get
        Friend Set(ByVal value As String)
            sHL7MessageSA = value
        End Set
    End Property
    Public Property HL7MSH_SendingFacility() As String
        Get
            Return sHL7MessageSF
        End Get
        Friend Set(ByVal value As String)
            sHL7MessageSF = value
        End Set
    End Property
    Public Property HL7MSH_ReceivingApplication() As String
        Get
            Return sHL7MessageRA
        End Get
        Friend Set(ByVal value As String)
            sHL7MessageRA = value
        End Set
    End Property
    Public Property HL7MSH_ReceivingFacility() As String
        Get
            Return sHL7MessageRF
        End Get
        Friend Set(ByVal value As String)
            sHL7MessageRF = value
        End Set
    End Property

    Public Property HL7MSH_Security() As String
        Get
            Return sHL7MessageSecurity
        End Get
        Friend Set(ByVal value As String)
            sHL7MessageSecurity = value
        End Set
    End Property
    Public Property HL7MSH_ProcessingID() As String
        Get
            Return sHL7MessageProcessingID
        End Get
        Friend Set(ByVal value As String)
            sHL7MessageProcessingID = value
        End Set
    End Property

    Public Property HL7MSH_HL7Version() As String
        Get
            Return sHL7MessageVersion
        End Get
        Friend Set(ByVal value As String)
            sHL7MessageVersion = value
        End Set
    End Property
  
    Public Property HL7MSH_MessageType() As String
        Get
            Return sHL7MessageType
        End Get
        Friend Set(ByVal value As String)
            sHL7MessageType = value
        End Set
    End Property
    Public Property HL7MSH_MessageEvent() As String
        Get
            Return sHL7MessageEvent
        End Get
        Friend Set(ByVal value As String)
            sHL7MessageEvent = value
        End Set
    End Property

    ''' <summary>
    ''' Writes ThisCallBackReply to a file. It returns False with LastError set when the name or the
    ''' content is empty, or when any file operation throws.
    ''' </summary>
    Friend Function SaveThisCallBackReply(ByVal strFileName As String) As Boolean
        Try
            Dim writer As BinaryWriter
            Dim stream As FileStream

            ClearErrors()
            If strFileName.Length = 0 Then
                Call SetError("Invalid file name")
                Return False
            End If
            If ThisCallBackReply.Length = 0 Then
                Call SetError("ThisCallbackReply contains no data")
                Return False
            End If

            ' When IsFile reports the path, the file is deleted and checked again. This makes a
            ' file that cannot be removed fail with an explicit "Error overwriting" message.
            If IsFile(strFileName) Then
                IO.File.Delete(strFileName)
                If IsFile(strFileName) Then
                    Throw New Exception("Error overwriting " & strFileName)
                End If
            End If
            stream = New FileStream(strFileName, FileMode.Create, FileAccess.Write)
            writer = New BinaryWriter(stream)
            ' The string is converted to bytes with Encoding.Default, so the bytes on disk depend
            ' on the runtime's default encoding rather than being fixed.
            writer.Write(System.Text.Encoding.Default.GetBytes(ThisCallBackReply))
            writer.Close()
            stream.Close()
            Return True

        Catch ex As Exception
            Call SetError(ex.Message)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Same steps as SaveThisCallBackReply, applied to ThisCallBack.
    ''' </summary>
    Friend Function SaveThisCallBack(ByVal strFileName As String) As Boolean
        Try
            Dim writer As BinaryWriter
            Dim stream As FileStream

            ClearErrors()
            If strFileName.Length = 0 Then
                Call SetError("Invalid file name")
                Return False
            End If
            If ThisCallBack.Length = 0 Then
                Call SetError("ThisCallback contains no data")
                Return False
            End If

            If IsFile(strFileName) Then
                IO.File.Delete(strFileName)
                If IsFile(strFileName) Then
                    Throw New Exception("Error overwriting " & strFileName)
                End If
            End If
            stream = New FileStream(strFileName, FileMode.Create, FileAccess.Write)
            writer = New BinaryWriter(stream)
            writer.Write(System.Text.Encoding.Default.GetBytes(ThisCallBack))
            writer.Close()
            stream.Close()
            Return True

        Catch ex As Exception
            Call SetError(ex.Message)
            Return False
        End Try

    End Function
    ''' <summary>
    ''' Same steps as SaveThisCallBackReply, applied to ThisAcknowledgement. The acknowledgement
    ''' must already have been built or loaded, or the content check fails.
    ''' </summary>
    Public Function SaveThisAcknowledgement(ByVal strFileName As String) As Boolean
        Try
            Dim writer As BinaryWriter
            Dim stream As FileStream

            ClearErrors()
            If strFileName.Length = 0 Then
                Call SetError("Invalid file name")
                Return False
            End If
            If ThisAcknowledgement.Length = 0 Then
                Call SetError("ThisAcknowledgement contains no data")
                Return False
            End If

            If IsFile(strFileName) Then
                IO.File.Delete(strFileName)
                If IsFile(strFileName) Then
                    Throw New Exception("Error overwriting " & strFileName)
                End If
            End If
            stream = New FileStream(strFileName, FileMode.Create, FileAccess.Write)
            writer = New BinaryWriter(stream)
            writer.Write(System.Text.Encoding.Default.GetBytes(ThisAcknowledgement))
            writer.Close()
            stream.Close()
            Return True

        Catch ex As Exception
            Call SetError(ex.Message)
            Return False
        End Try

    End Function
    ''' <summary>
    ''' Same steps as SaveThisCallBackReply, applied to ThisHL7Message.
    ''' </summary>
    Public Function SaveThisMessage(ByVal strFileName As String) As Boolean
        Try
            Dim writer As BinaryWriter
            Dim stream As FileStream

            ClearErrors()
            If strFileName.Length = 0 Then
                Call SetError("Invalid file name")
                Return False
            End If
            If ThisHL7Message.Length = 0 Then
                Call SetError("ThisHL7Message contains no data")
                Return False
            End If

            If IsFile(strFileName) Then
                IO.File.Delete(strFileName)
                If IsFile(strFileName) Then
                    Throw New Exception("Error overwriting " & strFileName)
                End If
            End If
            stream = New FileStream(strFileName, FileMode.Create, FileAccess.Write)
            writer = New BinaryWriter(stream)
            writer.Write(System.Text.Encoding.Default.GetBytes(ThisHL7Message))
            writer.Close()
            stream.Close()
            Return True

        Catch ex As Exception
            Call SetError(ex.Message)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Renders the ACKMSH_ and ACKMSA_ properties as a two-segment HL7 acknowledgement framed by
    ''' BOM and EOM. It stores the result in ThisAcknowledgement and also returns it, or returns ""
    ''' on failure.
    ''' </summary>
    Public Function BuildThisAcknowledgement() As String
        Dim strFD, strWork As String

        Try
            strWork = BOM & "MSH"
            strFD = FieldDelimiter
            ' MSH-1 is the field delimiter itself, and MSH-2 is the other four encoding
            ' characters. With the defaults the segment starts "MSH|^~\&|".
            strWork = strWork & FieldDelimiter & _
                       ComponentDelimiter & _
                       RepeatDelimiter & _
                       EscapeDelimiter & _
                       SubComponentDelimiter & _
                       strFD
            ' The fields follow in order MSH-3 to MSH-12, for example
            ' "...|RecvApp|RecvFac|SendApp|SendFac|<time>||ACK|<id>|<proc>|<ver>" followed by the
            ' segment delimiter.
            strWork = strWork & _
                       ACKMSH_SendingApplication & strFD & _
                       ACKMSH_SendingFacility & strFD & _
                       ACKMSH_ReceivingApplication & strFD & _
                       ACKMSH_ReceivingFacility & strFD & _
                       ACKMSH_DateTime & strFD & _
                       ACKMSH_Security & strFD & _
                       ACKMSH_MessageType & oVB.IIF(ACKMSH_MessageEvent.Length > 0, ComponentDelimiter & ACKMSH_MessageEvent, "") & strFD & _
                       ACKMSH_ControlID & strFD & _
                       ACKMSH_ProcessingID & strFD & _
                       ACKMSH_HL7Version & SegmentDelimiter
            ' The MSA segment is code, control ID and error text, for example "MSA|AA|<original
            ' id>|", then the segment delimiter and EOM.
            strWork = strWork & _
                      "MSA" & strFD & _
                      ACKMSA_AcknowledgementCode & strFD & _
                      ACKMSA_ControlID & strFD & _
                      ACKMSA_ErrorMessage & SegmentDelimiter & _
                      EOM
            Rem MSA End
            ThisAcknowledgement = strWork
            Return strWork
        Catch ex As Exception
            Call SetError(ex.Message)
            Return ""
        End Try


    End Function
    ''' <summary>
    ''' Resets the error state, the acknowledgement text and every ACKMSH_, ACKMSA_ and HL7MSH_
    ''' property to empty. It always returns True.
    ''' </summary>
    Public Function ClearAcknowledgement() As Boolean

        ClearErrors()
        SetConstructionError("")
        ThisAcknowledgement = ""
        ACKMSH_ControlID = ""
        ACKMSH_DateTime = ""
        ACKMSH_MessageEvent = ""
        ACKMSH_HL7Version = ""
        ACKMSH_ProcessingID = ""
        ACKMSH_ReceivingApplication = ""
        ACKMSH_ReceivingFacility = ""
        ACKMSH_Security = ""
        ACKMSH_SendingApplication = ""
        ACKMSH_SendingFacility = ""
        ACKMSA_AcknowledgementCode = ""
        ACKMSA_ControlID = ""
        ACKMSA_ErrorMessage = ""
        ACKMSH_MessageType = ""
        ' The parsed message's MSH fields are cleared here too, so PopulateAcknowledgment starts
        ' from empty values before re-reading them.
        HL7MSH_Field15 = ""
        HL7MSH_Field16 = ""
        HL7MSH_ControlID = ""
        HL7MSH_HL7Version = ""
        HL7MSH_MessageDate = ""
        HL7MSH_ProcessingID = ""
        HL7MSH_ReceivingApplication = ""
        HL7MSH_ReceivingFacility = ""
        HL7MSH_MessageEvent = ""
        HL7MSH_MessageType = ""
        HL7MSH_Security = ""
        HL7MSH_SendingApplication = ""
        HL7MSH_SendingFacility = ""
        Return True

    End Function
    ''' <summary>
    ''' Parses the MSH segment of the given text, or of ThisHL7Message when the text is empty, and
    ''' prepares a reply acknowledgement. HL7AckType defaults to "AA", and BuildThisAcknowledgement
    ''' must be called afterwards to produce the text.
    ''' </summary>
    Public Function PopulateAcknowledgment(Optional ByVal HL7MessageString As String = "", _
                                            Optional ByVal HL7AckType As String = "AA", _
                                            Optional ByVal HL7ErrorText As String = "") As Boolean
        Try
            Dim strWork As String
            Dim blnInvalidSegment As Boolean
            Dim blnNoSegment As Boolean
            Dim sTemp() As String
            Dim sFields() As String
            Dim sFields2() As String
            Dim lThisPart As Long
            Dim strTemp As String
            strWork = ""
            blnNoSegment = False
            blnInvalidSegment = False
            If HL7MessageString.Length = 0 Then
                strWork = ThisHL7Message
            Else
                strWork = HL7MessageString
            End If
            ' Every EOM occurrence is removed before parsing.
            strWork = Replace(strWork, EOM, "")
            ClearErrors()
            SetConstructionError("")
            ' Also resets the delimiters' dependents by clearing all MSH and acknowledgement
            ' properties before the new values are read.
            Call ClearAcknowledgement()
            ' Only the first BOM occurrence is removed. Replace is called with start 1 and count
            ' 1.
            strWork = Replace(strWork, BOM, "", 1, 1)
            ' A missing leading "MSH" records an error but does not stop processing, so the
            ' delimiter and field reads below still run on whatever text is present.
            If oVB.Left(strWork, 3).ToUpper <> "MSH" Then
                Call SetError("MSH Segment must be 1st segment. Invalid HL7 message OR possibly invalid BOM")
            End If
            ' Characters 4 to 8 are taken as the message's own delimiters. For "MSH|^~\&|..." this
            ' gives "|^~\&", replacing the current delimiters for both parsing and the later ACK.
            strTemp = oVB.Mid(strWork, 4, 5)
            FieldDelimiter = oVB.Left(strTemp, 1)
            ComponentDelimiter = oVB.Mid(strTemp, 2, 1)
            RepeatDelimiter = oVB.Mid(strTemp, 3, 1)
            EscapeDelimiter = oVB.Mid(strTemp, 4, 1)
            SubComponentDelimiter = oVB.Right(strTemp, 1)

            ' Splitting on SegmentDelimiter leaves the MSH segment in sTemp(0), which is the only
            ' segment whose fields are read below.
            sTemp = strWork.Split(SegmentDelimiter)
            If sTemp.GetUpperBound(0) < 0 Then
                blnNoSegment = True
            Else
                For lThisPart = 1 To sTemp.GetUpperBound(0)
                    If sTemp(lThisPart).Length < 3 Then
                    Else
                        If oVB.Instr(1, "ABCDEFGHIJKLMNOPQRSTUVWXYZ1234567890", oVB.Left(sTemp(lThisPart).ToUpper, 1), clsVBWrapper.CompareMethod.CompMethodBinary) = 0 Then
                            blnInvalidSegment = True
                            Exit For
                        End If
                    End If
                Next
            End If
            ' Field index is the HL7 field number minus one, because the field delimiter itself
            ' counts as MSH-1. Index 2 is MSH-3, index 8 is MSH-9 and index 9 is MSH-10.
            sFields = sTemp(0).Split(FieldDelimiter)
            ' The array is padded to 16 entries so that short MSH segments read "" instead of
            ' raising IndexOutOfRange. For "MSH|^~\&|APP|FAC", entries 4 to 15 are empty.
            ReDim sFields2(15)
            For lThisPart = 0 To 15
                If lThisPart <= sFields.GetUpperBound(0) Then
                    sFields2(lThisPart) = sFields(lThisPart)
                Else
                    sFields2(lThisPart) = ""
                End If
            Next

            'Construct sending application for Ack
            sSendingApplication = sFields2(2)
            sSendingFacility = sFields2(3)
            sReceivingApplication = sFields2(4)
            sReceivingFacility = sFields2(5)
            sControlID = sFields2(9)
            sProcessingID = sFields2(10)
            sVersionID = sFields2(11)

            ' Only the sending application and facility are trimmed. After the swap below, they
            ' become the acknowledgement's receiving values.
            HL7MSH_SendingApplication = sFields2(2).Trim
            HL7MSH_SendingFacility = sFields2(3).Trim
            HL7MSH_ReceivingApplication = sFields2(4)
            HL7MSH_ReceivingFacility = sFields2(5)
            HL7MSH_MessageDate = sFields2(6)
            HL7MSH_Security = sFields2(7)
            HL7MSH_ControlID = sFields2(9)
            HL7MSH_ProcessingID = sFields2(10)
            HL7MSH_HL7Version = sFields2(11)
            ' MSH-9 is split on the message's component delimiter. For example, "ADT^A01" gives
            ' type "ADT" and event "A01".
            If sFields2(8).Length > 0 Then
                sTemp = sFields2(8).Split(ComponentDelimiter)
                ' A type with no component, such as "ADT", is padded so that the event becomes ""
                ' instead of an index error.
                If UBound(sTemp) < 1 Then
                    ReDim Preserve sTemp(1)
                    sTemp(1) = ""
                End If
                HL7MSH_MessageType = sTemp(0)
                HL7MSH_MessageEvent = sTemp(1)
            Else
                HL7MSH_MessageType = ""
                HL7MSH_MessageEvent = ""
            End If

            'Build acknowledgment
            ACKMSH_HL7Version = HL7MSH_HL7Version
            ACKMSH_ProcessingID = HL7MSH_ProcessingID
            ' The reply's sender is the original receiver and the reply's receiver is the original
            ' sender.
            ACKMSH_SendingApplication = HL7MSH_ReceivingApplication
            ACKMSH_SendingFacility = HL7MSH_ReceivingFacility
            ACKMSH_ReceivingApplication = HL7MSH_SendingApplication
            ACKMSH_ReceivingFacility = HL7MSH_SendingFacility
            ACKMSH_MessageType = "ACK"
            ACKMSH_MessageEvent = ""
            ' Each acknowledgement gets a fresh control ID from MakeControlID.
            ACKMSH_ControlID = MakeControlID()
            Me.ACKMSH_DateTime = DateTime.Now.ToString("yyyyMMddHHmmss")
            ACKMSH_Security = HL7MSH_Security

            ACKMSA_AcknowledgementCode = HL7AckType
            ACKMSA_ErrorMessage = HL7ErrorText
            ' The MSA control ID echoes the original MSH-10 so that the acknowledgement can be
            ' matched to the message.
            ACKMSA_ControlID = HL7MSH_ControlID
            Return True
        Catch ex As Exception
            ' A failure is recorded both as a general error and as a construction error, which
            ' also clears blnSendThisAck.
            Call Me.SetError(ex.Message)
            Me.SetConstructionError(ex.Message)
            Return False
        End Try

    End Function

    Friend sAckControlID As String = ""
    Friend sErrorText As String = ""
    Friend sControlID As String = ""
    ''' <summary>
    ''' Initialized when the object is created, so it holds the construction time until it is
    ''' cleared or set again.
    ''' </summary>
    Friend sMessageDate As String = Date.Now.ToString("yyyyMMddHHmmss")
    Friend sSendingApplication As String = ""
    Friend sSendingFacility As String = ""
    Friend sReceivingApplication As String = ""
    Friend sReceivingFacility As String = ""
    Friend sProcessingID As String = ""
    Friend sVersionID As String = ""
    Friend sAck As String = ""
    Friend sMSAType As String = "AA"
    Friend sMessageType As String = ""
    Friend sSecurityType As String = ""
    Friend sMessageEvent As String = ""
    ''' <summary>
    ''' The default delimiters, "|^~\&amp;" in order. PopulateAcknowledgment and the
    ''' ParsingCharacters setter replace them.
    ''' </summary>
    Friend strFieldDelimiter As String = "|"
    Friend strComponentDelimiter As String = "^"
    Friend strRepeatDelimiter As String = "~"
    Friend strEscapeDelimiter As String = "\"
    Friend strSubComponentDelimiter As String = "&"
    Friend blnSendACK As Boolean = True
    Friend blnSendAlternate As Boolean = False
    Friend strACKMessage As String = ""
    ''' <summary>
    ''' The default BOM, EOM and segment delimiter are built with FromHexStr and
    ''' StringFromHexString. They can be changed through the BOM, EOM and SegmentDelimiter
    ''' properties or a loaded callback packet.
    ''' </summary>
    Friend strBOM As String = FromHexStr("0x0B")
    Friend strEOM As String = StringFromHexString("0x1C,0x0D")
    Friend strSOM As String = FromHexStr("0x0D")
    Friend sHL7MessageMSH15 As String = ""
    Friend sHL7MessageMSH16 As String = ""
    Friend sHL7MessageSA As String = ""
    Friend sHL7MessageSF As String = ""
    Friend sHL7MessageRA As String = ""
    Friend sHL7MessageRF As String = ""
    Friend sHL7MessageDate As String = ""
    Friend sHL7MessageType As String = ""
    Friend sHL7MessageEvent As String = ""
    Friend sHL7MessageVersion As String = ""
    Friend sHL7MessageSecurity As String = ""
    Friend sHL7MessageProcessingID As String = ""
    Friend sHL7MessageControlID As String = ""
    Friend sHL7MessageBody As String = ""
    Friend blnStopListener As Boolean = False
    ''' <summary>
    ''' Callback framing values, set only in the constructor. They are independent of the HL7 BOM,
    ''' EOM and delimiters, so every Build and Load method in this class uses the same packet
    ''' format.
    ''' </summary>
    Private CallBackEOM As String = ""
    Private CallBackBOM As String = ""
    Private CallBackSD As String = ""
    Private CallBackFD As String = ""
    ''' <summary>
    ''' ThisCallBack and ThisCallBackReply hold the last packet built or loaded. The Save methods
    ''' write their contents.
    ''' </summary>
    Public ThisCallBack As String = ""
    Public ThisCallBackReply As String = ""
    Public sListenerUserID As String = ""

    ''' <summary>
    ''' Sets the callback framing to fixed character sequences. A packet produced by
    ''' BuildThisCallBack parses with LoadObjectFromCallBack only when both instances use these same
    ''' values.
    ''' </summary>
    Public Sub New()
        Rem ****************************************************************
        Rem * Initialize Callback packet delimiters
        Rem ****************************************************************
        CallBackBOM = oVB.Chr(11) & oVB.Chr(12) & oVB.Chr(13)
        CallBackEOM = oVB.Chr(27) & oVB.Chr(28) & oVB.Chr(29)
        CallBackSD = oVB.Chr(1)
        CallBackFD = oVB.Chr(3)
    End Sub
End Class
