Imports System.Collections.Specialized

Partial Public Class CompanyVideosTypeadd
    Inherits AspNetMaker9_Travel_System_Centralized
    ''' <summary>
    ''' The add-page object built in Page_Load; Page_Unload disposes it only when it exists, so
    ''' unload does nothing if Page_Load never got as far as creating it.
    ''' </summary>
    Public CompanyVideosType_add As cCompanyVideosType_add

    '
    ' Page_Load
    '
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs)

        ' Page Object
        CompanyVideosType_add = New cCompanyVideosType_add(Me)
        ' CurrentPage is pointed at the new object before Page_Init runs, so code that reaches the
        ' page through CurrentPage during initialisation finds this one.
        CurrentPage = CompanyVideosType_add

        ' Page Init processing
        CompanyVideosType_add.Page_Init()

        ' Page main processing
        Response.Buffer = True
        ew_Header(False)
        ' Page_Init must run first: it creates Security and ObjForm, which Page_Main reads, and it
        ' may already have redirected the request to the login or list page.
        CompanyVideosType_add.Page_Main()
    End Sub

    '
    ' Page_Unload
    '
    Protected Sub Page_Unload(ByVal sender As Object, ByVal e As System.EventArgs)
        If CompanyVideosType_add IsNot Nothing Then
            CompanyVideosType_add.Dispose()
        End If
    End Sub

    '
    ' CompanyVideosType_add Class
    '
    Public Class cCompanyVideosType_add
        Inherits AspNetMakerPage
        Implements IDisposable
        Public PageHeader As String = ""
        Public PageFooter As String = ""

        ''' <summary>
        ''' All three message properties keep their text in session under separate keys, so a
        ''' message set before a redirect is still there on the next request. The setter does not
        ''' store v directly: it passes the stored text and v to ew_AddMessage and saves sMessage
        ''' back.
        ''' </summary>
        Public Property Message() As String
            Get
                Return CStr(ew_Session("Travel_System_Centralized_Message"))
            End Get
            Set(ByVal v As String)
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
                Dim sMessage As String = Convert.ToString(ew_Session("Travel_System_Centralized_Success_Message"))
                ew_AddMessage(sMessage, v)
                ew_Session("Travel_System_Centralized_Success_Message") = sMessage
            End Set
        End Property

        ''' <summary>
        ''' Each kind is read, offered to Message_Showing, written with its own CSS class and then
        ''' cleared from session, so it shows once; the order is plain, success, failure.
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
        ''' The header goes through Page_DataRendering first and nothing is printed when it comes
        ''' back empty; the footer below works the same with Page_DataRendered.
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

        ''' <summary>
        ''' The table objects live on the parent page. These Shadows properties read and write
        ''' ParentPage's, so the constructor's Nothing checks reuse objects the parent already holds
        ''' and create new ones only when they are missing.
        ''' </summary>
        Public Shadows Property CompanyVideosType() As cCompanyVideosType
            Get
                Return ParentPage.CompanyVideosType
            End Get
            Set(ByVal v As cCompanyVideosType)
                ParentPage.CompanyVideosType = v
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
            m_ParentPage = APage
            m_Page = Me
            m_PageID = "add"
            m_PageObjName = "CompanyVideosType_add"
            m_PageObjTypeName = "cCompanyVideosType_add"

            ' Initialize table object
            If Language Is Nothing Then
                Language = New cLanguage(Me)
            End If
            If CompanyVideosType Is Nothing Then
                CompanyVideosType = New cCompanyVideosType(Me)
            End If
            If Users Is Nothing Then
                Users = New cUsers(Me)
            End If

            ' Table name
            m_TableName = "CompanyVideosType"
            ' m_Table, CurrentTable and CompanyVideosType all refer to the same object from here
            ' on.
            m_Table = CompanyVideosType
            CurrentTable = CompanyVideosType

            ' Initialize other table object
            If Conn Is Nothing Then
                Conn = New cConnection
            End If
        End Sub

        Public Sub Page_Init()

            Security = New cAdvancedSecurity(Me) ' Initialize security object

            ' Auto login
            If Not Security.IsLoggedIn() Then
                ' Auto login is tried once, and the second IsLoggedIn check decides. On failure
                ' the current URL is saved and Page_Terminate redirects to login.aspx;
                ' Response.Redirect by default ends the response, so the checks below do not run
                ' for that request.
                Security.AutoLogin()
            End If

            ' Check if logged in
            If Not Security.IsLoggedIn() Then
                Security.SaveLastUrl()
                Page_Terminate("login.aspx")
            End If
            Security.TablePermission_Loading()
            ' The permissions for this table are loaded between the two hooks; CanAdd below reads
            ' them, and a user without add rights is sent to the list page.
            Security.LoadCurrentUserLevel(TableName)
            Security.TablePermission_Loaded()

            ' Check permission
            If Not Security.CanAdd Then
                Security.SaveLastUrl()
                Page_Terminate("CompanyVideosTypelist.aspx")
            End If
            Security.UserID_Loading()
            If Security.IsLoggedIn() Then Security.LoadUserID()
            Security.UserID_Loaded()

            ' Create form object
            ObjForm = New cFormObj
            ' ObjForm must exist before Page_Main, which reads a_add and the x_ fields from it;
            ' Page_Load here is this class's own empty hook, called last.
            ParentPage.Page_Loading()
            Page_Load()
        End Sub

        '
        ' Page class destructor
        '
        Public Sub Dispose() Implements IDisposable.Dispose
            ' Dispose goes through Page_Terminate with an empty URL: it runs the unload hooks and
            ' disposes the connection and table objects, but it does not redirect.
            Page_Terminate("")
        End Sub

        '
        ' Page_Terminate
        '
        Public Sub Page_Terminate(ByVal url As String)
            Page_Unload()
            ParentPage.Page_Unloaded()
            ' url is ByVal in this method but passed ByRef to Page_Redirecting, so a URL changed
            ' by that hook is the one redirected to below. The connection and tables are disposed
            ' before the redirect.
            Page_Redirecting(url)

            ' Clean up connection object
            Conn.Dispose()
            CompanyVideosType.Dispose()
            Users.Dispose()

            ' Go to url if provided
            If ew_NotEmpty(url) Then
                System.Web.HttpContext.Current.Response.Clear()
                System.Web.HttpContext.Current.Response.Redirect(url)
            End If
        End Sub

        ' Page main
        Public Sub Page_Main()

            ' Process form if post back
            If ObjForm.GetValue("a_add") <> "" Then
                ' A non-empty a_add marks a post back, and its value becomes the action, for
                ' example "A" for add.
                CompanyVideosType.CurrentAction = ObjForm.GetValue("a_add") ' Get form action
                LoadFormValues() ' Load form values
                ' On a failed check the form is drawn again with what the user typed
                If Not ValidateForm() Then
                    CompanyVideosType.CurrentAction = "I" ' Form error, reset action
                    CompanyVideosType.EventCancelled = True
                    FailureMessage = gsFormError
                End If
            Else
                CompanyVideosType.CurrentAction = "I" ' Display blank record
            End If

            ' Perform action based on action code
            Select Case CompanyVideosType.CurrentAction
                ' Only "A" has a branch; "I" or any other action falls through and the form is
                ' rendered. On success the session success message is set before redirecting to
                ' ReturnUrl, so the next page shows it. On failure AddRow has already set
                ' FailureMessage, and the form is drawn again with the posted values.
                Case "A" ' Add new record
                    If AddRow() Then ' Add successful
                        SuccessMessage = Language.Phrase("AddSuccess") ' Set up success message
                        Page_Terminate(CompanyVideosType.ReturnUrl) ' Return to caller
                    Else
                        CompanyVideosType.EventCancelled = True ' Event cancelled
                    End If
            End Select

            ' Render row based on row type
            CompanyVideosType.RowType = 2 ' Render add type
            CompanyVideosType.ResetAttrs()
            RenderRow()
        End Sub

        ' Load form values
        Public Sub LoadFormValues()
            ' Inputs are named x_ plus the field name, while the action arrives separately in
            ' a_add.
            CompanyVideosType.TypeName.FormValue = ObjForm.GetValue("x_TypeName")
            CompanyVideosType.Sort.FormValue = ObjForm.GetValue("x_Sort")
            CompanyVideosType.Show.FormValue = ObjForm.GetValue("x_Show")
        End Sub

        '
        ' Render row values based on field settings
        '
        Public Sub RenderRow()

            ' Call Row_Rendering event
            CompanyVideosType.Row_Rendering()
            If CompanyVideosType.RowType = 2 Then ' Add row

                ' TypeName
                CompanyVideosType.TypeName.EditCustomAttributes = ""
                ' EditValue is HTML-encoded, so posted text is shown again as text rather than
                ' markup. Show only gets its attributes cleared here and no EditValue.
                CompanyVideosType.TypeName.EditValue = ew_HtmlEncode(CompanyVideosType.TypeName.CurrentValue)

                ' Sort
                CompanyVideosType.Sort.EditCustomAttributes = ""
                CompanyVideosType.Sort.EditValue = ew_HtmlEncode(CompanyVideosType.Sort.CurrentValue)

                ' Show
                CompanyVideosType.Show.EditCustomAttributes = ""
                CompanyVideosType.SetupFieldTitles()
            End If

            ' Call Row Rendered event
            CompanyVideosType.Row_Rendered()
        End Sub

        ' Validate form
        Function ValidateForm() As Boolean

            ' Initialize form error message
            gsFormError = ""
            ' Each failed check appends one message to gsFormError, and the result is True only
            ' when none were added. Example: a blank TypeName and a Sort of "abc" give the
            ' required-field message for TypeName plus Sort's FldErrMsg.
            If ew_Empty(CompanyVideosType.TypeName.FormValue) Then ew_AddMessage(gsFormError, Language.Phrase("EnterRequiredField") & " - " & CompanyVideosType.TypeName.FldCaption)
            If ew_Empty(CompanyVideosType.Sort.FormValue) Then ew_AddMessage(gsFormError, Language.Phrase("EnterRequiredField") & " - " & CompanyVideosType.Sort.FldCaption)
            If Not ew_CheckInteger(CStr(CompanyVideosType.Sort.FormValue)) Then ew_AddMessage(gsFormError, CompanyVideosType.Sort.FldErrMsg)

            ' Return validate result
            ValidateForm = ew_Empty(gsFormError)

            ' Call Form Custom Validate event
            Dim sFormCustomError As String = ""
            ' AndAlso skips Form_CustomValidate when a built-in check has already failed. In that
            ' case sFormCustomError keeps its empty start value, and Page_Main shows gsFormError
            ' as the failure message.
            ValidateForm = ValidateForm AndAlso Form_CustomValidate(sFormCustomError)
            ew_AddMessage(gsFormError, sFormCustomError)
            Return ValidateForm
        End Function

        ' Add record
        Public Function AddRow() As Boolean
            ' The new row is built from the three fields' current values, with Show passed through
            ' ew_ConvertToBool before it is stored.
            Dim rsnew As New OrderedDictionary
            CompanyVideosType.TypeName.SetDbValue(rsnew, CompanyVideosType.TypeName.CurrentValue, System.DBNull.Value, False)
            CompanyVideosType.Sort.SetDbValue(rsnew, CompanyVideosType.Sort.CurrentValue, System.DBNull.Value, False)
            CompanyVideosType.Show.SetDbValue(rsnew, ew_ConvertToBool(CompanyVideosType.Show.CurrentValue), System.DBNull.Value, False)

            ' Call Row Inserting event
            Dim bInsertRow As Boolean = CompanyVideosType.Row_Inserting(rsnew)
            ' Row_Inserting can veto the insert by returning False. Its CancelMessage, if set,
            ' becomes the failure message and is cleared so it does not carry over; otherwise the
            ' generic InsertCancelled phrase is used.
            If bInsertRow Then
                Try
                    ' Success means Insert reported more than zero rows. An exception is not
                    ' rethrown: its message becomes the failure message and the add counts as
                    ' failed.
                    bInsertRow = CompanyVideosType.Insert(rsnew) > 0
                Catch ex As Exception
                    FailureMessage = ex.Message
                    bInsertRow = False
                End Try
            ElseIf CompanyVideosType.CancelMessage <> "" Then
                FailureMessage = CompanyVideosType.CancelMessage
                CompanyVideosType.CancelMessage = ""
            Else
                FailureMessage = Language.Phrase("InsertCancelled")
            End If
            ' Row_Inserted runs only after a successful insert.
            If bInsertRow Then

                ' Call Row Inserted event
                CompanyVideosType.Row_Inserted(rsnew)
            End If
            Return bInsertRow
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
            ' This always returns True, so ValidateForm's result rests on the built-in checks
            ' alone and no custom error is added.
            Return True
        End Function

    End Class

End Class
