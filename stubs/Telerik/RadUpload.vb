' Stand-in for the commercial Telerik.Web.UI library, which no registry serves: only the members
' that the bulk clone page and its markup use, written from those callers.
Namespace Telerik.Web.UI

    ''' <summary>
    ''' Empty here. Telerik's RadScriptManager derives from the ASP.NET ScriptManager and registers
    ''' page scripts; this one renders and registers nothing.
    ''' </summary>
    Public Class RadScriptManager
        Inherits System.Web.UI.Control
    End Class

    Public Class RadButton
        Inherits System.Web.UI.WebControls.HyperLink
    End Class

    ' A file input that takes the posted file: an allowed one is saved into TargetFolder under its
    ' own name, or handed to FileExists where that name stands there already.
    Public Class RadUpload
        Inherits System.Web.UI.Control

        Public Property TargetFolder As String
        Public Property AllowedFileExtensions As String = ""
        Public ReadOnly Property UploadedFiles As New List(Of UploadedFile)
        Public ReadOnly Property InvalidFiles As New List(Of UploadedFile)
        Public Event FileExists As EventHandler(Of Upload.UploadedFileEventArgs)

        Protected Overrides Sub OnPreRender(ByVal e As EventArgs)
            MyBase.OnPreRender(e)
            Page.Form.Enctype = "multipart/form-data"
        End Sub

        Protected Overrides Sub OnLoad(ByVal e As EventArgs)
            MyBase.OnLoad(e)
            Dim posted As HttpPostedFile = Page.Request.Files(UniqueID)
            If posted Is Nothing OrElse posted.FileName = "" Then Return
            Dim file As New UploadedFile(posted)
            If Array.IndexOf(AllowedFileExtensions.ToLower().Split(","c), file.GetExtension().ToLower()) < 0 Then
                InvalidFiles.Add(file)
                Return
            End If
            UploadedFiles.Add(file)
            Dim target As String = Path.Combine(Page.Server.MapPath(TargetFolder), file.GetName())
            If System.IO.File.Exists(target) Then
                RaiseEvent FileExists(Me, New Upload.UploadedFileEventArgs With {.UploadedFile = file})
            Else
                file.SaveAs(target)
            End If
        End Sub

        Protected Overrides Sub Render(ByVal writer As System.Web.UI.HtmlTextWriter)
            writer.Write("<input type=""file"" name=""" & UniqueID & """ />")
        End Sub
    End Class

    Public Class UploadedFile
        Private ReadOnly posted As HttpPostedFile

        Public Sub New(ByVal posted As HttpPostedFile)
            Me.posted = posted
            FileName = posted.FileName.Substring(posted.FileName.LastIndexOfAny({"/"c, "\"c}) + 1)
        End Sub

        Public ReadOnly Property FileName As String

        Public Function GetName() As String
            Return FileName
        End Function

        Public Function GetNameWithoutExtension() As String
            Return Path.GetFileNameWithoutExtension(FileName)
        End Function

        Public Function GetExtension() As String
            Return Path.GetExtension(FileName)
        End Function

        Public Sub SaveAs(ByVal fileName As String)
            posted.SaveAs(fileName)
        End Sub
    End Class

End Namespace

Namespace Telerik.Web.UI.Upload

    Public Class UploadedFileEventArgs
        Inherits EventArgs

        Public Property UploadedFile As UploadedFile
    End Class

End Namespace
