''' <summary>
''' Drives the video-type add page through a GET and a form POST. A valid post stores the row and
''' redirects to the type list. A post that fails the server's checks redraws the form with the
''' typed values and stores nothing. Results are read back from the database through the shared
''' fixture.
''' </summary>
<Collection("Site")>
Public Class AddPageTests
    Private ReadOnly Site As SiteFixture

    Public Sub New(site As SiteFixture)
        Me.Site = site
    End Sub

    <Fact>
    Public Sub AddsAVideoType()
        Dim browser As HttpClient = Site.Browser()
        Dim form As Answer = Answer.Get(browser, "CompanyVideosTypeadd.aspx")
        Assert.Equal(HttpStatusCode.OK, form.Status)
        ' The empty form has blank inputs and a hidden a_add field with value A, which each post
        ' below sends back.
        Assert.Contains("name=""x_TypeName"" id=""x_TypeName"" size=""80"" maxlength=""500"" value=""""", form.Body)
        Assert.Contains("name=""a_add"" id=""a_add"" value=""A""", form.Body)

        Dim saved As Answer = Answer.Post(browser, "CompanyVideosTypeadd.aspx", "a_add", "A", "x_TypeName", "Interview", "x_Sort", "3", "x_Show", "1")
        Assert.Equal(HttpStatusCode.Found, saved.Status)
        Assert.Equal("/admin/CompanyVideosTypelist.aspx", saved.Location)
        ' Sort and Show are read back joined by a bar, so "3|1" means Sort 3 and a ticked Show.
        Assert.Equal("3|1", CStr(Site.Execute("SELECT Sort || '|' || Show FROM CompanyVideosType WHERE TypeName = 'Interview'")))
        ' The success message appears on the following request, not on the redirect itself.
        Assert.Contains("<p class=""ewSuccessMessage"">Add succeeded</p>", Answer.Get(browser, "CompanyVideosTypeadd.aspx").Body)
        ' a posted zero saves Show as False
        Answer.Post(browser, "CompanyVideosTypeadd.aspx", "a_add", "A", "x_TypeName", "Hidden", "x_Sort", "4", "x_Show", "0")
        Assert.Equal(0L, CLng(Site.Execute("SELECT Show FROM CompanyVideosType WHERE TypeName = 'Hidden'")))
    End Sub

    <Fact>
    Public Sub RedrawsTheFormOnFailedChecks()
        Dim answer As Answer = Answer.Post(Site.Browser(), "CompanyVideosTypeadd.aspx", "a_add", "A", "x_TypeName", "", "x_Sort", "2x", "x_Show", "1")
        Assert.Equal(HttpStatusCode.OK, answer.Status)
        ' Both failures are reported together, joined with <br />.
        Assert.Contains("<p class=""ewErrorMessage"">Please enter required field - Type Name<br />Incorrect integer value</p>", answer.Body)
        Assert.Contains("id=""x_Sort"" size=""30"" value=""2x""", answer.Body)
        Assert.Contains("id=""x_Show"" value=""1"" checked=""checked""", answer.Body)
        Assert.Equal(0L, CLng(Site.Execute("SELECT COUNT(*) FROM CompanyVideosType WHERE Sort = '2x' OR TypeName = ''")))

        ' With an empty Sort only the required-field message shows, not the integer one, and
        ' x_Show is left out altogether.
        answer = Answer.Post(Site.Browser(), "CompanyVideosTypeadd.aspx", "a_add", "A", "x_TypeName", "Typed", "x_Sort", "")
        Assert.Contains("<p class=""ewErrorMessage"">Please enter required field - Sort</p>", answer.Body)
        Assert.Contains("value=""Typed""", answer.Body)
        Assert.Equal(0L, CLng(Site.Execute("SELECT COUNT(*) FROM CompanyVideosType WHERE TypeName = 'Typed'")))
    End Sub
End Class
