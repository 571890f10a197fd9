' Serves the admin page for adding a company video type: it sets up the page once per application,
' hooks it into a master page, and writes the page's HTML and client-side validation script when
' it renders. The constructor fills shared fields (a string resource and a dependency list) on
' first use only, and FrameworkInitialize later hands both to the framework. BuildControlTree
' registers a content template whose builder, BuildControlContent, attaches RenderContent as the
' render delegate. RenderContent interleaves fixed resource text with field captions, values and
' attributes taken from CompanyVideosType, and with output from CompanyVideosType_add.
Imports System.Web
Imports System.Web.UI

Namespace ASP
Public Class CompanyVideosTypeadd
    Inherits Global.CompanyVideosTypeadd

    ''' <summary>
    ''' These three fields are shared across all instances, so the resource read and dependency
    ''' setup run only on the first construction in the application.
    ''' </summary>
    Private Shared initialized As Boolean
    Private Shared stringResource As Object
    Private Shared fileDependencies As Object

    Public Sub New()
        Me.AppRelativeVirtualPath = "~/admin/CompanyVideosTypeadd.aspx"
        If Not initialized Then
            stringResource = Me.ReadStringResource()
            ' With an upper bound of 5, the array has six slots (0 to 5), one for each path below.
            Dim dependencies(5) As String
            dependencies(0) = "~/admin/CompanyVideosTypeadd.aspx"
            dependencies(1) = "~/admin/ewmenu.ascx"
            dependencies(2) = "~/admin/ewmenu.ascx.vb"
            dependencies(3) = "~/admin/masterpage.master"
            dependencies(4) = "~/admin/masterpage.master.vb"
            dependencies(5) = "~/admin/CompanyVideosTypeadd.aspx.vb"
            ' Changes to any of these six files, including the master page and menu control,
            ' invalidate this page.
            fileDependencies = Me.GetWrappedFileDependencies(dependencies)
            initialized = True
        End If
        ' ScriptTimeout is measured in seconds and is set again on every construction, not only
        ' the first.
        Me.Server.ScriptTimeout = 30000000
    End Sub

    ''' <summary>
    ''' Adds no child controls. Instead, the container's output comes entirely from RenderContent at
    ''' render time.
    ''' </summary>
    Private Sub BuildControlContent(ctrl As Control)
        ctrl.SetRenderMethodDelegate(New RenderMethod(AddressOf RenderContent))
    End Sub

    Private Sub RenderContent(writer As HtmlTextWriter, parameterContainer As Control)
        ' The resource chunks are contiguous: 0+861 = 861, 861+1117 = 1978, and 1978+467 = 2445,
        ' which is where the later reads start.
        Me.WriteUTF8ResourceString(writer, 0, 861, True)
        ' The caption is JS-encoded because it lands inside a quoted string in the validation
        ' script. The next literal closes that string with ");.
        writer.Write(AspNetMaker9_Travel_System_Centralized.ew_JsEncode2(CompanyVideosType.TypeName.FldCaption))
        writer.Write(""");" & vbCrLf & vbTab & vbTab & "elm = fobj.elements[""x"" + infix + ""_Sort""];" & vbCrLf & vbTab & vbTab & "if (elm && !ew_HasValue(elm))" & vbCrLf & vbTab & vbTab & vbTab & "return ew_OnError(this, elm, ewLanguage.Phrase(""EnterRequiredField"") + "" - ")
        writer.Write(AspNetMaker9_Travel_System_Centralized.ew_JsEncode2(CompanyVideosType.Sort.FldCaption))
        ' The integer check is skipped when the Sort element is a hidden input.
        writer.Write(""");" & vbCrLf & vbTab & vbTab & "elm = fobj.elements[""x"" + infix + ""_Sort""];" & vbCrLf & vbTab & vbTab & "if (elm && elm.type != ""hidden"" && !ew_CheckInteger(elm.value)) // skip hidden field" & vbCrLf & vbTab & vbTab & vbTab & "return ew_OnError(this, elm, """)
        writer.Write(AspNetMaker9_Travel_System_Centralized.ew_JsEncode2(CompanyVideosType.Sort.FldErrMsg))
        Me.WriteUTF8ResourceString(writer, 861, 1117, True)
        ' Turns on the client-side validation whose script was written just above.
        writer.Write(vbCrLf & "CompanyVideosType_add.ValidateRequired = true; // uses JavaScript validation" & vbCrLf)
        Me.WriteUTF8ResourceString(writer, 1978, 467, True)
        writer.Write(Language.Phrase("Add"))
        writer.Write("&nbsp;")
        writer.Write(Language.Phrase("TblTypeTABLE"))
        writer.Write(CompanyVideosType.TableCaption)
        writer.Write("</p>" & vbCrLf & "<p class=""aspnetmaker""><a href=""")
        writer.Write(CompanyVideosType.ReturnUrl)
        writer.Write(""">")
        writer.Write(Language.Phrase("GoBack"))
        writer.Write("</a></p>" & vbCrLf)
        ' Header and message output come between the go-back link and the fields table.
        CompanyVideosType_add.ShowPageHeader()
        CompanyVideosType_add.ShowMessage()
        Me.WriteUTF8ResourceString(writer, 2445, 447, True)
        ' Each field row is written only when that field is visible. The TypeName and Sort rows
        ' carry the required-field indicator, matching the two fields the script checks.
        If CompanyVideosType.TypeName.Visible Then
            writer.Write(vbCrLf & vbTab & "<tr id=""r_TypeName""")
            writer.Write(CompanyVideosType.RowAttributes)
            writer.Write(">" & vbCrLf & vbTab & vbTab & "<td class=""ewTableHeader"">")
            writer.Write(CompanyVideosType.TypeName.FldCaption)
            writer.Write(Language.Phrase("FieldRequiredIndicator"))
            writer.Write("</td>" & vbCrLf & vbTab & vbTab & "<td")
            writer.Write(CompanyVideosType.TypeName.CellAttributes)
            writer.Write("><span id=""el_TypeName"">" & vbCrLf & "<input type=""text"" name=""x_TypeName"" id=""x_TypeName"" size=""80"" maxlength=""500"" value=""")
            writer.Write(CompanyVideosType.TypeName.EditValue)
            writer.Write("""")
            writer.Write(CompanyVideosType.TypeName.EditAttributes)
            writer.Write(" />" & vbCrLf & "</span>")
            writer.Write(CompanyVideosType.TypeName.CustomMsg)
            writer.Write("</td>" & vbCrLf & vbTab & "</tr>" & vbCrLf)
        End If
        If CompanyVideosType.Sort.Visible Then
            writer.Write(vbCrLf & vbTab & "<tr id=""r_Sort""")
            writer.Write(CompanyVideosType.RowAttributes)
            writer.Write(">" & vbCrLf & vbTab & vbTab & "<td class=""ewTableHeader"">")
            writer.Write(CompanyVideosType.Sort.FldCaption)
            writer.Write(Language.Phrase("FieldRequiredIndicator"))
            writer.Write("</td>" & vbCrLf & vbTab & vbTab & "<td")
            writer.Write(CompanyVideosType.Sort.CellAttributes)
            writer.Write("><span id=""el_Sort"">" & vbCrLf & "<input type=""text"" name=""x_Sort"" id=""x_Sort"" size=""30"" value=""")
            writer.Write(CompanyVideosType.Sort.EditValue)
            writer.Write("""")
            writer.Write(CompanyVideosType.Sort.EditAttributes)
            writer.Write(" />" & vbCrLf & "</span>")
            writer.Write(CompanyVideosType.Sort.CustomMsg)
            writer.Write("</td>" & vbCrLf & vbTab & "</tr>" & vbCrLf)
        End If
        If CompanyVideosType.Show.Visible Then
            writer.Write(vbCrLf & vbTab & "<tr id=""r_Show""")
            writer.Write(CompanyVideosType.RowAttributes)
            writer.Write(">" & vbCrLf & vbTab & vbTab & "<td class=""ewTableHeader"">")
            writer.Write(CompanyVideosType.Show.FldCaption)
            writer.Write("</td>" & vbCrLf & vbTab & vbTab & "<td")
            writer.Write(CompanyVideosType.Show.CellAttributes)
            writer.Write("><span id=""el_Show"">" & vbCrLf)
            ' The box is checked only when the current value matches "1". A value such as "0" or
            ' an empty value leaves it unchecked, and an unchecked box posts no x_Show value.
            If AspNetMaker9_Travel_System_Centralized.ew_SameStr(CompanyVideosType.Show.CurrentValue, "1") Then
                selwrk = " checked=""checked"""
            Else
                selwrk = ""
            End If
            writer.Write(vbCrLf & "<input type=""checkbox"" name=""x_Show"" id=""x_Show"" value=""1""")
            writer.Write(selwrk)
            writer.Write(CompanyVideosType.Show.EditAttributes)
            writer.Write(" />" & vbCrLf & "</span>")
            writer.Write(CompanyVideosType.Show.CustomMsg)
            writer.Write("</td>" & vbCrLf & vbTab & "</tr>" & vbCrLf)
        End If
        ' Closes the fields table and its wrappers, then writes the submit button named btnAction.
        writer.Write(vbCrLf & "</table>" & vbCrLf & "</div>" & vbCrLf & "</td></tr></table>" & vbCrLf & "<p />" & vbCrLf & "<input type=""submit"" name=""btnAction"" id=""btnAction"" value=""")
        writer.Write(AspNetMaker9_Travel_System_Centralized.ew_BtnCaption(Language.Phrase("AddBtn")))
        writer.Write(""" />" & vbCrLf & "</form>" & vbCrLf)
        CompanyVideosType_add.ShowPageFooter()
        writer.Write(vbCrLf & "<script language=""JavaScript"" type=""text/javascript"">" & vbCrLf & "<!--" & vbCrLf & "// Write your table-specific startup script here" & vbCrLf & "// document.write(""page loaded"");" & vbCrLf & "//-->" & vbCrLf & "</script>" & vbCrLf)
    End Sub

    Private Sub BuildControlTree(ctrl As CompanyVideosTypeadd)
        ' Code page 65001 is UTF-8, which matches the UTF-8 resource writes in RenderContent.
        ctrl.CodePage = 65001
        ctrl.MasterPageFile = "masterpage.master"
        Me.InitializeCulture()
        ' Content for this page is supplied only through the "Content" template of
        ' masterpage.master. A bare line break is the only other parsed child.
        Me.AddContentTemplate("Content", New CompiledTemplateBuilder(New BuildTemplateMethod(AddressOf BuildControlContent)))
        Dim parser As IParserAccessor = ctrl
        parser.AddParsedSubObject(New LiteralControl(vbCrLf))
    End Sub

    Protected Overrides Sub FrameworkInitialize()
        MyBase.FrameworkInitialize()
        ' The resource pointer must be set before any rendering, because RenderContent reads its
        ' fixed text by offset from this resource.
        Me.SetStringResourcePointer(stringResource, 0)
        BuildControlTree(Me)
        Me.AddWrappedFileDependencies(fileDependencies)
    End Sub

    Public Overrides Function GetTypeHashCode() As Integer
        ' Returns a fixed constant that the framework uses as this page type's hash.
        Return 245301490
    End Function

    ''' <summary>
    ''' Adds nothing and passes the request straight to the base page.
    ''' </summary>
    Public Overrides Sub ProcessRequest(context As HttpContext)
        MyBase.ProcessRequest(context)
    End Sub
End Class
End Namespace
