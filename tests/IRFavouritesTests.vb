Imports System.Text.RegularExpressions
Imports Xunit

Public Class IRFavouritesTests
    ''' <summary>
    ''' Returns the text of each link in page order, so the assertions also check the sorting.
    ''' </summary>
    Private Shared Function Links(ByVal html As String) As String()
        Return Regex.Matches(html, "<a [^>]*>([^<]*)</a>").Select(Function(m) m.Groups(1).Value).ToArray()
    End Function

    <Fact>
    Public Sub DashboardsAreOwnAndSharedToUserOrGroupSortedAndEveryOtherRowTinted()
        Dim jsmith As New Visitor("CORP\jsmith")
        jsmith.Open("Default.aspx")
        ' The first table holds the dashboards: jsmith's own and those shared to him or to his
        ' group, expected in name order.
        Dim dashboards = Regex.Match(jsmith.Part("favourites"), "<table.*?</table>", RegexOptions.Singleline).Value
        Assert.Equal({"Overview", "Team Board", "Warehouse"}, Links(dashboards))
        Assert.Contains("<a href=""http://127.0.0.1:8081/ir/dashboard.asp?isFavourite=true&amp;dashboard_id=1"">Overview", dashboards)
        ' Only the second row's cell is tinted, so the tint falls on every other row, starting
        ' with the second.
        Assert.Equal({"<td>", "<td style=""background-color:Lavender;"">", "<td>"}, Regex.Matches(dashboards, "<td[^>]*>").Select(Function(m) m.Value))
    End Sub

    <Fact>
    Public Sub FavouritesAreOwnOnSelectedMappingsAndSharedToUserOrGroup()
        Dim jsmith As New Visitor("jsmith")
        jsmith.Open("Default.aspx")
        ' The second table holds the favourite reports.
        Dim favourites = Regex.Matches(jsmith.Part("favourites"), "<table.*?</table>", RegexOptions.Singleline)(1).Value
        ' Returns through the group; Finance Summary is on a mapping jsmith has not selected.
        Assert.Equal({"Returns", "Sales by Region", "Stock Levels"}, Links(favourites))
        Assert.Contains("""http://127.0.0.1:8081/ir/login_action.asp?isFavourite=true&amp;mapping_id=1&amp;report_id=1&amp;displays=chart&amp;deeplink=1""", favourites)
        Dim bwhite As New Visitor("bwhite")
        bwhite.Open("Default.aspx")
        ' bwhite gets a favourite that jsmith's list lacks, so the list differs from user to user.
        Assert.Contains(">Monthly Targets</a>", bwhite.Part("favourites"))
    End Sub

    <Fact>
    Public Sub SettingsHideTheirSection()
        Dim jsmith As New Visitor("jsmith")
        jsmith.Open("Settings.aspx")
        ' The favouritesOnly part hides the dashboards section, and the dashboardsOnly part below
        ' hides the favourites while keeping its own section.
        Assert.DoesNotContain("dashboard.asp", jsmith.Part("favouritesOnly"))
        Assert.Contains("login_action.asp", jsmith.Part("favouritesOnly"))
        Assert.Contains("dashboard.asp", jsmith.Part("dashboardsOnly"))
        Assert.DoesNotContain("login_action.asp", jsmith.Part("dashboardsOnly"))
    End Sub
End Class
