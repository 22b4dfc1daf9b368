Imports System.IO
Imports Microsoft.Office.Interop.SmartTag
Imports Microsoft.Office.Interop.Word
Imports NewClientContractSD

''' <summary>
''' Plays Word's part for the contract's smart document: opens the document with the solution's
''' schema, builds the task pane, and hands the user's picks, clicks and typing to the handler.
''' </summary>
Public Class WordHost
    ''' <summary>
    ''' Passed as the application name to SmartDocInitialize and to every handler call that takes
    ''' one, so the handler answers as it would for Word.
    ''' </summary>
    Public Const APPLICATION_NAME As String = "Word.Application"
    ''' <summary>
    ''' The locale handed to every caption, type and populate call; the pane is printed in this one
    ''' locale only.
    ''' </summary>
    Public Const LOCALE_ID As Integer = 1033
    ''' <summary>
    ''' Capacity of the 1-based array lent to PopulateListOrComboContent, so a handler can fill
    ''' indices 1 to 1000; an index past that is outside the array's bounds.
    ''' </summary>
    Private Const LIST_SIZE As Integer = 1000
    ''' <summary>
    ''' The words that start an action; Run checks the argument after an action's fixed ones against
    ''' them to tell an optional XPath from the next action.
    ''' </summary>
    Private Shared ReadOnly Actions As String() = {"pane", "select", "text", "click", "type"}

    Public ReadOnly Word As New Application
    Public ReadOnly Document As Document
    ''' <summary>
    ''' Every pane call goes through the ISmartDocument interface, so the host needs nothing from
    ''' clsSmartDoc beyond it.
    ''' </summary>
    Public ReadOnly Handler As ISmartDocument = New clsSmartDoc
    Private ReadOnly Output As TextWriter
    Private ReadOnly PrefixMapping As String
    ''' <summary>
    ''' Filled in the handler's type order, so index i holds the name of TypeID i + 1, because
    ''' handler type IDs start at 1.
    ''' </summary>
    Private ReadOnly TypeNames As New List(Of String)

    ''' <summary>
    ''' The first two arguments are the solution folder and the document; the rest go to Run as
    ''' actions, and Close prints the result only if Run returns without throwing.
    ''' </summary>
    Public Shared Sub Main(ByVal args As String())
        If args.Length < 2 Then
            Console.WriteLine("Usage: WordHost SOLUTIONFOLDER DOCUMENT [pane | select ID ITEM [XPATH] | text ID VALUE [XPATH] | click ID [XPATH] | type XPATH VALUE] ...")
            Return
        End If
        Dim Host As New WordHost(args(0), args(1), Console.Out)
        Host.Run(args.Skip(2).ToArray())
        Host.Close()
    End Sub

    Public Sub New(ByVal SolutionPath As String, ByVal DocumentPath As String, ByVal Output As TextWriter)
        Me.Output = Output
        ' The schema file name is fixed, and the document is validated against it as it opens.
        Document = Word.OpenDocument(DocumentPath, Path.Combine(SolutionPath, "pharmacontract.xsd"))
        ' Registered before SmartDocInitialize, so from then on each RefreshPane the handler calls
        ' prints the whole pane again.
        AddHandler Document.SmartDocument.PaneRefresh, AddressOf Pane
        Handler.SmartDocInitialize(APPLICATION_NAME, Document, SolutionPath, "")
        ' Type IDs run from 1 to SmartDocXmlTypeCount, matching the 1-based lookups in Pane.
        For TypeID As Integer = 1 To Handler.SmartDocXmlTypeCount
            TypeNames.Add(Handler.SmartDocXmlTypeName(TypeID))
        Next
        ' Binds prefix c to the part of the first type name before its "#", so "ns#titlePage"
        ' gives "xmlns:c='ns'"; every XPath here uses c:, so only elements in that namespace are
        ' found, and a handler with no types makes TypeNames(0) throw.
        PrefixMapping = "xmlns:c='" & TypeNames(0).Split("#"c)(0) & "'"
    End Sub

    ''' <summary>Runs the actions in order; an XPATH that is left out means the first element of the control's type.</summary>
    Public Sub Run(ByVal Args As String())
        ' i walks the arguments; Count is how many the current action uses: 1 for pane, 2 for
        ' click, 3 otherwise. For {"text","301","150000","pane"}, text uses 3, Args(3) is "pane",
        ' so no XPath is taken and i moves to 3.
        Dim i As Integer = 0
        While i < Args.Length
            Dim Action As String = Args(i)
            Dim Count As Integer = If(Action = "pane", 1, If(Action = "click", 2, 3))
            Dim XPath As String = Nothing
            ' An extra argument that is not an action word becomes the XPath:
            ' {"select","202","Formulary","//c:section[2]"} gives Count 4. type is left out
            ' because its XPath is already its first argument.
            If Action <> "type" AndAlso i + Count < Args.Length AndAlso Not Actions.Contains(Args(i + Count)) Then
                XPath = Args(i + Count)
                Count += 1
            End If
            Select Case Action
                Case "pane"
                    Pane()
                Case "select"
                    SelectItem(CInt(Args(i + 1)), Args(i + 2), XPath)
                Case "text"
                    ' The textbox value reaches the handler together with the range of the element
                    ' it applies to.
                    Handler.OnTextboxContentChange(CInt(Args(i + 1)), Target(CInt(Args(i + 1)), XPath).Range, Args(i + 2))
                Case "click"
                    Click(CInt(Args(i + 1)), XPath)
                Case "type"
                    Type(Args(i + 1), Args(i + 2))
                Case Else
                    ' Actions before an unknown one have already run; the rest are skipped.
                    Throw New ArgumentException("Unknown action " & Action)
            End Select
            i += Count
        End While
    End Sub

    ''' <summary>Prints the pane: each element of the handler's types in document order, and its controls.</summary>
    Public Sub Pane()
        ' A union such as "//c:a | //c:b" returns the matches in document order, so the pane
        ' follows the document rather than type IDs, and an element type that occurs twice, such
        ' as a section, is listed twice.
        Dim Nodes As XMLNodes = Document.SelectNodes(String.Join(" | ", TypeNames.Select(AddressOf ElementXPath)), PrefixMapping)
        For i As Integer = 1 To Nodes.Count
            Dim Node As XMLNode = Nodes.Item(i)
            ' Finds the type whose name ends in "#" plus the element's local name; the "#" stops a
            ' name that merely ends with the same letters from matching, and + 1 turns the 0-based
            ' index into the handler's 1-based TypeID.
            Dim TypeID As Integer = TypeNames.FindIndex(Function(Name) Name.EndsWith("#" & Node.BaseName)) + 1
            Output.WriteLine("[{0}]", Handler.SmartDocXmlTypeCaption(TypeID, LOCALE_ID))
            ' Controls are printed in the handler's index order, 1 to ControlCount, for this
            ' element.
            For Index As Integer = 1 To Handler.ControlCount(TypeNames(TypeID - 1))
                Control(Handler.ControlID(TypeNames(TypeID - 1), Index), Node)
            Next
        Next
    End Sub

    Private Sub Control(ByVal ID As Integer, ByVal Node As XMLNode)
        ' A new Props for each control, so the printed properties belong to this control alone.
        Dim Props As New Props
        Dim Content As String = Nothing
        Dim Type As C_TYPE = Handler.ControlTypeFromID(ID, APPLICATION_NAME, LOCALE_ID)
        ' The caption gets the element's text, markup and range, so it can change with the
        ' element's content, as a button caption that stays empty until a field has text.
        Output.WriteLine("  {0} {1} ""{2}""", ID, Type, Handler.ControlCaptionFromID(ID, APPLICATION_NAME, LOCALE_ID, Node.Range.Text, Node.XML, Node.Range))
        Select Case Type
            Case C_TYPE.C_TYPE_COMBO
                Dim Selected As Integer
                ' Each item is printed with "*" if it is the selected one and "-" otherwise;
                ' Selected -1 marks none.
                Dim Items As String() = List(ID, Node, Selected)
                For i As Integer = 1 To Items.Length
                    Output.WriteLine("    {0} {1}", If(i = Selected, "*", "-"), Items(i - 1))
                Next
            ' Button controls fall through every case below, so only their caption line is
            ' printed.
            Case C_TYPE.C_TYPE_TEXTBOX
                Handler.PopulateTextboxContent(ID, APPLICATION_NAME, LOCALE_ID, Node.Range.Text, Node.XML, Node.Range, Props, Content)
            Case C_TYPE.C_TYPE_HELP
                Handler.PopulateHelpContent(ID, APPLICATION_NAME, LOCALE_ID, Node.Range.Text, Node.XML, Node.Range, Props, Content)
            Case C_TYPE.C_TYPE_DOCUMENTFRAGMENT
                Handler.PopulateDocumentFragment(ID, APPLICATION_NAME, LOCALE_ID, Node.Range.Text, Node.XML, Node.Range, Props, Content)
            Case C_TYPE.C_TYPE_IMAGE
                Handler.PopulateImage(ID, APPLICATION_NAME, LOCALE_ID, Node.Range.Text, Node.XML, Node.Range, Props, Content)
        End Select
        ' Content is printed only when a populate call set it through its ByRef argument.
        If Content IsNot Nothing Then Output.WriteLine("    {0}", Content)
        For Each Prop As KeyValuePair(Of String, String) In Props.Values
            Output.WriteLine("    {0}={1}", Prop.Key, Prop.Value)
        Next
    End Sub

    ''' <summary>The items that the handler puts into a combo, and the one it selects (1-based, -1 for none).</summary>
    Public Function List(ByVal ID As Integer, ByVal Node As XMLNode, ByRef Selected As Integer) As String()
        ' Built with a lower bound of 1, so the handler can write its 1-based indices 1 to
        ' LIST_SIZE straight into it.
        Dim Items As Array = Array.CreateInstance(GetType(String), New Integer() {LIST_SIZE}, New Integer() {1})
        Dim Count As Integer = 0
        ' Stays -1 unless the handler chooses an item.
        Selected = -1
        Handler.PopulateListOrComboContent(ID, APPLICATION_NAME, LOCALE_ID, Node.Range.Text, Node.XML, Node.Range, New Props, Items, Count, Selected)
        ' Reads items 1 to Count only, as a 0-based array; a Count of 0 gives an empty array and
        ' anything past Count is ignored.
        Return Enumerable.Range(1, Count).Select(Function(i) CStr(Items.GetValue(i))).ToArray()
    End Function

    ''' <summary>Picks the combo item with the given text, as the user does in the pane.</summary>
    Public Sub SelectItem(ByVal ID As Integer, ByVal Item As String, Optional ByVal XPath As String = Nothing)
        Dim Node As XMLNode = Target(ID, XPath)
        ' IndexOf finds the first exact, case-sensitive match and + 1 makes it the handler's
        ' 1-based index, so the second item gives 2 and a missing one, -1 from IndexOf, gives 0.
        Dim Index As Integer = Array.IndexOf(List(ID, Node, Nothing), Item) + 1
        If Index = 0 Then Throw New ArgumentException("Control " & ID & " has no item " & Item)
        Handler.OnListOrComboSelectChange(ID, Node.Range, Index, Item)
    End Sub

    ''' <summary>Clicks a button or a document fragment.</summary>
    Public Sub Click(ByVal ID As Integer, Optional ByVal XPath As String = Nothing)
        Dim Node As XMLNode = Target(ID, XPath)
        ' The click gets the same range, text and markup as the populate calls for that element.
        Handler.InvokeControl(ID, APPLICATION_NAME, Node.Range, Node.Range.Text, Node.XML, LOCALE_ID)
    End Sub

    ''' <summary>Types a value into an element, then the selection leaves it.</summary>
    Public Sub Type(ByVal XPath As String, ByVal Value As String)
        ' The XPath must match; otherwise Node is Nothing and Node.Range throws after the
        ' selection has moved.
        Dim Node As XMLNode = Document.SelectSingleNode(XPath, PrefixMapping)
        ' Entering the element before the text changes and leaving it for its parent afterwards
        ' lets code listening to XMLSelectionChange see the element left with its new content.
        Word.MoveSelection(Node)
        Node.Range.Text = Value
        Word.MoveSelection(Node.ParentNode)
    End Sub

    ''' <summary>The element at XPath, else the first element of the control's type.</summary>
    Public Function Target(ByVal ID As Integer, Optional ByVal XPath As String = Nothing) As XMLNode
        ' Without an XPath, every type is searched for the control; the loops don't stop, so if
        ' two types list the same ID the last type wins, and if none does, XPath is still Nothing
        ' when it reaches SelectSingleNode.
        If XPath Is Nothing Then
            For Each Name As String In TypeNames
                For Index As Integer = 1 To Handler.ControlCount(Name)
                    If Handler.ControlID(Name, Index) = ID Then XPath = ElementXPath(Name)
                Next
            Next
        End If
        ' Returns the first match in document order.
        Return Document.SelectSingleNode(XPath, PrefixMapping)
    End Function

    ''' <summary>"//c:name" for a type name "namespace#name".</summary>
    Private Shared Function ElementXPath(ByVal TypeName As String) As String
        ' Keeps the part after the first "#": "ns#titlePage" gives "//c:titlePage"; a name without
        ' "#" makes the index 1 out of range.
        Return "//c:" & TypeName.Split("#"c)(1)
    End Function

    ''' <summary>Prints the document and each node's validation error, then quits Word.</summary>
    Public Sub Close()
        Dim Nodes As XMLNodes = Document.SelectNodes("//*")
        Output.WriteLine(System.Xml.Linq.XElement.Parse(Nodes.Item(1).XML).ToString())
        For i As Integer = 1 To Nodes.Count
            If Nodes.Item(i).ValidationStatus <> WdXMLValidationStatus.wdXMLValidationStatusOK Then
                Output.WriteLine("{0}: {1}", Nodes.Item(i).BaseName, Nodes.Item(i).ValidationErrorText)
            End If
        Next
        ' Word's Quit event is raised last, after printing, because the tests expect the handler's
        ' lists to be gone after Close.
        Word.QuitApplication()
    End Sub
End Class

''' <summary>The properties that the handler writes for a control.</summary>
Public Class Props
    Implements ISmartDocProperties

    ''' <summary>
    ''' A later Write with the same key replaces the earlier value, so each key is printed once,
    ''' with its last value.
    ''' </summary>
    Public ReadOnly Values As New Dictionary(Of String, String)

    Public Sub Write(ByVal Key As String, ByVal Value As String) Implements ISmartDocProperties.Write
        Values(Key) = Value
    End Sub
End Class
