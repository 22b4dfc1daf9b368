Option Strict Off
Imports System
Imports System.Xml
Imports Microsoft.VisualBasic
Imports Microsoft.Win32
Imports Microsoft.Office.Interop
Imports Microsoft.Office.Interop.SmartTag
Imports Microsoft.Office.Interop.Word

''' <summary>
''' Word calls these ISmartDocument members to build the pane for five element types. Control IDs
''' are the link between the count, ID, type, caption and event members, so they must stay in step.
''' </summary>
Public Class clsSmartDoc
    Implements ISmartDocument

    ' This class implements the Contoso Interior Client Contract Addin.
    ' It contains code for:
    '   1. Inserting a standard approved contract paragraph for a yearly order guarantee clause based
    '       on the article(s) selected
    '   2. Enabling the salesperson to add custom definitions into the client contract based on the 
    '       article(s) and type of definitions to be inserted
    '   3. Updating the maximum discount price percentage that a salesperson can grant to a
    '       customer based on the cumulative yearly order guarantee amoubnt for the contract.

    Dim WithEvents oWord As Word.Application 'Event handler for XML selection change
    Dim oXMLDefinitions As XmlDocument
    Dim oXMLArticles As XmlDocument
    Dim strArticleDocFragName As String 'Save saved doc frag value for Word
    ''' <summary>
    ''' The starting value equals the lowest tier until the guarantee amount is entered.
    ''' </summary>
    Dim iMaxDiscountPct As Integer = 5  'Minimal discount allowable = 5%
    ''' <summary>
    ''' Items are read late bound (customername, customerID, address, city, state, zipcode), which
    ''' only compiles because Option Strict is Off.
    ''' </summary>
    Dim customers As ArrayList          'Arraylist of client names
    Dim iArticleSelected As Integer     'Save the article selected to it's doc frag
    Dim iGeneralDefinitionSelected As Integer  'Save all the general definitions selected by the user
    Dim iIndustryDefinitionSelected As Integer 'Save all the indsutry definitions selected by the user
    Dim iCustomerSelected As Integer    'Save the customers selected by the user

#Region "Smart Document Interface Members"
    Public Sub SmartDocInitialize(ByVal ApplicationName As String, ByVal Document As Object, ByVal SolutionPath As String, ByVal SolutionRegKeyRoot As String) Implements ISmartDocument.SmartDocInitialize
        ' Word calls this once for the document, before it asks for the pane
        Dim oCustomerReader As New System.Xml.Serialization.XmlSerializer(GetType(Customer()))
        Dim oCustomerFile As System.IO.StreamReader
        Dim location As System.Xml.XmlNode

        'Hook the events of the Word application that holds the document
        oWord = Document.Application

        'Article library; its locations are relative to the solution folder
        oXMLArticles = New XmlDocument
        oXMLArticles.Load(System.IO.Path.Combine(SolutionPath, "articles.xml"))
        For Each location In oXMLArticles.SelectNodes("//location")
            location.InnerText = System.IO.Path.GetFullPath(System.IO.Path.Combine(SolutionPath, location.InnerText))
        Next

        'General and industry definitions library
        oXMLDefinitions = New XmlDocument
        oXMLDefinitions.Load(System.IO.Path.Combine(SolutionPath, "definitions.xml"))

        'Customer list
        oCustomerFile = New System.IO.StreamReader(System.IO.Path.Combine(SolutionPath, "customers.xml"))
        customers = New ArrayList(CType(oCustomerReader.Deserialize(oCustomerFile), Customer()))
        oCustomerFile.Close()

        'No article is picked yet
        strArticleDocFragName = ""
        iArticleSelected = -1
    End Sub


    ''' <summary>
    ''' Type IDs are 1 to 5; this count must match the cases in SmartDocXmlTypeName and
    ''' SmartDocXmlTypeCaption.
    ''' </summary>
    Public ReadOnly Property SmartDocXmlTypeCount() As Integer Implements ISmartDocument.SmartDocXmlTypeCount
        Get
            'The number of schemas this Smart Document supports
            SmartDocXmlTypeCount = cTYPES
        End Get
    End Property


    'Get schema name of the requested schema
    Public ReadOnly Property SmartDocXmlTypeName(ByVal XMLTypeID As Integer) As String Implements ISmartDocument.SmartDocXmlTypeName
        Get
            Select Case XMLTypeID
                Case 1
                    SmartDocXmlTypeName = cTITLE
                Case 2
                    SmartDocXmlTypeName = cARTICLES
                Case 3
                    SmartDocXmlTypeName = cSECTION
                Case 4
                    SmartDocXmlTypeName = cGUARANTEE
                Case 5
                    SmartDocXmlTypeName = cCONTRACT
            End Select
        End Get
    End Property


    Public ReadOnly Property SmartDocXmlTypeCaption(ByVal XMLTypeID As Integer, ByVal LocaleID As Integer) As String Implements ISmartDocument.SmartDocXmlTypeCaption
        Get
            Select Case XMLTypeID
                Case 1
                    SmartDocXmlTypeCaption = "Title Page"
                Case 2
                    SmartDocXmlTypeCaption = "Article Library"
                Case 3
                    SmartDocXmlTypeCaption = "Section Customization"
                Case 4
                    SmartDocXmlTypeCaption = "Order Guarantee & Discount Calculation"
                Case 5
                    SmartDocXmlTypeCaption = "Contoso Contract Smart Document"
            End Select
        End Get
    End Property


    ''' <summary>
    ''' Each count must match the IDs handled below. Example: contract returns 3, giving 401, 402
    ''' and 403.
    ''' </summary>
    Public ReadOnly Property ControlCount(ByVal XMLTypeName As String) As Integer Implements ISmartDocument.ControlCount
        Get
            ' Get the number of user interface controls for the given XML schema
            ' Based on the XMLTypeName argument, return the number of controls
            Select Case XMLTypeName
                'Customer Name Combobox in the Title Page Smart Document Pane
                Case cTITLE
                    ControlCount = 1
                'Article Library Combobox and Article doc fragment
                Case cARTICLES
                    ControlCount = 2
                'General Definitions and Industry Definitions Comboboxes
                Case cSECTION
                    ControlCount = 2
                'Order Guarantee & Discount Calculated based on Tiered Amount
                Case cGUARANTEE
                    ControlCount = 1
                'Contract Guide
                Case cCONTRACT
                    ControlCount = 3
                Case Else
                    'Do nothing
            End Select

        End Get
    End Property


    ''' <summary>
    ''' Each schema gets its own block of 100 IDs. Each schema must therefore stay under 100
    ''' controls, or its IDs run into the next block.
    ''' </summary>
    Public ReadOnly Property ControlID(ByVal XMLTypeName As String, ByVal ControlIndex As Integer) As Integer Implements ISmartDocument.ControlID
        Get
            'For controls on this Smart Document
            'Return an identifier that is unique across all schemas, including by combining schema and index values.
            Select Case XMLTypeName
                Case cTITLE
                    ControlID = ControlIndex  '1
                Case cARTICLES
                    ControlID = ControlIndex + 100 '101 & 102
                Case cSECTION
                    ControlID = ControlIndex + 200 '201 & 202
                Case cGUARANTEE
                    '301
                    ControlID = ControlIndex + 300
                Case cCONTRACT
                    'New contract term fields added to contract schema
                    '401 (empty text), 402 (How To), and 403 (Update Discount button)
                    ControlID = ControlIndex + 400
                Case Else
                    'Do nothing
            End Select
        End Get
    End Property


    Public ReadOnly Property ControlNameFromID(ByVal ControlID As Integer) As String Implements ISmartDocument.ControlNameFromID
        Get
            ' Example: ID 101 gives "Control_101".
            ControlNameFromID = "Control_" & ControlID
        End Get
    End Property


    Public ReadOnly Property ControlTypeFromID(ByVal ControlID As Integer, ByVal ApplicationName As String, ByVal LocaleID As Integer) As C_TYPE Implements ISmartDocument.ControlTypeFromID
        Get
            ' Every ID produced by ControlID needs a case here; an unlisted ID returns the enum's
            ' default value.
            Select Case ControlID
                ' 1 = Load Customer Combobox in the Title Page Smart Document Pane
                Case 1
                    ControlTypeFromID = C_TYPE.C_TYPE_COMBO
                ' 101 = Preview Article Combobox in the Articles Smart Document Pane
                Case 101
                    ControlTypeFromID = C_TYPE.C_TYPE_COMBO
                ' 102 = Item Name in the Articles Smart Document Pane
                Case 102
                    ControlTypeFromID = C_TYPE.C_TYPE_DOCUMENTFRAGMENT
                ' 201 = General Definitions Combobox
                Case 201
                    ControlTypeFromID = C_TYPE.C_TYPE_COMBO
                ' 202 = Industry Definitions Combobox
                Case 202
                    ControlTypeFromID = C_TYPE.C_TYPE_COMBO
                ' 301 = Minimum Yearly Order Amount to determine max allowable discount price
                Case 301
                    ControlTypeFromID = C_TYPE.C_TYPE_TEXTBOX
                ' 401 = new empty text
                Case 401
                    ControlTypeFromID = C_TYPE.C_TYPE_IMAGE
                ' 402 = How To
                Case 402
                    ControlTypeFromID = C_TYPE.C_TYPE_HELP
                ' 403 = Update Discount
                Case 403
                    ControlTypeFromID = C_TYPE.C_TYPE_BUTTON
            End Select
        End Get
    End Property


    Public ReadOnly Property ControlCaptionFromID(ByVal ControlID As Integer, ByVal ApplicationName As String, ByVal LocaleID As Integer, ByVal Text As String, ByVal Xml As String, ByVal Target As Object) As String Implements ISmartDocument.ControlCaptionFromID
        Get

            Dim rng1 As Microsoft.Office.Interop.Word.Range
            Dim optFirstLevel As String = "" 'Where the salesperson wants to add addtional "defined" terms
            Dim optIndustry As String = ""

            ' Target arrives as Object and is converted to a Word Range at run time.
            rng1 = Target

            Try
                ' If the target range carries no XML node, Item(1) throws; after the message both
                ' definition captions stay empty.
                If rng1.XMLNodes.Item(1).BaseName = "section" Then
                    'Only display these on the appropriate SDs
                    If Not (rng1.XMLNodes.Item(1).SelectSingleNode("descendant::c:definitions[@TypeID='general']", _
                                                                    cXMLNS, True) Is Nothing) Then
                        optFirstLevel = "Select General Definitions"
                        'Enable only on definitions that are tagged as General Definitions
                    ElseIf Not (rng1.XMLNodes.Item(1).SelectSingleNode("descendant::c:definitions[@TypeID='industry']", _
                                                                         cXMLNS, True) Is Nothing) Then
                        optIndustry = "Select Industry Definitions"
                        'Enabled only on definitions that are tagged as Industry Definitions
                    End If
                End If
            Catch ex As Exception
                MsgBox(ex.ToString, , "ControCaptionFromID")
            End Try

            Select Case ControlID
                Case 1
                    ControlCaptionFromID = "Load Customer"
                Case 101
                    ControlCaptionFromID = "Preview Article"
                Case 102
                    ' The caption logic means it will search for the caption defined at the specified place in the Word document
                    ' That is, always grab the content title from the Word doucment
                    ControlCaptionFromID = strArticleDocFragName
                Case 201
                    ControlCaptionFromID = optFirstLevel
                Case 202
                    ControlCaptionFromID = optIndustry
                Case 301
                    ControlCaptionFromID = "Minimum Yearly Order Amount"
                Case 401
                    ControlCaptionFromID = "  "
                Case 402
                    ControlCaptionFromID = "Directions"
                Case 403
                    'Find "discount" tag in the document. If it is not empty, then perform the calculation. Else
                    ' hide the button
                    If Not (rng1.Document.SelectSingleNode("//c:discount", _
                                                            cXMLNS, True) Is Nothing) Then
                        ' When the discount node exists but its text is empty, no caption is
                        ' assigned and the property returns Nothing.
                        If rng1.Document.SelectSingleNode("//c:discount", cXMLNS, True).Range.Text <> "" Then
                            ControlCaptionFromID = "Submit Changes to Database"
                        End If
                    Else
                        ControlCaptionFromID = ""
                    End If


            End Select

            rng1 = Nothing
        End Get
    End Property


    Public Sub PopulateActiveXProps(ByVal ControlID As Integer, ByVal ApplicationName As String, ByVal LocaleID As Integer, ByVal Text As String, ByVal Xml As String, ByVal Target As Object, ByVal Props As Microsoft.Office.Interop.SmartTag.ISmartDocProperties, ByVal ActiveXPropBag As Microsoft.Office.Interop.SmartTag.ISmartDocProperties) Implements ISmartDocument.PopulateActiveXProps
    End Sub


    Public Sub PopulateCheckbox(ByVal ControlID As Integer, ByVal ApplicationName As String, ByVal LocaleID As Integer, ByVal Text As String, ByVal Xml As String, ByVal Target As Object, ByVal Props As Microsoft.Office.Interop.SmartTag.ISmartDocProperties, ByRef Checked As Boolean) Implements ISmartDocument.PopulateCheckbox
    End Sub


    Public Sub PopulateDocumentFragment(ByVal ControlID As Integer, ByVal ApplicationName As String, ByVal LocaleID As Integer, ByVal Text As String, ByVal Xml As String, ByVal Target As Object, ByVal Props As Microsoft.Office.Interop.SmartTag.ISmartDocProperties, ByRef DocumentFragment As String) Implements ISmartDocument.PopulateDocumentFragment
        ' This function populates the Word Document Fragment to enable the user preview of the staic content
        ' The static doc frag is derived from the article library
        Select Case ControlID
            Case 102
                'User clicks on Doc Frag to exapnd a list of Articles
                Try
                    If strArticleDocFragName.Length > 0 Then
                        'Populate the document fragment with the static content selected from the list
                        DocumentFragment = oXMLArticles.SelectSingleNode("//name[text()='" & strArticleDocFragName & "']/../location").InnerText & strArticleDocFragName & "_sm.xml"
                    End If

                Catch ex As Exception
                    MsgBox(ex.ToString(), , )
                End Try
            Case Else
                'Nothing at the moment
        End Select

    End Sub


    Public Sub PopulateHelpContent(ByVal ControlID As Integer, ByVal ApplicationName As String, ByVal LocaleID As Integer, ByVal Text As String, ByVal Xml As String, ByVal Target As Object, ByVal Props As Microsoft.Office.Interop.SmartTag.ISmartDocProperties, ByRef Content As String) Implements ISmartDocument.PopulateHelpContent
        'Generate the FAQ help contetn dynamically based off the ControlID
        Select Case ControlID
            Case 402
                Content = "<html>" & _
                                    "<body>" & _
                                    "Select a company name from the customer list, then click on the " _
                                     & "[articles] placeholder text in the document body to start adding articles to the contract from the " _
                                     & "Contoso Article Library." & _
                                     "</body>" & _
                            "</html>"
        End Select
    End Sub


    Public Sub PopulateImage(ByVal ControlID As Integer, ByVal ApplicationName As String, ByVal LocaleID As Integer, ByVal Text As String, ByVal Xml As String, ByVal Target As Object, ByVal Props As Microsoft.Office.Interop.SmartTag.ISmartDocProperties, ByRef ImageSrc As String) Implements ISmartDocument.PopulateImage
        ' 401 is the blank spacer of the contract pane; it shows no image
    End Sub


    Public Sub PopulateListOrComboContent(ByVal ControlID As Integer, ByVal ApplicationName As String, ByVal LocaleID As Integer, ByVal Text As String, ByVal Xml As String, ByVal Target As Object, ByVal Props As Microsoft.Office.Interop.SmartTag.ISmartDocProperties, ByRef List As System.Array, ByRef Count As Integer, ByRef InitialSelected As Integer) Implements ISmartDocument.PopulateListOrComboContent
        ' Fill the combos; List is 1-based
        Dim xmlNodeList1 As XmlNodeList = Nothing
        Dim i As Integer

        Select Case ControlID
            Case 1
                'Customer list, each shown by its name
                For i = 0 To customers.Count - 1
                    List.SetValue(customers.Item(i).ToString(), i + 1)
                Next
                Count = customers.Count
                InitialSelected = iCustomerSelected
            Case 101
                'Article names from the article library
                xmlNodeList1 = oXMLArticles.SelectNodes("//article/name")
                InitialSelected = iArticleSelected
            Case 201
                'General terms from the definitions library
                xmlNodeList1 = oXMLDefinitions.SelectNodes("//general/term/name")
                InitialSelected = iGeneralDefinitionSelected
            Case 202
                'Industry terms from the definitions library
                xmlNodeList1 = oXMLDefinitions.SelectNodes("//industry/term/name")
                InitialSelected = iIndustryDefinitionSelected
        End Select

        If Not (xmlNodeList1 Is Nothing) Then
            For i = 0 To xmlNodeList1.Count - 1
                List.SetValue(xmlNodeList1.Item(i).InnerText, i + 1)
            Next
            Count = xmlNodeList1.Count
        End If
    End Sub


    Public Sub PopulateOther(ByVal ControlID As Integer, ByVal ApplicationName As String, ByVal LocaleID As Integer, ByVal Text As String, ByVal Xml As String, ByVal Target As Object, ByVal Props As Microsoft.Office.Interop.SmartTag.ISmartDocProperties) Implements ISmartDocument.PopulateOther
    End Sub


    Public Sub PopulateRadioGroup(ByVal ControlID As Integer, ByVal ApplicationName As String, ByVal LocaleID As Integer, ByVal Text As String, ByVal Xml As String, ByVal Target As Object, ByVal Props As Microsoft.Office.Interop.SmartTag.ISmartDocProperties, ByRef List As System.Array, ByRef Count As Integer, ByRef InitialSelected As Integer) Implements ISmartDocument.PopulateRadioGroup


    End Sub


    Public Sub PopulateTextboxContent(ByVal ControlID As Integer, ByVal ApplicationName As String, ByVal LocaleID As Integer, ByVal Text As String, ByVal Xml As String, ByVal Target As Object, ByVal Props As Microsoft.Office.Interop.SmartTag.ISmartDocProperties, ByRef Value As String) Implements ISmartDocument.PopulateTextboxContent
        ' Set Yearly order guarantee to an ininitial value of 200K
        Value = "200000"
        Props.Write("W", "200")
    End Sub


    Public Sub ImageClick(ByVal ControlID As Integer, ByVal ApplicationName As String, ByVal Target As Object, ByVal Text As String, ByVal Xml As String, ByVal LocaleID As Integer, ByVal XCoordinate As Integer, ByVal YCoordinate As Integer) Implements ISmartDocument.ImageClick

    End Sub


    Public Sub InvokeControl(ByVal ControlID As Integer, ByVal ApplicationName As String, ByVal Target As Object, ByVal Text As String, ByVal Xml As String, ByVal LocaleID As Integer) Implements ISmartDocument.InvokeControl
        ' Handle button click events
        Dim oXMLArticles_update As New XmlDocument
        Dim strArticleFile As String
        Dim i As Integer
        Dim xmlNode1 As Microsoft.Office.Interop.Word.XMLNode
        Dim rng1 As Microsoft.Office.Interop.Word.Range
        Dim discountPct As Integer  'Stores the Max allowable discount % for the selected customer
        Dim customerID As Integer = -1
        i = -1
        Select Case ControlID
            Case 102
                'User clicks on Submit Changes, the predefined article is added to the document
                'Only update if a selection from available articles is made
                Try
                    If strArticleDocFragName.Length > 0 Then
                        ' Insertion loads the full article file (name & ".xml"), while the preview
                        ' uses the "_sm.xml" file for the same name.
                        strArticleFile = oXMLArticles.SelectSingleNode("//name[text()='" & strArticleDocFragName & "']/../location").InnerText & strArticleDocFragName & ".xml"
                        oXMLArticles_update.Load(strArticleFile)
                        rng1 = Target
                        ' Insert the doc from the library into the document
                        xmlNode1 = rng1.Document.SelectSingleNode("//c:articles", _
                                                                    cXMLNS, True).ChildNodes.Add("article", cNAMESPACE)
                        xmlNode1.Range.InsertXML(oXMLArticles_update.OuterXml)
                        ' Clearing the name makes a second click insert nothing until another
                        ' article is picked in control 101.
                        strArticleDocFragName = ""
                        iArticleSelected = -1
                    End If
                Catch ex As Exception
                    MsgBox(ex.ToString(), , )
                End Try
            Case 403
                'User clicks on update discount calculation button, the value is determined
                ' from the discount shown in the document
                Try
                    rng1 = Target
                    ' The document holds the price percentage, so the granted discount is 100
                    ' minus it. Example: discount text "92" gives 8. Empty or non-numeric text
                    ' throws into the catch.
                    discountPct = (100 - CInt(rng1.Document.SelectSingleNode("//c:discount", _
                                                cXMLNS, True).Range.Text))

                    For i = 0 To customers.Count - 1
                        ' This reads as (a = b) = True, so it is a plain comparison of the list
                        ' item's text with the client name in the document. The first match wins.
                        If (customers.Item(i).ToString() = rng1.Document.SelectSingleNode("//c:client/c:name", _
                                                                                            cXMLNS, True).Range.Text = True) _
                                                                                            Then
                            customerID = i
                            Exit For
                        End If
                    Next

                    ' When no list entry matches the client name, nothing is submitted and no
                    ' message is shown.
                    If customerID >= 0 Then
                        Call Updatediscount(discountPct, customers.Item(customerID).customerID)
                    End If

                Catch ex As Exception
                    MsgBox(ex.ToString(), , )
                End Try

            Case Else
                'Nothing for now at the moment
        End Select
        rng1 = Nothing
        oXMLArticles_update = Nothing
        xmlNode1 = Nothing
    End Sub


    Public Sub OnCheckboxChange(ByVal ControlID As Integer, ByVal Target As Object, ByVal Checked As Boolean) Implements ISmartDocument.OnCheckboxChange


    End Sub


    Public Sub OnListOrComboSelectChange(ByVal ControlID As Integer, ByVal Target As Object, ByVal Selected As Integer, ByVal Value As String) Implements ISmartDocument.OnListOrComboSelectChange
        Dim rng1 As Microsoft.Office.Interop.Word.Range
        Dim xmlNode1 As Microsoft.Office.Interop.Word.XMLNode
        Dim xmlNodes1 As Microsoft.Office.Interop.Word.XMLNodes
        Dim sel As Microsoft.Office.Interop.Word.Selection
        Dim i As Integer, j As Integer
        rng1 = Target
        i = 0
        j = -1
        Select Case ControlID
            Case 1
                iCustomerSelected = Selected
                'Find the selected customer in the customer list
                For i = 0 To customers.Count - 1
                    ' The customer is found by the combo's text, not by the Selected index, so
                    ' list order and combo order need not agree.
                    If (customers.Item(i).ToString() = Value = True) Then
                        j = i
                        Exit For
                    End If
                Next

                If j >= 0 Then
                    Try
                        'Update every client node in the document
                        xmlNodes1 = rng1.Document.SelectNodes("//c:client", _
                                                            cXMLNS, True)
                        ' Word XMLNodes collections are 1-based.
                        For i = 1 To xmlNodes1.Count
                            'Attributes reference (name,customerID,typeID)
                            xmlNodes1.Item(i).SelectSingleNode("c:name", _
                                                                cXMLNS, True).Range.Text = customers.Item(j).customername
                            ' This writes the customer ID into whichever attribute comes first on
                            ' the client node, so attribute order in the document decides which
                            ' one changes.
                            xmlNodes1.Item(i).Attributes.Item(1).NodeValue = customers.Item(j).customerID
                            ' Address fields are only written when the client has an address
                            ' child. There, address, city, state and zip must all exist, or the
                            ' call throws and the remaining client nodes are left unchanged.
                            If Not (xmlNodes1.Item(i).SelectSingleNode("c:address", _
                                                                        cXMLNS, True) Is Nothing) Then
                                If Not (xmlNodes1.Item(i).SelectSingleNode("c:address/c:stateFullName", _
                                                                           cXMLNS, True) Is Nothing) Then
                                    ' Only the code "WA" gets a full state name; every other code
                                    ' gets "Somewhere Else".
                                    If (customers.Item(j).state = "WA") Then
                                        xmlNodes1.Item(i).SelectSingleNode("c:address/c:stateFullName", _
                                                                            cXMLNS, True).Range.Text = "Washington"
                                    Else
                                        xmlNodes1.Item(i).SelectSingleNode("c:address/c:stateFullName", _
                                                                              cXMLNS, True).Range.Text = "Somewhere Else"
                                    End If
                                End If
                                xmlNodes1.Item(i).SelectSingleNode("c:address/c:address", _
                                                                    cXMLNS, True).Range.Text = customers.Item(j).address
                                xmlNodes1.Item(i).SelectSingleNode("c:address/c:city", _
                                                                    cXMLNS, True).Range.Text = customers.Item(j).city
                                xmlNodes1.Item(i).SelectSingleNode("c:address/c:state", _
                                                                    cXMLNS, True).Range.Text = customers.Item(j).state
                                xmlNodes1.Item(i).SelectSingleNode("c:address/c:zip", _
                                                                    cXMLNS, True).Range.Text = customers.Item(j).zipcode
                            End If
                        Next
                    Catch ex As Exception
                        MsgBox(ex.ToString(), , )
                    End Try
                End If
            Case 101
                'Selects one of the option in the Article Library Smart Document and 
                ' Preview that article in the document cache
                Try
                    iArticleSelected = Selected
                    strArticleDocFragName = Value
                    ' Refreshing the pane makes Word ask again for the 102 caption and fragment,
                    ' which now use the name just stored.
                    oWord.ActiveDocument.SmartDocument.RefreshPane()
                Catch ex As Exception
                    MsgBox(ex.ToString(), , )
                End Try

            ' Both combos share the same insertion code and the same definitions document; only
            ' the stored index differs.
            Case 201, 202
                Try
                    If ControlID = 201 Then
                        iGeneralDefinitionSelected = Selected
                    ElseIf ControlID = 202 Then
                        iIndustryDefinitionSelected = Selected
                    End If

                    'Go to beginning of the selected tag. Then move right after the tag to add
                    'This prevents the new text from being appended to the last item in the structured tag
                    rng1.XMLNodes.Item(1).SelectSingleNode("ancestor-or-self::c:section/descendant::c:definitions", _
                                                            cXMLNS, True).Range.Select()
                    ' This moves the user's own cursor in the document, not a private range.
                    sel = rng1.Application.Selection
                    sel.MoveRight()
                    sel.InsertParagraph()
                    sel.MoveRight()
                    ' If the range is not inside a section with a definitions child,
                    ' SelectSingleNode returns Nothing and this throws. The second message in the
                    ' catch covers that case.
                    xmlNode1 = rng1.XMLNodes.Item(1).SelectSingleNode("ancestor-or-self::c:section/descendant::c:definitions", _
                                                            cXMLNS, True).ChildNodes.Add("term", cNAMESPACE)
                    xmlNode1.ChildNodes.Add("name", cNAMESPACE).Range.Text = Value
                    ' The leading space separates the definition from the term name. The text is
                    ' taken from the first term whose name matches Value exactly.
                    xmlNode1.ChildNodes.Add("definition", cNAMESPACE).Range.Text = " " & _
                                            oXMLDefinitions.SelectSingleNode("//term/name[text()='" & Value & "']/../definition").InnerText
                Catch ex As Exception
                    MsgBox(ex.ToString(), , )
                    MsgBox("Make sure your selection range does not span outside of the Section.")
                End Try

            Case Else
                'Nothing to do
        End Select
        rng1 = Nothing
        xmlNode1 = Nothing
        xmlNodes1 = Nothing
        sel = Nothing
    End Sub


    Public Sub OnRadioGroupSelectChange(ByVal ControlID As Integer, ByVal Target As Object, ByVal Selected As Integer, ByVal Value As String) Implements ISmartDocument.OnRadioGroupSelectChange


    End Sub

    Public Sub OnTextboxContentChange(ByVal ControlID As Integer, ByVal Target As Object, ByVal Value As String) Implements ISmartDocument.OnTextboxContentChange
        Dim i As Integer = 0
        Dim j As Integer, k As Integer
        Dim newPrice As Integer
        Dim rng1 As Microsoft.Office.Interop.Word.Range
        Dim xmlNode1 As Microsoft.Office.Interop.Word.XMLNode
        Dim xmlNodes1 As Microsoft.Office.Interop.Word.XMLNodes

        rng1 = Target

        Select Case ControlID
            Case 301
                'User enters a value in the text box
                'Set the field to show the discounted price given to the customer based on the yearly order guarantee $
                If Value.Length > 0 Then
                    Try
                        ' CInt throws on empty or non-numeric text and on values outside Integer
                        ' range. The catch then skips all document writes below.
                        newPrice = CInt(Value)
                        ' Tiers are by whole amount. Anything outside the listed ranges, including
                        ' negative amounts and 750000 and up, takes the 50 tier.
                        Select Case newPrice
                            Case 0 To 99999
                                iMaxDiscountPct = 5
                            Case 100000 To 249999
                                iMaxDiscountPct = 15
                            Case 250000 To 499999
                                iMaxDiscountPct = 28
                            Case 500000 To 749999
                                iMaxDiscountPct = 40
                            Case Else
                                iMaxDiscountPct = 50
                        End Select
                        ' Option Strict Off lets the Double from "/" go into an Integer, which
                        ' rounds half to even. Example: tier 15 gives 100 - 7.5 = 92.5, stored as
                        ' 92; tier 5 gives 97.5, stored as 98.
                        j = 100 - (iMaxDiscountPct / 2)
                        ' The penalty is 100 plus half the discount that was granted. Example: j =
                        ' 92 gives 100 + 4 = 104; tier 50 gives j = 75 and 112.5, stored as 112.
                        k = 100 + ((100 - j) / 2)

                        ' Every matching field under the enclosing orderGuarantee is rewritten,
                        ' not just the first. If the range is not inside one, xmlNode1 is Nothing
                        ' and the next call throws into the catch.
                        xmlNode1 = rng1.XMLNodes.Item(1).SelectSingleNode("ancestor-or-self::c:orderGuarantee", _
                                                                    cXMLNS, True)
                        xmlNodes1 = xmlNode1.SelectNodes("descendant::c:minOrderAmount", _
                                                                    cXMLNS, True)
                        For i = 1 To xmlNodes1.Count
                            xmlNodes1.Item(i).Range.Text = newPrice
                        Next
                        xmlNodes1 = xmlNode1.SelectNodes("descendant::c:penaltyAmnt", _
                                                                    cXMLNS, True)
                        For i = 1 To xmlNodes1.Count
                            xmlNodes1.Item(i).Range.Text = k
                        Next
                        xmlNodes1 = xmlNode1.SelectNodes("descendant::c:discount", _
                                                                    cXMLNS, True)
                        For i = 1 To xmlNodes1.Count
                            xmlNodes1.Item(i).Range.Text = j
                        Next
                    Catch ex As Exception
                        MsgBox(ex.ToString(), , )
                        ' After a failed parse the tier is left at 50, while minOrderAmount,
                        ' penaltyAmnt and discount keep whatever text they had.
                        iMaxDiscountPct = 50
                    End Try
                End If
            Case Else
                'Nothing to do
        End Select

        rng1 = Nothing
        xmlNodes1 = Nothing
        xmlNode1 = Nothing


    End Sub


    Public Sub OnPaneUpdateComplete(ByVal Document As Object) Implements ISmartDocument.OnPaneUpdateComplete


    End Sub
#End Region

    Private Sub oWord_XMLSelectionChange(ByVal Sel As Microsoft.Office.Interop.Word.Selection, _
                                         ByVal OldXMLNode As Microsoft.Office.Interop.Word.XMLNode, _
                                         ByVal NewXMLNode As Microsoft.Office.Interop.Word.XMLNode, ByRef Reason As Integer) Handles oWord.XMLSelectionChange
        ' This function validates the day number against the month
        ' when the selection leaves a dayNum node
        Dim bOK As Boolean
        Dim MonthValue As String
        ' OldXMLNode is Nothing when the selection arrives from outside any XML node, so there is
        ' nothing to check.
        If OldXMLNode Is Nothing Then
            Exit Sub
        End If
        Select Case OldXMLNode.BaseName
            Case "dayNum"
                'Clear any previous validation error
                OldXMLNode.SetValidationError(Microsoft.Office.Interop.Word.WdXMLValidationStatus.wdXMLValidationStatusOK, , True)

                'Validate the node
                OldXMLNode.Validate()
                ' The month check runs only once the schema check passes, so CInt below sees text
                ' the schema accepted.
                If OldXMLNode.ValidationStatus = Microsoft.Office.Interop.Word.WdXMLValidationStatus.wdXMLValidationStatusOK Then

                    If Not (OldXMLNode.ParentNode.SelectSingleNode("c:monthNum", cXMLNS, True) Is Nothing) Then

                        'If the first validation succeeded, then check the validity
                        'of the day number based on the month number
                        bOK = False
                        MonthValue = OldXMLNode.ParentNode.SelectSingleNode("c:monthNum", cXMLNS, True).Range.Text
                        ' Months are matched as exact strings, so text like "09" or " 4" falls to
                        ' Case Else and is not checked. Months with 31 days are not checked here
                        ' either.
                        Select Case MonthValue
                            Case "9", "4", "6", "11"
                                If (CInt(OldXMLNode.Range.Text) > 30) Then
                                    ' bOK is False, so Word does not clear this error by itself;
                                    ' it stays until the node is left again and cleared above.
                                    OldXMLNode.SetValidationError(Microsoft.Office.Interop.Word.WdXMLValidationStatus.wdXMLValidationStatusCustom, "This month only has 30 days.", bOK)

                                End If

                            Case "2"
                                ' The limit is 29 for every year, so 29 February is always
                                ' accepted here.
                                If (CInt(OldXMLNode.Range.Text) > 29) Then
                                    OldXMLNode.SetValidationError(Microsoft.Office.Interop.Word.WdXMLValidationStatus.wdXMLValidationStatusCustom, "February has either 28 or 29 days.", bOK)
                                End If

                            Case Else
                        End Select
                    End If
                End If
            Case Else
        End Select

    End Sub

    Private Sub Updatediscount(ByVal iDiscount As Integer, ByVal iCustomerID As Integer)
        MsgBox("Discount Updated")
    End Sub


    ''' <summary>
    ''' The library documents are released when Word quits.
    ''' </summary>
    Private Sub oWord_Quit() Handles oWord.Quit
        oXMLDefinitions = Nothing
        oXMLArticles = Nothing
    End Sub


End Class
