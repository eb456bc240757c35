' Stand-in for the reporting server, which is not to be had here. It listens on 127.0.0.1, port
' from the command line, under /ir/. A POST to analysis.asp answers, for an action that contains
' "chart", a form with an input and the chart's img tag, and remembers the chart size asked for
' that report; for any other action, the posted values as a table inside a form. A GET of
' analysis_chart.asp?id=N answers a blank PNG of the remembered size.
Imports System.Collections.Generic
Imports System.Drawing
Imports System.Drawing.Imaging
Imports System.IO
Imports System.Net
Imports System.Text
Imports System.Web

Module ReportServer
    Private ReadOnly sizes As New Dictionary(Of String, Size)
    Private ReadOnly defaultSize As New Size(400, 300)

    Sub Main(ByVal args As String())
        Dim listener As New HttpListener
        listener.Prefixes.Add("http://127.0.0.1:" & args(0) & "/ir/")
        listener.Start()
        Do
            Dim context As HttpListenerContext = listener.GetContext()
            Try
                Answer(context.Request, context.Response)
            Catch ex As Exception
                Console.Error.WriteLine(ex)
                context.Response.StatusCode = 500
            End Try
            context.Response.Close()
        Loop
    End Sub

    Private Sub Answer(ByVal request As HttpListenerRequest, ByVal response As HttpListenerResponse)
        Dim body As Byte() = {}
        Select Case Path.GetFileName(request.Url.AbsolutePath)
            Case "analysis.asp"
                Dim query = HttpUtility.ParseQueryString(New StreamReader(request.InputStream).ReadToEnd())
                Dim id As String = query("reportid")
                Dim html As New StringBuilder("<html><body><form method=""post"" action=""analysis.asp"">")
                html.Append("<input type=""hidden"" name=""reportid"" value=""" & HttpUtility.HtmlAttributeEncode(id) & """>")
                If InStr(query("action"), "chart") > 0 Then
                    sizes(id) = New Size(Val(query("chart_width")), Val(query("chart_height")))
                    html.Append("<img src=""analysis_chart.asp?id=" & HttpUtility.UrlEncode(id) & """ border=0>")
                Else
                    html.Append("<table>")
                    For Each name As String In query.AllKeys
                        html.Append("<tr><td>" & HttpUtility.HtmlEncode(name) & "</td><td>" & HttpUtility.HtmlEncode(query(name)) & "</td></tr>")
                    Next
                    html.Append("</table>")
                End If
                html.Append("</form></body></html>")
                response.ContentType = "text/html"
                body = Encoding.UTF8.GetBytes(html.ToString())
            Case "analysis_chart.asp"
                Dim size As Size
                If Not sizes.TryGetValue(request.QueryString("id"), size) OrElse size.Width <= 0 OrElse size.Height <= 0 Then
                    size = defaultSize
                End If
                Using chart As New Bitmap(size.Width, size.Height), png As New MemoryStream
                    chart.Save(png, ImageFormat.Png)
                    body = png.ToArray()
                End Using
                response.ContentType = "image/png"
            Case Else
                response.StatusCode = 404
        End Select
        response.ContentLength64 = body.Length
        response.OutputStream.Write(body, 0, body.Length)
    End Sub
End Module
