Imports System.Text.RegularExpressions
Imports Xunit

Public Class IRDataTests
    <Fact>
    Public Sub PickingAReportSavesTheChoiceSharedOrPerUser()
        Dim jsmith As New Visitor("jsmith")
        jsmith.Open("Default.aspx")
        ' Captures the text of each option in the part's list, so the placeholder must come first
        ' and the three reports must follow in exactly this order.
        Assert.Equal({"Please Select", "Returns", "Sales by Region", "Stock Levels"}, Regex.Matches(jsmith.Part("data"), "<option[^>]*>([^<]*)</option>").Select(Function(m) m.Groups(1).Value))
        ' Pick posts the page back with the list's name as __EVENTTARGET and 5 as the list's
        ' value, as a change of the list itself would.
        jsmith.Pick("data", 5)
        ' A reportid row means the reporting server answered a non-chart action with its table of
        ' posted values, so report 5 was fetched for this part.
        Assert.Contains("<td>reportid</td><td>5</td>", jsmith.Part("data"))
        ' The part on Default.aspx is shared: the next visitor sees the same report.
        Dim mjones As New Visitor("mjones")
        mjones.Open("Default.aspx")
        ' Another user's first GET already has 5 selected, which only the value saved for everyone
        ' can explain.
        Assert.Contains("<option selected=""selected"" value=""5"">", mjones.Part("data"))
        Assert.Contains("<td>reportid</td><td>5</td>", mjones.Part("data"))
        ' The part myReport is not: the choice stays for its user alone.
        mjones.Open("Settings.aspx")
        mjones.Pick("myReport", 5)
        ' Reopening by GET shows that the choice was saved and not just echoed in the postback's
        ' answer.
        mjones.Open("Settings.aspx")
        Assert.Contains("<td>reportid</td><td>5</td>", mjones.Part("myReport"))
        Dim bwhite As New Visitor("bwhite")
        bwhite.Open("Settings.aspx")
        ' The saved key for a User-scope property ends with the user's name, so bwhite finds no
        ' saved choice and no report is fetched.
        Assert.DoesNotContain("<td>reportid</td>", bwhite.Part("myReport"))
    End Sub

    <Fact>
    Public Sub ChartReportShowsItsTitleViewLinkAndTheChartKeptInSession()
        Dim jsmith As New Visitor("jsmith")
        jsmith.Open("Default.aspx")
        jsmith.Pick("data", 1)
        Dim part = jsmith.Part("data")
        ' WebPart.Render writes the icon img directly before the title text, so the report's name
        ' follows the logo's tag here.
        Assert.Contains("ir_logo.gif"" />Sales by Region", part)
        Assert.Contains("<a href=""http://127.0.0.1:8081/ir/login_action.asp?isFavourite=true&amp;mapping_id=1&amp;report_id=1&amp;displays=chart&amp;deeplink=1"">View</a>", part)
        ' getIRimg.aspx answers with the bytes kept in session under chartImg_1.
        Assert.Contains("<img src=""/_layouts/getIRimg.aspx?id=1"" />", part)
        ' ChartSize reads the width and height from the PNG header, at bytes 16 and 20.
        Assert.Equal((400, 300), jsmith.ChartSize("data"))
    End Sub

    <Fact>
    Public Sub TableReportShowsTheServersHtmlWithoutFormOrInputTags()
        Dim jsmith As New Visitor("jsmith")
        jsmith.Open("Default.aspx")
        jsmith.Pick("data", 2)
        Dim part = jsmith.Part("data")
        Assert.Contains("<td>action</td><td>table</td>", part)
        ' The reporting server wraps every answer in a form with a hidden reportid input, so
        ' neither tag may reach the page.
        Assert.DoesNotContain("<form", part)
        Assert.DoesNotContain("<input", part)
    End Sub

    <Fact>
    Public Sub ResizeControlsRefetchTheChartAtTheSizeGivenAndNonNumericMeansItsOwnSize()
        Dim jsmith As New Visitor("jsmith")
        jsmith.Open("Settings.aspx")
        jsmith.Pick("myReport", 1)
        jsmith.Open("Settings.aspx")
        Dim part = jsmith.Part("myReport")
        ' The controls' names depend on the page's control tree, so each one is found by its title
        ' or caption instead.
        Dim width = Regex.Match(part, "name=""([^""]*)"" title=""Width").Groups(1).Value
        Dim height = Regex.Match(part, "name=""([^""]*)"" title=""Height").Groups(1).Value
        Dim update = Regex.Match(part, "name=""([^""]*)"" value=""Update Chart Size""").Groups(1).Value
        ' An empty target, with the button's name and caption among the fields, posts the form as
        ' that submit button does.
        jsmith.PostBack("", width, "300", height, "200", update, "Update Chart Size")
        Assert.Equal((300, 200), jsmith.ChartSize("myReport"))
        jsmith.PostBack("", width, "wide", update, "Update Chart Size")
        ' The non-numeric width comes back as 0 in the box.
        Assert.Contains("value=""0"" maxlength=""4"" name=""" & width & """", jsmith.Part("myReport"))
        ' A width of 0 alone makes the reporting server use its 400 by 300 default, whatever
        ' height is sent.
        Assert.Equal((400, 300), jsmith.ChartSize("myReport"))
    End Sub

    <Fact>
    Public Sub ReportListOffShowsTheSharedReportToEveryoneWithNoListOrSizeControls()
        ' Both users get the same shared report 4, and neither sees the controls that would change
        ' it.
        For Each login In {"mjones", "bwhite"}
            Dim user As New Visitor(login)
            user.Open("Settings.aspx")
            Dim part = user.Part("sharedReport")
            Assert.DoesNotContain("<select", part)
            Assert.DoesNotContain("Update Chart Size", part)
            Assert.Contains("<img src=""/_layouts/getIRimg.aspx?id=4"" />", part)
        Next
    End Sub

    <Fact>
    Public Sub SharedReportTheUserCannotSeeSaysSo()
        Dim jsmith As New Visitor("jsmith")
        jsmith.Open("Settings.aspx")
        ' jsmith has no access to report 4, so the part shows this text and no chart.
        Assert.Contains("Sorry, you do not have access to this shared report.", jsmith.Part("sharedReport"))
        Assert.DoesNotContain("getIRimg", jsmith.Part("sharedReport"))
    End Sub

    <Fact>
    Public Sub UserWithNoUsersRowIsNotSetUp()
        ' The sign-in keeps everything before the colon, domain included, as the user's name; this
        ' name has no Users row.
        Dim stranger As New Visitor("CORP\nobody")
        stranger.Open("Default.aspx")
        Assert.Contains("You are not set up for reporting.", stranger.Part("data"))
        Assert.DoesNotContain("<select", stranger.Part("data"))
    End Sub

    <Fact>
    Public Sub ReportingServerDownShowsTheError()
        ' Points the reporting server's URL at port 9, where the reporting server does not listen,
        ' so the part's request fails; Finally restores the URL for the tests that follow, which
        ' run one at a time.
        Visitor.Sql("UPDATE `system` SET urlsalesbuddy='http://127.0.0.1:9/ir/'")
        Try
            Dim mjones As New Visitor("mjones")
            mjones.Open("Settings.aspx")
            ' The part shows Error Found : followed by the exception's type.
            Assert.Contains("Error Found :System.Net.WebException", mjones.Part("sharedReport"))
        Finally
            Visitor.Sql("UPDATE `system` SET urlsalesbuddy='http://127.0.0.1:8081/ir/'")
        End Try
    End Sub
End Class
