' Runs against the site that start.sh serves, arranging and reading rows in its database.
Public Class BulkCloneTests
    Const Page As String = "http://127.0.0.1:8080/admin/users/bulkclone.aspx"
    Const Header As String = "SourceUserID,DestinationUserID,MovePrivateLists,RemovePermissions"
    ReadOnly Upload As String = Path.Combine(AppContext.BaseDirectory, "../../../../src/upload/")
    ReadOnly Run As String = Guid.NewGuid().ToString("N").Substring(0, 8)

    Private Function Db(ByVal sql As String, ByVal ParamArray values() As Object) As String
        Using connection As New Npgsql.NpgsqlConnection("Host=127.0.0.1;Database=bulkclone;Username=bulkclone;Password=bulkclone")
            connection.Open()
            Dim command As New Npgsql.NpgsqlCommand(sql, connection)
            command.Parameters.AddWithValue("p0", Run)
            For i As Integer = 0 To values.Length - 1
                command.Parameters.AddWithValue("p" & (i + 1), values(i))
            Next
            Return Convert.ToString(command.ExecuteScalar())
        End Using
    End Function

    ' A client signed in as this run's user of that name (none where Nothing); an admin holds the role.
    Private Function Client(ByVal user As String) As HttpClient
        Dim http As New HttpClient(New HttpClientHandler With {.AllowAutoRedirect = False})
        If user IsNot Nothing Then
            http.DefaultRequestHeaders.Authorization = New Headers.AuthenticationHeaderValue("Basic", Convert.ToBase64String(Text.Encoding.UTF8.GetBytes(Run & user & ":x")))
            Db("INSERT INTO useraccounts VALUES (@p0 || @p1) ON CONFLICT DO NOTHING", user)
            If user = "admin" Then Db("INSERT INTO securityadminroles VALUES (@p0 || 'admin', 'PS User Accounts') ON CONFLICT DO NOTHING")
        End If
        Return http
    End Function

    ' Posts the page back as its link button does, with a file where one is named.
    Private Function Post(ByVal http As HttpClient, ByVal target As String, Optional ByVal fileName As String = Nothing, Optional ByVal content As String = "") As HttpResponseMessage
        Dim form As New MultipartFormDataContent()
        For Each field As Match In Regex.Matches(http.GetStringAsync(Page).Result, "name=""(__VIEWSTATE|__EVENTVALIDATION)"" id=""\w+"" value=""([^""]*)""")
            form.Add(New StringContent(field.Groups(2).Value), field.Groups(1).Value)
        Next
        form.Add(New StringContent(target), "__EVENTTARGET")
        If fileName IsNot Nothing Then form.Add(New StringContent(content), "RadUpload1", fileName)
        Return http.PostAsync(Page, form).Result
    End Function

    Private Function Permissions() As String
        Return Db("SELECT string_agg(substr(l.name, 9) || ':' || substr(p.userid, 9) || ':' || p.permission, ' ' ORDER BY l.name, p.userid) FROM permissions p JOIN passwordlists l USING (listid) WHERE l.name LIKE @p0 || '%'")
    End Function

    <Fact>
    Public Sub SecurityAdminOpensPage()
        Dim http As HttpClient = Client("admin")
        Dim body As String = http.GetStringAsync(Page).Result
        Assert.Contains("href=""/styles/site.css""", body)
        Assert.Contains("type=""file"" name=""RadUpload1""", body)
        Assert.Contains("__doPostBack(&#39;SubmitButton&#39;", body)
        Assert.Contains("__doPostBack(&#39;CancelButton&#39;", body)
        Assert.Contains("href=""bulkclone.csv""", body)
        Assert.Equal(Header, http.GetStringAsync("http://127.0.0.1:8080/admin/users/bulkclone.csv").Result.Trim())
    End Sub

    <Fact>
    Public Sub OthersAreTurnedAway()
        Dim response As HttpResponseMessage = Client("plain").GetAsync(Page).Result
        Assert.Equal("/error/nonsecurityadmin.aspx", response.Headers.Location.ToString())
        Assert.Equal(HttpStatusCode.Unauthorized, Client(Nothing).GetAsync(Page).Result.StatusCode)
        Dim stranger As HttpClient = Client(Nothing)
        stranger.DefaultRequestHeaders.Authorization = New Headers.AuthenticationHeaderValue("Basic", Convert.ToBase64String(Text.Encoding.UTF8.GetBytes(Run & "stranger:x")))
        Assert.Equal(HttpStatusCode.Forbidden, stranger.GetAsync(Page).Result.StatusCode)
    End Sub

    <Fact>
    Public Sub EachRowIsCheckedInOrderThenClonedOrLogged()
        Dim http As HttpClient = Client("admin")
        Db("INSERT INTO useraccounts VALUES (@p0 || 's'), (@p0 || 'd'); INSERT INTO passwordlists (name, private) VALUES (@p0 || 'S', false);" &
           "INSERT INTO permissions SELECT listid, @p0 || 's', 'View' FROM passwordlists WHERE name = @p0 || 'S'")
        Dim csv As String = String.Join(vbLf, Header, ",{0}d,True,False", "{0}s,,True,False", "{0}s,{0}d,,False", "{0}s,{0}d,True,",
                                        "{0}x,{0}d,True,False", "{0}s,{0}x,True,False", "{0}s,{0}d,False,False")
        Dim response As HttpResponseMessage = Post(http, "SubmitButton", Run & ".csv", String.Format(csv, Run))
        Assert.Equal("/admin/users/clonefailures.aspx?failures=6&successes=1", response.Headers.Location.ToString())
        Assert.Equal(String.Format("Row 1: SourceUserID is a mandatory field, but the value specified is blank. " &
            "Row 2: DestinationUserID is a mandatory field, but the value specified is blank. " &
            "Row 3: MovePrivateLists is a mandatory field, but the value specified is blank. " &
            "Row 4: RemovePermissions is a mandatory field, but the value specified is blank. " &
            "Row 5: SourceUserID of '{0}x' was not found in the database. " &
            "Row 6: DestinationUserID of '{0}x' was not found in the database.", Run),
            Db("SELECT string_agg(message, ' ' ORDER BY id) FROM importerrors WHERE userid = @p0 || 'admin' AND importtype = 'UserAccounts'"))
        Assert.Equal("S:d:View S:s:View", Permissions())
        Assert.False(File.Exists(Upload & Run & ".csv"))
    End Sub

    <Fact>
    Public Sub MovePrivateListsAndRemovePermissionsEachWay()
        Db("INSERT INTO useraccounts SELECT @p0 || unnest(array['s1', 'd1', 's2', 'd2']);" &
           "INSERT INTO passwordlists (name, private) SELECT @p0 || n, p FROM (VALUES ('A', false), ('B', false), ('P1', true), ('P2', true)) v(n, p);" &
           "INSERT INTO permissions SELECT listid, @p0 || u, r FROM passwordlists JOIN (VALUES ('A', 's1', 'Modify'), ('B', 's1', 'Admin'), ('B', 'd1', 'View')," &
           "('P1', 's1', 'Admin'), ('A', 's2', 'View'), ('P2', 's2', 'Admin')) v(n, u, r) ON name = @p0 || n")
        Dim response As HttpResponseMessage = Post(Client("admin"), "SubmitButton", Run & ".csv", String.Format(Header & vbLf & "{0}s1,{0}d1,True,False" & vbLf & "{0}s2,{0}d2,False,True", Run))
        Assert.Equal("/admin/users/clonesuccess.aspx?successes=2", response.Headers.Location.ToString())
        Assert.Equal("A:d1:Modify A:d2:View A:s1:Modify B:d1:View B:s1:Admin P1:d1:Admin P2:s2:Admin", Permissions())
    End Sub

    <Fact>
    Public Sub FileOtherThanCsvIsRejected()
        Dim http As HttpClient = Client("admin")
        Db("INSERT INTO importerrors (userid, importtype, message) VALUES (@p0 || 'admin', 'UserAccounts', 'earlier')")
        Dim body As String = Post(http, "SubmitButton", Run & ".txt", Header).Content.ReadAsStringAsync().Result
        Assert.Contains("Rejected files", body)
        Assert.Contains(Run & ".txt", body)
        Assert.False(File.Exists(Upload & Run & ".txt"))
        Assert.Equal("earlier", Db("SELECT string_agg(message, ' ') FROM importerrors WHERE userid = @p0 || 'admin'"))
    End Sub

    <Fact>
    Public Sub FileWhoseNameStandsIsSavedUnderTheNextNumber()
        File.WriteAllText(Upload & Run & ".csv", Header)
        File.WriteAllText(Upload & Run & "1.csv", Header)
        Post(Client("admin"), "SubmitButton", Run & ".csv", Header & vbLf & "a,b,c,d")
        Assert.Equal("a,b,c,d", File.ReadAllText(Upload & Run & "2.csv").Split(vbLf)(1))
        For Each number As String In {"1", "2"} : File.Delete(Upload & Run & number & ".csv") : Next
    End Sub

    <Fact>
    Public Sub CancelGoesToDefault()
        Assert.Equal("/admin/users/default.aspx", Post(Client("admin"), "CancelButton").Headers.Location.ToString())
    End Sub
End Class
