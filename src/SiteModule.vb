Imports Npgsql

Namespace Passwordstate

    ' The site's shared logic that the pages import, on the PostgreSQL database that web.config names.
    Public Module SiteModule

        Private Function Query(ByVal sql As String, ByVal ParamArray values() As Object) As DataTable
            Dim table As New DataTable()
            Using connection As New NpgsqlConnection(Configuration.ConfigurationManager.ConnectionStrings("Database").ConnectionString)
                Dim command As New NpgsqlCommand(sql, connection)
                For i As Integer = 0 To values.Length - 1
                    command.Parameters.AddWithValue("p" & i, values(i))
                Next
                Call New NpgsqlDataAdapter(command).Fill(table)
            End Using
            Return table
        End Function

        ''' <summary>
        ''' Holds Nothing until QuerySessionStatus stores the signed-in name, so pages call that
        ''' first; every per-user query below binds whatever this holds.
        ''' </summary>
        Private ReadOnly Property SessionUserID As String
            Get
                Return HttpContext.Current.Session("UserID")
            End Get
        End Property

        ''' <summary>
        ''' Once the session holds a user, this returns at once and never checks the account again.
        ''' Otherwise the sign-in name must have a useraccounts row. If it has none, the response is
        ''' a 403 with a message, and Response.End stops the request before the name can be stored
        ''' in the session.
        ''' </summary>
        Public Sub QuerySessionStatus(ByVal pagePath As String)
            If SessionUserID IsNot Nothing Then Return
            Dim userID As String = HttpContext.Current.User.Identity.Name
            If Not QueryUserExistsInUsersAccounts(userID) Then
                HttpContext.Current.Response.StatusCode = 403
                HttpContext.Current.Response.Write("No user account for " & userID & " may open " & pagePath & ".")
                HttpContext.Current.Response.End()
            End If
            HttpContext.Current.Session("UserID") = userID
        End Sub

        Public Function ReturnCSSStyling() As String
            Return "<link rel=""stylesheet"" href=""/styles/site.css"" />"
        End Function

        Public Function QueryIfSecurityAdminRole(ByVal role As String) As Boolean
            ' True when at least one row pairs the session user with this exact role.
            Return Query("SELECT 1 FROM securityadminroles WHERE userid = @p0 AND role = @p1", SessionUserID, role).Rows.Count > 0
        End Function

        Public Function QueryUserExistsInUsersAccounts(ByVal userID As String) As Boolean
            Return Query("SELECT 1 FROM useraccounts WHERE userid = @p0", userID).Rows.Count > 0
        End Function

        Public Sub EmptyImportErrors()
            ' Clears only the session user's rows, so each admin's import errors stay apart from
            ' the others'.
            Query("DELETE FROM importerrors WHERE userid = @p0", SessionUserID)
        End Sub

        Public Sub AddImportError(ByVal importType As String, ByVal message As String)
            Query("INSERT INTO importerrors (userid, importtype, message) VALUES (@p0, @p1, @p2)", SessionUserID, importType, message)
        End Sub

        Public Function QueryImportErrors() As DataTable
            ' Ordered by id, so messages come back in id order; the failures page and the tests
            ' read them in that order.
            Return Query("SELECT message FROM importerrors WHERE userid = @p0 ORDER BY id", SessionUserID)
        End Function

        ' The destination gets the source's permissions on shared lists that it lacks; the source's
        ' Admin permissions on private lists may pass to the destination, and its permissions on
        ' shared lists may then be removed.
        Public Sub CloneUserPermissions(ByVal source As String, ByVal destination As String, ByVal moveAdminPrivateLists As Boolean, ByVal removePermissions As Boolean)
            ' The batch runs copy, then move, then delete, all with source as @p0 and destination
            ' as @p1. For example, s1 holds Modify on shared A, Admin on shared B and Admin on
            ' private P1, and d1 holds View on B. The copy gives d1 Modify on A. On B, ON CONFLICT
            ' DO NOTHING skips the row, so d1's View stays.
            Dim sql As String = "INSERT INTO permissions (listid, userid, permission) SELECT p.listid, @p1, p.permission FROM permissions p JOIN passwordlists l ON l.listid = p.listid " &
                "WHERE p.userid = @p0 AND NOT l.private ON CONFLICT DO NOTHING;"
            If moveAdminPrivateLists Then
                ' Moves the row rather than copying it, so the source loses that Admin. Lists
                ' where the destination already has any permission are skipped. With s1 and d1, P1
                ' Admin becomes d1's.
                sql &= "UPDATE permissions p SET userid = @p1 FROM passwordlists l WHERE l.listid = p.listid AND l.private AND p.userid = @p0 AND p.permission = 'Admin' " &
                    "AND NOT EXISTS (SELECT 1 FROM permissions d WHERE d.listid = p.listid AND d.userid = @p1);"
            End If
            If removePermissions Then
                ' Runs after the copy, so the source's shared rows have already reached the
                ' destination. Private rows are never deleted. With s2 and d2, A View goes to d2
                ' and leaves s2, while P2 Admin stays with s2.
                sql &= "DELETE FROM permissions p USING passwordlists l WHERE l.listid = p.listid AND NOT l.private AND p.userid = @p0;"
            End If
            Query(sql, source, destination)
        End Sub

    End Module

End Namespace
