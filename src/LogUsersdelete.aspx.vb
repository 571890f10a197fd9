''' <summary>
''' Runs the page that deletes log records chosen by key. The outer page creates the inner page
''' object on load, runs its security checks, and then hands control to Page_Main. Page_Main builds
''' a key filter and, when the form posts the delete action "D", calls DeleteRows. DeleteRows
''' deletes every matching row inside one transaction and then redirects to the return URL. The
''' table, user and language objects and the connection are held on the parent page, so the inner
''' page reads and replaces them through that page, and Page_Terminate disposes them.
''' </summary>
Public Class LogUsersdelete
    Inherits AspNetMaker9_Travel_System_Centralized

    ''' <summary>
    ''' Created fresh on every load and disposed in Page_Unload, so it never carries state from one
    ''' request to the next.
    ''' </summary>
    Public LogUsers_delete As cLogUsers_delete

    '
    ' Page Load event
    '
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs)
        LogUsers_delete = New cLogUsers_delete(Me)
        ' Registering the page object before Page_Init matters, because the security and table
        ' code runs inside Page_Init and may look up the current page.
        CurrentPage = LogUsers_delete
        LogUsers_delete.Page_Init()
        ' Buffering keeps the output on the server, so Page_Terminate can still clear it and
        ' redirect after the page has started to write.
        Response.Buffer = True
        ew_Header(False)

        ' Page Render event (in userpage*.aspx)
        Call LogUsers_delete.Page_Main()
    End Sub

    '
    ' Page Unload event
    '
    Protected Sub Page_Unload(ByVal sender As Object, ByVal e As System.EventArgs)
        ' The check guards against an unload when Page_Load never got as far as creating the page
        ' object.
        If Not LogUsers_delete Is Nothing Then
            LogUsers_delete.Dispose()
        End If
    End Sub

    '
    ' Page class
    '
    Class cLogUsers_delete
        Inherits AspNetMakerPage
        Implements IDisposable

        Private RsWrk As ArrayList
        Private drWrk As System.Data.Common.DbDataReader
        Private sSqlWrk As String
        Private sWhereWrk As String
        Private sFilterWrk As String
        Private arwrk() As String
        Private alwrk As ArrayList
        Private odwrk As System.Collections.Specialized.OrderedDictionary
        Private armultiwrk() As String

        Public PageHeader As String = ""
        Public PageFooter As String = ""

        ' Message
        Public Property Message() As String
            Get
                ' Returns whatever is stored in session, so a message set before a redirect still
                ' shows on the next page until ShowMessage clears it.
                Return ew_Session("Travel_System_Centralized_Message")
            End Get
            Set(ByVal Value As String)
                ' Setting does not simply overwrite the stored text: it reads the stored text
                ' first and passes it to ew_AddMessage together with the new value, then writes
                ' sMsg back to session.
                Dim sMsg As String = Convert.ToString(ew_Session("Travel_System_Centralized_Message"))
                ew_AddMessage(sMsg, Value)
                ew_Session("Travel_System_Centralized_Message") = sMsg
            End Set
        End Property

        ' Failure message
        Public Property FailureMessage() As String
            Get
                Return ew_Session("Travel_System_Centralized_Failure_Message")
            End Get
            Set(ByVal Value As String)
                Dim sMsg As String = Convert.ToString(ew_Session("Travel_System_Centralized_Failure_Message"))
                ew_AddMessage(sMsg, Value)
                ew_Session("Travel_System_Centralized_Failure_Message") = sMsg
            End Set
        End Property

        ' Success message
        Public Property SuccessMessage() As String
            Get
                Return ew_Session("Travel_System_Centralized_Success_Message")
            End Get
            Set(ByVal Value As String)
                Dim sMsg As String = Convert.ToString(ew_Session("Travel_System_Centralized_Success_Message"))
                ew_AddMessage(sMsg, Value)
                ew_Session("Travel_System_Centralized_Success_Message") = sMsg
            End Set
        End Property

        ' Show message
        Public Sub ShowMessage()
            ' Each of the three message kinds follows the same steps. It is read from session and
            ' passed to the Message_Showing hook, which may change it because the hook takes it
            ' ByRef. It is written only if it is not empty, and then cleared so it shows once.
            Dim sMessage As String = Message
            Message_Showing(sMessage, "")
            If ew_NotEmpty(sMessage) Then
                ew_Write("<p class=""ewMessage"">" & sMessage & "</p>")
                ew_Session("Travel_System_Centralized_Message") = "" ' Clear message
            End If
            Dim sSuccessMessage As String = SuccessMessage
            Message_Showing(sSuccessMessage, "success")
            If ew_NotEmpty(sSuccessMessage) Then
                ew_Write("<p class=""ewSuccessMessage"">" & sSuccessMessage & "</p>")
                ew_Session("Travel_System_Centralized_Success_Message") = "" ' Clear message
            End If
            Dim sErrorMessage As String = FailureMessage
            Message_Showing(sErrorMessage, "failure")
            If ew_NotEmpty(sErrorMessage) Then
                ew_Write("<p class=""ewErrorMessage"">" & sErrorMessage & "</p>")
                ew_Session("Travel_System_Centralized_Failure_Message") = "" ' Clear message
            End If
        End Sub

        ' Page URL
        Public ReadOnly Property PageUrl() As String
            Get
                ' Always ends in "?" or "&", so callers can append "name=value" at once. With
                ' tokens on, the result is the current page, then "?t=", the table variable and
                ' "&".
                Dim sUrl As String = ew_CurrentPage() & "?"
                If LogUsers.UseTokenInUrl Then sUrl = sUrl & "t=" & LogUsers.TableVar & "&"
                Return sUrl
            End Get
        End Property

        ' Show Page Header
        Public Sub ShowPageHeader()
            ' Header and footer go through ByRef hooks before output, so a hook can fill or blank
            ' them; an empty result writes nothing.
            Dim sHeader As String = PageHeader
            Page_DataRendering(sHeader)
            If ew_NotEmpty(sHeader) Then ' Header exists, display
                ew_Write("<p class=""aspnetmaker"">" & sHeader & "</p>")
            End If
        End Sub

        ' Show Page Footer
        Public Sub ShowPageFooter()
            Dim sFooter As String = PageFooter
            Page_DataRendered(sFooter)
            If ew_NotEmpty(sFooter) Then ' Footer exists, display
                ew_Write("<p class=""aspnetmaker"">" & sFooter & "</p>")
            End If
        End Sub

        '
        ' Validate page request
        '
        Function IsPageRequest() As Boolean
            ' With tokens on, a "t" in the query string overrides one from the form, and the
            ' request counts only if the token equals the table variable. If neither source has a
            ' "t", the result is False.
            If LogUsers.UseTokenInUrl Then
                Dim bPageRequest As Boolean = False
                If Not ObjForm Is Nothing Then
                    bPageRequest = (LogUsers.TableVar = ObjForm.GetValue("t"))
                End If
                If ew_Get("t") <> "" Then
                    bPageRequest = (LogUsers.TableVar = ew_Get("t"))
                End If
                Return bPageRequest
            Else
                Return True
            End If
        End Function
        Public ReadOnly Property AspNetPage() As LogUsersdelete
            Get
                ' m_ParentPage is set in the constructor, so this is the outer page that created
                ' the object.
                Return CType(m_ParentPage, LogUsersdelete)
            End Get
        End Property
        Public Shadows Property LogUsers() As cLogUsers
            Get
                ' The table object lives on the parent page, so an assignment here replaces the
                ' parent's instance and is seen by everything that goes through the parent.
                Return Me.ParentPage.LogUsers
            End Get
            Set(ByVal Value As cLogUsers)
                Me.ParentPage.LogUsers = Value
            End Set
        End Property
        Public Shadows Property Users() As cUsers
            Get
                Return Me.ParentPage.Users
            End Get
            Set(ByVal Value As cUsers)
                Me.ParentPage.Users = Value
            End Set
        End Property
        '
        ' Page class constructor
        '
        Public Sub New(ByRef APage As AspNetMaker9_Travel_System_Centralized)

            ' Initialize parent and page
            m_ParentPage = APage
            ' m_Page points at this inner object while m_ParentPage holds the outer page; base
            ' members use both.
            m_Page = Me

            ' Initialize
            m_PageID = "delete" ' Page ID
            m_PageObjName = "LogUsers_delete" ' Page object name
            m_PageObjTypeName = "cLogUsers_delete" ' Page object type name

            ' Shared objects are created only when missing, so one already built on the parent
            ' page for this request is reused rather than replaced.
            If Language Is Nothing Then
                Language = New cLanguage(Me)
            End If
            If LogUsers Is Nothing Then
                LogUsers = New cLogUsers(Me)
            End If
            If Users Is Nothing Then
                Users = New cUsers(Me)
            End If

            ' Table name (for backward compatibility)
            m_TableName = "LogUsers"

            ' Table object (for backward compatibility)
            m_Table = LogUsers
            ' CurrentTable is set to the same table object that LogUsers returns, so code that
            ' looks up the current table works on this instance.
            CurrentTable = LogUsers
            ' Open connection to the database
            If Conn Is Nothing Then
                ' The connection is created only if none exists and is disposed in Page_Terminate.
                Conn = New cConnection
            End If
        End Sub

        ' Page_Init event
        Public Sub Page_Init()

            ' Check security
            Security = New cAdvancedSecurity(Me)
            ' The login check runs again after AutoLogin, because AutoLogin may or may not
            ' succeed.
            If Not Security.IsLoggedIn Then
                Call Security.AutoLogin()
            End If
            If Not Security.IsLoggedIn Then
                Call Security.SaveLastUrl()
                ' Response.Redirect with one argument ends the response, so a user who is not
                ' logged in never reaches the permission checks below.
                Call Me.Page_Terminate("login.aspx")
            End If

            ' Check permission
            Security.TablePermission_Loading()
            ' The user level is loaded for this table's name, and CanDelete below depends on it. A
            ' logged-in user without delete rights is sent back to the list page.
            Security.LoadCurrentUserLevel(Me.TableName)
            Security.TablePermission_Loaded()
            If Not Security.IsLoggedIn Then
                Call Security.SaveLastUrl()
                Call Me.Page_Terminate("login.aspx")
            End If
            If Not Security.CanDelete Then
                Security.SaveLastUrl()
                Call Me.Page_Terminate("LogUserslist.aspx")
            End If
            Security.UserID_Loading()
            ' User ID loading runs only for a logged-in user; the events around it run either way.
            If Security.IsLoggedIn Then Security.LoadUserID()
            Security.UserID_Loaded()
            ParentPage.Page_Loading()
            ' The local Page_Load hook runs last, after every security step has passed.
            Page_Load()
        End Sub

        '
        ' Page Unload event
        '
        Public Sub Dispose() Implements IDisposable.Dispose
            ' Disposal runs Page_Terminate with an empty URL, so it cleans up without redirecting.
            Page_Terminate("")
        End Sub

        '
        ' Page Terminate
        '
        Sub Page_Terminate(ByVal url As String)

            ' Page Unload event
            Call Page_Unload()
            ' Order matters here: the hooks run first, Page_Redirecting may still change url
            ' through ByRef, and only then are the connection and tables disposed and the redirect
            ' made.
            ParentPage.Page_Unloaded()
            Page_Redirecting(url)

            ' Close connection
            Conn.Dispose()

            ' Clean up other objects
            LogUsers.Dispose()
            Users.Dispose()

            ' Go to url if specified
            If ew_NotEmpty(url) Then
                ' Clearing the buffered response stops any partial output from going out with the
                ' redirect.
                System.Web.HttpContext.Current.Response.Clear()
                System.Web.HttpContext.Current.Response.Redirect(url)
            End If
        End Sub
        ''' <summary>
        ''' Keys read from the request. The filter in Page_Main is built from the table object's key
        ''' data.
        ''' </summary>
        Public RecKeys As ArrayList
        Public Recordset As SqlClient.SqlDataReader

        '
        ' Page main processing
        '
        Public Sub Page_Main()

            ' Set up Record Key
            RecKeys = LogUsers.GetRecordKeys() ' Load record keys
            ' An empty filter means no usable key was given. The page then returns to the list
            ' instead of running a delete with no WHERE clause.
            Dim sFilter As String = LogUsers.GetKeyFilter()
            If ew_Empty(sFilter) Then
                Call Page_Terminate("LogUserslist.aspx") ' Prevent SQL injection, return to list
            End If

            ' Set up filter (Sql Where Clause) and get Return Sql
            LogUsers.CurrentFilter = sFilter

            ' Get action
            If ew_Post("a_delete") <> "" Then ' Get action code
                ' Only "D" leads to any action below. Any other posted code, and the default "I",
                ' leave the page to render the confirmation view.
                LogUsers.CurrentAction = ew_Post("a_delete")    ' Get form action
            Else
                LogUsers.CurrentAction = "I" ' Default action is display
            End If
            Select Case LogUsers.CurrentAction
                Case "D" ' Delete
                    ' SendEmail is set before the delete, so the table object can act on it when
                    ' the rows are removed.
                    LogUsers.SendEmail = True ' Send email on delete success
                    If DeleteRows() Then ' Delete rows
                        SuccessMessage = Language.Phrase("DeleteSuccess") ' Set up success message
                        ' Only success leaves the page. On failure DeleteRows has already set
                        ' FailureMessage, and the page renders again so that message can be shown.
                        Call Page_Terminate(LogUsers.ReturnUrl) ' Return to caller
                    End If
            End Select
        End Sub

        ''' <summary>
        ''' TotalRecs is -1 when the count is unknown. It is set only by LoadRecordset.
        ''' </summary>
        Public TotalRecs As Integer
        Public RecCnt As Integer

        '
        ' Load Recordset
        '
        Function LoadRecordset() As SqlClient.SqlDataReader

            ' Call Recordset Selecting event
            Call LogUsers.Recordset_Selecting(LogUsers.CurrentFilter)

            ' Load list page sql
            Dim sSql As String = LogUsers.ListSQL

            ' Load recordset
            TotalRecs = -1
            ' If the count query fails, TotalRecs stays at -1 and the fallback below counts the
            ' rows by reading them.
            Try
                Dim sCntSql As String = LogUsers.SelectCountSQL
                TotalRecs = CType(Conn.ExecuteScalar(sCntSql), Integer)
            Catch
                TotalRecs = -1
            End Try
            Dim drWrk As SqlClient.SqlDataReader = Conn.GetDataReader(sSql)
            ' A data reader can be read only once, so after counting it is closed and the query is
            ' run again. For example, three rows give TotalRecs = 3 and a fresh reader at the
            ' first row. With no rows TotalRecs stays -1.
            If TotalRecs < 0 Then
                If Not drWrk Is Nothing Then
                    If drWrk.HasRows Then
                        TotalRecs = 0
                        Do While drWrk.Read
                            TotalRecs = TotalRecs + 1
                        Loop
                        drWrk.Close()
                        drWrk = Conn.GetDataReader(sSql)
                    End If
                End If
            End If

            ' Call Recordset Selected event
            Call LogUsers.Recordset_Selected(drWrk)
            Return drWrk
        End Function

        '
        ' Load row based on key values
        '
        Function LoadRow() As Boolean
            ' The filter comes from the table's key values, so LoadRow reads one record.
            ' Row_Selecting gets the filter before it is applied.
            Dim sFilter As String = LogUsers.KeyFilter

            ' Call Row Selecting event
            LogUsers.Row_Selecting(sFilter)

            ' Load SQL based on filter
            LogUsers.CurrentFilter = sFilter
            Dim drWrk As SqlClient.SqlDataReader = Nothing
            Dim sSql As String = LogUsers.SQL
            Try
                ' The temporary reader is closed in Finally on every path, including the early
                ' returns and an exception. Both a missing row and an error give False.
                drWrk = Conn.GetTempDataReader(sSql)
                If Not drWrk.Read Then
                    Return False
                End If
                Call LoadRowValues(drWrk) ' Load row values
                Return True
            Catch
                Return False
            Finally
                Conn.CloseTempDataReader()
            End Try
        End Function

        '
        ' Load row values from recordset
        '
        Sub LoadRowValues(ByRef dr As SqlClient.SqlDataReader)
            If dr Is Nothing Then Exit Sub
            ' Columns are copied into the fields' DbValue by column name. The "Table" and "Field"
            ' columns go to zTable and zField.
            Dim RsRow As System.Collections.Specialized.OrderedDictionary = Conn.GetRow(dr)

            ' Call Row Selected event
            LogUsers.Row_Selected(RsRow)
            LogUsers.Id.DbValue = RsRow("Id")
            LogUsers.DateTime.DbValue = RsRow("DateTime")
            LogUsers.Script.DbValue = RsRow("Script")
            LogUsers.User.DbValue = RsRow("User")
            LogUsers.Action.DbValue = RsRow("Action")
            LogUsers.zTable.DbValue = RsRow("Table")
            LogUsers.zField.DbValue = RsRow("Field")
            LogUsers.KeyValue.DbValue = RsRow("KeyValue")
            LogUsers.OldValue.DbValue = RsRow("OldValue")
            LogUsers.NewValue.DbValue = RsRow("NewValue")
        End Sub

        '
        ' Render row
        '
        Sub RenderRow()

            ' Call Row Rendering event
            LogUsers.Row_Rendering()

            ' Only the view row type is prepared here. Seven fields get ViewValue from
            ' CurrentValue and have their link, href and tooltip values blanked; KeyValue,
            ' OldValue and NewValue get nothing in this method.
            If LogUsers.RowType = 1 Then ' View row

                ' Id
                LogUsers.Id.ViewValue = LogUsers.Id.CurrentValue
                LogUsers.Id.ViewCustomAttributes = ""

                ' DateTime
                LogUsers.DateTime.ViewValue = LogUsers.DateTime.CurrentValue
                LogUsers.DateTime.ViewCustomAttributes = ""

                ' Script
                LogUsers.Script.ViewValue = LogUsers.Script.CurrentValue
                LogUsers.Script.ViewCustomAttributes = ""

                ' User
                LogUsers.User.ViewValue = LogUsers.User.CurrentValue
                LogUsers.User.ViewCustomAttributes = ""

                ' Action
                LogUsers.Action.ViewValue = LogUsers.Action.CurrentValue
                LogUsers.Action.ViewCustomAttributes = ""

                ' Table
                LogUsers.zTable.ViewValue = LogUsers.zTable.CurrentValue
                LogUsers.zTable.ViewCustomAttributes = ""

                ' Field
                LogUsers.zField.ViewValue = LogUsers.zField.CurrentValue
                LogUsers.zField.ViewCustomAttributes = ""

                ' Id
                LogUsers.Id.LinkCustomAttributes = ""
                LogUsers.Id.HrefValue = ""
                LogUsers.Id.TooltipValue = ""

                ' DateTime
                LogUsers.DateTime.LinkCustomAttributes = ""
                LogUsers.DateTime.HrefValue = ""
                LogUsers.DateTime.TooltipValue = ""

                ' Script
                LogUsers.Script.LinkCustomAttributes = ""
                LogUsers.Script.HrefValue = ""
                LogUsers.Script.TooltipValue = ""

                ' User
                LogUsers.User.LinkCustomAttributes = ""
                LogUsers.User.HrefValue = ""
                LogUsers.User.TooltipValue = ""

                ' Action
                LogUsers.Action.LinkCustomAttributes = ""
                LogUsers.Action.HrefValue = ""
                LogUsers.Action.TooltipValue = ""

                ' Table
                LogUsers.zTable.LinkCustomAttributes = ""
                LogUsers.zTable.HrefValue = ""
                LogUsers.zTable.TooltipValue = ""

                ' Field
                LogUsers.zField.LinkCustomAttributes = ""
                LogUsers.zField.HrefValue = ""
                LogUsers.zField.TooltipValue = ""
            End If

            ' Call Row Rendered event
            If LogUsers.RowType <> 6 Then
                LogUsers.Row_Rendered()
            End If
        End Sub

        '
        ' Delete records based on current filter
        '
        Function DeleteRows() As Boolean
            Dim bDeleteRows As Boolean = True
            Dim rs As SqlClient.SqlDataReader
            Dim sKey As String = ""
            rs = Nothing
            Try
                ' LogUsers.SQL uses the CurrentFilter set in Page_Main, so this reader holds
                ' exactly the rows to delete. A null reader fails quietly with no message, while
                ' an empty result sets the "NoRecord" message.
                Dim sSql As String = LogUsers.SQL
                rs = Conn.GetDataReader(sSql)
                If rs Is Nothing Then
                    Return False
                ElseIf rs.HasRows = False Then
                    FailureMessage = Language.Phrase("NoRecord") ' No record found
                    rs.Close()
                    rs.Dispose()
                    Return False
                End If
            Catch ex As Exception
                FailureMessage = ex.Message
                Return False
            End Try
            ' Permission is checked again here, after the rows are found, and a failure returns
            ' with the "NoDeletePermission" message.
            If Not Security.CanDelete Then
                FailureMessage = Language.Phrase("NoDeletePermission") ' No delete permission
                Return False ' Delete failed
            End If
            ' The rows are copied into a list and the reader is closed before the transaction
            ' opens. The loops below then work on this copy, and the connection is free for the
            ' delete statements.
            Dim rsold As ArrayList = Conn.GetRows(rs)
            rs.Close()
            rs.Dispose()

            ' Call row deleting event
            Conn.BeginTrans()
            ' Row_Deleting is called for each row before any row is deleted. The first False stops
            ' the loop and cancels the whole batch.
            If bDeleteRows Then
                For Each row As System.Collections.Specialized.OrderedDictionary In rsold
                    bDeleteRows = LogUsers.Row_Deleting(row)
                    If Not bDeleteRows Then Exit For
                Next
            End If
            ' sKey collects the deleted Id values joined by ", ". For example, rows with Id 5 and
            ' 9 give "5, 9".
            If bDeleteRows Then
                sKey = ""
                For Each row As System.Collections.Specialized.OrderedDictionary In rsold
                    Dim sThisKey As String = ""
                    If ew_NotEmpty(sThisKey) Then
                        sThisKey += ","
                    End If
                    sThisKey += Convert.ToString(row("Id"))
                    ' A failed delete rolls back every row deleted so far in this batch and
                    ' returns at once with the exception text as the failure message.
                    Try
                        LogUsers.Delete(row) ' Delete
                    Catch ex As Exception
                        FailureMessage = ex.Message
                        Conn.RollbackTrans() ' Rollback changes
                        Return False
                    End Try
                    If ew_NotEmpty(sKey) Then
                        sKey += ", "
                    End If
                    sKey += sThisKey
                Next
            Else

                ' Set up error message
                If ew_NotEmpty(LogUsers.CancelMessage) Then
                    FailureMessage = LogUsers.CancelMessage
                    LogUsers.CancelMessage = ""
                Else
                    FailureMessage = Language.Phrase("DeleteCancelled")
                End If
            End If
            If bDeleteRows Then
                ' Row_Deleted runs only after the commit and only for rows in the copied list, so
                ' handlers see deletes that are final.
                Conn.CommitTrans() ' Commit the changes
                For Each row As System.Collections.Specialized.OrderedDictionary In rsold
                    LogUsers.Row_Deleted(row)
                Next
            Else
                Conn.RollbackTrans() ' Rollback changes
            End If
            Return bDeleteRows
        End Function

        '
        ' Page Load event
        '
        Sub Page_Load()
        End Sub

        '
        ' Page Unload event
        '
        Sub Page_Unload()
        End Sub

        '
        ' Page Redirecting event
        '
        Sub Page_Redirecting(ByRef url As String)
        End Sub

        '
        ' Message Showing event
        ' type = ''|'success'|'failure'
        '
        Sub Message_Showing(ByRef msg As String, ByVal type As String)
        End Sub

        '
        ' Page Render event
        '
        Sub Page_DataRendering(ByRef header As String)
        End Sub

        '
        ' Page Data Rendered event
        '
        Sub Page_DataRendered(ByRef footer As String)
        End Sub

    End Class

End Class
