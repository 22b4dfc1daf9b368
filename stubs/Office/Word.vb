' Stand-in for Word's object model: a document is an XML file, validated against the schema it is
' opened with, and its nodes, ranges and selection act on that XML. No Word here; see README.
Imports System.Collections.Generic
Imports System.Text.RegularExpressions
Imports System.Xml
Imports System.Xml.Schema

Namespace Microsoft.Office.Interop.Word

    ''' <summary>
    ''' Word's own enumeration has only OK and Custom, and Word reports a schema failure as an error
    ''' number outside it; SchemaError exists only in this stub.
    ''' </summary>
    Public Enum WdXMLValidationStatus
        wdXMLValidationStatusOK = 0
        wdXMLValidationStatusCustom
        ''' <summary>The schema check failed.</summary>
        wdXMLValidationStatusSchemaError
    End Enum

    Public Class Application
        Public Event XMLSelectionChange(ByVal Sel As Selection, ByVal OldXMLNode As XMLNode, ByVal NewXMLNode As XMLNode, ByRef Reason As Integer)
        Public Event Quit()

        Private oDocument As Document
        Private oSelected As XMLNode

        Public ReadOnly Property ActiveDocument() As Document
            Get
                Return oDocument
            End Get
        End Property

        Public ReadOnly Property Selection() As Selection
            Get
                Return New Selection(oSelected)
            End Get
        End Property

        ''' <summary>Host side: opens the XML document at Path with the schema it is validated against.</summary>
        Public Function OpenDocument(ByVal Path As String, ByVal SchemaPath As String) As Document
            oDocument = New Document(Me, Path, SchemaPath)
            oSelected = Nothing
            Return oDocument
        End Function

        ''' <summary>Host side: moves the selection to Node, telling the old and the new node.</summary>
        Public Sub MoveSelection(ByVal Node As XMLNode)
            Dim OldNode As XMLNode = oSelected
            Dim Reason As Integer = 0
            oSelected = Node
            RaiseEvent XMLSelectionChange(Selection, OldNode, Node, Reason)
        End Sub

        ''' <summary>Host side: Word quits.</summary>
        Public Sub QuitApplication()
            RaiseEvent Quit()
        End Sub
    End Class

    Public Class SmartDocument
        ''' <summary>Raised for the host, which builds its pane again.</summary>
        Public Event PaneRefresh()

        Public Sub RefreshPane()
            RaiseEvent PaneRefresh()
        End Sub
    End Class

    Public Class Document
        Friend ReadOnly Xml As New XmlDocument
        Private ReadOnly oApplication As Application
        Private ReadOnly oSmartDocument As New SmartDocument
        Private ReadOnly oNodes As New Dictionary(Of System.Xml.XmlNode, XMLNode)

        Friend Sub New(ByVal Application As Application, ByVal Path As String, ByVal SchemaPath As String)
            oApplication = Application
            Xml.Schemas.Add(Nothing, SchemaPath)
            Xml.Load(Path)
            ' Gives every node its schema information, so each can be checked on its own later.
            Xml.Validate(Sub(sender, e)
                         End Sub)
        End Sub

        Public ReadOnly Property Application() As Application
            Get
                Return oApplication
            End Get
        End Property

        Public ReadOnly Property SmartDocument() As SmartDocument
            Get
                Return oSmartDocument
            End Get
        End Property

        ''' <summary>
        ''' FastSearchSkippingTextNodes is ignored here; in Word it makes the search skip text
        ''' nodes.
        ''' </summary>
        Public Function SelectSingleNode(ByVal XPath As String, Optional ByVal PrefixMapping As String = "", Optional ByVal FastSearchSkippingTextNodes As Boolean = True) As XMLNode
            Return Wrap(Xml.SelectSingleNode(XPath, Namespaces(PrefixMapping)))
        End Function

        Public Function SelectNodes(ByVal XPath As String, Optional ByVal PrefixMapping As String = "", Optional ByVal FastSearchSkippingTextNodes As Boolean = True) As XMLNodes
            Return New XMLNodes(Me, Nothing, Xml.SelectNodes(XPath, Namespaces(PrefixMapping)))
        End Function

        ''' <summary>One XMLNode for each XML node, so that its validation state stays with it.</summary>
        Friend Function Wrap(ByVal Node As System.Xml.XmlNode) As XMLNode
            If Node Is Nothing Then Return Nothing
            If Not oNodes.ContainsKey(Node) Then oNodes(Node) = New XMLNode(Me, Node)
            Return oNodes(Node)
        End Function

        ''' <summary>Reads a prefix mapping such as "xmlns:c='urn:x'".</summary>
        Friend Function Namespaces(ByVal PrefixMapping As String) As XmlNamespaceManager
            Dim Manager As New XmlNamespaceManager(Xml.NameTable)
            For Each Mapping As Match In Regex.Matches(PrefixMapping, "xmlns:(\w+)=['""]([^'""]*)['""]")
                Manager.AddNamespace(Mapping.Groups(1).Value, Mapping.Groups(2).Value)
            Next
            Return Manager
        End Function
    End Class

    ''' <summary>Nodes in document order; Item is 1-based. Add appends a new element to the owner.</summary>
    Public Class XMLNodes
        Private ReadOnly oDocument As Document
        Private ReadOnly oOwner As System.Xml.XmlNode
        Private ReadOnly oItems As New List(Of System.Xml.XmlNode)

        Friend Sub New(ByVal Document As Document, ByVal Owner As System.Xml.XmlNode, ByVal Items As IEnumerable)
            oDocument = Document
            oOwner = Owner
            For Each Item As System.Xml.XmlNode In Items
                oItems.Add(Item)
            Next
        End Sub

        Public ReadOnly Property Count() As Integer
            Get
                Return oItems.Count
            End Get
        End Property

        Public Function Item(ByVal Index As Integer) As XMLNode
            Return oDocument.Wrap(oItems(Index - 1))
        End Function

        Public Function Add(ByVal Name As String, Optional ByVal [Namespace] As String = "") As XMLNode
            Dim Element As XmlElement = oOwner.OwnerDocument.CreateElement(Name, [Namespace])
            oOwner.AppendChild(Element)
            oItems.Add(Element)
            Return oDocument.Wrap(Element)
        End Function
    End Class

    Public Class XMLNode
        Friend ReadOnly Node As System.Xml.XmlNode
        Private ReadOnly oDocument As Document
        ''' <summary>
        ''' Each node starts OK and changes only through Validate or SetValidationError; Word checks
        ''' nodes again as their content changes, but this stub never does so on its own.
        ''' </summary>
        Private oStatus As WdXMLValidationStatus = WdXMLValidationStatus.wdXMLValidationStatusOK
        Private strErrorText As String = ""

        Friend Sub New(ByVal Document As Document, ByVal Node As System.Xml.XmlNode)
            oDocument = Document
            Me.Node = Node
        End Sub

        Public ReadOnly Property BaseName() As String
            Get
                Return Node.LocalName
            End Get
        End Property

        Public ReadOnly Property Range() As Range
            Get
                Return New Range(oDocument, Me)
            End Get
        End Property

        Public ReadOnly Property ParentNode() As XMLNode
            Get
                Return oDocument.Wrap(TryCast(Node.ParentNode, XmlElement))
            End Get
        End Property

        Public ReadOnly Property ChildNodes() As XMLNodes
            Get
                Return New XMLNodes(oDocument, Node, Node.SelectNodes("*"))
            End Get
        End Property

        ''' <summary>The node's attributes, without namespace declarations.</summary>
        Public ReadOnly Property Attributes() As XMLNodes
            Get
                Return New XMLNodes(oDocument, Nothing, Node.SelectNodes("@*"))
            End Get
        End Property

        Public Property NodeValue() As String
            Get
                Return Node.Value
            End Get
            Set(ByVal Value As String)
                Node.Value = Value
            End Set
        End Property

        ''' <summary>The node's markup.</summary>
        Public ReadOnly Property XML() As String
            Get
                Return Node.OuterXml
            End Get
        End Property

        Public Function SelectSingleNode(ByVal XPath As String, Optional ByVal PrefixMapping As String = "", Optional ByVal FastSearchSkippingTextNodes As Boolean = True) As XMLNode
            Return oDocument.Wrap(Node.SelectSingleNode(XPath, oDocument.Namespaces(PrefixMapping)))
        End Function

        Public Function SelectNodes(ByVal XPath As String, Optional ByVal PrefixMapping As String = "", Optional ByVal FastSearchSkippingTextNodes As Boolean = True) As XMLNodes
            Return New XMLNodes(oDocument, Nothing, Node.SelectNodes(XPath, oDocument.Namespaces(PrefixMapping)))
        End Function

        ''' <summary>Checks the node against the document's schema.</summary>
        Public Sub Validate()
            SetValidationError(WdXMLValidationStatus.wdXMLValidationStatusOK)
            oDocument.Xml.Validate(Sub(sender, e) SetValidationError(WdXMLValidationStatus.wdXMLValidationStatusSchemaError, e.Message), Node)
        End Sub

        ''' <summary>
        ''' ClearedAutomatically is ignored, so a custom error stays until the next call; in Word,
        ''' True clears it once the node's content changes.
        ''' </summary>
        Public Sub SetValidationError(ByVal Status As WdXMLValidationStatus, Optional ByVal ErrorText As String = "", Optional ByVal ClearedAutomatically As Boolean = True)
            oStatus = Status
            strErrorText = ErrorText
        End Sub

        Public ReadOnly Property ValidationStatus() As WdXMLValidationStatus
            Get
                Return oStatus
            End Get
        End Property

        Public ReadOnly Property ValidationErrorText() As String
            Get
                Return strErrorText
            End Get
        End Property
    End Class

    Public Class Range
        Private ReadOnly oDocument As Document
        Private ReadOnly oNode As XMLNode

        Friend Sub New(ByVal Document As Document, ByVal Node As XMLNode)
            oDocument = Document
            oNode = Node
        End Sub

        ''' <summary>The node's text; setting it replaces the node's content.</summary>
        Public Property Text() As String
            Get
                Return oNode.Node.InnerText
            End Get
            Set(ByVal Value As String)
                oNode.Node.InnerText = Value
            End Set
        End Property

        ''' <summary>The range's node, then the nodes inside it.</summary>
        Public ReadOnly Property XMLNodes() As XMLNodes
            Get
                Return New XMLNodes(oDocument, oNode.Node, oNode.Node.SelectNodes("descendant-or-self::*"))
            End Get
        End Property

        Public ReadOnly Property Document() As Document
            Get
                Return oDocument
            End Get
        End Property

        Public ReadOnly Property Application() As Application
            Get
                Return oDocument.Application
            End Get
        End Property

        Public Sub [Select]()
            oDocument.Application.MoveSelection(oNode)
        End Sub

        ''' <summary>Puts the given XML element into the range's node.</summary>
        Public Sub InsertXML(ByVal XML As String)
            ' Word's InsertXML replaces the range's content with the XML; this stub appends the
            ' element after the node's existing content.
            Dim Fragment As New XmlDocument
            Fragment.LoadXml(XML)
            oNode.Node.AppendChild(oNode.Node.OwnerDocument.ImportNode(Fragment.DocumentElement, True))
        End Sub
    End Class

    ''' <summary>The selected node; this stand-in keeps no caret within it.</summary>
    Public Class Selection
        Private ReadOnly oNode As XMLNode

        Friend Sub New(ByVal Node As XMLNode)
            oNode = Node
        End Sub

        ''' <summary>
        ''' Empty here: the selection does not move, while Word moves it to the right.
        ''' </summary>
        Public Sub MoveRight()
        End Sub

        ''' <summary>Ends the selected node's content with a line break.</summary>
        Public Sub InsertParagraph()
            oNode.Node.AppendChild(oNode.Node.OwnerDocument.CreateWhitespace(vbLf))
        End Sub
    End Class

End Namespace
