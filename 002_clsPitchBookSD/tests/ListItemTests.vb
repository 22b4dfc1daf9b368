Imports clsPitchBookSD
Imports Xunit

Public Class ListItemTests
    <Fact>
    Public Sub ListShowsEachItemByItsName()
        Dim list As New spList
        Dim section As New pbSection
        ' ToString returns the name, so it is Nothing until a name is set.
        Assert.Null(list.ToString())
        Assert.Null(section.ToString())
        list.name = "Reports"
        section.name = "Overview"
        Assert.Equal("Reports", list.ToString())
        Assert.Equal("Overview", section.ToString())
    End Sub
End Class
