''' <summary>
''' Checks who may open the admin pages of the running site. A visitor without a sign-in cookie, or
''' with a wrong password, is redirected to the login page. A signed-in user whose level lacks a
''' table's permission is redirected to that table's list page.
''' </summary>
<Collection("Site")>
Public Class AccessTests
    Private ReadOnly Site As SiteFixture

    Public Sub New(site As SiteFixture)
        Me.Site = site
    End Sub

    <Fact>
    Public Sub SendsVisitorsNotSignedInToLogin()
        For Each page As String In {"CompanyVideosedit.aspx?CompanyVideosID=1", "CompanyVideosTypeadd.aspx", "LogUsersdelete.aspx?Id=1"}
            Assert.Equal("/admin/login.aspx", Answer.Get(Site.Browser(Nothing), page).Location)
            ' A wrong password is treated the same as no cookie at all.
            Assert.Equal("/admin/login.aspx", Answer.Get(Site.Browser("admin", "wrong"), page).Location)
        Next
    End Sub

    <Fact>
    Public Sub SendsUsersWithoutTheTablesPermissionToItsList()
        ' A real row is needed so the editor's request can answer 200, since an unknown key would
        ' also be redirected to the list.
        Dim page As String = "CompanyVideosedit.aspx?CompanyVideosID=" & EditPageTests.NewVideo(Site)
        Dim clerk As HttpClient = Site.Browser("clerk")
        Assert.Equal("/admin/CompanyVideoslist.aspx", Answer.Get(clerk, page).Location)
        Assert.Equal("/admin/CompanyVideosTypelist.aspx", Answer.Get(clerk, "CompanyVideosTypeadd.aspx").Location)
        Assert.Equal("/admin/LogUserslist.aspx", Answer.Get(clerk, "LogUsersdelete.aspx?Id=1").Location)
        ' the editor's level may edit company videos and nothing else
        Dim editor As HttpClient = Site.Browser("editor")
        Assert.Equal(HttpStatusCode.OK, Answer.Get(editor, page).Status)
        Assert.Equal("/admin/CompanyVideosTypelist.aspx", Answer.Get(editor, "CompanyVideosTypeadd.aspx").Location)
        Assert.Equal("/admin/LogUserslist.aspx", Answer.Get(editor, "LogUsersdelete.aspx?Id=1").Location)
    End Sub
End Class
