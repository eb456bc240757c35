Imports System.Web.UI

''' <summary>
''' Serves /_layouts/getIRimg.aspx?id=N: the chart image that IRData kept in session under
''' "chartImg_" + N.
''' </summary>
Public Class getIRimg
    Inherits Page

    Protected Overrides Sub OnLoad(ByVal e As EventArgs)
        Dim bytes As Byte() = Session("chartImg_" & Request.QueryString("id"))
        If bytes Is Nothing Then
            Response.StatusCode = 404
        Else
            Response.ContentType = "image/png"
            Response.BinaryWrite(bytes)
        End If
    End Sub
End Class
