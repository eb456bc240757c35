Imports System.Data.Odbc
Imports System.Net
Imports System.Net.Http
Imports System.Net.Http.Headers
Imports System.Text
Imports System.Text.RegularExpressions
Imports Xunit

' The tests change the shared parts' choices and the database, so they run one at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' A signed-in user's browser on the example site that run.sh serves: HTTP Basic sign-in, the
''' session cookie, and postbacks of the last page's form.
''' </summary>
Public Class Visitor
    Private ReadOnly client As HttpClient
    Private page As String
    Public Html As String

    Public Sub New(ByVal login As String)
        client = New HttpClient(New HttpClientHandler With {.CookieContainer = New CookieContainer}) With {.BaseAddress = New Uri("http://127.0.0.1:8080/")}
        client.DefaultRequestHeaders.Authorization = New AuthenticationHeaderValue("Basic", Convert.ToBase64String(Encoding.UTF8.GetBytes(login & ":secret")))
    End Sub

    Public Function Open(ByVal path As String) As String
        page = path
        Html = client.GetStringAsync(path).Result
        Return Html
    End Function

    ''' <summary>The HTML of one part on the page, by its ID.</summary>
    Public Function Part(ByVal id As String) As String
        Return Regex.Match(Html, "<div id=""" & id & """>(.*?)</div>", RegexOptions.Singleline).Groups(1).Value
    End Function

    ''' <summary>
    ''' Posts the form back as a browser does: hidden and text inputs, each list's selected value,
    ''' and the given name and value pairs, which may name the control that posts.
    ''' </summary>
    Public Function PostBack(ByVal target As String, ParamArray fields As String()) As String
        Dim form As New Dictionary(Of String, String) From {{"__EVENTTARGET", target}}
        For Each input As Match In Regex.Matches(Html, "<input ([^>]*)>")
            Dim attrs = Regex.Matches(input.Groups(1).Value, "(\w+)=""([^""]*)""").ToDictionary(Function(a) a.Groups(1).Value, Function(a) WebUtility.HtmlDecode(a.Groups(2).Value))
            If attrs("type") <> "submit" AndAlso Not form.ContainsKey(attrs("name")) Then form(attrs("name")) = attrs("value")
        Next
        For Each list As Match In Regex.Matches(Html, "<select name=""([^""]*)""(.*?)</select>", RegexOptions.Singleline)
            Dim chosen = Regex.Match(list.Groups(2).Value, "selected=""selected"" value=""([^""]*)""")
            If Not chosen.Success Then chosen = Regex.Match(list.Groups(2).Value, "value=""([^""]*)""")
            form(list.Groups(1).Value) = chosen.Groups(1).Value
        Next
        For i = 0 To fields.Length - 1 Step 2
            form(fields(i)) = fields(i + 1)
        Next
        Html = client.PostAsync(page, New FormUrlEncodedContent(form)).Result.Content.ReadAsStringAsync().Result
        Return Html
    End Function

    ''' <summary>Picks a report in an IRData part's list.</summary>
    Public Function Pick(ByVal partId As String, ByVal reportId As Integer) As String
        Dim list = Regex.Match(Part(partId), "<select name=""([^""]*)""").Groups(1).Value
        Return PostBack(list, list, CStr(reportId))
    End Function

    ''' <summary>Width and height of the PNG that the page's chart img points at.</summary>
    Public Function ChartSize(ByVal partId As String) As (Integer, Integer)
        Dim src = Regex.Match(Part(partId), "<img src=""(/_layouts/getIRimg.aspx\?id=\d+)""").Groups(1).Value
        Dim png = client.GetByteArrayAsync(src).Result
        Assert.Equal("PNG", Encoding.ASCII.GetString(png, 1, 3))
        Return (BigEndian(png, 16), BigEndian(png, 20))
    End Function

    Private Shared Function BigEndian(ByVal bytes As Byte(), ByVal at As Integer) As Integer
        Return (CInt(bytes(at)) << 24) Or (CInt(bytes(at + 1)) << 16) Or (CInt(bytes(at + 2)) << 8) Or bytes(at + 3)
    End Function

    ''' <summary>
    ''' Runs SQL on the site's database through its DSN (ODBCINI is set by run.sh) and returns the
    ''' first value that it reads, if any.
    ''' </summary>
    Public Shared Function Sql(ByVal command As String) As Object
        Using conn As New OdbcConnection("DSN=ir_system33")
            conn.Open()
            Return New OdbcCommand(command, conn).ExecuteScalar()
        End Using
    End Function
End Class
