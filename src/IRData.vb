' An ASP.NET WebPart that lists the reports a logged-on user may open from an ODBC database,
' fetches the chosen report from a remote reporting page, and shows the returned HTML in a two-row
' table. CreateChildControls opens the connection, resolves the user id and the remote base URL,
' then has setupFavouritesList fill the dropdown and three dictionaries keyed by report id
' (request URL, title, deep link) before getReport renders the selected report. The selected id
' and chart size are stored in shared or per-user personalization, and sharedFavourite picks which
' store is read and written. When the remote page holds a chart, GetWebPageAsString keeps its
' image bytes in session and rewrites the HTML to a local image page. Most methods catch
' exceptions and add the message as a label instead of rethrowing.
Imports System.Web.UI.WebControls.WebParts
Imports System.Runtime.InteropServices
Imports System.Collections.Generic
Imports System.Text
Imports System.Web
Imports System.Net
Imports System.IO
Imports System.Data.Odbc
Imports System.Web.HttpContext
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System
Imports System.ComponentModel

<Guid("a5d12846-c7e1-4065-8e42-829f67ae97df")> _
Public Class IRData
	Inherits WebPart
    ''' <summary>
    ''' Layout: r1 holds c1 (dropdown and resize controls) and c12 (the View link); r2 holds c2,
    ''' whose Text is the report HTML.
    ''' </summary>
    Private fTable As New Table
    Private r1 As New TableRow
    Private r2 As New TableRow
    Private c1 As New TableCell
    Private c12 As New TableCell
    Private c2 As New TableCell
    ''' <summary>
    ''' Item values are report ids as strings; the first item is the "-1" placeholder added by
    ''' setupFavouritesList.
    ''' </summary>
    <System.Xml.Serialization.XmlElement(ElementName:="dropDownList")> _
    Private dr1 As New DropDownList
    Private dr_button As New Button
    Private btnChange As New Button
    Private lblChartWidth As New Label
    Private lblChartHeight As New Label
    Private txtChartWidth As New TextBox
    Private txtChartHeight As New TextBox
    ''' <summary>
    ''' rUrls, rTitles and oView are filled together by setupFavouritesList, one entry per report
    ''' row, all keyed by report_id.
    ''' </summary>
    Private rUrls As New Dictionary(Of Integer, String)
    Private rTitles As New Dictionary(Of Integer, String)
    ''' <summary>
    ''' Reallocated to the image length for each chart download, then stored in session.
    ''' </summary>
    Dim bytes(0) As Byte
    Dim gotoLink As New HyperLink
    Private oView As New Dictionary(Of Integer, String)

    ''' <summary>
    ''' Opened at the start of CreateChildControls and closed at its end; getUserID,
    ''' getURLSalesBuddy and setupFavouritesList need it open.
    ''' </summary>
    Dim conn As OdbcConnection
    ''' <summary>
    ''' Stays 0 when no Users row matches the login; RenderContents then shows a message instead of
    ''' the child controls.
    ''' </summary>
    Dim user_id As Integer = 0
    ''' <summary>
    ''' Set by getURLSalesBuddy to dir_url followed by "analysis.asp?"; every report request is
    ''' POSTed here, whatever host the report URL names.
    ''' </summary>
    Private urlsalesbuddy As String = ""
    ''' <summary>
    ''' Base URL of the reporting site; chart image paths and View links are appended to it.
    ''' </summary>
    Dim dir_url As String
    Dim errors As String = ""
    Dim instance As PersonalizationProvider
    Dim state As PersonalizationState
    Dim favPersonal As Integer
    Dim favShared As Integer

    ''' <summary>
    ''' A value of 0 means no size is set; getReport only rewrites the chart size when both the
    ''' width and the height are positive.
    ''' </summary>
    Dim uChartWidth As Integer
    Dim uChartHeight As Integer
    Dim sChartWidth As Integer
    Dim sChartHeight As Integer

    Dim showDropDown As Boolean = True
    Dim showChartResize As Boolean
    ''' <summary>
    ''' Defaults to True, so a new part reads and writes the shared id and shared chart size until
    ''' an editor clears it.
    ''' </summary>
    Dim isSharedWebpart As Boolean = True

    ''' <summary>
    ''' Switches every selection and chart-size read or write between the shared and the per-user
    ''' personalization values.
    ''' </summary>
    <Personalizable(PersonalizationScope.Shared), Browsable(True), Category("IR Settings"), WebBrowsable(True), WebDisplayName("Shared Webpart")> _
    Public Property sharedFavourite() As Boolean
        Get
            Return isSharedWebpart
        End Get
        Set(ByVal value As Boolean)
            isSharedWebpart = value
        End Set
    End Property

    <WebBrowsable(True), Personalizable(PersonalizationScope.User), Category("IR Settings"), Browsable(True), WebDisplayName("Show Chart Resize Controls")> _
    Public Property resizeableChart() As Boolean
        Get
            Return showChartResize
        End Get
        Set(ByVal value As Boolean)
            showChartResize = value
        End Set
    End Property
    ''' <summary>
    ''' The shared selection, stored once for all users; -1 means the placeholder was chosen.
    ''' </summary>
    <WebBrowsable(True), Browsable(True), Personalizable(PersonalizationScope.Shared), WebDisplayName("Shared Report ID"), Category("IR Settings")> _
    Property SharedFavID() As Integer
        Get
            Return favShared
        End Get
        Set(ByVal value As Integer)
            favShared = value
        End Set
    End Property
    ''' <summary>
    ''' The per-user selection, used only when sharedFavourite is False.
    ''' </summary>
    <WebBrowsable(True), WebDisplayName("Favorite ID"), Personalizable(PersonalizationScope.User), System.Xml.Serialization.XmlElement(ElementName:="favID"), WebDescription("The Current Report That Is selected to show")> _
    Property favID() As Integer
        Get
            Return favPersonal
        End Get
        Set(ByVal value As Integer)
            favPersonal = value
        End Set
    End Property
    ''' <summary>
    ''' Persisted per user but not shown in the editor; changed only through the resize controls.
    ''' </summary>
    <Personalizable(PersonalizationScope.User)> _
    Property userChartWidth() As Integer
        Get
            Return uChartWidth
        End Get
        Set(ByVal value As Integer)
            uChartWidth = value
        End Set
    End Property
    <Personalizable(PersonalizationScope.User)> _
    Property userChartHeight() As Integer
        Get
            Return uChartHeight
        End Get
        Set(ByVal value As Integer)
            uChartHeight = value
        End Set
    End Property
    <Personalizable(PersonalizationScope.Shared)> _
    Property sharedChartWidth() As Integer
        Get
            Return sChartWidth
        End Get
        Set(ByVal value As Integer)
            sChartWidth = value
        End Set
    End Property
    <Personalizable(PersonalizationScope.Shared)> _
    Property sharedChartHeight() As Integer
        Get
            Return sChartHeight
        End Get
        Set(ByVal value As Integer)
            sChartHeight = value
        End Set
    End Property
    <System.Xml.Serialization.XmlElement(ElementName:="showDropDownList"), WebBrowsable(True), Personalizable(PersonalizationScope.Shared), Category("IR Settings"), WebDisplayName("Show Report List")> _
    Public Property showReportList() As Boolean
        Get
            Return showDropDown
        End Get
        Set(ByVal value As Boolean)
            showDropDown = value
        End Set
    End Property


    ''' <summary>
    ''' The caller puts any parameters on cmd before calling; the reader is returned through
    ''' oReader. On failure oReader keeps the value it was passed (Nothing in every caller here),
    ''' and the callers' Read then raises inside their own Try.
    ''' </summary>
    Public Sub execSQL(ByVal c As OdbcConnection, ByVal sql As String, ByVal cmd As OdbcCommand, ByRef oReader As OdbcDataReader)
        Try
            cmd.CommandText = sql
            cmd.CommandType = CommandType.Text
            cmd.Connection = c
            oReader = cmd.ExecuteReader
        Catch ex As Exception
            Dim errorLabel = New Label
            errorLabel.Text = ex.Message
            Controls.Add(errorLabel)
        End Try
    End Sub
    ''' <summary>
    ''' Only the query string of strURI is sent, as the POST body to urlsalesbuddy. Cookies from
    ''' that response are reused for the chart image request, so both requests share one remote
    ''' session. Returns the cleaned HTML, just a local img tag when a chart is found, or
    ''' HTML-encoded error text.
    ''' </summary>
    Public Function GetWebPageAsString(ByVal strURI As String) As String
        Dim respString As String
        Dim myCookieJar As CookieContainer

        Try
            'Convert query string to post stream
            Dim urlAnalysis As String
            urlAnalysis = getQS(strURI)
            Dim postEncoding As Encoding = Encoding.ASCII
            ' ASCII is enough only because the query string is expected to be URL-encoded already.
            Dim postBytes As Byte() = postEncoding.GetBytes(urlAnalysis)

            Dim request As HttpWebRequest = _
                WebRequest.Create(urlsalesbuddy)
            ' Try to get the web page using whatever credentials Windows
            ' says we have for this page.
            request.Credentials = CredentialCache.DefaultCredentials
            ' A fresh cookie container per call; myCookieJar keeps it so the second request can
            ' send the same cookies.
            request.CookieContainer = New CookieContainer()
            myCookieJar = request.CookieContainer

            'Set the request method and content type
            request.Method = "POST"
            ' ContentLength must be set before the request stream is opened and written.
            request.ContentLength = postBytes.Length
            request.ContentType = "application/x-www-form-urlencoded"

            Dim postStream As Stream = request.GetRequestStream
            postStream.Write(postBytes, 0, postBytes.Length)
            postStream.Close()

            'Get the web response and get the stream from that  
            Dim objResponse As HttpWebResponse = _
            CType(request.GetResponse(), HttpWebResponse)
            Dim memStream As System.IO.Stream = _
                objResponse.GetResponseStream()

            'Take that response stream and read it into a string using the default encoding
            Dim responseStreamReader As _
                               New StreamReader(memStream, _
								 System.Text.Encoding.Default)
            ' Encoding.Default is the server's ANSI code page, not UTF-8.
            respString = responseStreamReader.ReadToEnd()

            'removes any annoying bad html code
            respString = removeBadHTML(respString)

            ' keep only the chart
            Dim chartPos As Integer = InStr(respString, "<img src=""analysis_", CompareMethod.Text)
            ' Example: for <img src="analysis_c.asp?id=42" border=0> starting at position 1, the
            ' src value starts at 11 because the tag prefix is 10 characters. " border=" is found
            ' at 31, so the length 31-1-11 = 19 gives "analysis_c.asp?id=42" without its closing
            ' quote, and chartID becomes "42".
            If chartPos > 0 Then

                ' If " border=" is absent, endChartPos is 0 and the length passed to Mid is
                ' negative, so Mid raises and the catch returns error text.
                Dim endChartPos As Integer = InStr(chartPos + 12, respString, " border=", CompareMethod.Text)
                Dim chart As String = Mid(respString, chartPos + 10, endChartPos - chartPos - 11)
                Dim chartID As String = Trim(getQSVariable(Mid(chart, InStr(chart, "?") + 1), "id"))
                ' A non-numeric id falls back to "0", so the image is stored under the key
                ' chartImg_0.
                If Not IsNumeric(chartID) Then
                    chartID = "0"
                End If

                ' Everything except the chart is discarded. The src id matches the session key
                ' used below, and getReport looks for "getIRimg" in this string to decide whether
                ' a chart is shown.
                respString = "<img src=""/_layouts/getIRimg.aspx?id=" + chartID + """ />"

                Dim request2 As HttpWebRequest = _
                    WebRequest.Create(dir_url + chart)
                request2.Credentials = CredentialCache.DefaultCredentials
                request2.CookieContainer = myCookieJar

                Dim objResponse2 As HttpWebResponse = CType(request2.GetResponse(), HttpWebResponse)
                Dim memStream2 As System.IO.Stream = objResponse2.GetResponseStream()

                ' ContentLength is -1 when the server sends no length; then nothing is stored in
                ' session.
                Dim nLen As Integer = CInt(objResponse2.ContentLength)

                If nLen > 0 Then
                    ReDim bytes(nLen - 1)

                    For i As Integer = 0 To nLen - 1
                        bytes(i) = CType(memStream2.ReadByte(), Byte)
                    Next
                    ' The same key the rewritten img src refers to through its id.
                    HttpContext.Current.Session("chartImg_" + chartID) = bytes
                End If

                objResponse2.Close()
                memStream2.Close()

            End If

            objResponse.Close()
            memStream.Close()
            responseStreamReader.Close()

        Catch ex As Exception
            ' Error text contains no "getIRimg", so getReport treats it as having no chart and
            ' hides the resize controls.
            respString = "Error Found :" + HttpUtility.HtmlEncode(ex.ToString) + "<br>" + HttpUtility.HtmlEncode(strURI)
        End Try

        Return respString

    End Function


    ''' <summary>
    ''' Returns everything after the first "?"; with no "?", InStr gives 0 and the whole string
    ''' comes back.
    ''' </summary>
    Public Function getQS(ByVal url As String)
        Dim u As Object
        u = Mid(url, InStr(url, "?") + 1)
        Return u
    End Function


    ''' <summary>
    ''' Applies the stored chart size to the URL, fetches the page, hides the resize controls when
    ''' they cannot apply, and puts the result into c2 as raw markup.
    ''' </summary>
    Protected Sub getReport(ByVal url As String)
        Try
            Dim inScope As Boolean = False
			Dim chart_width As Integer = getChartWidth()
			Dim chart_height As Integer = getChartHeight()
			
			' Example: "...?action=showchart&id=3" with a stored size of 600 by 400 gets
			' chart_width=600 and chart_height=400 appended or replaced. The action value is
			' lower-cased before the test, but the name "action" is matched case-sensitively. And
			' evaluates every operand.
			If InStr(LCase(getQSVariable(getQS(url), "action")), "chart") > 0 And chart_width > 0 And chart_height > 0 Then
				url = changeQSVariable(url, "chart_width", chart_width)
				url = changeQSVariable(url, "chart_height", chart_height)
			End If
			
            Dim stringResults As String = GetWebPageAsString(url)
			
            If InStr(stringResults, "getIRimg") > 0 Then
                inScope = True
            Else
                inScope = False
            End If

            ' Or evaluates both sides; the controls go if resizing is disabled or no chart image
            ' was produced.
            If Not resizeableChart Or Not inScope Then
                ' don't let the user be able to change the size of it
                c1.Controls.Remove(lblChartHeight)
                c1.Controls.Remove(lblChartWidth)
                c1.Controls.Remove(txtChartWidth)
                c1.Controls.Remove(lblChartHeight)
                c1.Controls.Remove(txtChartHeight)
                c1.Controls.Remove(btnChange)
            End If

            c2.Text = stringResults

        Catch ex As Exception
            Dim errorLabel = New Label
            errorLabel.Text = ex.Message
            Controls.Add(errorLabel)
        End Try
    End Sub
    ''' <summary>
    ''' Also called by both button handlers to reload the current report. Saves the new selection
    ''' into the store sharedFavourite picks, then renders it or clears the report area.
    ''' </summary>
    Protected Sub dr1_SelectedIndexChanged(ByVal sender As Object, ByVal e As EventArgs)

        EnsureChildControls()

        ' Records the old and new ids in the diagnostic text.
        errors = errors & "old favId: " & favID & " oldSharedFavID: " & SharedFavID & " new: " & dr1.SelectedValue & "<br>"

        If sharedFavourite Then
            SharedFavID = dr1.SelectedValue
        Else
            favID = dr1.SelectedValue
        End If
        ' Marks personalization as changed so the new id is saved at the end of the request.
        SetPersonalizationDirty()
        SaveControlState()
        SaveViewState()

        ' get the report id 
        Dim fID As Integer
        If Not sharedFavourite Then
            fID = favID
        Else
            fID = SharedFavID
        End If

        ' -1 is the "Please Select" placeholder value.
        If fID <> -1 Then
            ' From here on, any statement that fails is skipped and execution continues; for
            ' example, a missing rUrls key means getReport is simply not called.
            On Error Resume Next
            ' CreateChildControls, forced by EnsureChildControls, normally has already filled the
            ' list in this request.
            If Not rUrls.ContainsKey(fID) Then
                setupFavouritesList()
            End If
            getReportLink()
            setTitle()
            getReport(rUrls(fID))
        Else
            ' remove the VIEW link and Update widths 
            c12.Controls.Remove(gotoLink)
            c1.Controls.Remove(lblChartHeight)
            c1.Controls.Remove(lblChartWidth)
            c1.Controls.Remove(txtChartWidth)
            c1.Controls.Remove(lblChartHeight)
            c1.Controls.Remove(txtChartHeight)
            c1.Controls.Remove(btnChange)
            ' Dropping r2 removes the report cell entirely when nothing is selected.
            fTable.Controls.Remove(r2)
        End If

    End Sub

    ''' <summary>
    ''' Example: "  640 " becomes 640; "abc" becomes 0 and the box is reset to "0", so getReport
    ''' leaves the URL's own size alone. The values go to the shared or user store and the report is
    ''' redrawn through the selection handler.
    ''' </summary>
    Protected Sub btnChange_onClick(ByVal sender As Object, ByVal e As EventArgs)
        Try
            EnsureChildControls()

            Dim iWidth As Integer = 0
            Dim iHeight As Integer = 0

            If IsNumeric(Trim(txtChartWidth.Text)) Then
                iWidth = CInt(Trim(txtChartWidth.Text))
            Else
                txtChartWidth.Text = "0"
            End If
            If IsNumeric(Trim(txtChartHeight.Text)) Then
                iHeight = CInt(Trim(txtChartHeight.Text))
            Else
                txtChartHeight.Text = "0"
            End If

            If sharedFavourite Then
                sharedChartWidth = iWidth
                sharedChartHeight = iHeight
            Else
                userChartWidth = iWidth
                userChartHeight = iHeight
            End If
            dr1_SelectedIndexChanged(sender, e)

        Catch ex As Exception
            Dim errorLabel = New Label
            errorLabel.Text = ex.Message
            Controls.Add(errorLabel)
        End Try
    End Sub
    ''' <summary>
    ''' Reloads the currently selected report by reusing the selection handler.
    ''' </summary>
    Protected Sub drButton_onClick(ByVal sender As Object, ByVal e As EventArgs)
        Try

            dr1_SelectedIndexChanged(sender, e)

        Catch ex As Exception
            Dim errorLabel = New Label
            errorLabel.Text = ex.Message
            Controls.Add(errorLabel)
        End Try
    End Sub
    ''' <summary>
    ''' Adds the View link to c12 only when the selected id has a deep link; otherwise c12 stays
    ''' empty.
    ''' </summary>
    Public Sub getReportLink()
        Try
            Dim fID As Integer
            If Not sharedFavourite Then
                fID = favID
            Else
                fID = SharedFavID
            End If

            If oView.ContainsKey(fID) Then
                gotoLink.Text = "View"
                gotoLink.NavigateUrl = oView(fID)
                c12.Controls.Add(gotoLink)
            End If
        Catch ex As Exception
            Dim errorLabel = New Label
            errorLabel.Text = ex.Message
            Controls.Add(errorLabel)
        End Try
    End Sub
    ''' <summary>
    ''' Order matters: the connection must be open before getUserID, and getURLSalesBuddy must set
    ''' dir_url and urlsalesbuddy before setupFavouritesList builds URLs from them.
    ''' </summary>
    Protected Overrides Sub CreateChildControls()
        Try
            'Shows the report list and the selected report on the webpart
            conn = New OdbcConnection("dsn=ir_system33")
            conn.Open()
            user_id = getUserID()
            urlsalesbuddy = getURLSalesBuddy()

            setupFavouritesList()
            SaveControlState()

            fTable.GridLines = GridLines.None

            ' Diagnostic text only; it does not affect rendering.
            errors += "sharedFavourite: " + CStr(sharedFavourite) + "<br>"
            errors += "gfavID: " + CStr(favID) + "<br>"
            errors += "SharedFavID: " + CStr(SharedFavID) + "<br>"

            Dim fID As Integer
            If Not sharedFavourite Then
                fID = favID
            Else
                fID = SharedFavID
            End If

            ' The handler is attached on every build so the button's postback click is raised.
            AddHandler btnChange.Click, AddressOf btnChange_onClick

            btnChange.Text = "Update Chart Size"


            lblChartWidth.Text = " Chart Width: "
            lblChartHeight.Text = " Height: "
            txtChartWidth.Width = New Unit(40)
            txtChartWidth.MaxLength = 4
            txtChartWidth.ToolTip = "Width of the chart in pixels"
            ' Shows the stored width for the active scope, 0 when unset.
            txtChartWidth.Text = getChartWidth()

            txtChartHeight.Width = New Unit(40)
            txtChartHeight.MaxLength = 4
            txtChartHeight.ToolTip = "Height of the chart in pixels"
            txtChartHeight.Text = getChartHeight()
            btnChange.Style("margin-left") = "5px"


            ' With the report list hidden, neither the dropdown nor the resize controls are added.
            If showReportList Then
                c1.Controls.Add(dr1)
                c1.Controls.Add(lblChartWidth)
                c1.Controls.Add(txtChartWidth)
                c1.Controls.Add(lblChartHeight)
                c1.Controls.Add(txtChartHeight)
                c1.Controls.Add(btnChange)

            End If

            ' A selected id that is missing from rUrls, such as a report the user lost access to,
            ' is treated like no selection.
            If fID <> -1 And rUrls.ContainsKey(fID) Then
                getReportLink()
                getReport(rUrls(fID))
            Else
                ' Remove has no effect on controls that were never added, so this is fine when
                ' showReportList is False.
                c1.Controls.Remove(lblChartHeight)
                c1.Controls.Remove(lblChartWidth)
                c1.Controls.Remove(txtChartWidth)
                c1.Controls.Remove(lblChartHeight)
                c1.Controls.Remove(txtChartHeight)
                c1.Controls.Remove(btnChange)
                c12.Controls.Remove(gotoLink)

            End If

            ' Only shared parts show this notice; a user-scoped part with an inaccessible id just
            ' shows an empty report area.
            If sharedFavourite And fID > 0 And Not rUrls.ContainsKey(fID) Then
                Dim html As String = "Sorry, you do not have access to this "
                If sharedFavourite Then
                    html += "shared "
                End If
                html += "report. Please contact your system administrator and ask them to do so.<br/><br/><em>Thank you.</em>"

                c2.Text = html
            End If

            c12.HorizontalAlign = HorizontalAlign.Left
            setTitle()


            ' The table is put together only after the cells are filled, so c1, c12 and c2 already
            ' hold their content.
            r1.Controls.Add(c1)
            r1.Controls.Add(c12)
            fTable.Controls.Add(r1)

            r2.Controls.Add(c2)
            fTable.Controls.Add(r2)

            Controls.Add(fTable)

            ' Edit mode only adds a diagnostic note.
            If WebPartManager.DisplayMode.Equals(WebPartManager.EditDisplayMode) Then
                errors += "In Edit Mode <br>"

            End If

            conn.Close()
        Catch ex As Exception
            Dim errorLabel = New Label
            errorLabel.Text = ex.Message
            Controls.Add(errorLabel)
            ' Also closed on failure so a partly built part does not keep the ODBC connection
            ' open.
            conn.Close()
        End Try

    End Sub

    ''' <summary>
    ''' Resets the icon and the default title, then uses the report's title when the selected id is
    ''' known.
    ''' </summary>
    Private Sub setTitle()
        Dim fID As Integer
        Try
            If Not sharedFavourite Then
                fID = favID
            Else
                fID = SharedFavID
            End If
            TitleIconImageUrl = "/ir/images/ir_logo.gif"
            Title = "Interactive Reporting"
            If fID <> -1 And rTitles.ContainsKey(fID) Then
                Title = rTitles.Item(fID)
            End If
        Catch ex As Exception
            Dim errorLabel = New Label
            errorLabel.Text = ex.Message
            Controls.Add(errorLabel)
        End Try
    End Sub
    ''' <summary>
    ''' Error labels added to Controls are child controls too, so they are not rendered when user_id
    ''' is 0.
    ''' </summary>
    Protected Overrides Sub RenderContents(ByVal output As HtmlTextWriter)
        Try
            If user_id = 0 Then
                output.Write("You are not set up for reporting. Please ask your administrator to do so.")
            Else
                RenderChildren(output)
            End If
        Catch ex As Exception
            Dim errorLabel = New Label
            errorLabel.Text = ex.Message
            Controls.Add(errorLabel)
        End Try
    End Sub
    ''' <summary>
    ''' Maps the authenticated login to a Users id; returns 0 on no match or any error.
    ''' </summary>
    Private Function getUserID()
        Try
            Dim sql As String = ""
            Dim cmd As New OdbcCommand
            Dim oReader As OdbcDataReader = Nothing
            Dim username As String

            username = System.Web.HttpContext.Current.Request.ServerVariables("auth_user") 'the name of the user logged on
            If (InStr(username, "\") <> 0) Then
                username = Trim(Mid(username, InStrRev(username, "\") + 1))
            End If

            Dim u_id As Integer = 0

            sql = "SELECT id FROM Users WHERE login_name=?"
            ' ODBC parameters are positional, so only the order of the "?" markers matters, not
            ' the name given here; a missing login is sent as "".
            cmd.Parameters.AddWithValue("login_name", If(username, ""))
            execSQL(conn, sql, cmd, oReader)

            ' If several rows match, the last one wins.
            While oReader.Read()
                u_id = CLng(oReader.Item("id"))

            End While
            oReader.Close()
            Return u_id
        Catch ex As Exception
            Dim errorLabel = New Label
            errorLabel.Text = ex.Message
            Controls.Add(errorLabel)
            Return 0
        End Try
    End Function

    ''' <summary>
    ''' Reads the reporting base URL from the system table; the last row wins. Errors are swallowed,
    ''' leaving "" and whatever dir_url already held.
    ''' </summary>
    Private Function getURLSalesBuddy()
        Dim analysisURL As String = ""

        Try
            Dim sql As String = ""
            Dim cmd As New OdbcCommand
            Dim oReader As OdbcDataReader = Nothing

            sql = "SELECT urlsalesbuddy FROM system"
            execSQL(conn, sql, cmd, oReader)
            While oReader.Read()

                dir_url = oReader.Item("urlsalesbuddy")

                analysisURL = dir_url & "analysis.asp?"
            End While
            oReader.Close()
        Catch ex As Exception
        Finally
        End Try

        Return analysisURL
    End Function

    ''' <summary>
    ''' Fills the dropdown, rUrls, rTitles and oView in one pass. A report is included if it belongs
    ''' to the user under a selected mapping, was granted to the user directly (type_id 0), or was
    ''' granted to one of the user's groups (type_id 1), and the rows are sorted by title. A
    ''' report_id returned twice makes Dictionary.Add raise, which is left to the caller's Try.
    ''' </summary>
    Private Sub setupFavouritesList()
        Dim cmd As New OdbcCommand
        Dim oReader As OdbcDataReader = Nothing
        Dim sqlstring As String = "" 'commands to retrieve report names and report urls
        dr1.Font.Size = "8"
        AddHandler dr1.SelectedIndexChanged, AddressOf dr1_SelectedIndexChanged

        dr1.AutoPostBack = True
        Dim s_FavReportURL As String = ""
        ' The numeric value -1 becomes the string "-1" as the item value, matching the placeholder
        ' check elsewhere.
        dr1.Items.Add(New ListItem("Please Select", -1))

        sqlstring = "SELECT UserReports.report_id,UserReports.mapping_id,UserReports.reporttitle,UserReports.reporturl,UserReports.displays FROM Users INNER JOIN ((UserReports INNER JOIN User_Access ON (UserReports.mapping_id=User_Access.mapping_id) AND (UserReports.user_id=User_Access.user_id)) INNER JOIN Mappings ON User_Access.mapping_id=Mappings.mapping_id) ON Users.id=User_Access.user_id WHERE ((UserReports.user_id=" & user_id & ") AND (User_Access.mapping_selected='Yes')) OR (UserReports.report_id IN (SELECT report_id FROM    user_report_access WHERE (user_group_id=" & user_id & " AND type_id=0) OR (type_id=1 AND user_group_id IN (SELECT group_id FROM user_in_groups WHERE user_id=" & user_id & ")))) ORDER BY reporttitle"

        execSQL(conn, sqlstring, cmd, oReader)

        Dim selectedReportURL As String = ""
        While oReader.Read
            dr1.Items.Add(New ListItem(oReader.Item("reporttitle"), CStr(CLng(oReader.Item("report_id")))))
            ' Example: reporturl "action=chart" with mapping 3, report 7 and user 5 gives
            ' urlsalesbuddy + "action=chart&email_report=1&mapping_id=3&reportid=7&user_id=5".
            ' Only the part after "?" is later POSTed.
            selectedReportURL = urlsalesbuddy & CStr(oReader.Item("reporturl")) & "&email_report=1&mapping_id=" & CStr(CLng(oReader.Item("mapping_id"))) & "&reportid=" & oReader.Item("report_id") & "&user_id=" & user_id

            rUrls.Add(CLng(oReader.Item("report_id")), selectedReportURL)
            rTitles.Add(CLng(oReader.Item("report_id")), oReader.Item("reporttitle"))
            s_FavReportURL = dir_url

            'sets the link to the fav report
            s_FavReportURL = s_FavReportURL & "login_action.asp?isFavourite=true" & "&mapping_id=" & oReader.Item("mapping_id") & "&report_id=" & oReader.Item("report_id") & "&displays=" & oReader.Item("displays") & "&deeplink=1"
            ' Deep link to open the report on the reporting site; used by getReportLink.
            oView.Add(CLng(oReader.Item("report_id")), s_FavReportURL)
        End While
        oReader.Close()
        Dim f_id As Integer
        If Not sharedFavourite Then
            f_id = favID
        Else
            f_id = SharedFavID
        End If

        ' Only an id in the list is selected (the ListControl setter may raise for any other); a
        ' new part's 0 or a report no longer accessible leaves "Please Select".
        If dr1.Items.FindByValue(f_id) IsNot Nothing Then
            dr1.SelectedValue = f_id
        End If


    End Sub

    Private Sub addChartControls()

    End Sub
    ''' <summary>
    ''' Returns the width from the store sharedFavourite picks; 0 means unset.
    ''' </summary>
    Private Function getChartWidth()
        If sharedFavourite Then
            Return sharedChartWidth
        Else
            Return userChartWidth
        End If
    End Function
    Private Function getChartHeight()
        If sharedFavourite Then
            Return sharedChartHeight
        Else
            Return userChartHeight
        End If
    End Function

    ''' <summary>
    ''' Writes the width to the store sharedFavourite picks, mirroring getChartWidth.
    ''' </summary>
    Private Sub setChartWidth(ByVal value As Integer)
        If sharedFavourite Then
            sharedChartWidth = value
        Else
            userChartWidth = value
        End If
    End Sub

    Private Sub setChartHeight(ByVal value As Integer)
        If sharedFavourite Then
            sharedChartHeight = value
        Else
            userChartHeight = value
        End If
    End Sub

    ''' <summary>
    ''' Returns every value of varname joined by commas; for example "a=1&amp;id=4=5&amp;id=9" gives
    ''' "4=5,9", because extra "=" pieces are joined back into the value. Names are matched
    ''' case-sensitively, and a missing name gives "". A pair with no "=" matching varname raises an
    ''' index error. Because qs is ByRef, a variable passed in is changed.
    ''' </summary>
    Private Function getQSVariable(ByRef qs, ByRef varname)

        '   - removes a leading and a trailing & from qs

        Dim retStr As Object = ""
        If Left(qs, 1) = "&" Then
            qs = Mid(qs, 2)
        End If
        If Right(qs, 1) = "&" Then
            qs = Left(qs, Len(qs) - 1)
        End If

        Dim arr_params
        arr_params = Split(qs, "&")
        Dim i
        For Each i In arr_params
            Dim arr_param
            arr_param = Split(i, "=")
            If Not IsDBNull(arr_param(0)) And arr_param(0) = varname Then
                'write name values to string
                Dim j
                For j = 2 To UBound(arr_param)
                    arr_param(1) = arr_param(1) & "=" & arr_param(j)
                Next
                If Len(retStr) > 0 Then
                    retStr = retStr & ","
                End If
                retStr = retStr & arr_param(1)
            End If
        Next
        Return retStr
    End Function

    ''' <summary>
    ''' Replaces the value of l_param in a URL or query string, or appends it. Example:
    ''' "h/a.asp?x=1&amp;chart_width=100&amp;y=2" with 600 becomes
    ''' "h/a.asp?x=1&amp;chart_width=600&amp;y=2". If the name is absent, "&amp;chart_width=600" is
    ''' added to the end of the original string.
    ''' </summary>
    Private Function changeQSVariable(ByRef l_qs2, ByRef l_param, ByRef l_newValue)
        Dim retStr As String

        ' get rid of ? with & in it
        Dim l_qs As String
        ' Replacing each "?" with "&" keeps the length the same, so positions found in l_qs also
        ' apply to l_qs2.
        l_qs = Replace(l_qs2, "?", "&")


        ' check if starts with l_param on the intial
        Dim isAtStart As Boolean = False
        Dim p1 As Integer

        ' A string that starts with the name gets a temporary leading "&" so the same search
        ' works; it is removed again at the end.
        If Left(l_qs, Len(l_param) + 1) = l_param & "=" Then
            isAtStart = True
            l_qs = "&" & l_qs
        End If

        ' check if fits
        p1 = InStr(l_qs, "&" & l_param & "=") - 1
        If p1 < 0 Then

            'param does not exist, return at end of string
            retStr = l_qs2 & "&" & l_param & "=" & l_newValue

        Else

            Dim qs_0 As String
            Dim qs_2 As String
            Dim p2 As Integer
            Dim strTemp As String

            ' The prefix is taken from the original so the "?" is kept; p1+1 characters reach the
            ' "&" before the name.
            qs_0 = Left(l_qs2, p1 + 1) & l_param & "="
            strTemp = Right(l_qs, Len(l_qs) - Len(qs_0))
            p2 = InStr(strTemp, "&")

            qs_2 = ""
            If p2 > 0 Then
                ' Keeps the rest of the string from the "&" that follows the old value; nothing is
                ' kept when the value was last.
                qs_2 = Right(strTemp, Len(strTemp) - p2 + 1)
            End If

            retStr = qs_0 & l_newValue & qs_2

            If isAtStart = True Then
                retStr = Mid(retStr, 2)
            End If

        End If

        changeQSVariable = retStr

    End Function


    ''' <summary>
    ''' Appends a checkpoint number and any pending Err details to the diagnostics, then clears Err
    ''' so the next check starts fresh.
    ''' </summary>
    Private Sub checkError(ByVal point As Integer)
        errors &= CStr(point) & "| "
        If Err.Number Then
            errors = errors & CStr(Err.Number) & ": " & Err.Description & " | lastDllError: " & CStr(Err.LastDllError)
            Err.Clear()
        End If
        errors = errors & "<br>"
    End Sub

    ''' <summary>
    ''' Strips form open and close tags and input tags from the remote page, because HTML does not
    ''' allow a form inside the ASP.NET page's own form.
    ''' </summary>
    Function removeBadHTML(ByVal html_page As String)
        removeBadHTML = html_page
        removeBadHTML = deleteRegExMatch(removeBadHTML, "\<form[^>]*\>")
        removeBadHTML = deleteRegExMatch(removeBadHTML, "\<input[^>]*\>")
        removeBadHTML = deleteRegExMatch(removeBadHTML, "\</form[^>]*\>")
    End Function

    ''' <summary>
    ''' Removes each regex match by plain text replacement, so every copy of a matched tag goes on
    ''' the first pass and later identical matches change nothing.
    ''' </summary>
    Function deleteRegExMatch(ByVal l_strPhrase, ByVal l_strMatchPattern)
        Dim oRegEx As New System.Text.RegularExpressions.Regex(CStr(l_strMatchPattern))
        Dim oMatches As System.Text.RegularExpressions.MatchCollection
        Dim oMatch As System.Text.RegularExpressions.Match
        deleteRegExMatch = l_strPhrase
        oMatches = oRegEx.Matches(CStr(l_strPhrase))
        For Each oMatch In oMatches
            deleteRegExMatch = Replace(deleteRegExMatch, oMatch.Value, "")
        Next
    End Function


End Class
