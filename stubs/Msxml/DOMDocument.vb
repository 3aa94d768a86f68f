' Stand-in for the MSXML DOMDocument COM object that CommandoXML creates with CreateObject, which
' this machine cannot have. It hands the work to System.Xml and has only the members CommandoXML
' calls (late-bound, so names match without regard to case).
Imports System.Xml

Public Class DOMNode
    Friend m_Node As XmlNode

    Friend Sub New(ByVal oNode As XmlNode)
        m_Node = oNode
    End Sub

    Friend Shared Function Wrap(ByVal oNode As XmlNode) As DOMNode
        If oNode Is Nothing Then Return Nothing
        Return New DOMNode(oNode)
    End Function

    Public ReadOnly Property Xml() As String
        Get
            Return m_Node.OuterXml
        End Get
    End Property
    Public Property Text() As String
        Get
            Return m_Node.InnerText
        End Get
        Set(ByVal value As String)
            m_Node.InnerText = value
        End Set
    End Property
    Public ReadOnly Property nodeName() As String
        Get
            Return m_Node.Name
        End Get
    End Property
    Public ReadOnly Property nodeValue() As String
        Get
            Return m_Node.Value
        End Get
    End Property
    Public ReadOnly Property nodeTypeString() As String
        Get
            Select Case m_Node.NodeType
                Case XmlNodeType.CDATA : Return "cdatasection"
                Case XmlNodeType.XmlDeclaration : Return "processinginstruction"
                Case Else : Return m_Node.NodeType.ToString.ToLower
            End Select
        End Get
    End Property
    Public ReadOnly Property parentNode() As DOMNode
        Get
            Return Wrap(m_Node.ParentNode)
        End Get
    End Property
    Public ReadOnly Property firstChild() As DOMNode
        Get
            Return Wrap(m_Node.FirstChild)
        End Get
    End Property
    Public ReadOnly Property hasChildNodes() As Boolean
        Get
            Return m_Node.HasChildNodes
        End Get
    End Property
    Public ReadOnly Property childNodes() As DOMNodeList
        Get
            Return New DOMNodeList(m_Node.ChildNodes)
        End Get
    End Property
    Public ReadOnly Property Attributes() As DOMNamedNodeMap
        Get
            If m_Node.Attributes Is Nothing Then Return Nothing
            Return New DOMNamedNodeMap(m_Node.Attributes)
        End Get
    End Property

    ''' <summary>
    ''' A node of another document, such as the root of a second DOMDocument, is imported first,
    ''' as MSXML takes it.
    ''' </summary>
    Public Function appendChild(ByVal newChild As DOMNode) As DOMNode
        Dim oOwner As XmlDocument = If(TypeOf m_Node Is XmlDocument, CType(m_Node, XmlDocument), m_Node.OwnerDocument)
        Dim oChild As XmlNode = newChild.m_Node
        If oChild.OwnerDocument IsNot oOwner Then oChild = oOwner.ImportNode(oChild, True)
        Return Wrap(m_Node.AppendChild(oChild))
    End Function
    Public Function removeChild(ByVal oldChild As DOMNode) As DOMNode
        Return Wrap(m_Node.RemoveChild(oldChild.m_Node))
    End Function
    Public Function selectSingleNode(ByVal queryString As String) As DOMNode
        Return Wrap(m_Node.SelectSingleNode(queryString))
    End Function
    Public Function selectNodes(ByVal queryString As String) As DOMNodeList
        Return New DOMNodeList(m_Node.SelectNodes(queryString))
    End Function
    ''' <summary>
    ''' Nothing when the element has no such attribute.
    ''' </summary>
    Public Function getAttribute(ByVal name As String) As String
        Return CType(m_Node, XmlElement).GetAttributeNode(name)?.Value
    End Function
    Public Sub SetAttribute(ByVal name As String, ByVal value As String)
        CType(m_Node, XmlElement).SetAttribute(name, value)
    End Sub
End Class

Public Class DOMNodeList
    Private m_List As XmlNodeList

    Friend Sub New(ByVal oList As XmlNodeList)
        m_List = oList
    End Sub

    Public ReadOnly Property Length() As Integer
        Get
            Return m_List.Count
        End Get
    End Property
    ''' <summary>
    ''' Nothing for an index out of range.
    ''' </summary>
    Default Public ReadOnly Property Item(ByVal index As Integer) As DOMNode
        Get
            Return DOMNode.Wrap(m_List.Item(index))
        End Get
    End Property
End Class

Public Class DOMNamedNodeMap
    Private m_Map As XmlAttributeCollection

    Friend Sub New(ByVal oMap As XmlAttributeCollection)
        m_Map = oMap
    End Sub

    Public ReadOnly Property Length() As Integer
        Get
            Return m_Map.Count
        End Get
    End Property
    Public ReadOnly Property Item(ByVal index As Integer) As DOMNode
        Get
            Return DOMNode.Wrap(m_Map.Item(index))
        End Get
    End Property
    Public Function getNamedItem(ByVal name As String) As DOMNode
        Return DOMNode.Wrap(m_Map.GetNamedItem(name))
    End Function
    Public Function setNamedItem(ByVal newItem As DOMNode) As DOMNode
        Return DOMNode.Wrap(m_Map.SetNamedItem(newItem.m_Node))
    End Function
    Public Function removeNamedItem(ByVal name As String) As DOMNode
        Return DOMNode.Wrap(m_Map.RemoveNamedItem(name))
    End Function
End Class

Public Class DOMParseError
    Public errorCode As Integer
    Public reason As String = ""
    Public Line As Integer
    Public linepos As Integer
    Public srcText As String = ""
End Class

<Runtime.InteropServices.ProgId("Msxml.DOMDocument")>
Public Class DOMDocument
    Inherits DOMNode

    Private m_ParseError As New DOMParseError
    Private blnResolveExternals As Boolean = True

    Public Sub New()
        MyBase.New(New XmlDocument)
    End Sub

    Private ReadOnly Property Document() As XmlDocument
        Get
            Return CType(m_Node, XmlDocument)
        End Get
    End Property

    Public Property resolveExternals() As Boolean
        Get
            Return blnResolveExternals
        End Get
        Set(ByVal value As Boolean)
            blnResolveExternals = value
            Document.XmlResolver = If(value, New XmlUrlResolver, Nothing)
        End Set
    End Property
    ''' <summary>
    ''' Both values are stored but never read: loading here is always synchronous and never
    ''' validates, while MSXML loads asynchronously when async is True and validates against the
    ''' document's DTD or schema when validateOnParse is True.
    ''' </summary>
    Public Property validateOnParse() As Boolean = True
    Public Property async() As Boolean = True
    Public ReadOnly Property parseError() As DOMParseError
        Get
            Return m_ParseError
        End Get
    End Property
    Public ReadOnly Property documentElement() As DOMNode
        Get
            Return Wrap(Document.DocumentElement)
        End Get
    End Property

    ''' <summary>
    ''' Loads a file or a text; on failure the document is left empty, parseError tells why and
    ''' False is returned instead of an exception.
    ''' </summary>
    Private Function Parse(ByVal strSource As String, ByVal blnIsFile As Boolean) As Boolean
        m_ParseError = New DOMParseError
        Try
            If blnIsFile Then Document.Load(strSource) Else Document.LoadXml(strSource)
            Return True
        Catch ex As Exception
            Document.RemoveAll()
            ' errorCode gets the HResult of the .NET exception, not one of the parser error codes
            ' MSXML reports.
            m_ParseError.errorCode = ex.HResult
            m_ParseError.reason = ex.Message
            If TypeOf ex Is XmlException Then
                With CType(ex, XmlException)
                    m_ParseError.Line = .LineNumber
                    m_ParseError.linepos = .LinePosition
                    Dim astrLines() As String = If(blnIsFile, IO.File.ReadAllLines(strSource), strSource.Split(New String() {vbCrLf, vbLf, vbCr}, StringSplitOptions.None))
                    If .LineNumber > 0 And .LineNumber <= astrLines.Length Then m_ParseError.srcText = astrLines(.LineNumber - 1)
                End With
            End If
            Return False
        End Try
    End Function
    Public Function Load(ByVal xmlSource As String) As Boolean
        Return Parse(xmlSource, True)
    End Function
    Public Function loadXML(ByVal bstrXML As String) As Boolean
        Return Parse(bstrXML, False)
    End Function
    Public Sub Save(ByVal destination As String)
        Document.Save(destination)
    End Sub

    Public Function createElement(ByVal tagName As String) As DOMNode
        Return Wrap(Document.CreateElement(tagName))
    End Function
    Public Function createAttribute(ByVal name As String) As DOMNode
        Return Wrap(Document.CreateAttribute(name))
    End Function
    Public Function createCDATASection(ByVal data As String) As DOMNode
        Return Wrap(Document.CreateCDataSection(data))
    End Function
    Public Function getElementsByTagName(ByVal tagName As String) As DOMNodeList
        Return New DOMNodeList(Document.GetElementsByTagName(tagName))
    End Function
End Class
