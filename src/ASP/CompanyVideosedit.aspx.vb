' Renders the edit form for one company video record into a page built on masterpage.master, with
' client-side validation script, a labelled row for each visible field and a hidden key field. The
' constructor loads the shared string resource and file dependency list once per application
' domain. FrameworkInitialize then points the page at that resource and builds the control tree,
' whose "Content" template hands rendering to __RenderContent. __RenderContent interleaves fixed
' markup chunks from the resource with values read from the CompanyVideos field objects and
' Language phrases, so the field objects must be filled in before rendering starts.
Imports System.Collections.Specialized
Imports System.Web.UI

Namespace ASP

    ''' <summary>
    ''' Page class served at ~/admin/CompanyVideosedit.aspx; it adds markup output and build wiring
    ''' to the inherited CompanyVideosedit logic.
    ''' </summary>
    <System.Runtime.CompilerServices.CompilerGlobalScope()>
    Public Class CompanyVideosedit
        Inherits Global.CompanyVideosedit

        ''' <summary>
        ''' These three fields are Shared, so they are filled by the first instance only and then
        ''' reused by every later request for this page.
        ''' </summary>
        Private Shared __initialized As Boolean
        ''' <summary>
        ''' Holds the resource whose byte ranges WriteUTF8ResourceString copies out during
        ''' rendering; FrameworkInitialize hands it to SetStringResourcePointer.
        ''' </summary>
        Private Shared __stringResource As Object
        ''' <summary>
        ''' Wrapped list of the files this page depends on, added to each instance in
        ''' FrameworkInitialize.
        ''' </summary>
        Private Shared __fileDependencies As Object

        <System.Diagnostics.DebuggerNonUserCode()>
        Public Sub New()
            ' Set on every instance, before the one-time block, so each page object knows its own
            ' virtual path.
            Me.AppRelativeVirtualPath = "~/admin/CompanyVideosedit.aspx"
            If Not __initialized Then
                __stringResource = Me.ReadStringResource()
                ' A VB bound of 5 gives six slots, indexes 0 to 5, one for each path below.
                Dim dependencies(5) As String
                dependencies(0) = "~/admin/CompanyVideosedit.aspx"
                dependencies(1) = "~/admin/ewmenu.ascx"
                dependencies(2) = "~/admin/ewmenu.ascx.vb"
                dependencies(3) = "~/admin/masterpage.master"
                dependencies(4) = "~/admin/masterpage.master.vb"
                dependencies(5) = "~/admin/CompanyVideosedit.aspx.vb"
                __fileDependencies = Me.GetWrappedFileDependencies(dependencies)
                ' Set last, so a constructor that throws before this point leaves the flag False
                ' and the next instance retries the loading.
                __initialized = True
            End If
            ' Runs on every construction, not only the first, so each request sets the server
            ' script timeout to this value.
            Me.Server.ScriptTimeout = 30000000
        End Sub

        <System.Diagnostics.DebuggerNonUserCode()>
        Private Sub __BuildControlContent(ByVal __ctrl As Control)
            ' Rendering of the content placeholder goes straight to __RenderContent instead of
            ' through child controls.
            __ctrl.SetRenderMethodDelegate(New RenderMethod(AddressOf __RenderContent))
        End Sub

        ''' <summary>
        ''' Writes the whole form in one pass; parameterContainer is never read, and all data comes
        ''' from the CompanyVideos field objects and Language.
        ''' </summary>
        Private Sub __RenderContent(ByVal __w As HtmlTextWriter, ByVal parameterContainer As Control)
            ' Each WriteUTF8ResourceString call copies a fixed offset and length from the page's
            ' string resource, and the Write calls between them fill in the gaps with live values.
            Me.WriteUTF8ResourceString(__w, 2892, 842, True)
            ' Each caption goes through ew_JsEncode2 because it lands inside a JavaScript string
            ' literal; the next Write closes that literal with "); and starts the required-field
            ' check for the next input, whose name is "x" plus infix plus the field name.
            __w.Write(AspNetMaker9_Travel_System_Centralized.ew_JsEncode2(CompanyVideos.CompanyID.FldCaption))
            __w.Write(""");" & vbCrLf & vbTab & vbTab & "elm = fobj.elements[""x"" + infix + ""_TypeID""];" & vbCrLf & vbTab & vbTab & "if (elm && !ew_HasValue(elm))" & vbCrLf & vbTab & vbTab & vbTab & "return ew_OnError(this, elm, ewLanguage.Phrase(""EnterRequiredField"") + "" - ")
            __w.Write(AspNetMaker9_Travel_System_Centralized.ew_JsEncode2(CompanyVideos.TypeID.FldCaption))
            __w.Write(""");" & vbCrLf & vbTab & vbTab & "elm = fobj.elements[""x"" + infix + ""_LanguageID""];" & vbCrLf & vbTab & vbTab & "if (elm && !ew_HasValue(elm))" & vbCrLf & vbTab & vbTab & vbTab & "return ew_OnError(this, elm, ewLanguage.Phrase(""EnterRequiredField"") + "" - ")
            __w.Write(AspNetMaker9_Travel_System_Centralized.ew_JsEncode2(CompanyVideos.LanguageID.FldCaption))
            __w.Write(""");" & vbCrLf & vbTab & vbTab & "elm = fobj.elements[""x"" + infix + ""_VideoURL""];" & vbCrLf & vbTab & vbTab & "if (elm && !ew_HasValue(elm))" & vbCrLf & vbTab & vbTab & vbTab & "return ew_OnError(this, elm, ewLanguage.Phrase(""EnterRequiredField"") + "" - ")
            __w.Write(AspNetMaker9_Travel_System_Centralized.ew_JsEncode2(CompanyVideos.VideoURL.FldCaption))
            __w.Write(""");" & vbCrLf & vbTab & vbTab & "elm = fobj.elements[""x"" + infix + ""_Sort""];" & vbCrLf & vbTab & vbTab & "if (elm && !ew_HasValue(elm))" & vbCrLf & vbTab & vbTab & vbTab & "return ew_OnError(this, elm, ewLanguage.Phrase(""EnterRequiredField"") + "" - ")
            __w.Write(AspNetMaker9_Travel_System_Centralized.ew_JsEncode2(CompanyVideos.Sort.FldCaption))
            ' Runs after Sort's required check, so an empty Sort reports the required message
            ' first; hidden inputs skip the integer check and fail with Sort's FldErrMsg.
            __w.Write(""");" & vbCrLf & vbTab & vbTab & "elm = fobj.elements[""x"" + infix + ""_Sort""];" & vbCrLf & vbTab & vbTab & "if (elm && elm.type != ""hidden"" && !ew_CheckInteger(elm.value)) // skip hidden field" & vbCrLf & vbTab & vbTab & vbTab & "return ew_OnError(this, elm, """)
            __w.Write(AspNetMaker9_Travel_System_Centralized.ew_JsEncode2(CompanyVideos.Sort.FldErrMsg))
            Me.WriteUTF8ResourceString(__w, 3734, 1114, True)
            ' Switches on the required-field checks written above for the client-side form object.
            __w.Write(vbCrLf & "CompanyVideos_edit.ValidateRequired = true; // uses JavaScript validation" & vbCrLf)
            Me.WriteUTF8ResourceString(__w, 4848, 461, True)
            __w.Write(Language.Phrase("Edit"))
            __w.Write("&nbsp;")
            __w.Write(Language.Phrase("TblTypeTABLE"))
            ' The heading is the Edit phrase, a non-breaking space, the table-type phrase and the
            ' table caption, written back to back.
            __w.Write(CompanyVideos.TableCaption)
            __w.Write("</p>" & vbCrLf & "<p class=""aspnetmaker""><a href=""")
            ' Written without encoding, so ReturnUrl must already be fit to go inside an href
            ' attribute.
            __w.Write(CompanyVideos.ReturnUrl)
            __w.Write(""">")
            __w.Write(Language.Phrase("GoBack"))
            __w.Write("</a></p>" & vbCrLf)
            ' These two calls take no writer, so they produce any header or message output through
            ' their own means between the surrounding chunks.
            CompanyVideos_edit.ShowPageHeader()
            CompanyVideos_edit.ShowMessage()
            Me.WriteUTF8ResourceString(__w, 5309, 448, True)
            ' One loop counter for each of the three drop-down lists below.
            Dim companyIndex, typeIndex, languageIndex As Integer
            ' A field whose Visible is False writes no row at all, so nothing is posted for it.
            If CompanyVideos.CompanyID.Visible Then
                __w.Write(vbCrLf & vbTab & "<tr id=""r_CompanyID""")
                __w.Write(CompanyVideos.RowAttributes)
                __w.Write(">" & vbCrLf & vbTab & vbTab & "<td class=""ewTableHeader"">")
                __w.Write(CompanyVideos.CompanyID.FldCaption)
                __w.Write(Language.Phrase("FieldRequiredIndicator"))
                __w.Write("</td>" & vbCrLf & vbTab & vbTab & "<td")
                __w.Write(CompanyVideos.CompanyID.CellAttributes)
                __w.Write("><span id=""el_CompanyID"">" & vbCrLf & "<select id=""x_CompanyID"" name=""x_CompanyID""")
                __w.Write(CompanyVideos.CompanyID.EditAttributes)
                __w.Write(">" & vbCrLf)
                ' emptywrk, alwrk, odwrk and selwrk are working variables reused by each drop-down
                ' block, so every block resets them before its own loop.
                emptywrk = True
                ' Options are built only when EditValue is an ArrayList; any other value leaves
                ' the select with no options.
                If AspNetMaker9_Travel_System_Centralized.ew_IsArrayList(CompanyVideos.CompanyID.EditValue) Then
                    alwrk = CType(CompanyVideos.CompanyID.EditValue, ArrayList)
                    For companyIndex = 0 To alwrk.Count - 1
                        ' Each list entry is an OrderedDictionary read by position: index 0 is the
                        ' option value and index 1 the visible text.
                        odwrk = CType(alwrk(companyIndex), OrderedDictionary)
                        ' For example, with entries ("3", "Alpha") and ("7", "Beta") and
                        ' CurrentValue 7, only the second option gets selected="selected"; if
                        ' several entries match, each is marked.
                        If AspNetMaker9_Travel_System_Centralized.ew_SameStr(odwrk(0), CompanyVideos.CompanyID.CurrentValue) Then
                            selwrk = " selected=""selected"""
                            emptywrk = False
                        Else
                            selwrk = ""
                        End If
                        __w.Write(vbCrLf & "<option value=""")
                        ' The value goes through ew_HtmlEncode, while the display text on the line
                        ' after next is written as it is.
                        __w.Write(AspNetMaker9_Travel_System_Centralized.ew_HtmlEncode(odwrk(0)))
                        __w.Write("""")
                        __w.Write(selwrk)
                        __w.Write(">" & vbCrLf)
                        __w.Write(odwrk(1))
                        __w.Write(vbCrLf & "</option>" & vbCrLf)
                    Next
                End If
                __w.Write(vbCrLf & "</select>" & vbCrLf & "</span>")
                __w.Write(CompanyVideos.CompanyID.CustomMsg)
                __w.Write("</td>" & vbCrLf & vbTab & "</tr>" & vbCrLf)
            End If
            ' Same pattern as the CompanyID list, driven by TypeID's EditValue and CurrentValue.
            If CompanyVideos.TypeID.Visible Then
                __w.Write(vbCrLf & vbTab & "<tr id=""r_TypeID""")
                __w.Write(CompanyVideos.RowAttributes)
                __w.Write(">" & vbCrLf & vbTab & vbTab & "<td class=""ewTableHeader"">")
                __w.Write(CompanyVideos.TypeID.FldCaption)
                __w.Write(Language.Phrase("FieldRequiredIndicator"))
                __w.Write("</td>" & vbCrLf & vbTab & vbTab & "<td")
                __w.Write(CompanyVideos.TypeID.CellAttributes)
                __w.Write("><span id=""el_TypeID"">" & vbCrLf & "<select id=""x_TypeID"" name=""x_TypeID""")
                __w.Write(CompanyVideos.TypeID.EditAttributes)
                __w.Write(">" & vbCrLf)
                emptywrk = True
                If AspNetMaker9_Travel_System_Centralized.ew_IsArrayList(CompanyVideos.TypeID.EditValue) Then
                    alwrk = CType(CompanyVideos.TypeID.EditValue, ArrayList)
                    For typeIndex = 0 To alwrk.Count - 1
                        odwrk = CType(alwrk(typeIndex), OrderedDictionary)
                        If AspNetMaker9_Travel_System_Centralized.ew_SameStr(odwrk(0), CompanyVideos.TypeID.CurrentValue) Then
                            selwrk = " selected=""selected"""
                            emptywrk = False
                        Else
                            selwrk = ""
                        End If
                        __w.Write(vbCrLf & "<option value=""")
                        __w.Write(AspNetMaker9_Travel_System_Centralized.ew_HtmlEncode(odwrk(0)))
                        __w.Write("""")
                        __w.Write(selwrk)
                        __w.Write(">" & vbCrLf)
                        __w.Write(odwrk(1))
                        __w.Write(vbCrLf & "</option>" & vbCrLf)
                    Next
                End If
                __w.Write(vbCrLf & "</select>" & vbCrLf & "</span>")
                __w.Write(CompanyVideos.TypeID.CustomMsg)
                __w.Write("</td>" & vbCrLf & vbTab & "</tr>" & vbCrLf)
            End If
            ' Same pattern again for LanguageID, with its own loop counter.
            If CompanyVideos.LanguageID.Visible Then
                __w.Write(vbCrLf & vbTab & "<tr id=""r_LanguageID""")
                __w.Write(CompanyVideos.RowAttributes)
                __w.Write(">" & vbCrLf & vbTab & vbTab & "<td class=""ewTableHeader"">")
                __w.Write(CompanyVideos.LanguageID.FldCaption)
                __w.Write(Language.Phrase("FieldRequiredIndicator"))
                __w.Write("</td>" & vbCrLf & vbTab & vbTab & "<td")
                __w.Write(CompanyVideos.LanguageID.CellAttributes)
                __w.Write("><span id=""el_LanguageID"">" & vbCrLf & "<select id=""x_LanguageID"" name=""x_LanguageID""")
                __w.Write(CompanyVideos.LanguageID.EditAttributes)
                __w.Write(">" & vbCrLf)
                emptywrk = True
                If AspNetMaker9_Travel_System_Centralized.ew_IsArrayList(CompanyVideos.LanguageID.EditValue) Then
                    alwrk = CType(CompanyVideos.LanguageID.EditValue, ArrayList)
                    For languageIndex = 0 To alwrk.Count - 1
                        odwrk = CType(alwrk(languageIndex), OrderedDictionary)
                        If AspNetMaker9_Travel_System_Centralized.ew_SameStr(odwrk(0), CompanyVideos.LanguageID.CurrentValue) Then
                            selwrk = " selected=""selected"""
                            emptywrk = False
                        Else
                            selwrk = ""
                        End If
                        __w.Write(vbCrLf & "<option value=""")
                        __w.Write(AspNetMaker9_Travel_System_Centralized.ew_HtmlEncode(odwrk(0)))
                        __w.Write("""")
                        __w.Write(selwrk)
                        __w.Write(">" & vbCrLf)
                        __w.Write(odwrk(1))
                        __w.Write(vbCrLf & "</option>" & vbCrLf)
                    Next
                End If
                __w.Write(vbCrLf & "</select>" & vbCrLf & "</span>")
                __w.Write(CompanyVideos.LanguageID.CustomMsg)
                __w.Write("</td>" & vbCrLf & vbTab & "</tr>" & vbCrLf)
            End If
            ' A plain text box; maxlength 500 limits input length in the browser only.
            If CompanyVideos.VideoURL.Visible Then
                __w.Write(vbCrLf & vbTab & "<tr id=""r_VideoURL""")
                __w.Write(CompanyVideos.RowAttributes)
                __w.Write(">" & vbCrLf & vbTab & vbTab & "<td class=""ewTableHeader"">")
                __w.Write(CompanyVideos.VideoURL.FldCaption)
                __w.Write(Language.Phrase("FieldRequiredIndicator"))
                __w.Write("</td>" & vbCrLf & vbTab & vbTab & "<td")
                __w.Write(CompanyVideos.VideoURL.CellAttributes)
                __w.Write("><span id=""el_VideoURL"">" & vbCrLf & "<input type=""text"" name=""x_VideoURL"" id=""x_VideoURL"" size=""30"" maxlength=""500"" value=""")
                ' EditValue is written straight into the value attribute.
                __w.Write(CompanyVideos.VideoURL.EditValue)
                __w.Write("""")
                __w.Write(CompanyVideos.VideoURL.EditAttributes)
                __w.Write(" />" & vbCrLf & "</span>")
                __w.Write(CompanyVideos.VideoURL.CustomMsg)
                __w.Write("</td>" & vbCrLf & vbTab & "</tr>" & vbCrLf)
            End If
            ' Sort has no maxlength; the client-side script above checks that it is an integer.
            If CompanyVideos.Sort.Visible Then
                __w.Write(vbCrLf & vbTab & "<tr id=""r_Sort""")
                __w.Write(CompanyVideos.RowAttributes)
                __w.Write(">" & vbCrLf & vbTab & vbTab & "<td class=""ewTableHeader"">")
                __w.Write(CompanyVideos.Sort.FldCaption)
                __w.Write(Language.Phrase("FieldRequiredIndicator"))
                __w.Write("</td>" & vbCrLf & vbTab & vbTab & "<td")
                __w.Write(CompanyVideos.Sort.CellAttributes)
                __w.Write("><span id=""el_Sort"">" & vbCrLf & "<input type=""text"" name=""x_Sort"" id=""x_Sort"" size=""30"" value=""")
                __w.Write(CompanyVideos.Sort.EditValue)
                __w.Write("""")
                __w.Write(CompanyVideos.Sort.EditAttributes)
                __w.Write(" />" & vbCrLf & "</span>")
                __w.Write(CompanyVideos.Sort.CustomMsg)
                __w.Write("</td>" & vbCrLf & vbTab & "</tr>" & vbCrLf)
            End If
            ' Show is the only field here with no required indicator and no client-side check.
            If CompanyVideos.Show.Visible Then
                __w.Write(vbCrLf & vbTab & "<tr id=""r_Show""")
                __w.Write(CompanyVideos.RowAttributes)
                __w.Write(">" & vbCrLf & vbTab & vbTab & "<td class=""ewTableHeader"">")
                __w.Write(CompanyVideos.Show.FldCaption)
                __w.Write("</td>" & vbCrLf & vbTab & vbTab & "<td")
                __w.Write(CompanyVideos.Show.CellAttributes)
                __w.Write("><span id=""el_Show"">" & vbCrLf)
                ' The box starts ticked only when CurrentValue matches "1"; any other value,
                ' including empty, leaves it unticked.
                If AspNetMaker9_Travel_System_Centralized.ew_SameStr(CompanyVideos.Show.CurrentValue, "1") Then
                    selwrk = " checked=""checked"""
                Else
                    selwrk = ""
                End If
                ' An unticked checkbox posts no value at all, so the form sends x_Show=1 or
                ' nothing for this field.
                __w.Write(vbCrLf & "<input type=""checkbox"" name=""x_Show"" id=""x_Show"" value=""1""")
                __w.Write(selwrk)
                __w.Write(CompanyVideos.Show.EditAttributes)
                __w.Write(" />" & vbCrLf & "</span>")
                __w.Write(CompanyVideos.Show.CustomMsg)
                __w.Write("</td>" & vbCrLf & vbTab & "</tr>" & vbCrLf)
            End If
            ' The record key travels back in this hidden input, so it is posted even though it is
            ' never shown for editing.
            __w.Write(vbCrLf & "</table>" & vbCrLf & "</div>" & vbCrLf & "</td></tr></table>" & vbCrLf & "<input type=""hidden"" name=""x_CompanyVideosID"" id=""x_CompanyVideosID"" value=""")
            __w.Write(AspNetMaker9_Travel_System_Centralized.ew_HtmlEncode(CompanyVideos.CompanyVideosID.CurrentValue))
            __w.Write(""" />" & vbCrLf & "<p />" & vbCrLf & "<input type=""submit"" name=""btnAction"" id=""btnAction"" value=""")
            ' The submit button's caption is the EditBtn phrase passed through ew_BtnCaption.
            __w.Write(AspNetMaker9_Travel_System_Centralized.ew_BtnCaption(Language.Phrase("EditBtn")))
            __w.Write(""" />" & vbCrLf & "</form>" & vbCrLf)
            ' Called after the form has been closed, so any footer output comes after the submit
            ' button.
            CompanyVideos_edit.ShowPageFooter()
            ' Writes a script block that contains only comments and so does nothing in the
            ' browser.
            __w.Write(vbCrLf & "<script language=""JavaScript"" type=""text/javascript"">" & vbCrLf & "<!--" & vbCrLf & "// Write your table-specific startup script here" & vbCrLf & "// document.write(""page loaded"");" & vbCrLf & "//-->" & vbCrLf & "</script>" & vbCrLf)
        End Sub

        <System.Diagnostics.DebuggerNonUserCode()>
        Private Sub __BuildControlTree(ByVal __ctrl As CompanyVideosedit)
            ' Code page 65001 is UTF-8, matching the UTF-8 resource chunks written during
            ' rendering.
            __ctrl.CodePage = 65001
            __ctrl.MasterPageFile = "masterpage.master"
            ' The culture is set up before the content template is added, so phrases read later
            ' use it.
            Me.InitializeCulture()
            ' The template is registered under the name "Content", so it fills the master page
            ' placeholder with that name.
            Me.AddContentTemplate("Content", New CompiledTemplateBuilder(New BuildTemplateMethod(AddressOf __BuildControlContent)))
            Dim parser As IParserAccessor = __ctrl
            ' The tree gets a single line break literal; all visible output comes from the content
            ' template.
            parser.AddParsedSubObject(New LiteralControl(vbCrLf))
        End Sub

        <System.Diagnostics.DebuggerNonUserCode()>
        Protected Overrides Sub FrameworkInitialize()
            ' The base setup runs first, then the resource pointer is set, so it is in place
            ' before any content is rendered.
            MyBase.FrameworkInitialize()
            Me.SetStringResourcePointer(__stringResource, 0)
            __BuildControlTree(Me)
            ' Adds the six file dependencies loaded by the first constructor to this instance.
            Me.AddWrappedFileDependencies(__fileDependencies)
        End Sub

        <System.Diagnostics.DebuggerNonUserCode()>
        Public Overrides Function GetTypeHashCode() As Integer
            ' A fixed constant that the framework reads to identify this page type.
            Return 736022677
        End Function

        <System.Diagnostics.DebuggerNonUserCode()>
        Public Overrides Sub ProcessRequest(ByVal context As System.Web.HttpContext)
            ' Only passes the request on to the base page handler.
            MyBase.ProcessRequest(context)
        End Sub

    End Class

End Namespace
