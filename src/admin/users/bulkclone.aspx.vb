' Lets a security administrator upload a CSV of source and destination user IDs and clone each
' source user's permissions onto the destination. The upload control saves the file, renaming it
' with a numeric suffix if the name is taken and recording that name in strSavedFileName. The
' submit handler then passes the chosen name to ValidateUserIDs. That method reads the CSV into a
' DataTable, checks each row and clones the rows that pass, then deletes the uploaded file and
' redirects to a success or failure page with the counts. IsPathInsideFolder guards both the read
' and the delete against names that resolve outside the upload folder.
Imports System.Data
Imports System.IO
Imports Telerik.Web.UI
Imports Telerik.Web.UI.Upload
Imports Passwordstate


Partial Class admin_users_bulkclone
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Holds the renamed file name set by RadUpload1_FileExists1; it stays Nothing when no rename
    ''' happened, so SubmitButton_Click falls back to the uploaded file's own name. As an instance
    ''' field it lasts only for the current request.
    ''' </summary>
    Private strSavedFileName As String

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        ' The session, styling and role checks run only on the first request; the redirect ends
        ' the response, so the rest of the page does not run for users without the PS User
        ' Accounts security admin role.
        If Not Page.IsPostBack Then

            QuerySessionStatus(Page.Request.Url.AbsolutePath)

            litHead.Text = Environment.NewLine & ReturnCSSStyling()

            If Not QueryIfSecurityAdminRole("PS User Accounts") Then
                Response.Redirect("/error/nonsecurityadmin.aspx", True)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Handles a name collision by inserting the lowest free number before the extension: with
    ''' users1.csv already present, the loop moves on and saves users2.csv.
    ''' </summary>
    Protected Sub RadUpload1_FileExists1(ByVal sender As Object, ByVal e As UploadedFileEventArgs)
        Dim cnt As Integer

        'File exists, lets cycle through the numbers until we find a free one.
        cnt = 1

        Dim newFile As UploadedFile = e.UploadedFile
        Dim targetFolder As String = Server.MapPath(RadUpload1.TargetFolder)
        Dim targetPath As String = Path.Combine(targetFolder, newFile.GetNameWithoutExtension() + cnt.ToString() & newFile.GetExtension())

        While File.Exists(targetPath)
            cnt += 1
            targetPath = Path.Combine(targetFolder, newFile.GetNameWithoutExtension() + cnt.ToString() & newFile.GetExtension())
        End While

        newFile.SaveAs(targetPath)
        strSavedFileName = Path.GetFileName(targetPath)
    End Sub

    Protected Sub SubmitButton_Click(ByVal sender As Object, ByVal e As EventArgs) Handles SubmitButton.Click

        Dim strFileName As String = ""
        Dim file As UploadedFile

        ' Invalid files are only listed; nothing is imported when any upload failed validation.
        If RadUpload1.InvalidFiles.Count > 0 Then
            labelNoInvalidResults1.Visible = False
            repeaterInvalidResults1.Visible = True
            repeaterInvalidResults1.DataSource = RadUpload1.InvalidFiles
            repeaterInvalidResults1.DataBind()
        Else

            '*** we only allow 1 file to be attached ata  time.
            If RadUpload1.UploadedFiles.Count > 0 Then
                repeaterResults.DataSource = RadUpload1.UploadedFiles
                repeaterResults.DataBind()

                ' Each pass overwrites strFileName, so with several files only the last is
                ' validated, and a saved rename takes precedence over every file's own name.
                For Each file In RadUpload1.UploadedFiles
                    strFileName = If(strSavedFileName, file.GetName())
                Next

                ValidateUserIDs(strFileName)
            End If

        End If

    End Sub

    Public Sub ValidateUserIDs(ByVal strFileName As String)

        Dim uploadFolder As String
        Dim errorCount As Integer = 0
        Dim successCount As Integer = 0

        EmptyImportErrors()

        uploadFolder = HttpContext.Current.Request.PhysicalApplicationPath & "upload\"

        Dim SourceUserID As String = ""
        Dim DestinationUserID As String = ""
        Dim MoveAdminPrivateLists As String = ""
        Dim RemovePermissions As String = ""

        Dim csvFilePath As String = uploadFolder & "\" & strFileName
        ' Rejects names such as ..\something that would resolve outside the upload folder, before
        ' the file is opened.
        If Not IsPathInsideFolder(csvFilePath, uploadFolder) Then
            Throw New ArgumentException("The file name must refer to a file in the upload folder.", "strFileName")
        End If

        Dim parser As New FileIO.TextFieldParser(csvFilePath)
        With parser
            .TextFieldType = FileIO.FieldType.Delimited
            .SetDelimiters(","c)
            ' The first record is the header row; its values become the column names, and every
            ' column is typed as String.
            Dim csvFields = parser.ReadFields()

            Dim csvData As New DataSet("UserAccounts")
            csvData.Tables.Add("UserAccounts")

            'Loop through the column name and add it to the datatable
            For Each column In csvFields
                csvData.Tables(0).Columns.Add(column, Type.GetType("System.String"))
            Next
            ' Pads to four columns so the indexes 0 to 3 read below exist even when the header has
            ' fewer fields; the added columns get default names.
            While csvData.Tables(0).Columns.Count < 4
                csvData.Tables(0).Columns.Add()
            End While

            'Loop through the fields in the file. 
            'For each field in the file add it to the datatable.
            While Not parser.EndOfData
                Dim fields = parser.ReadFields()
                ' A row with more fields than columns throws. Missing trailing fields
                ' become DBNull, which reads as "" below and is reported as blank.
                csvData.Tables(0).Rows.Add(fields)
            End While

            .Close()

            ' Rows are checked in order and each row reports only its first failing check. A
            ' failing row does not stop later rows, so clones already applied stay in place when
            ' errors follow. Row numbers count data rows from 1, excluding the header.
            For m As Integer = 0 To csvData.Tables(0).Rows.Count - 1

                SourceUserID = Left(csvData.Tables(0).Rows(m)(0).ToString(), 100)  'cater for the table definition, which will only allow X characters
                DestinationUserID = Left(csvData.Tables(0).Rows(m)(1).ToString(), 100)
                MoveAdminPrivateLists = csvData.Tables(0).Rows(m)(2).ToString()
                RemovePermissions = csvData.Tables(0).Rows(m)(3).ToString()

                If SourceUserID = "" Then
                    AddImportError("UserAccounts", "Row " & (m + 1).ToString() & ": SourceUserID is a mandatory field, but the value specified is blank.")
                    errorCount += 1
                ElseIf DestinationUserID = "" Then
                    AddImportError("UserAccounts", "Row " & (m + 1).ToString() & ": DestinationUserID is a mandatory field, but the value specified is blank.")
                    errorCount += 1
                ElseIf MoveAdminPrivateLists = "" Then
                    AddImportError("UserAccounts", "Row " & (m + 1).ToString() & ": MovePrivateLists is a mandatory field, but the value specified is blank.")
                    errorCount += 1
                ElseIf RemovePermissions = "" Then
                    AddImportError("UserAccounts", "Row " & (m + 1).ToString() & ": RemovePermissions is a mandatory field, but the value specified is blank.")
                    errorCount += 1
                ElseIf Not QueryUserExistsInUsersAccounts(SourceUserID) Then
                    AddImportError("UserAccounts", "Row " & (m + 1).ToString() & ": SourceUserID of '" & SourceUserID & "' was not found in the database.")
                    errorCount += 1
                ElseIf Not QueryUserExistsInUsersAccounts(DestinationUserID) Then
                    AddImportError("UserAccounts", "Row " & (m + 1).ToString() & ": DestinationUserID of '" & DestinationUserID & "' was not found in the database.")
                    errorCount += 1
                ElseIf Not (IsNumeric(MoveAdminPrivateLists) Or Boolean.TryParse(MoveAdminPrivateLists, Nothing)) Or Not (IsNumeric(RemovePermissions) Or Boolean.TryParse(RemovePermissions, Nothing)) Then
                    AddImportError("UserAccounts", "Row " & (m + 1).ToString() & ": MovePrivateLists and RemovePermissions must be True, False or a number.")
                    errorCount += 1
                Else
                    CloneUserPermissions(SourceUserID, DestinationUserID, MoveAdminPrivateLists, CBool(RemovePermissions))
                    successCount += 1
                End If
            Next

        End With

        '***
        '*** If there are files in here delete them: Schema.ini (Text driver control file) & the uploaded file
        '***
        If File.Exists(HttpContext.Current.Server.MapPath("/upload/schema.ini")) Then File.Delete(HttpContext.Current.Server.MapPath("/upload/schema.ini"))
        ' The delete repeats the folder check on the server-mapped path, so a name resolving
        ' outside /upload is not removed.
        Dim uploadedFilePath As String = HttpContext.Current.Server.MapPath("/upload/" & strFileName)
        If IsPathInsideFolder(uploadedFilePath, HttpContext.Current.Server.MapPath("/upload")) AndAlso File.Exists(uploadedFilePath) Then File.Delete(uploadedFilePath)

        '***
        '*** Redirect
        '***
        If errorCount = 0 Then
            Response.Redirect("clonesuccess.aspx?successes=" & successCount)
        Else
            Response.Redirect("clonefailures.aspx?failures=" & errorCount & "&successes=" & successCount)
        End If

    End Sub

    Private Function IsPathInsideFolder(ByVal candidatePath As String, ByVal folder As String) As Boolean
        Dim basePath As String = Path.GetFullPath(folder).TrimEnd(Path.DirectorySeparatorChar) & Path.DirectorySeparatorChar
        Dim fullPath As String = Path.GetFullPath(candidatePath)
        Return fullPath.StartsWith(basePath, StringComparison.OrdinalIgnoreCase)
    End Function

    Protected Sub CancelButton_Click(ByVal sender As Object, ByVal e As EventArgs) Handles CancelButton.Click
        Response.Redirect("default.aspx")
    End Sub

End Class
