' Runs against the site that start.sh serves, on rows named with this run's prefix @p0.
Public Class BulkCloneTests
    ''' <summary>
    ''' Post puts this row first in every uploaded file, and the downloadable bulkclone.csv template
    ''' must equal it.
    ''' </summary>
    Const Header As String = "SourceUserID,DestinationUserID,MovePrivateLists,RemovePermissions"
    ''' <summary>
    ''' Climbs four folders from the test binaries to reach src/upload, where the tests look for
    ''' uploaded files.
    ''' </summary>
    ReadOnly Upload As String = AppContext.BaseDirectory & "../../../../src/upload/"
    ''' <summary>
    ''' Eight hex characters, since format N has no hyphens. This prefix goes on user ids, list
    ''' names and file names so runs don't collide, and Permissions strips it with substr from
    ''' position 9.
    ''' </summary>
    ReadOnly Run As String = Guid.NewGuid().ToString("N").Substring(0, 8)

    ''' <summary>
    ''' xUnit builds a new instance for each test, so each test seeds its own rows. "admin" has the
    ''' role and "plain" has none. A and B are shared lists, while P1 and P2 are private because
    ''' their names match 'P%'. The seeded permissions are A s1 Modify, B s1 Admin, B d1 View, P1 s1
    ''' Admin, A s2 View and P2 s2 Admin.
    ''' </summary>
    Public Sub New()
        Db("INSERT INTO useraccounts SELECT @p0 || unnest(array['admin', 'plain', 's1', 'd1', 's2', 'd2']);" &
           "INSERT INTO securityadminroles VALUES (@p0 || 'admin', 'PS User Accounts');" &
           "INSERT INTO passwordlists (name, private) SELECT @p0 || n, n LIKE 'P%' FROM unnest(array['A', 'B', 'P1', 'P2']) n;" &
           "INSERT INTO permissions SELECT listid, @p0 || u, r FROM passwordlists JOIN (VALUES ('A', 's1', 'Modify'), ('B', 's1', 'Admin'), ('B', 'd1', 'View')," &
           "('P1', 's1', 'Admin'), ('A', 's2', 'View'), ('P2', 's2', 'Admin')) v(n, u, r) ON name = @p0 || n")
    End Sub

    Private Function Db(ByVal sql As String) As String
        Using connection As New Npgsql.NpgsqlConnection("Host=127.0.0.1;Database=bulkclone;Username=bulkclone;Password=bulkclone")
            connection.Open()
            Dim command As New Npgsql.NpgsqlCommand(sql, connection)
            command.Parameters.AddWithValue("p0", Run)
            Return Convert.ToString(command.ExecuteScalar())
        End Using
    End Function

    Private Function Client(ByVal user As String) As HttpClient
        ' Redirects are not followed, so tests can read Location.
        Dim http As New HttpClient(New HttpClientHandler With {.AllowAutoRedirect = False}) With {.BaseAddress = New Uri("http://127.0.0.1:8080/admin/users/")}
        ' Basic credentials carry the prefixed name. "stranger" has no account row, so it gets a
        ' 403.
        http.DefaultRequestHeaders.Authorization = New Headers.AuthenticationHeaderValue("Basic", Convert.ToBase64String(Text.Encoding.UTF8.GetBytes(Run & user & ":x")))
        Return http
    End Function

    ' Posts the page back as its link button does, with a file where one is named.
    Private Function Post(ByVal target As String, Optional ByVal fileName As String = Nothing, Optional ByVal csv As String = "") As HttpResponseMessage
        ' View state and event validation come from a fresh GET so that WebForms accepts the
        ' postback.
        Dim http As HttpClient = Client("admin")
        Dim form As New MultipartFormDataContent From {{New StringContent(target), "__EVENTTARGET"}}
        For Each field As Match In Regex.Matches(http.GetStringAsync("bulkclone.aspx").Result, "name=""(__VIEWSTATE|__EVENTVALIDATION)"" id=""\w+"" value=""([^""]*)""")
            form.Add(New StringContent(field.Groups(2).Value), field.Groups(1).Value)
        Next
        ' Each ~ becomes the run prefix so ids match the seeded users. The file is named with the
        ' prefix, for example the prefix followed by .csv.
        If fileName IsNot Nothing Then form.Add(New StringContent(Header & vbLf & csv.Replace("~", Run)), "RadUpload1", Run & fileName)
        Return http.PostAsync("bulkclone.aspx", form).Result
    End Function

    Private Function Permissions() As String
        ' Each entry is list, user and permission with prefixes dropped, for example "Ad1Modify",
        ' sorted by list and then user.
        Return Db("SELECT string_agg(substr(l.name, 9) || substr(p.userid, 9) || p.permission, ' ' ORDER BY l.name, p.userid) FROM permissions p JOIN passwordlists l USING (listid) WHERE l.name LIKE @p0 || '%'")
    End Function

    <Fact>
    Public Sub SecurityAdminOpensPage()
        Dim http As HttpClient = Client("admin")
        Dim body As String = http.GetStringAsync("bulkclone.aspx").Result
        For Each part As String In {"href=""/styles/site.css""", "type=""file"" name=""RadUpload1""", "&#39;SubmitButton&#39;", "&#39;CancelButton&#39;", "href=""bulkclone.csv"""}
            Assert.Contains(part, body)
        Next
        Assert.Equal(Header, http.GetStringAsync("bulkclone.csv").Result.Trim())
    End Sub

    <Fact>
    Public Sub OthersAreTurnedAway()
        ' A user without the role is redirected, while an unknown user is refused by
        ' QuerySessionStatus.
        Assert.Equal("/error/nonsecurityadmin.aspx", Client("plain").GetAsync("bulkclone.aspx").Result.Headers.Location.ToString())
        Assert.Equal(HttpStatusCode.Forbidden, Client("stranger").GetAsync("bulkclone.aspx").Result.StatusCode)
    End Sub

    <Fact>
    Public Sub EachRowIsCheckedInOrderThenClonedOrLogged()
        ' The first seven rows each break one rule: an empty field, an unknown user, or a bad flag
        ' value. Only the eighth row is valid, with both flags 0.
        Dim response As HttpResponseMessage = Post("SubmitButton", ".csv", ",~d1,1,0" & vbLf & "~s1,,1,0" & vbLf & "~s1,~d1,,0" & vbLf & "~s1,~d1,1," & vbLf & "~x,~d1,1,0" & vbLf & "~s1,~x,1,0" & vbLf & "~s1,~d1,1,x" & vbLf & "~s1,~d1,0,0")
        Assert.Equal("/admin/users/clonefailures.aspx?failures=7&successes=1", response.Headers.Location.ToString())
        Dim messages As String = Db("SELECT string_agg(message, '|' ORDER BY id) FROM importerrors WHERE userid = @p0 || 'admin'")
        ' Each message names its row number, in file order.
        Assert.Matches("^Row 1: SourceUserID is[^|]*\|Row 2: DestinationUserID is[^|]*\|Row 3: MovePrivateLists is[^|]*\|Row 4: RemovePermissions is[^|]*\|" &
                       "Row 5: SourceUserID of[^|]*\|Row 6: DestinationUserID of[^|]*\|Row 7: MovePrivateLists and[^|]*$", messages)
        Dim body As String = Client("admin").GetStringAsync(response.Headers.Location).Result
        Assert.Contains(">7</span> rows failed and <span id=""labelSuccesses"">1</span>", body)
        Assert.Equal(WebUtility.HtmlEncode(messages), String.Join("|", Regex.Matches(body, "<div>(.*?)</div>").Select(Function(m) m.Groups(1).Value)))
        ' After the valid row, d1 gains Modify on A, keeps View on B, and P1 stays with s1.
        Assert.Equal("Ad1Modify As1Modify As2View Bd1View Bs1Admin P1s1Admin P2s2Admin", Permissions())
        ' The uploaded file is gone once processing ends.
        Assert.False(File.Exists(Upload & Run & ".csv"))
    End Sub

    <Fact>
    Public Sub MovePrivateListsAndRemovePermissionsEachWay()
        ' True and False are accepted as well as 1 and 0.
        Dim response As HttpResponseMessage = Post("SubmitButton", ".csv", "~s1,~d1,True,False" & vbLf & "~s2,~d2,False,True")
        Assert.Equal("/admin/users/clonesuccess.aspx?successes=2", response.Headers.Location.ToString())
        Assert.Contains(">2</span> user accounts", Client("admin").GetStringAsync(response.Headers.Location).Result)
        ' s1's private Admin on P1 moved to d1. s2's View on A was copied to d2 and then removed
        ' from s2, while P2 stayed with s2.
        Assert.Equal("Ad1Modify Ad2View As1Modify Bd1View Bs1Admin P1d1Admin P2s2Admin", Permissions())
    End Sub

    <Fact>
    Public Sub FileOtherThanCsvIsRejected()
        ' This earlier error must survive, which shows that a rejected file does not clear the
        ' error list.
        Db("INSERT INTO importerrors (userid, message) VALUES (@p0 || 'admin', 'earlier')")
        Assert.Matches("Rejected files[^<]*<div>" & Run & "\.txt</div>", Post("SubmitButton", ".txt").Content.ReadAsStringAsync().Result)
        Assert.False(File.Exists(Upload & Run & ".txt"))
        Assert.Equal("earlier", Db("SELECT string_agg(message, ' ') FROM importerrors WHERE userid = @p0 || 'admin'"))
    End Sub

    <Fact>
    Public Sub FileWhoseNameStandsIsSavedUnderTheNextNumber()
        ' Both the plain name and the name ending in 1 already stand in the folder.
        File.WriteAllText(Upload & Run & ".csv", Header)
        File.WriteAllText(Upload & Run & "1.csv", "")
        ' One failure proves the new upload was read, since the standing file holds only the
        ' header. The 1 file stays unchanged and no 2 file remains.
        Assert.EndsWith("failures=1&successes=0", Post("SubmitButton", ".csv", "a,b,c,d").Headers.Location.ToString())
        Assert.Equal("", File.ReadAllText(Upload & Run & "1.csv"))
        Assert.False(File.Exists(Upload & Run & "2.csv"))
        ' Removes the two files this test wrote.
        For Each number As String In {"", "1"} : File.Delete(Upload & Run & number & ".csv") : Next
    End Sub

    <Fact>
    Public Sub CancelGoesToDefault()
        ' Cancel redirects to the users' default page.
        Assert.Equal("/admin/users/default.aspx", Post("CancelButton").Headers.Location.ToString())
    End Sub
End Class
