' Shows and saves the edit form for one CompanyVideos record. The outer page creates a
' cCompanyVideos_edit object, runs Page_Init for the login and edit-permission checks, then
' Page_Main, and disposes the object on unload. Page_Main takes the record key from the query
' string. On a plain request it loads the row for display (action "I"); when a form carrying
' a_edit is posted, it reads and validates the posted values and writes them through EditRow
' (action "U"). RenderRow then fills each field's edit values, including dropdown lists read from
' lookup tables. Status text is carried between requests in three session entries that ShowMessage
' writes out once and then clears.
Imports System.Data.SqlClient
Imports System.Data.Common
Imports System.Collections.Specialized

Partial Public Class CompanyVideosedit
    Inherits AspNetMaker9_Travel_System_Centralized
    ''' <summary>
    ''' Created anew in Page_Load on each request. Page_Unload disposes it only when it exists.
    ''' </summary>
    Public CompanyVideos_edit As cCompanyVideos_edit

    '
    ' Page_Load
    '
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs)

        ' Page Object
        CompanyVideos_edit = New cCompanyVideos_edit(Me)
        ' Registered as CurrentPage before Page_Init runs, so anything that reads CurrentPage
        ' during init and main processing finds this object.
        CurrentPage = CompanyVideos_edit

        ' Page Init processing
        CompanyVideos_edit.Page_Init()

        ' Page main processing
        Response.Buffer = True
        ew_Header(False)
        ' Runs only after Page_Init has finished. If Page_Init called Page_Terminate with a URL,
        ' Response.Redirect has already ended the response and this line is not reached.
        CompanyVideos_edit.Page_Main()
    End Sub

    '
    ' Page_Unload
    '
    Protected Sub Page_Unload(ByVal sender As Object, ByVal e As System.EventArgs)
        ' Covers a request in which Page_Load never got as far as creating the page object.
        If CompanyVideos_edit IsNot Nothing Then
            CompanyVideos_edit.Dispose()
        End If
    End Sub

    '
    ' CompanyVideos_edit Class
    '
    Public Class cCompanyVideos_edit
        Inherits AspNetMakerPage
        Implements IDisposable
        ''' <summary>
        ''' Scratch fields shared by every lookup in RenderRow. Each lookup reassigns sSqlWrk and
        ''' sFilterWrk and resets sWhereWrk before building its query, so one field's query does not
        ''' carry over into the next.
        ''' </summary>
        Dim RsWrk As ArrayList
        Dim drWrk As DbDataReader
        Dim sSqlWrk As String
        Dim sWhereWrk As String
        Dim sFilterWrk As String
        Dim arwrk() As String
        Dim alwrk As ArrayList
        Dim odwrk As OrderedDictionary
        Dim armultiwrk() As String
        ''' <summary>
        ''' Text that ShowPageHeader and ShowPageFooter wrap in a paragraph. When the text is empty
        ''' after the rendering hook runs, nothing is written.
        ''' </summary>
        Public PageHeader As String = ""
        Public PageFooter As String = ""
        Public DbMasterFilter As String
        Public DbDetailFilter As String

        Public Property Message() As String
            Get
                Return CStr(ew_Session("Travel_System_Centralized_Message"))
            End Get
            Set(ByVal v As String)
                ' The setter adds to the message instead of replacing it: the stored text and the
                ' new value go to ew_AddMessage, and the result is written back. Setting the
                ' message twice in one request therefore keeps both parts.
                Dim sMessage As String = Convert.ToString(ew_Session("Travel_System_Centralized_Message"))
                ew_AddMessage(sMessage, v)
                ew_Session("Travel_System_Centralized_Message") = sMessage
            End Set
        End Property

        Public Property FailureMessage() As String
            Get
                Return CStr(ew_Session("Travel_System_Centralized_Failure_Message"))
            End Get
            Set(ByVal v As String)
                ' Same accumulate-then-store pattern as Message, but kept in a separate session
                ' entry that ShowMessage renders with the error style.
                Dim sMessage As String = Convert.ToString(ew_Session("Travel_System_Centralized_Failure_Message"))
                ew_AddMessage(sMessage, v)
                ew_Session("Travel_System_Centralized_Failure_Message") = sMessage
            End Set
        End Property

        Public Property SuccessMessage() As String
            Get
                Return CStr(ew_Session("Travel_System_Centralized_Success_Message"))
            End Get
            Set(ByVal v As String)
                ' Separate session entry for success text. Page_Main sets it just before
                ' redirecting, so it is shown by whichever page the user lands on.
                Dim sMessage As String = Convert.ToString(ew_Session("Travel_System_Centralized_Success_Message"))
                ew_AddMessage(sMessage, v)
                ew_Session("Travel_System_Centralized_Success_Message") = sMessage
            End Set
        End Property

        ''' <summary>
        ''' Writes the plain, success and failure messages in that order, each in its own paragraph
        ''' with a distinct CSS class. Each session entry is blanked after it is written, so a
        ''' message appears on one page only. Message_Showing receives each text by reference, with
        ''' its type ("", "success" or "failure"), before the emptiness check.
        ''' </summary>
        Public Sub ShowMessage()
            Dim sMessage As String
            sMessage = Message
            Message_Showing(sMessage, "")
            If ew_NotEmpty(sMessage) Then ' Message in Session, display
                ew_Write("<p class=""ewMessage"">" & sMessage & "</p>")
                ew_Session("Travel_System_Centralized_Message") = "" ' Clear message in Session
            End If
            sMessage = SuccessMessage
            Message_Showing(sMessage, "success")
            If ew_NotEmpty(sMessage) Then ' Message in Session, display
                ew_Write("<p class=""ewSuccessMessage"">" & sMessage & "</p>")
                ew_Session("Travel_System_Centralized_Success_Message") = "" ' Clear message in Session
            End If
            sMessage = FailureMessage
            Message_Showing(sMessage, "failure")
            If ew_NotEmpty(sMessage) Then ' Message in Session, display
                ew_Write("<p class=""ewErrorMessage"">" & sMessage & "</p>")
                ew_Session("Travel_System_Centralized_Failure_Message") = "" ' Clear message in Session
            End If
        End Sub

        ''' <summary>
        ''' Builds the current page followed by "?". When tokens are on, "t=", TableVar and "&amp;"
        ''' are appended, so callers can add further parameters straight after. With tokens off the
        ''' result is just the page name and "?".
        ''' </summary>
        Public ReadOnly Property PageUrl() As String
            Get
                Dim sPageUrl As String = ew_CurrentPage() & "?"
                If CompanyVideos.UseTokenInUrl Then sPageUrl &= "t=" & CompanyVideos.TableVar & "&"
                Return sPageUrl
            End Get
        End Property

        ''' <summary>
        ''' Page_DataRendering gets the header by reference before the emptiness check.
        ''' ShowPageFooter below does the same with Page_DataRendered.
        ''' </summary>
        Public Sub ShowPageHeader()
            Dim sHeader As String = PageHeader
            Page_DataRendering(sHeader)
            If ew_NotEmpty(sHeader) Then ' Header exists, display
                ew_Write("<p class=""aspnetmaker"">" & sHeader & "</p>")
            End If
        End Sub

        Public Sub ShowPageFooter()
            Dim sFooter As String = PageFooter
            Page_DataRendered(sFooter)
            If ew_NotEmpty(sFooter) Then ' Footer exists, display
                ew_Write("<p class=""aspnetmaker"">" & sFooter & "</p>")
            End If
        End Sub

        ' Validate page request
        Public Function IsPageRequest() As Boolean
            ' With tokens off, every request is accepted. With tokens on, the "t" value must equal
            ' TableVar. If neither the posted form nor the query string carries "t", the result is
            ' False.
            If CompanyVideos.UseTokenInUrl Then
                Dim bValidRequest As Boolean = False
                If ObjForm IsNot Nothing Then
                    bValidRequest = (CompanyVideos.TableVar = ObjForm.GetValue("t"))
                End If
                ' A non-empty query-string "t" is checked after the posted one and replaces its
                ' result. A request whose form token matches but whose query token differs is
                ' therefore rejected.
                If ew_Get("t") <> "" Then
                    bValidRequest = (CompanyVideos.TableVar = ew_Get("t"))
                End If
                Return bValidRequest
            Else
                Return True
            End If
        End Function

        ''' <summary>
        ''' Casts the stored parent page back to the concrete page class.
        ''' </summary>
        Public ReadOnly Property AspNetPage() As CompanyVideosedit
            Get
                Return CType(m_ParentPage, CompanyVideosedit)
            End Get
        End Property

        ''' <summary>
        ''' These shadowed properties forward to ParentPage, so the table objects live on the page
        ''' and are shared with anything else holding that page. Assigning one replaces the page's
        ''' instance.
        ''' </summary>
        Public Shadows Property CompanyVideos() As cCompanyVideos
            Get
                Return ParentPage.CompanyVideos
            End Get
            Set(ByVal v As cCompanyVideos)
                ParentPage.CompanyVideos = v
            End Set
        End Property

        Public Shadows Property Users() As cUsers
            Get
                Return ParentPage.Users
            End Get
            Set(ByVal v As cUsers)
                ParentPage.Users = v
            End Set
        End Property

        '
        ' Page class constructor
        '
        Public Sub New(ByRef APage As AspNetMaker9_Travel_System_Centralized)
            ' Identifies this page object as the "edit" page for CompanyVideos before the shared
            ' objects are set up below.
            m_ParentPage = APage
            m_Page = Me
            m_PageID = "edit"
            m_PageObjName = "CompanyVideos_edit"
            m_PageObjTypeName = "cCompanyVideos_edit"

            ' Initialize table object
            If Language Is Nothing Then
                ' Language, the table objects and Conn are each created only when the parent page
                ' has none yet.
                Language = New cLanguage(Me)
            End If
            If CompanyVideos Is Nothing Then
                CompanyVideos = New cCompanyVideos(Me)
            End If
            If Users Is Nothing Then
                Users = New cUsers(Me)
            End If

            ' Table name
            m_TableName = "CompanyVideos"
            ' m_Table and CurrentTable both point at the shared CompanyVideos object. TableName,
            ' set just above, is what Page_Init uses to load permissions.
            m_Table = CompanyVideos
            CurrentTable = CompanyVideos

            ' Initialize other table object
            If Conn Is Nothing Then
                Conn = New cConnection
            End If

        End Sub

        Public Sub Page_Init()

            ' The order matters: security object, auto-login attempt, login check, permission
            ' load, edit-permission check, user ID load, and only then the form object and the
            ' load hooks.
            Security = New cAdvancedSecurity(Me) ' Initialize security object

            ' Auto login
            If Not Security.IsLoggedIn() Then
                Security.AutoLogin()
            End If

            ' Check if logged in
            If Not Security.IsLoggedIn() Then
                ' Records the current address before going to login.aspx. Because Page_Terminate
                ' redirects, the rest of Page_Init does not run for users who are not logged in.
                Security.SaveLastUrl()
                Page_Terminate("login.aspx")
            End If
            ' Permissions for TableName are loaded between the Loading and Loaded hooks, which
            ' frame the load in that order.
            Security.TablePermission_Loading()
            Security.LoadCurrentUserLevel(TableName)
            Security.TablePermission_Loaded()

            ' Check if logged in
            If Not Security.IsLoggedIn() Then
                ' Login is checked a second time after the user level has been loaded.
                Security.SaveLastUrl()
                Page_Terminate("login.aspx")
            End If

            ' Check permission
            If Not Security.CanEdit Then
                ' Logged-in users without edit permission are sent back to the list page instead
                ' of login.
                Security.SaveLastUrl()
                Page_Terminate("CompanyVideoslist.aspx")
            End If
            Security.UserID_Loading()
            ' LoadUserID runs only for a logged-in user. The surrounding hooks run either way.
            If Security.IsLoggedIn() Then Security.LoadUserID()
            Security.UserID_Loaded()

            ' Create form object
            ObjForm = New cFormObj
            ' ObjForm is created before Page_Loading and the Page_Load hook, so both can read
            ' posted values.
            ParentPage.Page_Loading()
            Page_Load()
        End Sub

        '
        ' Page class destructor
        '
        Public Sub Dispose() Implements IDisposable.Dispose
            ' Runs the full cleanup through Page_Terminate with an empty URL, so no redirect
            ' happens.
            Page_Terminate("")
        End Sub

        '
        ' Page_Terminate
        '
        Public Sub Page_Terminate(ByVal url As String)
            ' Order: unload hooks first, then Page_Redirecting (which gets the URL by reference),
            ' then the connection and table objects are disposed, and only then the redirect.
            Page_Unload()
            ParentPage.Page_Unloaded()
            Page_Redirecting(url)

            ' Clean up connection object
            Conn.Dispose()
            CompanyVideos.Dispose()
            Users.Dispose()

            ' Go to url if provided
            If ew_NotEmpty(url) Then
                ' Clearing the buffered output before Redirect keeps any partly rendered page from
                ' reaching the browser. Redirect with one argument also ends the response, so code
                ' after any Page_Terminate call with a URL does not run.
                System.Web.HttpContext.Current.Response.Clear()
                System.Web.HttpContext.Current.Response.Redirect(url)
            End If
        End Sub

        ' Page main
        Public Sub Page_Main()

            ' Load key from QueryString
            If ew_Get("CompanyVideosID") <> "" Then
                ' The key comes from the query string on both display and postback. If it is
                ' missing, the key check further down sends the user to the list page.
                CompanyVideos.CompanyVideosID.QueryStringValue = ew_Get("CompanyVideosID") ' Get from QueryString
            End If

            ' Process form if post back
            If ObjForm.GetValue("a_edit") <> "" Then
                ' The posted a_edit value becomes the action code; "U" selects the update branch
                ' below.
                CompanyVideos.CurrentAction = CStr(ObjForm.GetValue("a_edit")) ' Get action
                LoadFormValues() ' Get form values
                If Not ValidateForm() Then
                    ' After a validation failure the action is cleared, so the Select below
                    ' matches neither case. The form is rendered again with the posted values
                    ' restored, and gsFormError is shown as the failure message.
                    CompanyVideos.CurrentAction = "" ' Form error, reset action
                    FailureMessage = gsFormError
                    CompanyVideos.EventCancelled = True
                    RestoreFormValues()
                End If
            Else
                ' A request without a_edit always just displays the stored record.
                CompanyVideos.CurrentAction = "I" ' Display record
            End If

            ' Check if valid key
            If ew_Empty(CompanyVideos.CompanyVideosID.CurrentValue) Then Page_Terminate("CompanyVideoslist.aspx") ' Invalid key, exit

            ' Perform action based on action code
            Dim sReturnUrl As String
            ' Only "I" and "U" are handled. Any other posted action code falls through to
            ' rendering without loading or saving.
            Select Case CompanyVideos.CurrentAction
                Case "I" ' Get a record to display
                    ' LoadRow returns False both when no row matches and when the query fails. The
                    ' NoRecord text survives the redirect because it is kept in session.
                    If Not LoadRow() Then ' Load record based on key
                        FailureMessage = Language.Phrase("NoRecord") ' No record found
                        Page_Terminate("CompanyVideoslist.aspx") ' No matching record, return to list
                    End If
                Case "U" ' Edit
                    ' Set before EditRow so the flag is already in place when the update runs.
                    CompanyVideos.SendEmail = True ' Send email on update success
                    If EditRow() Then ' Update record based on key
                        SuccessMessage = Language.Phrase("UpdateSuccess") ' Update success
                        ' On success the user is sent to the table's ReturnUrl, and the success
                        ' text waits in session for that page.
                        sReturnUrl = CompanyVideos.ReturnUrl
                        Page_Terminate(sReturnUrl) ' Return to caller
                    Else
                        ' EditRow has already set FailureMessage. Restoring the posted values
                        ' keeps the user's edits on the re-rendered form.
                        CompanyVideos.EventCancelled = True ' Event cancelled
                        RestoreFormValues() ' Restore form values if update failed
                    End If
            End Select

            ' Render the record
            CompanyVideos.RowType = 3 ' Render as EDIT
            ' RowType 3 selects the edit branch in RenderRow. Attributes are reset first so values
            ' from an earlier render do not remain.
            CompanyVideos.ResetAttrs()
            RenderRow()
        End Sub

        '
        ' Get upload files
        '
        Public Sub GetUploadFiles()
            ' Saves the form's current Index, reads a_confirm at index 0, then puts the saved
            ' Index back, so callers see the form position unchanged.
            Dim nindex As Integer = Me.ObjForm.Index
            Me.ObjForm.Index = 0
            Dim bValidUpload As Boolean = ew_NotEmpty(ObjForm.GetValue("a_confirm"))
            Me.ObjForm.Index = nindex
        End Sub

        ' Load form values
        Public Sub LoadFormValues()

            ' Load from form
            If Not CompanyVideos.CompanyID.FldIsDetailKey Then
                ' Fields marked as a detail key are skipped, so a value fixed as a detail key is
                ' not overwritten by posted data. The same guard repeats for each field.
                CompanyVideos.CompanyID.FormValue = ObjForm.GetValue("x_CompanyID")
            End If
            If Not CompanyVideos.TypeID.FldIsDetailKey Then
                CompanyVideos.TypeID.FormValue = ObjForm.GetValue("x_TypeID")
            End If
            If Not CompanyVideos.LanguageID.FldIsDetailKey Then
                CompanyVideos.LanguageID.FormValue = ObjForm.GetValue("x_LanguageID")
            End If
            If Not CompanyVideos.VideoURL.FldIsDetailKey Then
                CompanyVideos.VideoURL.FormValue = ObjForm.GetValue("x_VideoURL")
            End If
            If Not CompanyVideos.Sort.FldIsDetailKey Then
                CompanyVideos.Sort.FormValue = ObjForm.GetValue("x_Sort")
            End If
            If Not CompanyVideos.Show.FldIsDetailKey Then
                CompanyVideos.Show.FormValue = ObjForm.GetValue("x_Show")
            End If
            If Not CompanyVideos.UserID_Add.FldIsDetailKey Then
                CompanyVideos.UserID_Add.FormValue = ObjForm.GetValue("x_UserID_Add")
            End If
            If Not CompanyVideos.Date_Add.FldIsDetailKey Then
                CompanyVideos.Date_Add.FormValue = ObjForm.GetValue("x_Date_Add")
                ' The date is unformatted with code 11 only when the form actually posted the
                ' field, so an absent field is left untouched.
                If ObjForm.HasValue("x_Date_Add") Then CompanyVideos.Date_Add.CurrentValue = ew_UnformatDateTime(CompanyVideos.Date_Add.CurrentValue, 11)
            End If
            If Not CompanyVideos.UserID_Edit.FldIsDetailKey Then
                CompanyVideos.UserID_Edit.FormValue = ObjForm.GetValue("x_UserID_Edit")
            End If
            If Not CompanyVideos.Date_Edit.FldIsDetailKey Then
                CompanyVideos.Date_Edit.FormValue = ObjForm.GetValue("x_Date_Edit")
                If ObjForm.HasValue("x_Date_Edit") Then CompanyVideos.Date_Edit.CurrentValue = ew_UnformatDateTime(CompanyVideos.Date_Edit.CurrentValue, 11)
            End If
            If Not CompanyVideos.CompanyVideosID.FldIsDetailKey Then
                ' The key is also read from a hidden posted field, after the query-string value
                ' was set in Page_Main.
                CompanyVideos.CompanyVideosID.FormValue = ObjForm.GetValue("x_CompanyVideosID")
            End If
        End Sub

        ' Restore form values
        Public Sub RestoreFormValues()
            ' The stored row is loaded first. Each field's CurrentValue is then replaced by its
            ' posted FormValue, so the form shows what the user typed rather than what the
            ' database holds.
            LoadRow()
            CompanyVideos.CompanyID.CurrentValue = CompanyVideos.CompanyID.FormValue
            CompanyVideos.TypeID.CurrentValue = CompanyVideos.TypeID.FormValue
            CompanyVideos.LanguageID.CurrentValue = CompanyVideos.LanguageID.FormValue
            CompanyVideos.VideoURL.CurrentValue = CompanyVideos.VideoURL.FormValue
            CompanyVideos.Sort.CurrentValue = CompanyVideos.Sort.FormValue
            CompanyVideos.Show.CurrentValue = CompanyVideos.Show.FormValue
            CompanyVideos.UserID_Add.CurrentValue = CompanyVideos.UserID_Add.FormValue
            CompanyVideos.Date_Add.CurrentValue = CompanyVideos.Date_Add.FormValue
            ' The dates are unformatted with the same code 11 used in LoadFormValues and in the
            ' display formatting in RenderRow.
            CompanyVideos.Date_Add.CurrentValue = ew_UnformatDateTime(CompanyVideos.Date_Add.CurrentValue, 11)
            CompanyVideos.UserID_Edit.CurrentValue = CompanyVideos.UserID_Edit.FormValue
            CompanyVideos.Date_Edit.CurrentValue = CompanyVideos.Date_Edit.FormValue
            CompanyVideos.Date_Edit.CurrentValue = ew_UnformatDateTime(CompanyVideos.Date_Edit.CurrentValue, 11)
            CompanyVideos.CompanyVideosID.CurrentValue = CompanyVideos.CompanyVideosID.FormValue
        End Sub

        ' Load row based on key values
        Public Function LoadRow() As Boolean
            Dim dr As SqlDataReader = Nothing
            ' KeyFilter is built from the key values already set on the table, so the key must be
            ' set before LoadRow is called.
            Dim sFilter As String = CompanyVideos.KeyFilter

            ' Call Row Selecting event
            CompanyVideos.Row_Selecting(sFilter)
            ' The filter is applied only after Row_Selecting has seen it.
            CompanyVideos.CurrentFilter = sFilter
            Dim sSql As String = CompanyVideos.SQL
            Try
                ' The Finally block closes the temporary reader on every path, including the
                ' Return True inside the Try.
                dr = Conn.GetTempDataReader(sSql)
                If dr.Read() Then
                    LoadRowValues(dr) ' Load row values
                    Return True
                End If
            Catch ex As Exception
                ' A query error is reported to the caller exactly like a missing row: both return
                ' False.
                Return False
            Finally
                Conn.CloseTempDataReader()
            End Try
            Return False
        End Function

        ' Load row values from reader
        Public Sub LoadRowValues(ByRef dr As SqlDataReader)
            ' A null reader leaves every field value as it was.
            If dr Is Nothing Then Exit Sub

            ' Call Row Selected event
            Dim row As OrderedDictionary = Conn.GetRow(dr)
            ' Row_Selected sees the whole row dictionary before the values are copied into the
            ' fields.
            CompanyVideos.Row_Selected(row)
            CompanyVideos.CompanyVideosID.DbValue = row("CompanyVideosID")
            CompanyVideos.CompanyID.DbValue = row("CompanyID")
            CompanyVideos.TypeID.DbValue = row("TypeID")
            CompanyVideos.LanguageID.DbValue = row("LanguageID")
            CompanyVideos.VideoURL.DbValue = row("VideoURL")
            CompanyVideos.Sort.DbValue = row("Sort")
            ' Show is normalized to the strings "1" and "0". For example, a true stored value
            ' becomes "1", which RenderRow compares against and EditRow turns back into a Boolean
            ' with ew_ConvertToBool.
            CompanyVideos.Show.DbValue = IIf(ew_ConvertToBool(row("Show")), "1", "0")
            CompanyVideos.UserID_Add.DbValue = row("UserID_Add")
            CompanyVideos.Date_Add.DbValue = row("Date_Add")
            CompanyVideos.UserID_Edit.DbValue = row("UserID_Edit")
            CompanyVideos.Date_Edit.DbValue = row("Date_Edit")
        End Sub

        '
        ' Render row values based on field settings
        '
        Public Sub RenderRow()

            ' Call Row_Rendering event
            CompanyVideos.Row_Rendering()

            '
            '  View  Row
            '
            If CompanyVideos.RowType = 1 Then ' View row

                ' CompanyID
                If ew_NotEmpty(CompanyVideos.CompanyID.CurrentValue) Then
                    ' View branch: the stored ID, passed through ew_AdjustSql, becomes the filter
                    ' for finding its display name in the lookup table.
                    sFilterWrk = "[CompanyID] = " & ew_AdjustSql(CompanyVideos.CompanyID.CurrentValue) & ""
                    sSqlWrk = "SELECT [Name_Unused] FROM [dbo].[Company]"
                    sWhereWrk = ""
                    ' Company lookups are limited to CompanyID >= 0, both here and in the edit
                    ' dropdown below.
                    sLookupTblFilter = "[CompanyID] >= 0"
                    If ew_NotEmpty(sLookupTblFilter) Then
                        If sWhereWrk <> "" Then sWhereWrk &= " AND "
                        sWhereWrk &= "(" & sLookupTblFilter & ")"
                    End If
                    If sFilterWrk <> "" Then
                        If sWhereWrk <> "" Then sWhereWrk &= " AND "
                        sWhereWrk &= "(" & sFilterWrk & ")"
                    End If
                    If sWhereWrk <> "" Then sSqlWrk &= " WHERE " & sWhereWrk
                    sSqlWrk &= " ORDER BY [Name_Unused] Asc"
                    drWrk = Conn.GetTempDataReader(sSqlWrk)
                    ' The first matching row's name is shown. When there is no match the raw ID is
                    ' shown instead, and an empty ID gives DBNull.
                    If drWrk.Read() Then
                        CompanyVideos.CompanyID.ViewValue = drWrk("Name_Unused")
                    Else
                        CompanyVideos.CompanyID.ViewValue = CompanyVideos.CompanyID.CurrentValue
                    End If
                    Conn.CloseTempDataReader()
                Else
                    CompanyVideos.CompanyID.ViewValue = DBNull.Value
                End If
                CompanyVideos.CompanyID.ViewCustomAttributes = ""

                ' TypeID
                If ew_NotEmpty(CompanyVideos.TypeID.CurrentValue) Then
                    sFilterWrk = "[TypeID] = " & ew_AdjustSql(CompanyVideos.TypeID.CurrentValue) & ""
                    ' Same pattern for the type name, but without ORDER BY or an extra lookup
                    ' filter.
                    sSqlWrk = "SELECT [TypeName] FROM [dbo].[CompanyVideosType]"
                    sWhereWrk = ""
                    If sFilterWrk <> "" Then
                        If sWhereWrk <> "" Then sWhereWrk &= " AND "
                        sWhereWrk &= "(" & sFilterWrk & ")"
                    End If
                    If sWhereWrk <> "" Then sSqlWrk &= " WHERE " & sWhereWrk
                    drWrk = Conn.GetTempDataReader(sSqlWrk)
                    If drWrk.Read() Then
                        CompanyVideos.TypeID.ViewValue = drWrk("TypeName")
                    Else
                        CompanyVideos.TypeID.ViewValue = CompanyVideos.TypeID.CurrentValue
                    End If
                    Conn.CloseTempDataReader()
                Else
                    CompanyVideos.TypeID.ViewValue = DBNull.Value
                End If
                CompanyVideos.TypeID.ViewCustomAttributes = ""

                ' LanguageID
                If ew_NotEmpty(CompanyVideos.LanguageID.CurrentValue) Then
                    sFilterWrk = "[LanguageID] = " & ew_AdjustSql(CompanyVideos.LanguageID.CurrentValue) & ""
                    sSqlWrk = "SELECT [LanguageName] FROM [dbo].[Language]"
                    sWhereWrk = ""
                    If sFilterWrk <> "" Then
                        If sWhereWrk <> "" Then sWhereWrk &= " AND "
                        sWhereWrk &= "(" & sFilterWrk & ")"
                    End If
                    If sWhereWrk <> "" Then sSqlWrk &= " WHERE " & sWhereWrk
                    sSqlWrk &= " ORDER BY [LanguageName] Asc"
                    drWrk = Conn.GetTempDataReader(sSqlWrk)
                    If drWrk.Read() Then
                        CompanyVideos.LanguageID.ViewValue = drWrk("LanguageName")
                    Else
                        CompanyVideos.LanguageID.ViewValue = CompanyVideos.LanguageID.CurrentValue
                    End If
                    Conn.CloseTempDataReader()
                Else
                    CompanyVideos.LanguageID.ViewValue = DBNull.Value
                End If
                CompanyVideos.LanguageID.ViewCustomAttributes = ""

                ' VideoURL
                CompanyVideos.VideoURL.ViewValue = CompanyVideos.VideoURL.CurrentValue
                CompanyVideos.VideoURL.ViewCustomAttributes = ""

                ' Sort
                CompanyVideos.Sort.ViewValue = CompanyVideos.Sort.CurrentValue
                CompanyVideos.Sort.ViewCustomAttributes = ""

                ' Show
                If Convert.ToString(CompanyVideos.Show.CurrentValue) = "1" Then
                    ' "1" shows tag caption 1, or "Y" when that caption is empty. Any other value,
                    ' including an empty one, shows caption 2 or "N".
                    CompanyVideos.Show.ViewValue = IIf(CompanyVideos.Show.FldTagCaption(1) <> "", CompanyVideos.Show.FldTagCaption(1), "Y")
                Else
                    CompanyVideos.Show.ViewValue = IIf(CompanyVideos.Show.FldTagCaption(2) <> "", CompanyVideos.Show.FldTagCaption(2), "N")
                End If
                CompanyVideos.Show.ViewCustomAttributes = ""

                ' UserID_Add
                If ew_NotEmpty(CompanyVideos.UserID_Add.CurrentValue) Then
                    ' Both the adding and the editing user IDs are resolved to FullName from the
                    ' Users table, keyed on UserID.
                    sFilterWrk = "[UserID] = " & ew_AdjustSql(CompanyVideos.UserID_Add.CurrentValue) & ""
                    sSqlWrk = "SELECT [FullName] FROM [dbo].[Users]"
                    sWhereWrk = ""
                    If sFilterWrk <> "" Then
                        If sWhereWrk <> "" Then sWhereWrk &= " AND "
                        sWhereWrk &= "(" & sFilterWrk & ")"
                    End If
                    If sWhereWrk <> "" Then sSqlWrk &= " WHERE " & sWhereWrk
                    drWrk = Conn.GetTempDataReader(sSqlWrk)
                    If drWrk.Read() Then
                        CompanyVideos.UserID_Add.ViewValue = drWrk("FullName")
                    Else
                        CompanyVideos.UserID_Add.ViewValue = CompanyVideos.UserID_Add.CurrentValue
                    End If
                    Conn.CloseTempDataReader()
                Else
                    CompanyVideos.UserID_Add.ViewValue = DBNull.Value
                End If
                CompanyVideos.UserID_Add.ViewCustomAttributes = ""

                ' Date_Add
                CompanyVideos.Date_Add.ViewValue = CompanyVideos.Date_Add.CurrentValue
                ' The raw date is copied first and then formatted with code 11 for display.
                CompanyVideos.Date_Add.ViewValue = ew_FormatDateTime(CompanyVideos.Date_Add.ViewValue, 11)
                CompanyVideos.Date_Add.ViewCustomAttributes = ""

                ' UserID_Edit
                If ew_NotEmpty(CompanyVideos.UserID_Edit.CurrentValue) Then
                    sFilterWrk = "[UserID] = " & ew_AdjustSql(CompanyVideos.UserID_Edit.CurrentValue) & ""
                    sSqlWrk = "SELECT [FullName] FROM [dbo].[Users]"
                    sWhereWrk = ""
                    If sFilterWrk <> "" Then
                        If sWhereWrk <> "" Then sWhereWrk &= " AND "
                        sWhereWrk &= "(" & sFilterWrk & ")"
                    End If
                    If sWhereWrk <> "" Then sSqlWrk &= " WHERE " & sWhereWrk
                    drWrk = Conn.GetTempDataReader(sSqlWrk)
                    If drWrk.Read() Then
                        CompanyVideos.UserID_Edit.ViewValue = drWrk("FullName")
                    Else
                        CompanyVideos.UserID_Edit.ViewValue = CompanyVideos.UserID_Edit.CurrentValue
                    End If
                    Conn.CloseTempDataReader()
                Else
                    CompanyVideos.UserID_Edit.ViewValue = DBNull.Value
                End If
                CompanyVideos.UserID_Edit.ViewCustomAttributes = ""

                ' Date_Edit
                CompanyVideos.Date_Edit.ViewValue = CompanyVideos.Date_Edit.CurrentValue
                CompanyVideos.Date_Edit.ViewValue = ew_FormatDateTime(CompanyVideos.Date_Edit.ViewValue, 11)
                CompanyVideos.Date_Edit.ViewCustomAttributes = ""

                ' CompanyID
                CompanyVideos.CompanyID.LinkCustomAttributes = ""
                ' The view branch clears link attributes, href and tooltip on every field, so no
                ' field renders as a link.
                CompanyVideos.CompanyID.HrefValue = ""
                CompanyVideos.CompanyID.TooltipValue = ""

                ' TypeID
                CompanyVideos.TypeID.LinkCustomAttributes = ""
                CompanyVideos.TypeID.HrefValue = ""
                CompanyVideos.TypeID.TooltipValue = ""

                ' LanguageID
                CompanyVideos.LanguageID.LinkCustomAttributes = ""
                CompanyVideos.LanguageID.HrefValue = ""
                CompanyVideos.LanguageID.TooltipValue = ""

                ' VideoURL
                CompanyVideos.VideoURL.LinkCustomAttributes = ""
                CompanyVideos.VideoURL.HrefValue = ""
                CompanyVideos.VideoURL.TooltipValue = ""

                ' Sort
                CompanyVideos.Sort.LinkCustomAttributes = ""
                CompanyVideos.Sort.HrefValue = ""
                CompanyVideos.Sort.TooltipValue = ""

                ' Show
                CompanyVideos.Show.LinkCustomAttributes = ""
                CompanyVideos.Show.HrefValue = ""
                CompanyVideos.Show.TooltipValue = ""

                ' UserID_Add
                CompanyVideos.UserID_Add.LinkCustomAttributes = ""
                CompanyVideos.UserID_Add.HrefValue = ""
                CompanyVideos.UserID_Add.TooltipValue = ""

                ' Date_Add
                CompanyVideos.Date_Add.LinkCustomAttributes = ""
                CompanyVideos.Date_Add.HrefValue = ""
                CompanyVideos.Date_Add.TooltipValue = ""

                ' UserID_Edit
                CompanyVideos.UserID_Edit.LinkCustomAttributes = ""
                CompanyVideos.UserID_Edit.HrefValue = ""
                CompanyVideos.UserID_Edit.TooltipValue = ""

                ' Date_Edit
                CompanyVideos.Date_Edit.LinkCustomAttributes = ""
                CompanyVideos.Date_Edit.HrefValue = ""
                CompanyVideos.Date_Edit.TooltipValue = ""
            ElseIf CompanyVideos.RowType = 3 Then ' Edit row

                ' CompanyID
                CompanyVideos.CompanyID.EditCustomAttributes = "class='Company'"
                ' Edit branch: there is no per-record filter, so the list holds every company with
                ' CompanyID >= 0, sorted by Name_Unused.
                sFilterWrk = ""
                sSqlWrk = "SELECT [CompanyID], [Name_Unused] AS [DispFld], '' AS [Disp2Fld], '' AS [Disp3Fld], '' AS [Disp4Fld], '' AS [SelectFilterFld] FROM [dbo].[Company]"
                sWhereWrk = ""
                sLookupTblFilter = "[CompanyID] >= 0"
                If ew_NotEmpty(sLookupTblFilter) Then
                    If sWhereWrk <> "" Then sWhereWrk &= " AND "
                    sWhereWrk &= "(" & sLookupTblFilter & ")"
                End If
                If sFilterWrk <> "" Then
                    If sWhereWrk <> "" Then sWhereWrk &= " AND "
                    sWhereWrk &= "(" & sFilterWrk & ")"
                End If
                If sWhereWrk <> "" Then sSqlWrk &= " WHERE " & sWhereWrk
                sSqlWrk &= " ORDER BY [Name_Unused] Asc"
                alwrk = Conn.GetRows(sSqlWrk)
                ' A first entry is inserted whose "0" value is empty and whose "1" text is the
                ' PleaseSelect phrase. Choosing it leaves CompanyID empty, which ValidateForm
                ' rejects as a missing required field.
                alwrk.Insert(0, New OrderedDictionary)
                CType(alwrk(0), OrderedDictionary).Add("0", "")
                CType(alwrk(0), OrderedDictionary).Add("1", Language.Phrase("PleaseSelect"))
                CompanyVideos.CompanyID.EditValue = alwrk

                ' TypeID
                CompanyVideos.TypeID.EditCustomAttributes = ""
                sFilterWrk = ""
                ' The type list has no ORDER BY, so its order is whatever the query returns.
                sSqlWrk = "SELECT [TypeID], [TypeName] AS [DispFld], '' AS [Disp2Fld], '' AS [Disp3Fld], '' AS [Disp4Fld], '' AS [SelectFilterFld] FROM [dbo].[CompanyVideosType]"
                sWhereWrk = ""
                If sFilterWrk <> "" Then
                    If sWhereWrk <> "" Then sWhereWrk &= " AND "
                    sWhereWrk &= "(" & sFilterWrk & ")"
                End If
                If sWhereWrk <> "" Then sSqlWrk &= " WHERE " & sWhereWrk
                alwrk = Conn.GetRows(sSqlWrk)
                alwrk.Insert(0, New OrderedDictionary)
                CType(alwrk(0), OrderedDictionary).Add("0", "")
                CType(alwrk(0), OrderedDictionary).Add("1", Language.Phrase("PleaseSelect"))
                CompanyVideos.TypeID.EditValue = alwrk

                ' LanguageID
                CompanyVideos.LanguageID.EditCustomAttributes = ""
                sFilterWrk = ""
                sSqlWrk = "SELECT [LanguageID], [LanguageName] AS [DispFld], '' AS [Disp2Fld], '' AS [Disp3Fld], '' AS [Disp4Fld], '' AS [SelectFilterFld] FROM [dbo].[Language]"
                sWhereWrk = ""
                If sFilterWrk <> "" Then
                    If sWhereWrk <> "" Then sWhereWrk &= " AND "
                    sWhereWrk &= "(" & sFilterWrk & ")"
                End If
                If sWhereWrk <> "" Then sSqlWrk &= " WHERE " & sWhereWrk
                sSqlWrk &= " ORDER BY [LanguageName] Asc"
                alwrk = Conn.GetRows(sSqlWrk)
                alwrk.Insert(0, New OrderedDictionary)
                CType(alwrk(0), OrderedDictionary).Add("0", "")
                CType(alwrk(0), OrderedDictionary).Add("1", Language.Phrase("PleaseSelect"))
                CompanyVideos.LanguageID.EditValue = alwrk

                ' VideoURL
                CompanyVideos.VideoURL.EditCustomAttributes = ""
                ' Free-text values are HTML-encoded before they are placed in the edit input.
                CompanyVideos.VideoURL.EditValue = ew_HtmlEncode(CompanyVideos.VideoURL.CurrentValue)

                ' Sort
                CompanyVideos.Sort.EditCustomAttributes = ""
                CompanyVideos.Sort.EditValue = ew_HtmlEncode(CompanyVideos.Sort.CurrentValue)

                ' Show
                CompanyVideos.Show.EditCustomAttributes = ""
                ' Show's choices are built from two fixed entries, "1" and "0", not from a query.
                ' Their captions fall back to "Yes" and "No" here, whereas the view branch uses
                ' "Y" and "N".
                alwrk = New ArrayList
                odwrk = New OrderedDictionary
                odwrk.Add("0", "1")
                odwrk.Add("1", IIf(ew_NotEmpty(CompanyVideos.Show.FldTagCaption(1)), CompanyVideos.Show.FldTagCaption(1), "Yes"))
                alwrk.Add(odwrk)
                odwrk = New OrderedDictionary
                odwrk.Add("0", "0")
                odwrk.Add("1", IIf(ew_NotEmpty(CompanyVideos.Show.FldTagCaption(2)), CompanyVideos.Show.FldTagCaption(2), "No"))
                alwrk.Add(odwrk)
                CompanyVideos.Show.EditValue = alwrk

                ' Edit refer script
                ' CompanyID

                CompanyVideos.CompanyID.HrefValue = ""

                ' TypeID
                CompanyVideos.TypeID.HrefValue = ""

                ' LanguageID
                CompanyVideos.LanguageID.HrefValue = ""

                ' VideoURL
                CompanyVideos.VideoURL.HrefValue = ""

                ' Sort
                CompanyVideos.Sort.HrefValue = ""

                ' Show
                CompanyVideos.Show.HrefValue = ""

                ' UserID_Add
                CompanyVideos.UserID_Add.HrefValue = ""

                ' Date_Add
                CompanyVideos.Date_Add.HrefValue = ""

                ' UserID_Edit
                CompanyVideos.UserID_Edit.HrefValue = ""

                ' Date_Edit
                CompanyVideos.Date_Edit.HrefValue = ""
            End If
            ' Field titles are set up only for add, edit and search rows, which are types 2, 3 and
            ' 4.
            If CompanyVideos.RowType = 2 OrElse CompanyVideos.RowType = 3 OrElse CompanyVideos.RowType = 4 Then ' Render add, edit or search row
                CompanyVideos.SetupFieldTitles()
            End If

            ' Call Row Rendered event
            If CompanyVideos.RowType <> 6 Then
                ' Row_Rendered is called for every row type except 6.
                CompanyVideos.Row_Rendered()
            End If
        End Sub

        ' Validate form
        Function ValidateForm() As Boolean

            ' Initialize form error message
            gsFormError = ""
            ' Every check runs and adds its message, so the user sees all missing fields at once
            ' rather than only the first.
            If ew_Empty(CompanyVideos.CompanyID.FormValue) Then ew_AddMessage(gsFormError, Language.Phrase("EnterRequiredField") & " - " & CompanyVideos.CompanyID.FldCaption)
            If ew_Empty(CompanyVideos.TypeID.FormValue) Then ew_AddMessage(gsFormError, Language.Phrase("EnterRequiredField") & " - " & CompanyVideos.TypeID.FldCaption)
            If ew_Empty(CompanyVideos.LanguageID.FormValue) Then ew_AddMessage(gsFormError, Language.Phrase("EnterRequiredField") & " - " & CompanyVideos.LanguageID.FldCaption)
            If ew_Empty(CompanyVideos.VideoURL.FormValue) Then ew_AddMessage(gsFormError, Language.Phrase("EnterRequiredField") & " - " & CompanyVideos.VideoURL.FldCaption)
            If ew_Empty(CompanyVideos.Sort.FormValue) Then ew_AddMessage(gsFormError, Language.Phrase("EnterRequiredField") & " - " & CompanyVideos.Sort.FldCaption)
            ' Sort must also pass the integer check. For example, "abc" adds Sort's FldErrMsg.
            If Not ew_CheckInteger(CStr(CompanyVideos.Sort.FormValue)) Then ew_AddMessage(gsFormError, CompanyVideos.Sort.FldErrMsg)

            ' Return validate result
            ValidateForm = ew_Empty(gsFormError)

            ' Call Form Custom Validate event
            Dim sFormCustomError As String = ""
            ' Because of AndAlso, Form_CustomValidate is called only when the built-in checks
            ' passed. Its error text is appended in either case, and stays empty when it was not
            ' called.
            ValidateForm = ValidateForm AndAlso Form_CustomValidate(sFormCustomError)
            ew_AddMessage(gsFormError, sFormCustomError)
            Return ValidateForm
        End Function

        ' Update record based on key values
        Public Function EditRow() As Boolean
            ' rsold holds the row as stored and rsnew holds only the columns to write. Both go to
            ' the Row_Updating and Row_Updated events.
            Dim bEditRow As Boolean = False
            Dim drEdit As SqlDataReader = Nothing
            Dim rsold As OrderedDictionary = Nothing
            Dim rsnew As New OrderedDictionary

            ' Get current row
            Dim sFilter As String = CompanyVideos.KeyFilter
            CompanyVideos.CurrentFilter = sFilter
            Dim sSql As String = CompanyVideos.SQL
            Try
                ' This reader is not the temporary kind, so it is closed explicitly on each exit
                ' path below.
                drEdit = Conn.GetDataReader(sSql)
            Catch ex As Exception
                FailureMessage = ex.Message
                If drEdit IsNot Nothing Then drEdit.Close()
                Return False
            End Try
            ' If the row no longer exists, False is returned without setting a message.
            If Not drEdit.Read() Then
                drEdit.Close()
                Return False
            End If
            Try
                ' Fields marked ReadOnly are handled by SetDbValue through its last argument. Show
                ' is converted to a Boolean before it is stored.
                rsold = Conn.GetRow(drEdit)

                ' CompanyID
                CompanyVideos.CompanyID.SetDbValue(rsnew, CompanyVideos.CompanyID.CurrentValue, System.DBNull.Value, CompanyVideos.CompanyID.ReadOnly)

                ' TypeID
                CompanyVideos.TypeID.SetDbValue(rsnew, CompanyVideos.TypeID.CurrentValue, System.DBNull.Value, CompanyVideos.TypeID.ReadOnly)

                ' LanguageID
                CompanyVideos.LanguageID.SetDbValue(rsnew, CompanyVideos.LanguageID.CurrentValue, System.DBNull.Value, CompanyVideos.LanguageID.ReadOnly)

                ' VideoURL
                CompanyVideos.VideoURL.SetDbValue(rsnew, CompanyVideos.VideoURL.CurrentValue, System.DBNull.Value, CompanyVideos.VideoURL.ReadOnly)

                ' Sort
                CompanyVideos.Sort.SetDbValue(rsnew, CompanyVideos.Sort.CurrentValue, System.DBNull.Value, CompanyVideos.Sort.ReadOnly)

                ' Show
                CompanyVideos.Show.SetDbValue(rsnew, ew_ConvertToBool(CompanyVideos.Show.CurrentValue), System.DBNull.Value, CompanyVideos.Show.ReadOnly)

                ' UserID_Edit
                CompanyVideos.UserID_Edit.DbValue = CurrentUserID()
                ' The editing user is stamped from CurrentUserID, whatever was posted for
                ' UserID_Edit.
                rsnew("UserID_Edit") = CompanyVideos.UserID_Edit.DbValue

                ' Date_Edit
                CompanyVideos.Date_Edit.DbValue = ew_CurrentDateTime()
                ' The edit time is stamped from ew_CurrentDateTime, replacing any posted
                ' Date_Edit.
                rsnew("Date_Edit") = CompanyVideos.Date_Edit.DbValue
            Catch ex As Exception
                FailureMessage = ex.Message
                drEdit.Close()
                Return False
            End Try
            ' The reader is closed before the update so the read is finished before the write
            ' starts.
            drEdit.Close()

            ' Call Row Updating event
            If CompanyVideos.Row_Updating(rsold, rsnew) Then
                Try
                    ' Update must report at least one affected row for the edit to count as a
                    ' success.
                    If rsnew.Count > 0 Then
                        bEditRow = CompanyVideos.Update(rsnew) > 0
                    Else
                        bEditRow = True ' No field to update
                    End If
                Catch ex As Exception
                    FailureMessage = ex.Message
                    Return False
                End Try
            Else
                ' A cancel message set by Row_Updating is shown once and then cleared. Otherwise
                ' the generic UpdateCancelled phrase is used.
                If CompanyVideos.CancelMessage <> "" Then
                    FailureMessage = CompanyVideos.CancelMessage
                    CompanyVideos.CancelMessage = ""
                Else
                    FailureMessage = Language.Phrase("UpdateCancelled")
                End If
                bEditRow = False
            End If
            ' Row_Updated fires only after a successful update, with the same rsold and rsnew that
            ' Row_Updating saw.
            If bEditRow = True Then

                ' Call Row Updated event
                CompanyVideos.Row_Updated(rsold, rsnew)
            End If
            Return bEditRow
        End Function

        '
        ' Page Load event
        '
        Public Sub Page_Load()
        End Sub

        '
        ' Page Unload event
        '
        Public Sub Page_Unload()
        End Sub

        '
        ' Page Redirecting event
        '
        Public Sub Page_Redirecting(ByRef url As String)
        End Sub

        '
        ' Message_Showing event
        ' $type = ''|'success'|'failure'
        '
        Public Sub Message_Showing(ByRef msg As String, ByVal type As String)
        End Sub

        '
        ' Page_DataRendering event
        '
        Public Sub Page_DataRendering(ByRef header As String)
        End Sub

        '
        ' Page_DataRendered event
        '
        Public Sub Page_DataRendered(ByRef footer As String)
        End Sub

        '
        ' Form_CustomValidate event
        '
        Public Function Form_CustomValidate(ByRef CustomError As String) As Boolean

            ' Return error message in CustomError
            Return True
        End Function

    End Class

End Class
