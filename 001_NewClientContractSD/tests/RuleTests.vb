Imports Microsoft.Office.Interop.Word
Imports Xunit

Public Class RuleTests
    <Theory>
    <InlineData("99999", "101", "98")>
    <InlineData("250000", "107", "86")>
    <InlineData("500000", "110", "80")>
    <InlineData("-1", "112", "75")>
    Public Sub EachTierSetsItsPenaltyAndDiscount(ByVal Amount As String, ByVal Penalty As String, ByVal Discount As String)
        Dim Host As WordHost.WordHost = Open()
        Host.Run({"text", "301", Amount})
        Assert.Equal({Amount, Penalty, Discount}, JobTests.Terms(Host))
    End Sub

    <Fact>
    Public Sub DateCheckLeavesSchemaErrorsAndLongMonthsToTheSchema()
        Dim Host As WordHost.WordHost = Open()
        Dim Day As XMLNode = Host.Document.SelectSingleNode("//c:dayNum", Mapping)

        Host.Type("//c:dayNum", "32")
        Assert.Equal(WdXMLValidationStatus.wdXMLValidationStatusSchemaError, Day.ValidationStatus)
        ' A day out of the schema's range keeps the schema's own error text, not one of the custom
        ' day messages.
        Assert.DoesNotContain("days.", Day.ValidationErrorText)
        Host.Type("//c:monthNum", "5")
        Host.Type("//c:dayNum", "31")
        ' With month 5 the day 31 passes the check.
        Assert.Equal(WdXMLValidationStatus.wdXMLValidationStatusOK, Day.ValidationStatus)
    End Sub

    <Fact>
    Public Sub NothingIsWrittenWithoutAPick()
        Dim Host As WordHost.WordHost = Open()

        ' A select change with a name the combo doesn't list writes nothing into the client.
        Host.Handler.OnListOrComboSelectChange(1, Host.Target(1).Range, 1, "Unknown Customer")
        Assert.Equal("Client", Text(Host, "//c:client/c:name"))
        Assert.Equal(0, MessageBoxes(Sub() Host.Click(102)))
        Assert.Equal(0, Host.Document.SelectNodes("//c:article", Mapping).Count)
    End Sub
End Class
