''' <summary>
''' Exercises the video edit page. A GET fills the form from the stored row and its lookup lists. A
''' valid POST updates the row, stamps the edit and redirects to the video list, while a failing
''' POST redraws the typed values without saving. Each test adds its own video with NewVideo and
''' compares rows through Stored, so no test depends on another's rows.
''' </summary>
<Collection("Site")>
Public Class EditPageTests
    Private ReadOnly Site As SiteFixture

    Public Sub New(site As SiteFixture)
        Me.Site = site
        ' The constructor runs for every test, so INSERT OR IGNORE writes the seed rows once and
        ' skips them afterwards. Company -1 is there to be left out of the company list.
        site.Execute("INSERT OR IGNORE INTO Company VALUES (1, 'Acme'), (2, 'Zeta'), (-1, 'Hidden');" &
                     "INSERT OR IGNORE INTO Language VALUES (1, 'English'), (2, 'Arabic');" &
                     "INSERT OR IGNORE INTO CompanyVideosType (TypeID, TypeName, Sort, Show) VALUES (1, 'Promo', 1, 1), (2, 'Tour', 2, 0)")
    End Sub

    ' A video added by user 2
    Public Shared Function NewVideo(site As SiteFixture) As Long
        ' Type 2, Sort 5, Show 1 and the add stamp are the starting values the edit tests
        ' overwrite. The leading INSERT returns no row, so the scalar read gives the new id.
        Return CLng(site.Execute("INSERT INTO CompanyVideos (CompanyID, TypeID, LanguageID, VideoURL, Sort, Show, UserID_Add, Date_Add) VALUES (1, 2, 1, 'http://v/1', 5, 1, 2, '2026-01-02 03:04:05'); SELECT last_insert_rowid()"))
    End Function

    Private Function Stored(id As Long) As String
        Return CStr(Site.Execute("SELECT CompanyID || '|' || TypeID || '|' || LanguageID || '|' || VideoURL || '|' || Sort || '|' || Show || '|' || UserID_Add || '|' || Date_Add || '|' || IFNULL(UserID_Edit, '') FROM CompanyVideos WHERE CompanyVideosID = " & id))
    End Function

    <Fact>
    Public Sub EditsAVideo()
        Dim id As Long = NewVideo(Site)
        Dim browser As HttpClient = Site.Browser()
        Dim form As Answer = Answer.Get(browser, "CompanyVideosedit.aspx?CompanyVideosID=" & id)
        Assert.Equal(HttpStatusCode.OK, form.Status)
        ' "Please select" first, then the companies of CompanyID >= 0 and the languages by name, the stored one selected
        Assert.Matches("<select id=""x_CompanyID""[^>]*>\s*<option value="""">\s*Please select\s*</option>\s*<option value=""1"" selected=""selected"">\s*Acme\s*</option>\s*<option value=""2"">\s*Zeta\s*</option>\s*</select>", form.Body)
        ' Languages are ordered by name, so Arabic (2) comes before English (1).
        Assert.Matches("<option value=""2"">\s*Arabic\s*</option>\s*<option value=""1"" selected=""selected"">\s*English", form.Body)
        Assert.Matches("<option value=""2"" selected=""selected"">\s*Tour", form.Body)
        Assert.Contains("value=""http://v/1""", form.Body)
        Assert.Contains("id=""x_Show"" value=""1"" checked=""checked""", form.Body)
        Assert.Contains("name=""a_edit"" id=""a_edit"" value=""U""", form.Body)

        ' x_Show is left out, as a browser does with an unticked box.
        Dim saved As Answer = Answer.Post(browser, "CompanyVideosedit.aspx", "a_edit", "U", "x_CompanyVideosID", id.ToString(), "x_CompanyID", "2", "x_TypeID", "1", "x_LanguageID", "2", "x_VideoURL", "http://v/2", "x_Sort", "7")
        Assert.Equal(HttpStatusCode.Found, saved.Status)
        Assert.Equal("/admin/CompanyVideoslist.aspx", saved.Location)
        ' the unticked box clears Show; the edit is stamped with the signed-in user and the time, the add stamp stays
        Assert.Equal("2|1|2|http://v/2|7|0|2|2026-01-02 03:04:05|1", Stored(id))
        ' Date_Edit holds the server's clock at save time, so only a window of a minute either
        ' side is checked.
        Dim edited As DateTime = DateTime.Parse(CStr(Site.Execute("SELECT Date_Edit FROM CompanyVideos WHERE CompanyVideosID = " & id)))
        Assert.InRange(edited, DateTime.Now.AddMinutes(-1), DateTime.Now.AddMinutes(1))
        ' the success message shows once, on the next page that shows messages
        Assert.Contains("<p class=""ewSuccessMessage"">Update succeeded</p>", Answer.Get(browser, "CompanyVideosedit.aspx?CompanyVideosID=" & id).Body)
        Assert.DoesNotContain("Update succeeded", Answer.Get(browser, "CompanyVideosedit.aspx?CompanyVideosID=" & id).Body)
        ' the No option posts zero, which clears Show too
        Dim hidden As Long = NewVideo(Site)
        Answer.Post(browser, "CompanyVideosedit.aspx", "a_edit", "U", "x_CompanyVideosID", hidden.ToString(), "x_CompanyID", "1", "x_TypeID", "2", "x_LanguageID", "1", "x_VideoURL", "http://v/1", "x_Sort", "5", "x_Show", "0")
        Assert.Equal(0L, CLng(Site.Execute("SELECT Show FROM CompanyVideos WHERE CompanyVideosID = " & hidden)))
    End Sub

    <Fact>
    Public Sub RedrawsTheFormOnFailedChecks()
        Dim id As Long = NewVideo(Site)
        Dim before As String = Stored(id)
        ' An empty company and the Sort "x7" fail together, and the redraw must keep every typed
        ' value.
        Dim answer As Answer = Answer.Post(Site.Browser(), "CompanyVideosedit.aspx", "a_edit", "U", "x_CompanyVideosID", id.ToString(), "x_CompanyID", "", "x_TypeID", "1", "x_LanguageID", "2", "x_VideoURL", "http://typed", "x_Sort", "x7")
        Assert.Equal(HttpStatusCode.OK, answer.Status)
        Assert.Contains("<p class=""ewErrorMessage"">Please enter required field - Company<br />Incorrect integer value</p>", answer.Body)
        Assert.Contains("value=""http://typed""", answer.Body)
        Assert.Contains("id=""x_Sort"" size=""30"" value=""x7""", answer.Body)
        ' The posted language 2 is selected, not the stored one.
        Assert.Matches("<option value=""2"" selected=""selected"">\s*Arabic", answer.Body)
        ' x_Show was not posted, so nothing is checked.
        Assert.DoesNotContain("checked=", answer.Body)
        ' The stored row is unchanged, add stamp and empty edit stamp included.
        Assert.Equal(before, Stored(id))

        ' a database error while fetching the row is shown on the redrawn form
        Site.Execute("ALTER TABLE CompanyVideos RENAME TO CompanyVideosAway")
        ' With the table renamed, the page's fetch fails with the database's own message. The
        ' Finally renames it back even if the post throws, so later tests find the table.
        Try
            answer = Answer.Post(Site.Browser(), "CompanyVideosedit.aspx", "a_edit", "U", "x_CompanyVideosID", id.ToString(), "x_CompanyID", "2", "x_TypeID", "1", "x_LanguageID", "2", "x_VideoURL", "http://typed", "x_Sort", "7")
        Finally
            Site.Execute("ALTER TABLE CompanyVideosAway RENAME TO CompanyVideos")
        End Try
        Assert.Equal(HttpStatusCode.OK, answer.Status)
        Assert.Contains("no such table: CompanyVideos", answer.Body)
        Assert.Contains("value=""http://typed""", answer.Body)
    End Sub

    <Fact>
    Public Sub SendsAMissingOrUnknownKeyToTheList()
        Dim browser As HttpClient = Site.Browser()
        Assert.Equal("/admin/CompanyVideoslist.aspx", Answer.Get(browser, "CompanyVideosedit.aspx").Location)
        Assert.Equal("/admin/CompanyVideoslist.aspx", Answer.Get(browser, "CompanyVideosedit.aspx?CompanyVideosID=99999").Location)
        ' The "No records found" from the redirected 99999 request shows on the next page that
        ' shows messages, here the type add page.
        Assert.Contains("<p class=""ewErrorMessage"">No records found</p>", Answer.Get(browser, "CompanyVideosTypeadd.aspx").Body)
        ' a key that is not a number selects nothing
        Assert.Equal("/admin/CompanyVideoslist.aspx", Answer.Get(browser, "CompanyVideosedit.aspx?CompanyVideosID=1%20OR%201=1").Location)
    End Sub
End Class
