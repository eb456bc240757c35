Imports Xunit

Public Class IRReportsTests
    <Fact>
    Public Sub ListsSelectedMappingsWithWelcomeAndAdvLinks()
        Dim jsmith As New Visitor("jsmith")
        jsmith.Open("Default.aspx")
        Dim mappings = jsmith.Part("reports")
        ' Each selected mapping's link is followed by its Adv link, with Sales before Stock.
        Assert.Matches("(?s)>Sales</a>.*>Adv</a>.*>Stock</a>.*>Adv</a>", mappings)
        ' For the same mapping, the name link deep-links to welcome.asp and the Adv link to
        ' home.asp.
        Assert.Contains("""http://127.0.0.1:8081/ir/login_action.asp?mapping_id=2&amp;deeplink=welcome.asp"">Stock", mappings)
        Assert.Contains("""http://127.0.0.1:8081/ir/login_action.asp?mapping_id=2&amp;deeplink=home.asp""", mappings)
        ' Finance is on a mapping that jsmith has not selected.
        Assert.DoesNotContain("Finance", mappings)
    End Sub

    <Fact>
    Public Sub DatabaseErrorShowsAsLabelInPlaceOfTheListAndClosesTheConnection()
        ' Counts the database server's open connections before and after the page loads, to show
        ' that the parts close theirs when they fail.
        Const connections = "SELECT COUNT(*) FROM information_schema.PROCESSLIST"
        ' Renaming the table makes every query on Mappings fail; Finally renames it back.
        Visitor.Sql("RENAME TABLE Mappings TO Mappings_gone")
        Try
            Dim before = Visitor.Sql(connections)
            Dim jsmith As New Visitor("jsmith")
            jsmith.Open("Default.aspx")
            ' The three parts on the page all fail after opening their connection.
            Assert.True(Visitor.Sql(connections) <= before)
            ' The error message takes the list's place as a span, with no table.
            Assert.Contains("<span>", jsmith.Part("reports"))
            Assert.Contains("Mappings' doesn't exist", jsmith.Part("reports"))
            Assert.DoesNotContain("<table", jsmith.Part("reports"))
        Finally
            Visitor.Sql("RENAME TABLE Mappings_gone TO Mappings")
        End Try
    End Sub
End Class
