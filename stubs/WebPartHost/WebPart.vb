' Stand-in for the web part host (the SharePoint page that runs the parts), which is not to be had
' here: WebPart, WebPartManager and the personalization types, declared in the global namespace so
' that the parts bind to them in place of Mono's unfinished ones.
Imports System.Collections.Generic
Imports System.Linq
Imports System.Reflection
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.WebControls.WebParts

''' <summary>
''' A naming container whose Controls creates the child controls on first use. Just before that,
''' the values saved for this part are applied: User-scope properties per signed-in user, Shared-
''' scope ones for everyone. SetPersonalizationDirty saves the current values, in memory for the
''' life of the site.
''' </summary>
Public Class WebPart
    Inherits CompositeControl

    Private Shared ReadOnly saved As New Dictionary(Of String, Object)
    Private personalized As Boolean

    Public Overridable Property Title As String = ""
    Public Overridable Property TitleIconImageUrl As String = ""
    Protected ReadOnly Property WebPartManager As New WebPartManager

    Protected Overrides Sub EnsureChildControls()
        If Not personalized Then
            personalized = True
            SyncLock saved
                Dim value As Object = Nothing
                For Each p In PersonalizableProperties()
                    If saved.TryGetValue(KeyOf(p), value) Then p.SetValue(Me, value, Nothing)
                Next
            End SyncLock
        End If
        MyBase.EnsureChildControls()
    End Sub

    Protected Sub SetPersonalizationDirty()
        SyncLock saved
            For Each p In PersonalizableProperties()
                saved(KeyOf(p)) = p.GetValue(Me, Nothing)
            Next
        End SyncLock
    End Sub

    Private Function PersonalizableProperties() As IEnumerable(Of PropertyInfo)
        Return Me.GetType().GetProperties().Where(Function(p) p.IsDefined(GetType(PersonalizableAttribute), True))
    End Function

    ''' <summary>Page, part and property, and the user's name for a User-scope property.</summary>
    Private Function KeyOf(ByVal p As PropertyInfo) As String
        Dim scope = CType(Attribute.GetCustomAttribute(p, GetType(PersonalizableAttribute)), PersonalizableAttribute).Scope
        Return String.Join("|", Page.Request.Path, UniqueID, p.Name, If(scope = PersonalizationScope.User, Page.User.Identity.Name, ""))
    End Function

    ''' <summary>A plain title bar, the icon and Title, as a web part zone would draw it.</summary>
    Protected Overrides Sub Render(ByVal writer As HtmlTextWriter)
        writer.AddAttribute(HtmlTextWriterAttribute.Id, ClientID)
        writer.RenderBeginTag(HtmlTextWriterTag.Div)
        writer.RenderBeginTag(HtmlTextWriterTag.H3)
        If TitleIconImageUrl <> "" Then
            writer.AddAttribute(HtmlTextWriterAttribute.Src, TitleIconImageUrl)
            writer.RenderBeginTag(HtmlTextWriterTag.Img)
            writer.RenderEndTag()
        End If
        writer.WriteEncodedText(Title)
        writer.RenderEndTag()
        RenderContents(writer)
        writer.RenderEndTag()
    End Sub
End Class

Public Class WebPartManager
    Public Shared ReadOnly BrowseDisplayMode As New WebPartDisplayMode
    Public Shared ReadOnly EditDisplayMode As New WebPartDisplayMode
    Public Property DisplayMode As WebPartDisplayMode = BrowseDisplayMode
End Class

Public Class WebPartDisplayMode
End Class

Public MustInherit Class PersonalizationProvider
End Class

Public Class PersonalizationState
End Class
