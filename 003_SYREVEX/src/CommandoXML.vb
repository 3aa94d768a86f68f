Option Explicit On

Friend Class CommandoXML

#Region " ENUMERATORS "
    Public Enum OpenXMLConstant
        cXMLFILE
        cXMLSTRING
    End Enum
    ''' <summary>
    ''' The values run cxV20 = 1 through cxV40 = 4, and cxAuto = 99 asks for detection. The
    ''' value 0 is used elsewhere as "no parser".
    ''' </summary>
    Public Enum ParserVersionConstant
        cxV20 = 1
        cxV26
        cxV30
        cxV40
        cxAuto = 99
    End Enum
    Private Enum XMLDocumentInfoConstant
        xdiVERSION
        xdiENCODING
        xdiSTANDALONE
    End Enum
    Private Enum NodeRelationshipConstant
        norSIBLING
        norCHILD
    End Enum
#End Region

#Region " DECLARATIONS "
    ''' <summary>
    ''' These are untyped, so every member call on them is late-bound and resolved against the
    ''' COM object at run time. A misspelt member fails only when it is reached.
    ''' </summary>
    Private XMLDoc
    Private xmlTmpDoc
    Private Const CONST_DOMDOCUMENT As String = "DOMDocument"
    Private Const CONST_INVOKE_DOMDOCUMENT_40 As String = "Msxml2.DOMDocument.4.0"
    Private Const CONST_INVOKE_DOMDOCUMENT_30 As String = "Msxml2.DOMDocument.3.0"
    Private Const CONST_INVOKE_DOMDOCUMENT_26 As String = "Msxml2.DOMDocument.2.6"
    Private Const CONST_INVOKE_DOMDOCUMENT_20 As String = "Msxml.DOMDocument"

    Private mpavCurrentParserVersion As ParserVersionConstant

    Private mError As Boolean
    Private mLastError As String
#End Region

#Region " BASIC PROPERTIES/FUNCTIONS "
    ''' <summary>
    ''' Both documents are released. The detected parser version is kept, so a later
    ''' OpenFromString or OpenFromFile works without calling Initialize again.
    ''' </summary>
    Public Sub Close()
        Me.XMLDoc = Nothing
        Me.xmlTmpDoc = Nothing
    End Sub

    Public Property IsError
        Get
            IsError = mError
        End Get
        Friend Set(ByVal Value)
            ' A failed conversion sets IsError itself and records the message. The LastError
            ' setter only sets IsError back to True in its own Catch, and that conversion
            ' cannot fail, so the two setters cannot recurse without end.
            Try
                mError = CBool(Value)
            Catch ex As Exception
                mError = True
                Me.LastError = ex.Message
            End Try
        End Set
    End Property
    Public Property LastError
        Get
            LastError = mLastError
        End Get
        Friend Set(ByVal Value)
            ' Passing Nothing makes ToString throw. The exception text is then stored instead,
            ' and IsError is set.
            Try
                mLastError = Value.ToString
            Catch ex As Exception
                mLastError = ex.Message
                Me.IsError = True
            End Try
        End Set
    End Property
    ''' <summary>
    ''' Always returns True. The return value carries no information.
    ''' </summary>
    Public Function ClearErrors()
        Me.IsError = False
        Me.LastError = ""
        ClearErrors = True
    End Function
#End Region

#Region " ENHANCED PROPERTIES/FUNCTIONS "

    ''' <summary>
    ''' Returns "" when no document is loaded or serialisation fails, with the error recorded.
    ''' </summary>
    Public ReadOnly Property XML
        Get
            Try
                '   return the XML which describes the XMLDOM in its current state
                XML = Me.XMLDoc.Xml
            Catch ex As Exception
                SetError(ex.Message)
                XML = ""
            End Try
        End Get
    End Property
    ''' <summary>
    ''' An empty message clears IsError instead of setting it, so SetError("") acts as a reset
    ''' of the flag.
    ''' </summary>
    Private Sub SetError(ByVal strMessage)
        '	sets the current error information in a standard way
        Me.IsError = (strMessage.ToString.Length > 0)
        Me.LastError = strMessage.ToString
    End Sub
    ''' <summary>
    ''' The value is read from the attributes of the document's first child node. For a document
    ''' that begins with &lt;?xml version="1.0"?&gt;, xdiVERSION gives "1.0". Any failure gives
    ''' "Unknown".
    ''' </summary>
    Private ReadOnly Property XMLDocumentInfo(ByVal xdiDesiredInfo As XMLDocumentInfoConstant)
        Get
            '   gets the version of MSXML that was used
            Dim strReturnInfoType As String = ""
            If xdiDesiredInfo = XMLDocumentInfoConstant.xdiVERSION Then
                strReturnInfoType = "version"
            ElseIf xdiDesiredInfo = XMLDocumentInfoConstant.xdiENCODING Then
                strReturnInfoType = "encoding"
            ElseIf xdiDesiredInfo = XMLDocumentInfoConstant.xdiSTANDALONE Then
                strReturnInfoType = "standalone"
            Else
                strReturnInfoType = "version"
            End If
            Try
                ' Only a document with at least one child node gets past this line. Otherwise
                ' the Catch block returns "Unknown".
                With XMLDoc.childnodes(0).Attributes
                    XMLDocumentInfo = .getNamedItem(strReturnInfoType).Text
                End With
            Catch ex As Exception
                SetError(ex.Message)
                XMLDocumentInfo = "Unknown"
            End Try
        End Get
    End Property
    Public ReadOnly Property XMLParserVersion() As ParserVersionConstant
        Get
            XMLParserVersion = mpavCurrentParserVersion
        End Get
    End Property


    Private Function ReadNodeXML(ByVal strQueryString) As String
        ' A query that matches nothing and a real failure both end in the Catch block, so ""
        ' is returned either way, with IsError set.
        Try
            '   queries the DOMDocument for specific nodes then returns
            '	the XML for the desired node
            With Me.XMLDoc.documentElement.selectSingleNode(strQueryString.ToString)
                ReadNodeXML = .XML
            End With
        Catch ex As Exception
            SetError(ex.Message)
            ReadNodeXML = ""
        End Try
    End Function
    Public Function Initialize(Optional ByVal pavDesiredVersion As ParserVersionConstant = ParserVersionConstant.cxAuto) As ParserVersionConstant
        '   initialize the XMLDOM using the desired parser version

        Try
            '   set the error information
            Me.ClearErrors()

            '   determine how we'll be initializing
            Select Case pavDesiredVersion
                ' mpavCurrentParserVersion must be set before the InitializeObject call below,
                ' because InitializeObject chooses its ProgID prefix from it.
                Case ParserVersionConstant.cxAuto    '   autodetect the most powerful parser
                    mpavCurrentParserVersion = AutoDetectParser()
                    ' Zero is not a member of ParserVersionConstant and means "no parser could
                    ' be created". In that case XMLDoc is never created, and
                    ' mpavCurrentParserVersion stays 0, so every later InitializeObject call
                    ' fails with "Invalid Object Constant: 0".
                    If mpavCurrentParserVersion = 0 Then
                        Initialize = mpavCurrentParserVersion
                        Exit Function
                    Else
                        Initialize = mpavCurrentParserVersion
                    End If
                Case Else
                    If InvokeParser(pavDesiredVersion) = True Then
                        mpavCurrentParserVersion = pavDesiredVersion
                        Initialize = mpavCurrentParserVersion
                    Else
                        mpavCurrentParserVersion = 0
                        Initialize = mpavCurrentParserVersion
                        Exit Function
                    End If
            End Select
            '   initialize the actual XMLDocumentObject
            XMLDoc = InitializeObject(CONST_DOMDOCUMENT)
        Catch ex As Exception
            Me.SetError(ex.Message)
        End Try
    End Function
    Private Function InitializeObject(ByVal strObjectName As String)
        '   invokes the parser as an object
        Dim objParser
        Dim strObjectPrefix As String = ""
        Dim strTmpObjectName As String = ""

        Try
            '   determine the object prefix
            Select Case mpavCurrentParserVersion
                Case ParserVersionConstant.cxV20
                    strObjectPrefix = "Msxml"
                ' 2.6 and 3.0 create "Msxml2.DOMDocument" and 2.0 creates "Msxml.DOMDocument".
                ' 4.0 has no name without its version, so it keeps the ".4.0" suffix.
                Case ParserVersionConstant.cxV26, ParserVersionConstant.cxV30, ParserVersionConstant.cxV40
                    strObjectPrefix = "Msxml2"
                Case Else
                    '   unknown version
                    Me.SetError("Invalid Object Constant: " & mpavCurrentParserVersion)
                    InitializeObject = Nothing
                    Exit Function
            End Select

            '   form the new name for the object
            strTmpObjectName = strObjectPrefix & "." & strObjectName
            If mpavCurrentParserVersion = ParserVersionConstant.cxV40 Then strTmpObjectName &= ".4.0"

            '   actually initialize the parser as an object,
            '   return the object
            objParser = CreateObject(strTmpObjectName)
            InitializeObject = objParser
            objParser = Nothing
        Catch ex As Exception
            '   an error has occurred
            Me.SetError(ex.Message)
            InitializeObject = Nothing
            objParser = Nothing
        End Try
    End Function

    ''' <summary>
    ''' The tests run newest first, and the first version that can be created wins. The result
    ''' is 0 when none can be created.
    ''' </summary>
    Private Function AutoDetectParser() As ParserVersionConstant
        '   autodetects the most powerful parser by testing 4.0,3.0,2.6, and 2.0

        '   test 4.0
        If Me.InvokeParser(ParserVersionConstant.cxV40) = True Then
            AutoDetectParser = ParserVersionConstant.cxV40
            Exit Function
        End If

        '   test 3.0
        If Me.InvokeParser(ParserVersionConstant.cxV30) = True Then
            AutoDetectParser = ParserVersionConstant.cxV30
            Exit Function
        End If

        '   test 2.6
        If Me.InvokeParser(ParserVersionConstant.cxV26) = True Then
            AutoDetectParser = ParserVersionConstant.cxV26
            Exit Function
        End If

        '   test 2.0
        If Me.InvokeParser(ParserVersionConstant.cxV20) = True Then
            AutoDetectParser = ParserVersionConstant.cxV20
            Exit Function
        End If

        '   if we get here, there's an error
        AutoDetectParser = 0
    End Function

    Private Function InvokeParser(ByVal pavDesiredVersion As ParserVersionConstant) As Boolean
        ' Any value without a case below, such as cxAuto or 0, falls back to testing the 3.0
        ' ProgID.
        Dim strTmpObjectName As String = CONST_INVOKE_DOMDOCUMENT_30

        '   tests whether the desired parser version can be
        '	created on this computer system

        '   determine class of XML parser to test:
        Select Case pavDesiredVersion
            Case ParserVersionConstant.cxV40
                strTmpObjectName = CONST_INVOKE_DOMDOCUMENT_40
            Case ParserVersionConstant.cxV30
                strTmpObjectName = CONST_INVOKE_DOMDOCUMENT_30
            Case ParserVersionConstant.cxV26
                strTmpObjectName = CONST_INVOKE_DOMDOCUMENT_26
            Case ParserVersionConstant.cxV20
                strTmpObjectName = CONST_INVOKE_DOMDOCUMENT_20
        End Select

        Try
            ' The object is created and dropped at once. Success only shows that the ProgID
            ' can be created on this machine, and nothing is kept.
            With CreateObject(strTmpObjectName)
            End With
            InvokeParser = True
        Catch ex As Exception
            InvokeParser = False
        End Try
    End Function
    Private Function OpenXML(ByVal oxFileOrString As OpenXMLConstant, ByVal strSource As String, Optional ByVal bolVerboseError As Boolean = False) As Boolean
        '   initializes the XMLDocument object and also sets some
        '   important properties.
        '   Returns True if loading occured without error and the XML is
        '	well defined (complies to the parser's rules), False otherwise

        '   returns true if the document has been loaded without errors
        '   oxFileOrString specifys whether you're loading from a file or a string

        Try
            '   clear out the current XMLDoc object
            Me.XMLDoc = Nothing

            '   create the actual XMLDOc object
            Me.XMLDoc = InitializeObject(CONST_DOMDOCUMENT)

            '   setup required properties
            '   set a # of properties, do not include external DTD info, or attempt to validate the XMLDoc
            With Me.XMLDoc
                ' External DTDs and entities are not fetched while loading.
                .resolveExternals = False
                .validateOnParse = True
                ' With async off, Load and loadXML return only after parsing has finished, so
                ' bolReadSuccess holds the real outcome.
                .async = False
            End With
            '   load the file into the object
            Dim bolReadSuccess As Boolean = False

            With Me.XMLDoc
                Select Case oxFileOrString
                    Case OpenXMLConstant.cXMLFILE
                        bolReadSuccess = .Load(strSource)

                    Case OpenXMLConstant.cXMLSTRING
                        bolReadSuccess = .loadXML(strSource)
                End Select
            End With
            ' A failed parse records an error only when bolVerboseError is True. Otherwise
            ' IsError stays False, because the public callers cleared it, so callers have to
            ' check the returned Boolean.
            If bolReadSuccess = False Then
                '   xml did not parse or validate, display this information
                If bolVerboseError = True Then Me.DisplayParseError()
                ' DisplayParseError reads XMLDoc.parseError, so it has to run before XMLDoc is
                ' released here. Afterwards no document is loaded at all, and calls that go
                ' through XMLDoc throw into their Catch blocks until a later load succeeds.
                Me.XMLDoc = Nothing
                OpenXML = False
                Exit Function
            ElseIf bolReadSuccess = True Then
                '   the XML was read properly
                OpenXML = True
                Exit Function
            End If
        Catch ex As Exception
            Me.SetError(ex.Message)
            OpenXML = False
        End Try
    End Function
    ''' <summary>
    ''' Errors are cleared first, so IsError and LastError afterwards describe only this load.
    ''' </summary>
    Public Function OpenFromString(ByVal strSource, Optional ByVal bolVerboseError = False) As Boolean
        '   loads the XMLDoc object from a string containing XML text
        '   returns True if the XML is loaded successfully, False otherwise

        Try
            ClearErrors()
            OpenFromString = OpenXML(OpenXMLConstant.cXMLSTRING, CStr(strSource), CBool(bolVerboseError))
        Catch ex As Exception
            Me.SetError(ex.Message)
            OpenFromString = False
        End Try
    End Function
    Public Function OpenFromFile(ByVal strFileName, Optional ByVal bolVerboseError = False) As Boolean
        '   loads the XMLDoc object from an XML file
        '   returns True if the XML is loaded successfully, False otherwise

        Try
            ClearErrors()
            OpenFromFile = OpenXML(OpenXMLConstant.cXMLFILE, CStr(strFileName), CBool(bolVerboseError))
        Catch ex As Exception
            Me.SetError(ex.Message)
            OpenFromFile = False
        End Try
    End Function
    ''' <summary>
    ''' A return of -1 means the query failed or no document is loaded. It is not the same as 0
    ''' matching nodes.
    ''' </summary>
    Private Function NodeCount(ByVal strQueryString) As Integer
        Try
            '   counts the # of nodes presented
            '	by the supplied XPath expression
            With Me.XMLDoc.documentElement.selectNodes(strQueryString)
                NodeCount = CInt(.Length)
            End With
        Catch ex As Exception
            NodeCount = -1
            SetError(ex.Message)
        End Try
    End Function
    Private Function ReadNode(ByVal strQueryString As String)
        '   queries the DOMDocument for specific nodes then returns
        '	the value held in the desired node

        Try
            With Me.XMLDoc.documentElement.selectSingleNode(strQueryString)
                ReadNode = .Text
            End With
        Catch ex As Exception
            Me.SetError(ex.Message)
            ReadNode = vbNullString
        End Try
    End Function
    Private Function ReadAttribute(ByVal strQueryString As String, ByVal strAttributeName As String)
        '   queries the DOMDocument for specific nodes, then returns
        '	the attribute value of the supplied attribute

        Try
            With Me.XMLDoc.documentElement.selectSingleNode(strQueryString)
                ReadAttribute = .getAttribute(strAttributeName)
            End With
        Catch ex As Exception
            ReadAttribute = vbNullString
            Me.SetError(ex.Message)
        End Try
    End Function
    Public Function RemoveNode(ByVal XMLNode) As Boolean
        '   deletes the supplied node using the track handle

        Try
            XMLNode.parentNode.removeChild(XMLNode)
            ' This clears only the local ByVal copy. The caller's variable still refers to the
            ' now-detached node. Failures return False without recording an error.
            XMLNode = Nothing
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function
    ''' <summary>
    ''' A query with no match throws on Nothing.parentNode and returns False, without recording
    ''' an error.
    ''' </summary>
    Private Function DeleteNode(ByVal strQueryString As String) As Boolean
        '   deletes the supplied node using standard XPath notation
        '	to find the element
        Dim xmlNode

        Try
            '   select the node to remove
            xmlNode = Me.XMLDoc.documentElement.selectSingleNode(strQueryString)
            xmlNode.parentNode.removeChild(xmlNode)
            xmlNode = Nothing

            DeleteNode = True
        Catch ex As Exception
            DeleteNode = False
        End Try
    End Function
    Private Function WriteNode(ByVal strQueryString As String, ByVal vntNewNodeValue As Object) As Boolean
        '   queries the DOMDocument for specific nodes then writes
        '   specific values to the desired node
        'https://docs.microsoft.com/en-us/windows/desktop/api/msxml/nf-msxml-domdocument-selectsinglenode
        'https://docs.microsoft.com/en-us/windows/desktop/api/msxml/nn-msxml-ixmldomelement
        Try
            With Me.XMLDoc.documentElement.selectSingleNode(strQueryString)
                ' Setting .Text replaces all existing content of the matched node, including
                ' child elements, with a single text node.
                .Text = vntNewNodeValue
            End With
            WriteNode = True
        Catch ex As Exception
            WriteNode = False
            SetError(ex.Message)
        End Try
    End Function
    Private Function WriteAttribute(ByVal strQueryString, ByVal strAttributeName, ByVal vntNewAttributeValue) As Boolean
        '   queries the DOMDocument for specific nodes, then writes
        '	the attribute specified

        Try
            With Me.XMLDoc.documentElement.selectSingleNode(strQueryString)
                .SetAttribute(strAttributeName, vntNewAttributeValue)
            End With
            WriteAttribute = True
        Catch ex As Exception
            SetError(ex.Message)
            WriteAttribute = False
        End Try
    End Function
    Private Function WriteCDataSection(ByVal strQueryString As String, ByVal vntNewCDataValue As Object) As Boolean
        '   queries the DOMDocument for specific nodes, then writes
        '	the specified value into the CDataSection of the node
        '   does not support specification of a node with more than one
        '	child node.  If the selected node has more than one child
        '	an error will generate
        Dim xmlCDataNode

        Try
            With Me.XMLDoc.documentElement.selectSingleNode(strQueryString)
                ' When the query matches nothing, selectSingleNode gives Nothing. Reading
                ' .childnodes then throws, and the call returns False with the error recorded.
                Select Case .childnodes.Length
                    Case 0
                        '   the node has no child node
                        '   create a CDataSectionNode and append it to the current node
                        xmlCDataNode = XMLDoc.createCDATASection(vntNewCDataValue)
                        .appendChild(xmlCDataNode)
                    ' For a single child that is not a CDATA section, setting .Text to ""
                    ' removes that child first, so the node ends up with exactly one child.
                    ' For example, <a>old</a> becomes <a><![CDATA[new]]></a>.
                    Case 1
                        '   the node already has a valid child node, check that
                        '	the child node is of type ix=3 (cdatasection node)
                        If .childnodes(0).nodeTypeString = "cdatasection" Then
                            '   the node has a childnode whose nodeType=cdatasection
                            '   so we can just change the value of the child node on the fly
                            .childnodes.Item(0).Text = vntNewCDataValue
                        Else
                            '   the node has a child node, but the child node has a different node type
                            '   delete the child node and add a new cdatasection node to the original node
                            .Text = ""
                            xmlCDataNode = XMLDoc.createCDATASection(vntNewCDataValue)
                            .appendChild(xmlCDataNode)
                        End If
                    ' Nodes with mixed or several children are left unchanged, and the call
                    ' reports failure.
                    Case Else
                        '   there's more than one childnode appended to the original node
                        '   we specifically defined the tree to be single trunk tree and the one trunk must be a single node
                        '   unknown error
                        SetError("More than 1 child node exists")
                        xmlCDataNode = Nothing
                        WriteCDataSection = False
                        Exit Function
                End Select
                xmlCDataNode = Nothing
            End With
            WriteCDataSection = True
        Catch ex As Exception
            SetError(ex.Message)
            WriteCDataSection = False
        End Try
    End Function
    Public Function GetRootElement()
        '   returns the root parent node of this XMLDoc

        Try
            ClearErrors()
            GetRootElement = Me.XMLDoc.documentElement
        Catch ex As Exception
            SetError(ex.Message)
            GetRootElement = Nothing
        End Try
    End Function
    Public Function GetRootChildren()
        '   returns the root parent nodes of this XMLDoc
        Try
            With Me.XMLDoc.documentElement
                ' When the root has no children, this returns Nothing rather than an empty
                ' list, so callers must test for Nothing.
                If CBool(.hasChildNodes) = True Then
                    GetRootChildren = .childnodes
                Else
                    GetRootChildren = Nothing
                End If
            End With
        Catch ex As Exception
            SetError(ex.Message)
            GetRootChildren = Nothing
        End Try
    End Function
    Private Function GetChildNodeList(ByVal nd)
        '   returns a Nodelist representing the childNodes start at the
        '	supplied DOMnode, returns Nothing if error occured.

        Try
            ClearErrors()
            GetChildNodeList = nd.childnodes
        Catch ex As Exception
            SetError(ex.Message)
            GetChildNodeList = Nothing
        End Try
    End Function
    Private Function GetFirstChild()
        '   returns a DOMnode pointing to the first child
        '	of the root element. Returns Nothing if error
        '	occured.

        Try
            ClearErrors()
            With Me.XMLDoc.documentElement
                If CBool(.hasChildNodes) = True Then
                    GetFirstChild = .firstChild
                Else
                    GetFirstChild = Nothing
                End If
            End With
        Catch ex As Exception
            SetError(ex.Message)
            GetFirstChild = Nothing
        End Try
    End Function

    ''' <summary>
    ''' The new element is appended to the document node itself. A DOM document holds only one
    ''' element child, so this can succeed only while no root element exists yet. For example,
    ''' CreateRootElement("7", "Report") produces &lt;Report id="7"/&gt;.
    ''' </summary>
    Private Function CreateRootElement(ByVal strID, ByVal strNewNodeName, Optional ByVal vntNewNodeValue = "", Optional ByVal strNewAttributeName = "", Optional ByVal vntNewAttributeValue = "") As Boolean
        '   creates a root level TR element with the supplied ID, NodeName,
        '	 NodeValue, Attribute name, and Attribute value

        Dim xmlTmp
        Dim xmlNewCRDescNode
        Dim xmlAttrib
        Dim xmlNewTRNode

        Try
            '   create a CR_Description node attach to the root

            xmlNewCRDescNode = XMLDoc.createElement(strNewNodeName)
            If vntNewNodeValue.ToString.Length > 0 Then

                '   add the nodevalue to the CR_Description node
                xmlNewCRDescNode.Text = vntNewNodeValue
            End If

            '   create an ID attribute on the CR_Description node
            xmlAttrib = XMLDoc.createAttribute("id")

            '   link the CRDescriptionAttribute to the CR_Description node
            xmlTmp = xmlNewCRDescNode.Attributes
            ' The "id" attribute is attached here with no value. SetAttribute below then fills
            ' it with strID on the same node, because appendChild returns the appended
            ' element.
            xmlTmp.setNamedItem(xmlAttrib)

            '   finally, append the CR_Description and the attacehd ID into the
            '	CrystalReports node
            xmlNewTRNode = XMLDoc.appendChild(xmlNewCRDescNode)

            '   assign the ID Attribute (multiple ways to do this)
            xmlNewTRNode.SetAttribute("id", strID)

            '   set the attribute of the TR node
            If strNewAttributeName.ToString.Length > 0 And vntNewAttributeValue.ToString.Length > 0 Then
                xmlNewTRNode.SetAttribute(strNewAttributeName, vntNewAttributeValue)
            End If

            xmlTmp = Nothing
            xmlAttrib = Nothing
            xmlNewTRNode = Nothing
            xmlNewCRDescNode = Nothing

            '   set the success flag
            CreateRootElement = True
        Catch ex As Exception
            SetError(ex.Message)
            CreateRootElement = False
        End Try
    End Function
    Public Function GetNodeList(ByVal strNodeName)
        '   gets a NodeList of specified nodename
        '	if strNodeName = "" then it returns the
        '	parent nodes of the xmldoc

        Try
            ClearErrors()
            GetNodeList = XMLDoc.getElementsByTagName(CStr(strNodeName))

        Catch ex As Exception
            SetError(ex.Message)
            GetNodeList = Nothing
        End Try
    End Function
    Public Function GetNodeFromAttribute(ByVal ndList, ByVal strAttName, ByVal strAttValue)
        Try
            ClearErrors()
            Dim i As Integer
            For i = 0 To ndList.Length - 1
                Dim j As Integer
                '   loop through the ndList collection (found nodes)
                '   for each found node, scan its attributes for the matching
                '   attribute/value pair.
                '   If a match is found, return the parentNode
                For j = 0 To ndList.Item(i).Attributes.Length - 1
                    ' Both the attribute name and the value are compared without regard to
                    ' case, so id="ABC" matches a search for "ID" with "abc".
                    If ndList.Item(i).Attributes.Item(j).nodeName.ToString.ToUpper = strAttName.ToString.ToUpper And _
                                ndList.Item(i).Attributes.Item(j).nodeValue.ToString.ToUpper = strAttValue.ToString.ToUpper Then
                        GetNodeFromAttribute = ndList.Item(i)
                        Exit Function
                    End If
                Next j
            Next i
            GetNodeFromAttribute = vbNullString
        Catch ex As Exception
            SetError(ex.Message)
            GetNodeFromAttribute = vbNullString
        End Try
    End Function
    ''' <summary>
    ''' strDefault is returned only when no attribute matches. An exception returns "" instead,
    ''' with IsError set.
    ''' </summary>
    Public Function GetAttributeValue(ByVal objNode, ByVal strAttName, Optional ByVal strDefault = "") As String
        '   return a specific attribute value based upon the attribute name
        GetAttributeValue = strDefault
        Me.ClearErrors()

        Try
            Dim intLen As Integer
            For intLen = 0 To objNode.Attributes.Length - 1
                If objNode.Attributes.Item(intLen).nodeName.ToString.ToUpper = strAttName.ToString.ToUpper Then
                    GetAttributeValue = objNode.Attributes.Item(intLen).nodeValue.ToString
                    Exit Function
                End If
            Next intLen
            GetAttributeValue = strDefault.ToString
        Catch ex As Exception
            Me.IsError = True
            Me.LastError = ex.Message
            GetAttributeValue = ""
        End Try
    End Function
    Public Function SetAttribute(ByVal xmlAttributeNode, ByVal strAtt, ByVal strValue) As Boolean
        '   sets the supplied attribute on the desired XML node

        Try
            xmlAttributeNode.SetAttribute(strAtt.ToString, strValue.ToString)

            '   set the success flag
            Return True
        Catch ex As Exception
            Me.IsError = True
            Me.LastError = ex.Message
            Return False
        End Try
    End Function
    Public Function IsChildNode(ByVal ndNode, ByVal strNodeName) As Boolean
        '   returns a boolean which indicates whether the
        '	node supplied as a child of root has a child
        '	with the name of strNodeName

        Dim i As Integer
        Dim chldTmp
        Dim strTmpNodeName As String

        Try
            '   test for the existence of any childnodes
            If CBool(Not ndNode.hasChildNodes) Then
                Return False
            Else
                ' Spaces become underscores and case is ignored. For example, "first name"
                ' matches an element named First_Name or FIRST_NAME. Only the immediate
                ' children are checked, and errors return False without being recorded.
                strTmpNodeName = strNodeName.ToString.ToUpper.Replace(" ", "_")

                '   loop through all the child nodes
                chldTmp = ndNode.childnodes
                For i = 0 To chldTmp.Length - 1
                    If chldTmp(i).nodeName.ToString.ToUpper = strTmpNodeName Then
                        '   the node exists
                        IsChildNode = True
                        chldTmp = Nothing
                        Exit Function
                    End If
                Next
                chldTmp = Nothing

                '   If we get here, we unsuccessfully found the requested node
                IsChildNode = False
            End If

        Catch ex As Exception
            IsChildNode = False
        End Try
    End Function
    ''' <summary>
    ''' Names are compared case-insensitively, with spaces in strNodeName treated as
    ''' underscores. A miss or an error returns vbNullString, which is Nothing when held in an
    ''' Object.
    ''' </summary>
    Public Function GetChildNode(ByVal ndList, ByVal strNodeName)
        '   returns a DOMnode representing the specified childNode
        '	NOTE: only searches the immediate childnodes

        Dim i As Integer
        Dim strTmpNodeName As String

        Try
            strTmpNodeName = strNodeName.ToString.ToUpper.Replace(" ", "_")

            '   loop through all the child nodes
            For i = 0 To ndList.Length - 1
                If ndList(i).nodeName.ToString.ToUpper = strTmpNodeName Then
                    '   the node exists
                    GetChildNode = ndList(i)
                    Exit Function
                End If
            Next

            '   if we get here, the specified child does not exist or we could not look through the
            '	childnode. Return Nothing
            GetChildNode = vbNullString

        Catch ex As Exception
            '   Error handle mangled XML?
            '	May require loading the XML with default
            GetChildNode = vbNullString
        End Try
    End Function
    Public Function CountChildNodes(ByVal ndNode As Object, ByVal strNodeName As String) As Integer
        '   returns a count of how many elements in the
        '   current node branch have the strNodeName associated
        '	with them. Returns 0 if no nodes were found

        Dim i As Integer
        Dim intCounter As Integer
        Dim strTmpNodeName As String
        Dim chldTmp

        Try
            '   counts the # of occurances of nodename in supplied node object
            intCounter = 0

            '   ensure that there's namely a child nodes
            chldTmp = ndNode.childnodes
            If chldTmp.Length = 0 Then
                Return 0
            End If

            ' Direct children only. For example, for children <Item/>, <ITEM/> and <Other/>,
            ' the name "item" gives 2.
            strTmpNodeName = strNodeName.ToString.ToUpper.Replace(" ", "_")
            '   loop through all the child nodes
            For i = 0 To chldTmp.Length - 1
                If chldTmp(i).nodeName.ToString.ToUpper = strTmpNodeName Then
                    '   the node exists
                    intCounter = intCounter + 1
                End If
            Next

            '   return the count
            CountChildNodes = intCounter
        Catch ex As Exception
            '   return 0, no nodes found
            Return 0
        End Try
    End Function
    ''' <summary>
    ''' The first matching direct child wins. A missing child, a node with no children, an error
    ''' and an empty element all return "", so they cannot be told apart.
    ''' </summary>
    Public Function GetChildNodeText(ByVal ndNode, ByVal strNodeName) As String
        '   returns the text of the first child node supplied

        Dim i As Integer
        Dim strTmpNodeName As String
        Dim chldTmp

        Try
            '   ensure that's there's namely a child nodes
            chldTmp = ndNode.childnodes
            If chldTmp.Length = 0 Then
                Return ""
            End If

            '   loop through all the child nodes
            strTmpNodeName = strNodeName.ToString.ToUpper.Replace(" ", "_")
            For i = 0 To chldTmp.Length - 1
                If chldTmp(i).nodeName.ToString.ToUpper = strTmpNodeName Then
                    '   the node exists
                    GetChildNodeText = CStr(chldTmp(i).Text)
                    Exit Function
                End If
            Next

            '   if we get here, the specified child does not exist or we could not look through the
            '	childnode. Return ""
            GetChildNodeText = ""
        Catch ex As Exception
            GetChildNodeText = ""
        End Try
    End Function
    ''' <summary>
    ''' The name is matched case-insensitively, with spaces treated as underscores, against the
    ''' direct children only. When no child matches, a new child is added with the uppercased
    ''' name, so "first name" creates &lt;FIRST_NAME&gt;. All errors are swallowed.
    ''' </summary>
    Private Sub SetChildNodeText(ByVal ndNode, ByVal strNodeName, ByVal strNodeValue)
        '   sets the text of the first child node supplied

        Dim i As Integer
        Dim strTmpNodeName As String
        Dim chldTmp

        Try
            '   ensure that's there's namely a child nodes
            chldTmp = ndNode.childnodes

            ' A node with no children at all returns here without adding anything. Only a node
            ' that already has other children gets the new child.
            If chldTmp.Length = 0 Then
                Exit Sub
            End If

            '   loop through all the child nodes
            strTmpNodeName = strNodeName.ToString.ToUpper.Replace(" ", "_")
            For i = 0 To chldTmp.Length - 1
                If chldTmp(i).nodeName.ToString.ToUpper = strTmpNodeName Then
                    '   the node exists
                    chldTmp(i).Text = strNodeValue
                    Exit Sub
                End If
            Next

            '   if we get here, the child node does not exist
            AddNode(ndNode, "", strTmpNodeName, strNodeValue.ToString)
        Catch ex As Exception
        End Try

    End Sub
    Private Function AddNode(ByVal xmlRelative As Object, ByVal strID As String, ByVal ndName As String, Optional ByVal vntNewNodeValue As String = "", Optional ByVal strNewAttributeName As String = "", Optional ByVal vntNewAttributeValue As String = "", Optional ByVal norRelationship As NodeRelationshipConstant = NodeRelationshipConstant.norCHILD)
        '   adds a child node to the XMLDoc at the position
        '  relative to the supplied xmlRelative node.  If the relative object is
        '  Nothing, then the node defaults to being added to the rootnode
        Dim strNewNodeName
        Dim xmlNewNode
        Dim xmlNewChildNode
        Dim xmlParent

        Try
            If oVB.Instr(ndName, " ", clsVBWrapper.CompareMethod.CompMethodBinary) > 0 Then
                strNewNodeName = oVB.MyReplace(ndName, " ", "_")
            Else
                strNewNodeName = ndName
            End If

            Select Case norRelationship
                Case NodeRelationshipConstant.norCHILD
                    xmlParent = xmlRelative
                ' A sibling is appended as the last child of xmlRelative's parent. It is not
                ' placed directly after xmlRelative.
                Case NodeRelationshipConstant.norSIBLING
                    xmlParent = xmlRelative.parentNode
                Case Else
                    xmlParent = xmlRelative
            End Select

            xmlNewNode = Me.XMLDoc.createElement(strNewNodeName)
            If oVB.Len(vntNewNodeValue) > 0 Then
                xmlNewNode.Text = vntNewNodeValue
            End If

            ' The id and the extra attribute are written only when their strings are
            ' non-empty. The extra attribute needs both its name and its value to be
            ' non-empty.
            xmlNewChildNode = xmlParent.appendChild(xmlNewNode)

            '   assign the ID Attribute (multiple ways to do this)
            If oVB.Len(strID) > 0 Then
                xmlNewChildNode.SetAttribute("id", strID)
            End If

            '   set the attribute of the TR node
            If oVB.Len(strNewAttributeName) > 0 And oVB.Len(vntNewAttributeValue) > 0 Then
                xmlNewChildNode.SetAttribute(strNewAttributeName, vntNewAttributeValue)
            End If

            xmlNewChildNode = Nothing
            xmlParent = Nothing

            AddNode = xmlNewNode
        Catch ex As Exception
            xmlNewChildNode = Nothing
            xmlNewNode = Nothing
            xmlParent = Nothing
            '   exit the function
            AddNode = Nothing
        End Try
    End Function
    ''' <summary>
    ''' The result is a zero-based index into ndList. -1 covers both "not found" and an error,
    ''' and only an error sets IsError.
    ''' </summary>
    Public Function GetCNI(ByVal ndList, ByVal strNodeName) As Integer
        '   determines the index of the requested node name within the
        '   supplied list of childnodes
        '   Returns -1 if unsuccessful

        Try
            Dim i As Integer
            Dim strTmpNodeName As String
            strTmpNodeName = oVB.Ucase(oVB.MyReplace(strNodeName, " ", "_"))
            For i = 0 To ndList.Length - 1
                If oVB.Ucase(ndList(i).nodeName) = strTmpNodeName Then
                    Return i
                End If
            Next
            Return -1
        Catch ex As Exception
            IsError = True
            LastError = ex.Message
            Return -1   '   node not found
        End Try
    End Function
    Private Function GetNodeListByTag(ByVal strTag) As Object
        '   Identical to getNodeList - kept for backwards code compatibility
        Try
            GetNodeListByTag = Me.XMLDoc.getElementsByTagName(CStr(strTag))
        Catch ex As Exception
            GetNodeListByTag = Nothing
        End Try
    End Function
    Private Function AppendChildNode(ByVal ndParentNode, ByVal ndChildNode) As Boolean
        '   appends a child node to the supplied parent
        Try
            ndParentNode.appendChild(ndChildNode)
            AppendChildNode = True
        Catch ex As Exception
            IsError = True
            LastError = ex.Message
            AppendChildNode = False
        End Try
    End Function
    ''' <summary>
    ''' The temporary document is kept between calls, and each loadXML replaces its content.
    ''' After a load failure it is released, so the next call creates a fresh one.
    ''' </summary>
    Public Function XMLAddNode(ByVal xmlRelative, ByVal strXML)
        '   accepts XML in the form of a string containing XML, then adds the
        '   XML to the current XML
        Dim xmlTmpOrigin

        Try
            '   set the error info
            ClearErrors()

            '   first, initialize the tempDoc variable
            If xmlTmpDoc Is Nothing Then xmlTmpDoc = InitializeObject(CONST_DOMDOCUMENT)

            '   next, load the xml into the tmp document object
            If CBool(Not xmlTmpDoc.loadXML(strXML.ToString)) Then
                '   xml error
                SetError("Error loading XML")
                XMLAddNode = Nothing
                ' Releasing it here makes the next call create it again, through the Is
                ' Nothing test above.
                xmlTmpDoc = Nothing
                Exit Function
            End If

            '   xml successfully loaded, append the document element of the
            '   supplied strXML data into the current document
            xmlTmpOrigin = xmlTmpDoc.documentElement

            '   return the appended node
            XMLAddNode = xmlRelative.appendChild(xmlTmpOrigin)

        Catch ex As Exception
            SetError(ex.Message)
            XMLAddNode = Nothing
        End Try
    End Function

    Private Function InsertNode(ByVal strQueryString As String, ByVal strNewNodeName As String, Optional ByVal vntNewNodeValue As String = "", Optional ByVal strNewAttributeName As String = "", Optional ByVal vntNewAttributeValue As String = "", Optional ByVal norRelationship As NodeRelationshipConstant = NodeRelationshipConstant.norCHILD) As Boolean
        '   adds a child node to the XMLDoc
        Dim xmlNewNode
        Dim xmlNewChildNode
        Dim xmlParent

        Try
            '   first, obtain a handle on the parent node scheduled to receive the new child node

            Select Case norRelationship
                Case NodeRelationshipConstant.norCHILD
                    xmlParent = XMLDoc.documentElement.selectSingleNode(strQueryString)
                ' A sibling goes to the end of the parent's child list, just as a child goes
                ' to the end of the matched node's list. A query with no match throws, and the
                ' call returns False.
                Case NodeRelationshipConstant.norSIBLING
                    xmlParent = XMLDoc.documentElement.selectSingleNode(strQueryString).parentNode
                Case Else
                    xmlParent = XMLDoc.documentElement.selectSingleNode(strQueryString)
            End Select

            xmlNewNode = Me.XMLDoc.createElement(strNewNodeName)
            If vntNewNodeValue.ToUpper.Length > 0 Then
                xmlNewNode.Text = vntNewNodeValue
            End If
            xmlNewChildNode = xmlParent.appendChild(xmlNewNode)

            '   set the attribute of the TR node
            If strNewAttributeName.Length > 0 And vntNewAttributeValue.Length > 0 Then
                xmlNewChildNode.SetAttribute(strNewAttributeName, vntNewAttributeValue)
            End If


            xmlNewChildNode = Nothing
            xmlNewNode = Nothing
            xmlParent = Nothing

            '   success
            InsertNode = True

        Catch ex As Exception
            SetError(ex.Message)
            InsertNode = False
        End Try
    End Function
    Private Function DeleteAttribute(ByVal strQueryString As String, ByVal strAttributeName As String) As Boolean
        '   deletes the supplied attribute on the node specified by the supplied
        '	query string
        Try
            With Me.XMLDoc.documentElement.selectSingleNode(strQueryString).Attributes
                .removeNamedItem(strAttributeName)
                DeleteAttribute = True
            End With
        Catch ex As Exception
            DeleteAttribute = False
        End Try
    End Function
    ''' <summary>
    ''' The local xmlTmpDoc hides the field of the same name, so the temporary document kept by
    ''' XMLAddNode is not touched. XMLDoc itself is never changed here. The result only tells
    ''' whether its current serialisation parses again.
    ''' </summary>
    Private Function Reparse() As Boolean

        '   this function forces the document to be re-parsed
        '   by invoking the loadXML method of a temporary DOMDocument.

        Dim xmlTmpDoc

        Try
            '   create a temporary XMLDoc object
            xmlTmpDoc = InitializeObject(CONST_DOMDOCUMENT)

            '   return the success of the load process
            If xmlTmpDoc.loadXML(Me.XMLDoc.XML) = True Then
                Reparse = True
            Else
                Reparse = False
            End If

            '   enhance processing time by setting the XML value of these variables to null
            xmlTmpDoc = Nothing
        Catch ex As Exception
            SetError(ex.Message)
            Reparse = False
        End Try
    End Function
    ''' <summary>
    ''' KillFile runs before the write. If it returns False, or no document is loaded, nothing is
    ''' written and the existing file is left as it was. If XMLDoc.Save throws after the delete,
    ''' Save returns False with the error recorded.
    ''' </summary>
    Public Function Save(ByVal strFileName) As Boolean
        '   determine if file exists
        '   if it does, attempt to overwrite
        '   if it doesn't or overwrite was successful
        '   save the XMLDoc object to strFileName

        Try
            Save = False
            If Me.XMLDoc Is Nothing Then SetError("No XML document is loaded") : Exit Function

            If IsFile(CStr(strFileName)) Then
                If Not KillFile(CStr(strFileName)) Then
                    SetError("Error overwriting file")
                    Exit Function
                End If
            End If

            '   either the file did not exist or we killed the file
            Me.XMLDoc.Save(strFileName)

            Save = True
        Catch ex As Exception
            SetError(ex.Message)
            Save = False
        End Try
    End Function
    Private Function GetPageRootNode(Optional ByVal MyPageNum As Integer = 1)
        '   Returns the specified XML node object if it exists
        '   NOTE Remember that all the fancy XML pane weaning out should
        '   take place within here as well.  The intelligence of the
        '   XMLDoc should reside herein, where the modular concept
        '   of data organization can best take place

        Dim TmpRootNode
        Dim RootChildNodes

        Try
            TmpRootNode = GetRootElement()
            RootChildNodes = TmpRootNode.childnodes
            ' MyPageNum is 1-based. For example, page 3 needs at least 3 children of the root
            ' and returns childnodes(2).
            If RootChildNodes.Length >= MyPageNum Then
                '   the requested child node exists
                GetPageRootNode = TmpRootNode.childnodes(MyPageNum - 1)

                '   set objects to nothing
                RootChildNodes = Nothing
                TmpRootNode = Nothing
                Exit Function
            Else
                '   node doesn't exist
                GetPageRootNode = Nothing
            End If
        Catch ex As Exception
            SetError(ex.Message)
            GetPageRootNode = Nothing
        End Try
    End Function
    Public Function HasChildren(ByVal objNode) As Boolean
        '   Returns True if this node object has valid children node objects
        '   returns False if it does not

        Try
            If CBool(objNode.hasChildNodes) = True Then
                HasChildren = True
            Else
                HasChildren = False
            End If
        Catch ex As Exception
            SetError(ex.Message)
            HasChildren = False
        End Try
    End Function
    Public Function GetNodeChildren(ByVal objNode)
        '   Returns the collection of child node objects from the supplied node object
        '   If the return value is Nothing, then the supplied node does not contain
        '	child nodes and accordingly calling application should
        '   send the supplied node to the HasChildren function to determine if the
        '	node has child nodes

        Try
            If CBool(objNode.hasChildNodes) = True Then
                GetNodeChildren = objNode.childnodes
            Else
                GetNodeChildren = Nothing
            End If
        Catch ex As Exception
            SetError(ex.Message)
            GetNodeChildren = Nothing
        End Try
    End Function
    Private Sub DisplayParseError()
        '   Displays errors which are raised when loading an XMLDoc object
        '   failed, either due to invalid XML or just general crap which may
        '   be present in the supplied sources.  Using this subroutine is maybe
        '   best when developing your application, and after the app goes into
        '   production the routine should probably be replaced with
        '   a more userfriendly error-handling routine

        Try
            ' This only records the parse details through SetError. The message holds the
            ' error code, the reason, the line and position, and the source text.
            With XMLDoc.parseError
                SetError("Error loading XML" & System.Environment.NewLine & _
                    System.Environment.NewLine & .errorCode & System.Environment.NewLine & .reason & _
                    "Line " & .Line & ", Position " & .linepos & System.Environment.NewLine & _
                    System.Environment.NewLine & .srcText & System.Environment.NewLine)
            End With
        Catch ex As Exception
            SetError(ex.Message)
        End Try
    End Sub
#End Region

#Region " CONTRUCTORS/DESTRUCTORS "
    ''' <summary>
    ''' The constructor auto-detects a parser and creates an empty document. Content arrives
    ''' only through OpenFromString or OpenFromFile.
    ''' </summary>
    Public Sub New()
        '   class constructor

        Initialize()
    End Sub
#End Region

End Class
