Imports System.Web
Imports System.Web.UI

Namespace ASP
''' <summary>
''' Delete-confirmation page for the LogUsers table. It builds on Global.LogUsersdelete, takes the
''' static HTML from a string resource and writes the dynamic parts from LogUsers and
''' LogUsers_delete.
''' </summary>
Public Class LogUsersdelete
    Inherits Global.LogUsersdelete

    ''' <summary>
    ''' These shared fields are set by the first constructor and reused by every later instance.
    ''' </summary>
    Private Shared initialized As Boolean
    Private Shared stringResource As Object
    Private Shared Shadows fileDependencies As Object

    Public Sub New()
        Me.AppRelativeVirtualPath = "~/admin/LogUsersdelete.aspx"
        If Not initialized Then
            ' The markup resource read here reaches WriteUTF8ResourceString through
            ' SetStringResourcePointer in FrameworkInitialize.
            stringResource = Me.ReadStringResource()
            Dim dependencies(5) As String
            dependencies(0) = "~/admin/LogUsersdelete.aspx"
            dependencies(1) = "~/admin/ewmenu.ascx"
            dependencies(2) = "~/admin/ewmenu.ascx.vb"
            dependencies(3) = "~/admin/masterpage.master"
            dependencies(4) = "~/admin/masterpage.master.vb"
            dependencies(5) = "~/admin/LogUsersdelete.aspx.vb"
            ' Wraps the page, its user control, its master page and their code files once;
            ' FrameworkInitialize adds them to each instance.
            fileDependencies = Me.GetWrappedFileDependencies(dependencies)
            initialized = True
        End If
        ' Runs on every construction, outside the one-time block; the value is in seconds.
        Me.Server.ScriptTimeout = 30000000
    End Sub

    Private Sub BuildControlContent(ctrl As Control)
        ctrl.SetRenderMethodDelegate(New RenderMethod(AddressOf RenderContent))
    End Sub

    Private Sub RenderContent(writer As HtmlTextWriter, parameterContainer As Control)
        ' The resource chunks follow the edit page's: 5757+31=5788, 5788+221=6009, 6009+178=6187,
        ' and the last runs 6187 to 6298.
        Me.WriteUTF8ResourceString(writer, 5757, 31, True)
        ' Writes the heading and back link. ReturnUrl falls back to TableVar plus list.aspx, here
        ' LogUserslist.aspx, when the session holds no return address. The caption and the URL are
        ' written without encoding.
        writer.Write(Language.Phrase("Delete"))
        writer.Write("&nbsp;")
        writer.Write(Language.Phrase("TblTypeTABLE"))
        writer.Write(LogUsers.TableCaption)
        writer.Write("</p>" & vbCrLf & "<p class=""aspnetmaker""><a href=""")
        writer.Write(LogUsers.ReturnUrl)
        writer.Write(""">")
        writer.Write(Language.Phrase("GoBack"))
        writer.Write("</a></p>" & vbCrLf)
        ' The records are loaded before the messages are shown, so that finding none can be told.
        LogUsers_delete.RecCnt = 0
        LogUsers_delete.Recordset = LogUsers_delete.LoadRecordset()
        ' A failure message that is already set is kept; NoRecord only fills an empty one.
        If LogUsers_delete.TotalRecs <= 0 AndAlso AspNetMaker9_Travel_System_Centralized.ew_Empty(LogUsers_delete.FailureMessage) Then
            LogUsers_delete.FailureMessage = Language.Phrase("NoRecord")
        End If
        LogUsers_delete.ShowPageHeader()
        LogUsers_delete.ShowMessage()
        Me.WriteUTF8ResourceString(writer, 5788, 221, True)
        ' The selected keys are posted back with the delete.
        For Each key As String In LogUsers_delete.RecKeys
            ' On the post, GetRecordKeys reads these key_m fields first and drops any that are not
            ' numeric.
            writer.Write("<input type=""hidden"" name=""key_m"" value=""")
            writer.Write(AspNetMaker9_Travel_System_Centralized.ew_HtmlEncode(key))
            writer.Write(""" />" & vbCrLf)
        Next
        Me.WriteUTF8ResourceString(writer, 6009, 178, True)
        ' Seven of the table's ten fields; KeyValue, OldValue and NewValue are not shown. The same
        ' array drives the header and every row, so the columns line up.
        Dim fields() As cField = {LogUsers.Id, LogUsers.DateTime, LogUsers.Script, LogUsers.User, LogUsers.Action, LogUsers.zTable, LogUsers.zField}
        For Each fld As cField In fields
            writer.Write(vbTab & vbTab & "<td valign=""top"">")
            writer.Write(fld.FldCaption)
            writer.Write("</td>" & vbCrLf)
        Next
        ' Closes the header row opened by the previous chunk and opens the table body.
        writer.Write(vbTab & "</tr>" & vbCrLf & vbTab & "</thead>" & vbCrLf & vbTab & "<tbody>" & vbCrLf)
        Do While LogUsers_delete.Recordset.Read()
            LogUsers_delete.RecCnt += 1
            LogUsers.RowType = 1 ' View
            ' Clears the row and field attributes so that one row's attributes do not carry into
            ' the next.
            LogUsers.ResetAttrs()
            LogUsers_delete.LoadRowValues(LogUsers_delete.Recordset)
            LogUsers_delete.RenderRow()
            writer.Write(vbTab & "<tr")
            writer.Write(LogUsers.RowAttributes)
            writer.Write(">" & vbCrLf)
            For Each fld As cField In fields
                writer.Write(vbTab & vbTab & "<td")
                ' Attributes are written raw. Only the value below is HTML-encoded, and Nothing or
                ' DBNull becomes an empty cell.
                writer.Write(fld.CellAttributes)
                writer.Write("><div")
                writer.Write(fld.ViewCustomAttributes)
                writer.Write(">")
                writer.Write(AspNetMaker9_Travel_System_Centralized.ew_HtmlEncode(fld.ViewValue))
                writer.Write("</div></td>" & vbCrLf)
            Next
            writer.Write(vbTab & "</tr>" & vbCrLf)
        Loop
        ' Closed after the last row, before the closing markup and the button.
        LogUsers_delete.Recordset.Close()
        Me.WriteUTF8ResourceString(writer, 6187, 111, True)
        ' The chunk before ends inside the button's value attribute, which the next write closes.
        ' ew_BtnCaption returns the phrase unchanged.
        writer.Write(AspNetMaker9_Travel_System_Centralized.ew_BtnCaption(Language.Phrase("DeleteBtn")))
        writer.Write(""" />" & vbCrLf & "</form>" & vbCrLf)
        LogUsers_delete.ShowPageFooter()
    End Sub

    Private Sub BuildControlTree(ctrl As LogUsersdelete)
        ' 65001 is the UTF-8 code page.
        ctrl.CodePage = 65001
        ctrl.MasterPageFile = "masterpage.master"
        Me.InitializeCulture()
        ' The Content placeholder gets BuildControlContent, which only sets RenderContent as its
        ' render delegate.
        Me.AddContentTemplate("Content", New CompiledTemplateBuilder(New BuildTemplateMethod(AddressOf BuildControlContent)))
        Dim parser As IParserAccessor = ctrl
        parser.AddParsedSubObject(New LiteralControl(vbCrLf))
    End Sub

    Protected Overrides Sub FrameworkInitialize()
        MyBase.FrameworkInitialize()
        ' Must come before anything is rendered: offsets such as 5757 in WriteUTF8ResourceString
        ' count from position 0 of this resource.
        Me.SetStringResourcePointer(stringResource, 0)
        BuildControlTree(Me)
        Me.AddWrappedFileDependencies(fileDependencies)
    End Sub

    Public Overrides Function GetTypeHashCode() As Integer
        Return 1561204993
    End Function

    Public Overrides Sub ProcessRequest(context As HttpContext)
        MyBase.ProcessRequest(context)
    End Sub
End Class
End Namespace
