''' <summary>
''' Exercises the LogUsers delete page. A GET with one key_m per row lists the chosen rows for
''' confirmation, and a POST with a_delete D removes them and redirects to the log list. Rows are
''' inserted directly through the fixture. One case adds a trigger to show that a row that cannot be
''' deleted keeps every selected row.
''' </summary>
<Collection("Site")>
Public Class DeletePageTests
    Private ReadOnly Site As SiteFixture

    Public Sub New(site As SiteFixture)
        Me.Site = site
    End Sub

    Private Function NewLog(script As String) As String
        ' The INSERT returns no row, so the fixture's scalar read gives the id from
        ' last_insert_rowid on the same connection. The script text goes straight into the SQL.
        Return Site.Execute("INSERT INTO LogUsers (DateTime, Script, [User], Action, [Table], Field) VALUES ('2026-01-01 10:00:00', '" & script & "', 'admin', 'U', 'Users', 'FullName'); SELECT last_insert_rowid()").ToString()
    End Function

    <Fact>
    Public Sub DeletesTheSelectedRecords()
        Dim first As String = NewLog("first.aspx"), second As String = NewLog("second.aspx"), third As String = NewLog("third.aspx")
        Dim browser As HttpClient = Site.Browser()
        Dim form As Answer = Answer.Get(browser, "LogUsersdelete.aspx?key_m=" & first & "&key_m=" & second)
        Assert.Equal(HttpStatusCode.OK, form.Status)
        ' The cells run Id, a date of any text, Script, User, Action, Table and Field.
        Assert.Matches("<td><div>" & first & "</div></td>\s*<td><div>[^<]+</div></td>\s*<td><div>first.aspx</div></td>\s*<td><div>admin</div></td>\s*<td><div>U</div></td>\s*<td><div>Users</div></td>\s*<td><div>FullName</div></td>", form.Body)
        Assert.Contains("second.aspx", form.Body)
        Assert.DoesNotContain("third.aspx", form.Body)
        ' Each listed row carries its key in a hidden key_m input, which the confirming post sends
        ' back.
        Assert.Contains("<input type=""hidden"" name=""key_m"" value=""" & second & """ />", form.Body)

        Dim deleted As Answer = Answer.Post(browser, "LogUsersdelete.aspx", "a_delete", "D", "key_m", first, "key_m", second)
        Assert.Equal(HttpStatusCode.Found, deleted.Status)
        Assert.Equal("/admin/LogUserslist.aspx", deleted.Location)
        ' group_concat over the three ids yields only the third, so exactly the two posted rows
        ' were removed.
        Assert.Equal(third, Site.Execute("SELECT group_concat(Id) FROM LogUsers WHERE Id IN (" & first & ", " & second & ", " & third & ")").ToString())
        Assert.Contains("<p class=""ewSuccessMessage"">Delete succeeded</p>", Answer.Get(browser, "LogUsersdelete.aspx?Id=" & third).Body)
    End Sub

    <Fact>
    Public Sub KeepsEveryRowWhenOneCannotBeDeleted()
        Dim first As String = NewLog("kept1.aspx"), second As String = NewLog("kept2.aspx")
        ' The trigger aborts only the second row's delete, with the message the page is expected
        ' to show.
        Site.Execute("CREATE TRIGGER KeepLog BEFORE DELETE ON LogUsers WHEN old.Id = " & second & " BEGIN SELECT RAISE(ABORT, 'Row is kept'); END")
        Dim answer As Answer
        Try
            answer = Answer.Post(Site.Browser(), "LogUsersdelete.aspx", "a_delete", "D", "key_m", first, "key_m", second)
        Finally
            ' The trigger is dropped even if the post throws, so later tests can delete that row.
            Site.Execute("DROP TRIGGER KeepLog")
        End Try
        Assert.Equal(HttpStatusCode.OK, answer.Status)
        Assert.Contains("Row is kept", answer.Body)
        ' the page shows both rows again, and both stay
        Assert.Contains("kept1.aspx", answer.Body)
        ' A count of 2 shows that the first row's delete did not stand either.
        Assert.Equal(2L, CLng(Site.Execute("SELECT COUNT(*) FROM LogUsers WHERE Id IN (" & first & ", " & second & ")")))
    End Sub

    <Fact>
    Public Sub HandlesMissingAndUnmatchedKeys()
        Dim browser As HttpClient = Site.Browser()
        Assert.Equal("/admin/LogUserslist.aspx", Answer.Get(browser, "LogUsersdelete.aspx").Location)
        ' A non-numeric key is redirected, while an unknown number renders the page with "No
        ' records found".
        Assert.Equal("/admin/LogUserslist.aspx", Answer.Get(browser, "LogUsersdelete.aspx?Id=abc").Location)
        Assert.Contains("<p class=""ewErrorMessage"">No records found</p>", Answer.Get(browser, "LogUsersdelete.aspx?Id=99999").Body)
        Dim posted As Answer = Answer.Post(browser, "LogUsersdelete.aspx", "a_delete", "D", "key_m", "99999")
        Assert.Equal(HttpStatusCode.OK, posted.Status)
        Assert.Contains("<p class=""ewErrorMessage"">No records found</p>", posted.Body)
    End Sub
End Class
