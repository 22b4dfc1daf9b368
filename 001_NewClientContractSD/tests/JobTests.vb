Imports System.IO
Imports Microsoft.Office.Interop.Word
Imports Xunit

''' <summary>
''' Each test opens contract.xml afresh, and the stub keeps every edit in memory, so one test's
''' changes never reach another's.
''' </summary>
Public Class JobTests
    <Fact>
    Public Sub PaneShowsTheFiveTypesAndTheirControls()
        Dim Output As New StringWriter
        Dim Host As WordHost.WordHost = Open(Output)
        Host.Pane()
        Host.Run({"text", "301", "150000", "pane"})
        ' Each pane starts with the main caption, so splitting on it gives one piece per pane:
        ' Panes(0) from Host.Pane and Panes(1) from the pane printed after the amount is typed.
        Dim Panes As String() = Output.ToString().Split({"[Contoso Contract Smart Document]"}, StringSplitOptions.RemoveEmptyEntries)

        For Each Caption As String In {"[Title Page]", "[Article Library]", "[Section Customization]", "[Order Guarantee & Discount Calculation]"}
            Assert.Contains(Caption, Panes(0))
        Next
        For Each Control As String In {"401 C_TYPE_IMAGE ""  """, "402 C_TYPE_HELP ""Directions""", "1 C_TYPE_COMBO ""Load Customer""",
                                       "101 C_TYPE_COMBO ""Preview Article""", "102 C_TYPE_DOCUMENTFRAGMENT """"", "301 C_TYPE_TEXTBOX ""Minimum Yearly Order Amount"""}
            Assert.Contains(Control, Panes(0))
        Next
        ' The section's combo captions follow the TypeID of its definitions.
        Assert.Contains("201 C_TYPE_COMBO ""Select General Definitions""" & vbLf & "    - Affiliate", Panes(0).Replace(vbCr, ""))
        Assert.Contains("202 C_TYPE_COMBO ""Select Industry Definitions""", Panes(0))
        ' The same control 201 appears a second time in the same pane, for another section, with
        ' an empty caption.
        Assert.Contains("201 C_TYPE_COMBO """"", Panes(0))
        ' The button shows only once the discount has text.
        Assert.Contains("403 C_TYPE_BUTTON """"", Panes(0))
        ' After the amount is set, the discount has text and the second pane shows the button's
        ' caption.
        Assert.Contains("403 C_TYPE_BUTTON ""Submit Changes to Database""", Panes(1))
    End Sub

    <Fact>
    Public Sub LoadCustomerWritesTheCustomerIntoEveryClient()
        Dim Host As WordHost.WordHost = Open()
        Dim Selected As Integer

        ' The state checked between the two picks shows that the first customer was written before
        ' the second replaced it.
        Host.SelectItem(1, "Fabrikam Health")
        Assert.Equal("Somewhere Else", Text(Host, "//c:stateFullName"))
        Host.SelectItem(1, "Northwind Pharmacy")

        Dim Clients As XMLNodes = Host.Document.SelectNodes("//c:client", Mapping)
        Assert.Equal(2, Clients.Count)
        For i As Integer = 1 To Clients.Count
            Assert.Equal("Northwind Pharmacy", Clients.Item(i).SelectSingleNode("c:name", Mapping).Range.Text)
            ' Each client element's first attribute is set to "1" once a customer is loaded.
            Assert.Equal("1", Clients.Item(i).Attributes.Item(1).NodeValue)
        Next
        Assert.Equal({"12 Pine Street", "Seattle", "WA", "98101", "Washington"},
                     {"address", "city", "state", "zip", "stateFullName"}.Select(Function(Name) Text(Host, "//c:address/c:" & Name)))
        Host.List(1, Host.Target(1), Selected)
        ' Listing the combo again after a pick reports item 1 as selected rather than -1.
        Assert.Equal(1, Selected)
    End Sub

    <Fact>
    Public Sub ArticleLibraryPreviewsThenInsertsThePickedArticleOnce()
        Dim Output As New StringWriter
        Dim Host As WordHost.WordHost = Open(Output)

        Host.SelectItem(101, "Delivery")
        ' SelectItem prints nothing itself, so this text can only come from the handler refreshing
        ' the pane.
        Assert.Contains("102 C_TYPE_DOCUMENTFRAGMENT ""Delivery""", Output.ToString())
        Assert.Contains(Path.GetFullPath(Path.Combine(Solution, "articles", "Delivery_sm.xml")), Output.ToString())

        Host.Click(102)
        ' The second click on the same fragment must not add a second article.
        Host.Click(102)
        Assert.Equal(1, Host.Document.SelectNodes("//c:articles/c:article", Mapping).Count)
        Assert.Equal("Delivery", Text(Host, "//c:article/c:clause/c:title"))
    End Sub

    <Fact>
    Public Sub DefinitionsInsertThePickedTermIntoItsSection()
        Dim Host As WordHost.WordHost = Open()

        ' The XPath aims at the second section; without it Target would pick the first section.
        Host.SelectItem(202, "Formulary", "//c:section[2]")
        Assert.Equal("Formulary", Text(Host, "//c:section[2]/c:definitions/c:term/c:name"))
        Assert.Equal(" The list of prescription drugs covered by the client's plan.", Text(Host, "//c:section[2]/c:definitions/c:term/c:definition"))

        ' Picking from 201 at the title page shows two message boxes and adds no term, leaving
        ' only the one inserted above.
        Assert.Equal(2, MessageBoxes(Sub() Host.SelectItem(201, "Affiliate", "//c:titlePage")))
        Assert.Equal(1, Host.Document.SelectNodes("//c:term", Mapping).Count)
    End Sub

    <Fact>
    Public Sub OrderGuaranteeSetsTheTermsByTier()
        Dim Output As New StringWriter
        Dim Host As WordHost.WordHost = Open(Output)
        Host.Pane()
        ' The first pane shows the textbox's initial amount 200000 and a W property of 200.
        Assert.Contains("301 C_TYPE_TEXTBOX ""Minimum Yearly Order Amount""" & Output.NewLine & "    200000" & Output.NewLine & "    W=200", Output.ToString())

        Host.Run({"text", "301", "150000"})
        Assert.Equal({"150000", "104", "92"}, Terms(Host))
        Host.Run({"text", "301", "800000"})
        Assert.Equal({"800000", "112", "75"}, Terms(Host))
        ' A value that is not a number shows one message box and keeps the previous terms.
        Assert.Equal(1, MessageBoxes(Sub() Host.Run({"text", "301", "lots"})))
        Assert.Equal({"800000", "112", "75"}, Terms(Host))
    End Sub

    <Fact>
    Public Sub DirectionsShowTheHelp()
        Dim Output As New StringWriter
        Open(Output).Pane()
        Assert.Contains("<html><body>Select a company name from the customer list", Output.ToString())
    End Sub

    <Fact>
    Public Sub SubmitChangesUpdatesTheDiscountOfAKnownClient()
        Dim Host As WordHost.WordHost = Open()
        Host.Run({"text", "301", "150000"})
        ' No customer has been picked yet, so submitting shows no message box.
        Assert.Equal(0, MessageBoxes(Sub() Host.Click(403)))

        Host.SelectItem(1, "Litware Clinics")
        Assert.Equal(1, MessageBoxes(Sub() Host.Click(403)))
    End Sub

    <Fact>
    Public Sub DateCheckMatchesTheDayToTheMonth()
        Dim Host As WordHost.WordHost = Open()
        Dim Day As XMLNode = Host.Document.SelectSingleNode("//c:dayNum", Mapping)

        Host.Type("//c:dayNum", "31")
        ' Leaving the day at 31 in a month of 30 days gives the custom error text.
        Assert.Equal("This month only has 30 days.", Day.ValidationErrorText)
        Host.Type("//c:monthNum", "2")
        Host.Type("//c:dayNum", "30")
        Assert.Equal("February has either 28 or 29 days.", Day.ValidationErrorText)
        Host.Type("//c:dayNum", "28")
        Assert.Equal(WdXMLValidationStatus.wdXMLValidationStatusOK, Day.ValidationStatus)
    End Sub

    <Fact>
    Public Sub QuitReleasesTheLibraries()
        Dim Host As WordHost.WordHost = Open()
        Assert.Equal(2, Host.List(101, Host.Target(101), Nothing).Length)
        Host.Close()
        ' After Close, listing control 101 again throws NullReferenceException.
        Assert.Throws(Of NullReferenceException)(Sub() Host.List(101, Host.Target(101), Nothing))
    End Sub

    Friend Shared Function Terms(ByVal Host As WordHost.WordHost) As String()
        ' Terms are returned in the order amount, penalty, discount, as the assertions list them.
        Return {"minOrderAmount", "penaltyAmnt", "discount"}.Select(Function(Name) Text(Host, "//c:" & Name)).ToArray()
    End Function
End Class
