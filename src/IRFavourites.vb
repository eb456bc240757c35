Imports System
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.WebControls.WebParts
Imports System.Xml.Serialization
Imports System.ComponentModel
Imports System.Web
Imports System.Data
Imports System.Data.Odbc
Imports System.IO
Imports System.Runtime.InteropServices

''' <summary>
''' Web part that lists the signed-in user's dashboards and favourite reports as tables of links.
''' Either section can be switched off for every viewer through the shared settings below.
''' </summary>
<Guid("6ce1462d-8060-4c63-b7dc-c11417f8b922")> _
Public Class IRFavourites
  Inherits WebPart
  Private isShowDashboards As Boolean = True
  Private isShowFavourites As Boolean = True

  ''' <summary>
  ''' Shared scope means one stored value applies to every user who views the page.
  ''' </summary>
  <Category("IR Settings"), _
Personalizable(PersonalizationScope.Shared), _
Browsable(True), _
WebBrowsable(True), _
WebDisplayName("Show Dashboards")>
  Public Property showDashboards() As Boolean
    Get
      Return isShowDashboards
    End Get
    Set(ByVal Value As Boolean)
      isShowDashboards = Value
    End Set
  End Property

  <Category("IR Settings"), _
Personalizable(PersonalizationScope.Shared), _
Browsable(True), _
WebBrowsable(True), _
WebDisplayName("Show Favourites")>
  Public Property showFavourites() As Boolean
    Get
      Return isShowFavourites
    End Get
    Set(ByVal Value As Boolean)
      isShowFavourites = Value
    End Set
  End Property

  ''' <summary>
  ''' Runs sql on the reused cmd. On failure the message is added as a label and oReader keeps
  ''' what it held before, which may be Nothing or an earlier closed reader.
  ''' </summary>
  Public Sub execSQL(ByVal conn, ByVal sql, ByVal cmd, ByRef oReader)
    Try
      ' Add SQL
      cmd.CommandText = sql
      cmd.CommandType = CommandType.Text
      cmd.Connection = conn
      ' Execute the SQL, getting a datareader
      oReader = cmd.ExecuteReader()
    Catch e As Exception
      ' Create a label control for the error message
      Dim ErrorLabel As New Label()
      ErrorLabel.Text = e.Message
      Me.Controls.Add(ErrorLabel)
    End Try
  End Sub

  ''' <summary>
  ''' Builds a subquery for use inside IN (...). type_id 2 rows are matched on the user's own id,
  ''' and type_id 3 rows on any group the user belongs to.
  ''' </summary>
  Private Function dashb_shared_dashb_ids_sql(ByVal user_id) 
    return "SELECT report_id FROM user_report_access WHERE ( user_group_id=" & user_id & " AND type_id=2 ) OR ( " & _
      "type_id=3 AND user_group_id IN ( " & _
        "SELECT group_id FROM user_in_groups WHERE user_id=" & user_id & "))"
  End Function


  ' CreateChildControls is an ASP.NET page framework method 
  ' that prepares a page for rendering into HTML
  Protected Overrides Sub CreateChildControls()

    ' Here is where the building of the tool pack is done!
    ' Note that no HTML is being generated

    MyBase.CreateChildControls()

    ' Create a new ODBC Data connection
    Dim irConn As OdbcConnection = New OdbcConnection("dsn=ir_system33;")

    Try

      ' Open the connection
      irConn.Open()

      ' Define some database objects
      Dim irSQL As String = ""
      Dim irCmd As OdbcCommand = new OdbcCommand
      Dim irReader As OdbcDataReader = Nothing

      ' define a table
      Dim cache_favourites_table As Table = new Table
      Dim cache_dashboards_table As Table = new Table

      cache_dashboards_table.GridLines = GridLines.Both
      cache_dashboards_table.Font.Size = "10"
      cache_dashboards_table.Font.Bold = True
      cache_favourites_table.GridLines = GridLines.Both
      cache_favourites_table.Font.Size = "10"
      cache_favourites_table.Font.Bold = True

      ' Define our variables
      Dim username As String
      Dim usr_id As Integer
      Dim sub_domain As String

      ' Get the user's details and the sub directory
      username = HttpContext.Current.Request.ServerVariables("auth_user")
      If InStr(username, "\") Then
        ' In Domain
        username = Trim(Mid(username, InStr(username, "\") + 1))
      End If

      ' Stays 0 when no Users row matches the login, and the later queries then run for user id
      ' 0.
      usr_id = 0

      irSQL = "SELECT id FROM Users WHERE login_name=?"
      ' ODBC binds ? placeholders by position, so only the order matters and the name is not
      ' used. A Nothing login is sent as an empty string.
      irCmd.Parameters.AddWithValue("@login_name", If(username, ""))
      execSQL(irConn, irSQL, irCmd, irReader)
      While irReader.Read()
        usr_id = CLng(irReader("id"))
      End While
      irReader.Close()
      ' The same command is reused for the next queries, and none of them has placeholders.
      irCmd.Parameters.Clear()

      sub_domain = ""
      ' This is the base prepended to every link as-is, so any trailing slash must be in the
      ' stored value. With no row it stays empty and the links are relative.
      irSQL = "SELECT urlsalesbuddy FROM system"
      execSQL(irConn, irSQL, irCmd, irReader)
      While irReader.Read()
        sub_domain = irReader("urlsalesbuddy")
      End While
      irReader.Close()

      '********************************************
      ' Dashboards
      '********************************************

      If isShowDashboards Then

        irSQL = "SELECT dashboard_id, dashboard_title FROM Dashboards WHERE user_id=" & usr_id _
          & " OR dashboard_id IN (" & dashb_shared_dashb_ids_sql(usr_id) & ") ORDER BY dashboard_title ASC"
        execSQL(irConn, irSQL, irCmd, irReader)

        Dim count As Integer = 0

        While irReader.Read()

          ' Create table row
          Dim td_row As TableRow = new TableRow

          ' Create table cell for more info link
          Dim td_cell As TableCell = new TableCell

          ' Create a hyperlink
          Dim irLink As HyperLink = new HyperLink

          ' Set the properties of the new hyperlink
          ' Hard code in the header
          irLink.Text = HttpUtility.HtmlEncode(CStr(irReader("dashboard_title")))
          irLink.NavigateUrl = sub_domain & "dashboard.asp?isFavourite=true&dashboard_id=" & irReader("dashboard_id")

          ' Cell options
          If Not(count Mod 2 = 0)
            td_cell.BackColor = System.Drawing.Color.Lavender
          End If

          ' Add the controls to the cell and the row
          td_cell.Controls.Add(irLink)
          td_row.Cells.Add(td_cell)

          cache_dashboards_table.Rows.Add(td_row)

          ' Increment the count regardless of READ issues
          count = count + 1

        End While

        ' Close the reader
        irReader.Close()

        ' Add the control to the page
        Controls.Add(cache_dashboards_table)
      End If

      '********************************************
      ' Favourites
      '********************************************


      If isShowFavourites Then

        ' Own reports on selected mappings, plus reports shared directly (type_id 0) or through
        ' a group (type_id 1). Both branches still pass through the inner joins, so a shared
        ' report shows only if its UserReports row has matching User_Access, Users and Mappings
        ' rows.
        irSQL = "SELECT UserReports.report_id,UserReports.mapping_id,UserReports.reporttitle,UserReports.displays FROM Users INNER JOIN ((UserReports INNER JOIN User_Access ON (UserReports.mapping_id=User_Access.mapping_id) AND (UserReports.user_id=User_Access.user_id)) INNER JOIN Mappings ON User_Access.mapping_id=Mappings.mapping_id) ON Users.id=User_Access.user_id WHERE ((UserReports.user_id=" & usr_id & ") AND (User_Access.mapping_selected='Yes')) OR (UserReports.report_id IN (SELECT report_id FROM user_report_access WHERE (user_group_id=" & usr_id & " AND type_id=0) OR (type_id=1 AND user_group_id IN (SELECT group_id FROM user_in_groups WHERE user_id=" & usr_id & ")))) ORDER BY reporttitle ASC"
        execSQL(irConn, irSQL, irCmd, irReader)

        Dim count As Integer = 0

        While irReader.Read()

          ' Create table row
          Dim td_row As TableRow = new TableRow

          ' Create table cell for more info link
          Dim td_cell As TableCell = new TableCell

          ' Create a hyperlink
          Dim irLink As HyperLink = new HyperLink

          ' Set the properties of the new hyperlink
          ' Hard code in the header
          irLink.Text = HttpUtility.HtmlEncode(CStr(irReader("reporttitle")))
          irLink.NavigateUrl = sub_domain & "login_action.asp?isFavourite=true&mapping_id=" & irReader("mapping_id") & "&report_id=" & irReader("report_id") & "&displays=" & irReader("displays") & "&deeplink=1"
          ' Cell options
          If Not(count Mod 2 = 0)
            td_cell.BackColor = System.Drawing.Color.Lavender
          End If

          ' Add the controls to the cell and the row
          td_cell.Controls.Add(irLink)
          td_row.Cells.Add(td_cell)

          cache_favourites_table.Rows.Add(td_row)

          ' Increment the count regardless of READ issues
          count = count + 1

        End While

        ' Close the reader
        irReader.Close()

        ' Add the control to the page
        Controls.Add(cache_favourites_table)
      End If

      ' Close the database connection
      irConn.Close()

    Catch e As Exception
      ' Create a label control for the error message
      Dim ErrorLabel As New Label()
      ' Any failure while building ends here, including a Nothing reader after execSQL fails. A
      ' section already added stays and the message follows it.
      ErrorLabel.Text = e.Message
      Me.Controls.Add(ErrorLabel)
      irConn.Close()
    End Try

  End Sub

  ' Ensure child controls are created
  ' and then render them within the RenderChildren
  Protected Overrides Sub RenderContents(ByVal output As HtmlTextWriter)
    Try
      ' Ensure Child Controls have been created
      EnsureChildControls()
      ' Render the child controls
      RenderChildren(output)
    Catch e As Exception
      ' Create a label control for the error message
      Dim ErrorLabel As New Label()
      ErrorLabel.Text = e.Message
      Me.Controls.Add(ErrorLabel)
    End Try
  End Sub

End Class
