Imports System.Diagnostics
Imports Microsoft.Data.Sqlite

' Starts the site with start.sh on a new database (run/test.db) and ends it after the tests
Public Class SiteFixture
    Implements IDisposable

    ''' <summary>
    ''' Relative urls of every browser resolve against this admin folder.
    ''' </summary>
    Public Const BaseUrl As String = "http://127.0.0.1:8080/admin/"
    Public ReadOnly Root As String
    Private ReadOnly m_Site As Process

    Public Sub New()
        Root = AppContext.BaseDirectory
        ' Walks up from the test output folder until it finds start.sh, which marks the project
        ' root.
        Do Until File.Exists(Path.Combine(Root, "start.sh"))
            Root = Path.GetDirectoryName(Root.TrimEnd("/"c))
        Loop
        Directory.CreateDirectory(Path.Combine(Root, "run"))
        ' Deleting the database first makes start.sh begin on a new run/test.db, which it is given
        ' through DB.
        File.Delete(Path.Combine(Root, "run", "test.db"))
        Dim info As New ProcessStartInfo("bash", "start.sh") With {.WorkingDirectory = Root, .RedirectStandardOutput = True}
        info.Environment("DB") = "run/test.db"
        m_Site = Process.Start(info)
        Using client As New HttpClient()
            ' Polls once a second for up to 300 tries. Any answer, even a redirect, ends the wait,
            ' while a refused connection surfaces from .Result as an AggregateException.
            For i As Integer = 1 To 300
                Try
                    client.GetAsync(BaseUrl & "CompanyVideosedit.aspx").Result.Dispose()
                    Exit For
                Catch ex As AggregateException
                    Threading.Thread.Sleep(1000)
                End Try
            Next
        End Using
        ' Adds a clerk and an editor whose passwords match their names, and gives CompanyVideos
        ' permission 4 to level 2, the value the editor's row ends in.
        Execute("INSERT INTO Users VALUES (2, 'Clerk', 'clerk', 'clerk', 1), (3, 'Editor', 'editor', 'editor', 2);" &
                "INSERT INTO UserLevelPermissions VALUES (2, 'CompanyVideos', 4)")
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Kill(True) ends the whole process tree, so whatever start.sh launched stops too.
        m_Site.Kill(True)
    End Sub

    ' Runs SQL on the site's database and returns the first column of the first row
    Public Function Execute(sql As String) As Object
        ' Each call opens and closes its own connection to the site's database file.
        Using conn As New SqliteConnection("Data Source=" & Path.Combine(Root, "run", "test.db"))
            conn.Open()
            Dim cmd As SqliteCommand = conn.CreateCommand()
            cmd.CommandText = sql
            Return cmd.ExecuteScalar()
        End Using
    End Function

    ' A browser of the site that doesn't follow redirects, signed in as the user (Nothing: not signed in)
    Public Function Browser(Optional user As String = "admin", Optional password As String = Nothing) As HttpClient
        Dim cookies As New CookieContainer()
        ' Without a password, the cookie repeats the user name, which the seeded users have as
        ' their password.
        If user IsNot Nothing Then cookies.Add(New Cookie("Travel_System_Centralized", "username=" & user & "&password=" & If(password, user), "/", "127.0.0.1"))
        ' With redirects off, a redirect comes back as is, so its Location can be asserted.
        Return New HttpClient(New HttpClientHandler With {.AllowAutoRedirect = False, .CookieContainer = cookies}) With {.BaseAddress = New Uri(BaseUrl)}
    End Function
End Class

''' <summary>
''' xUnit builds one SiteFixture for all classes in the "Site" collection and does not run them in
''' parallel.
''' </summary>
<CollectionDefinition("Site")>
Public Class SiteCollection
    Implements ICollectionFixture(Of SiteFixture)
End Class

' What the site answered: status, where it sends the browser, the page
Public Class Answer
    Public Status As HttpStatusCode
    Public Location As String
    Public Body As String

    Public Shared Function [Get](client As HttpClient, url As String) As Answer
        Return Read(client.GetAsync(url).Result)
    End Function

    Public Shared Function Post(client As HttpClient, url As String, ParamArray fields As String()) As Answer
        Dim values As New List(Of KeyValuePair(Of String, String))
        ' Fields are taken two at a time as name and value, and the list keeps repeated names such
        ' as key_m.
        For i As Integer = 0 To fields.Length - 1 Step 2
            values.Add(New KeyValuePair(Of String, String)(fields(i), fields(i + 1)))
        Next
        Return Read(client.PostAsync(url, New FormUrlEncodedContent(values)).Result)
    End Function

    Private Shared Function Read(response As HttpResponseMessage) As Answer
        ' Location is Nothing when the response has no Location header.
        Return New Answer With {.Status = response.StatusCode, .Location = response.Headers.Location?.ToString(), .Body = response.Content.ReadAsStringAsync().Result}
    End Function
End Class
