Imports System.Diagnostics
Imports System.Text.RegularExpressions

' Runs the forms' emitted scripts with site/admin/ew.js in Node.js, on a stand-in for the form
<Collection("Site")>
Public Class BrowserCheckTests
    Private ReadOnly Site As SiteFixture

    Public Sub New(site As SiteFixture)
        Me.Site = site
    End Sub

    ' For each set of values: whether the form may post, the message shown and the field given the focus
    Private Function Check(page As String, pageObject As String, ParamArray forms As String()) As String()
        ' The page is fetched as admin, so its emitted validation scripts are in the body.
        Dim html As String = Answer.Get(Site.Browser(), page).Body
        Dim script As New Text.StringBuilder(IO.File.ReadAllText(Path.Combine(Site.Root, "site", "admin", "ew.js")))
        ' alert is redefined to collect messages, so the checks run without a browser and their
        ' messages can be read back.
        script.AppendLine("var shown = []; function alert(msg) { shown.push(msg); }")
        ' Singleline lets the lazy pattern span lines, and each match's group holds one script
        ' block between its opening <!-- and closing //-->.
        For Each m As Match In Regex.Matches(html, "<script type=""text/javascript"">\s*<!--(.*?)//-->", RegexOptions.Singleline)
            script.AppendLine(m.Groups(1).Value)
        Next
        ' Each named value becomes a text element whose focus() records its name. The result reads
        ' "valid|messages joined by commas|focused field", for example "false|Incorrect integer
        ' value|x_Sort".
        script.AppendLine("function check(values) { shown = []; var focused = ''; var elements = {};" &
                          " Object.keys(values).forEach(function(name) { elements[name] = { value: values[name], type: 'text', focus: function() { focused = name; } }; });" &
                          " return " & pageObject & ".ValidateForm({ elements: elements }) + '|' + shown.join() + '|' + focused; }")
        For Each form As String In forms
            ' One console.log per form keeps the output lines in the same order as the forms.
            script.AppendLine("console.log(check(" & form & "));")
        Next
        Dim scriptFile As String = Path.GetTempFileName()
        IO.File.WriteAllText(scriptFile, script.ToString())
        Using node As Process = Process.Start(New ProcessStartInfo("node", scriptFile) With {.RedirectStandardOutput = True})
            Dim output As String = node.StandardOutput.ReadToEnd()
            node.WaitForExit()
            ' Output is read to the end before waiting. Trimming drops the final newline, so N
            ' forms give N lines.
            Return output.Trim().Split(vbLf)
        End Using
    End Function

    <Fact>
    Public Sub EditFormStopsEmptyRequiredFieldsAndNonIntegerSort()
        ' good stops inside the Sort quotes, so each case appends a Sort value and "'}"; for
        ' example, good & "1.5'}" gives x_Sort: '1.5'.
        Dim good As String = "x_CompanyID: '1', x_TypeID: '1', x_LanguageID: '1', x_VideoURL: 'http://v', x_Sort: '"
        ' A single space counts as an empty Video URL, and "-2" passes as an integer while "1.5"
        ' does not.
        Assert.Equal({"false|Please enter required field - Company|x_CompanyID",
                      "false|Please enter required field - Video URL|x_VideoURL",
                      "false|Incorrect integer value|x_Sort",
                      "true||"},
                     Check("CompanyVideosedit.aspx?CompanyVideosID=" & EditPageTests.NewVideo(Site), "CompanyVideos_edit",
                           "{" & good.Replace("x_CompanyID: '1'", "x_CompanyID: ''") & "1'}",
                           "{" & good.Replace("'http://v'", "' '") & "1'}",
                           "{" & good & "1.5'}",
                           "{" & good & "-2'}"))
    End Sub

    <Fact>
    Public Sub AddFormStopsEmptyRequiredFieldsAndNonIntegerSort()
        ' Here an empty Sort gets the required-field message and "x" gets the integer message.
        Assert.Equal({"false|Please enter required field - Type Name|x_TypeName",
                      "false|Please enter required field - Sort|x_Sort",
                      "false|Incorrect integer value|x_Sort",
                      "true||"},
                     Check("CompanyVideosTypeadd.aspx", "CompanyVideosType_add",
                           "{x_TypeName: '', x_Sort: '1'}", "{x_TypeName: 'a', x_Sort: ''}", "{x_TypeName: 'a', x_Sort: 'x'}", "{x_TypeName: 'a', x_Sort: '4'}"))
    End Sub
End Class
