Imports System
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.WebControls.WebParts
Imports System.Xml.Serialization
Imports System.ComponentModel
Imports System.Web
Imports System.Data
Imports System.Data.Odbc
Imports System.Runtime.InteropServices

''' <summary>
''' Web part that lists each mapping the signed-in user has selected. Each row has a link to the
''' mapping's welcome page and an "Adv" link to its home page.
''' </summary>
<Guid("56c815b8-5590-4b42-8dfd-80a787880295")> _
Public Class IRReports
  Inherits WebPart

  ''' <summary>
  ''' Same as in IRFavourites: on failure the message becomes a label and oReader is left
  ''' unchanged.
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

      Dim irSQL As String = ""
      Dim irCmd As OdbcCommand = new OdbcCommand
      Dim irReader As OdbcDataReader = Nothing

      Dim cpl_table As Table = new Table
      cpl_table.GridLines = GridLines.Both
      cpl_table.Font.Size = "10"
      cpl_table.Font.Bold = True
      ' The whole table is tinted, so rows here are not striped.
      cpl_table.BackColor = System.Drawing.Color.Lavender

      Dim username As String

      username = HttpContext.Current.Request.ServerVariables("auth_user")
      If InStr(username, "\") Then
        username = Trim(Mid(username, InStr (username, "\") + 1) )
      End If

      ' Stays 0 when the login has no Users row, so the mapping query then matches user id 0.
      Dim usr_id As Integer = 0

      irSQL = "SELECT id FROM Users WHERE login_name=?"
      ' ODBC binds ? by position, so the parameter name is not used.
      irCmd.Parameters.AddWithValue("@login_name", If(username, ""))

      execSQL(irConn, irSQL, irCmd, irReader)

      While irReader.Read()
        usr_id = CLng(irReader("id"))
      End While

      irReader.Close()
      ' Cleared because the later queries on this command have no placeholders.
      irCmd.Parameters.Clear()

      Dim sub_domain As String = ""
      irSQL = "SELECT urlsalesbuddy FROM system"
      execSQL(irConn, irSQL, irCmd, irReader)
      While irReader.Read()
        sub_domain = irReader("urlsalesbuddy")
      End While
      irReader.Close()

      ' Returns only the mappings marked mapping_selected='Yes' for this user, sorted by
      ' description.
      irSQL = "SELECT Mappings.mapping_id, Mappings.description FROM Mappings INNER JOIN User_Access ON Mappings.mapping_id=User_Access.mapping_id WHERE user_id=" & usr_id & " AND mapping_selected='Yes' ORDER BY description"
      execSQL(irConn, irSQL, irCmd, irReader)

      While irReader.Read()

        ' Create table row
        Dim td_row As TableRow = new TableRow

        ' Create table cell for more info link
        Dim td_cell As TableCell = new TableCell
        Dim td_adv_cell As TableCell = new TableCell

        ' Create a hyperlink
        Dim ir_adv_Link As HyperLink = new HyperLink
        Dim ir_Link As HyperLink = new HyperLink

        td_cell.BorderWidth = 0
        td_adv_cell.BorderWidth = 0
        td_cell.HorizontalAlign = HorizontalAlign.Left
        ' The advanced link sits at the right end of each row and the name at the left.
        td_adv_cell.HorizontalAlign = HorizontalAlign.Right

        ' Set the properties of the new hyperlink
        ' Hard code in the header
        ir_Link.Text = HttpUtility.HtmlEncode(CStr(irReader("description")))
        ' CLng keeps the spliced mapping_id numeric. The two links differ only in their deeplink
        ' target.
        ir_Link.NavigateUrl = sub_domain & "login_action.asp?mapping_id=" & CLng(irReader("mapping_id")) & "&deeplink=welcome.asp"

        ' Set the properties of the Advanced hyperlink
        ' Hard code in the header
        ir_Adv_Link.Text = "Adv"
        ir_Adv_Link.NavigateUrl = sub_domain & "login_action.asp?mapping_id=" & CLng(irReader("mapping_id")) & "&deeplink=home.asp"
        ' Overrides the table's bold font so "Adv" looks lighter than the mapping name.
        ir_Adv_Link.Font.Bold = False

        ' Add the controls to the cell and the row
        td_cell.Controls.Add(ir_Link)
        td_adv_cell.Controls.Add(ir_adv_Link)
        td_row.Cells.Add(td_cell)
        td_row.Cells.Add(td_adv_cell)

        cpl_table.Rows.Add(td_row)

      End While

      ' Close the reader
      irReader.Close()

      ' Close the connection
      irConn.Close()

      ' Add the control to the page
      Controls.Add(cpl_table)

    Catch e As Exception

      ' Create a label control for the error message
      Dim ErrorLabel As New Label()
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
