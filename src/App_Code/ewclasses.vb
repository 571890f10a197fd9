Imports System.Data.Common
Imports System.Data.SqlClient
Imports System.Xml

'
' Connection to the site's database (connection string "Travel_System_Centralized" in web.config)
'
Public Class cConnection
    Implements IDisposable

    Private Shared ReadOnly ConnectionString As String = ConfigurationManager.ConnectionStrings(AspNetMaker9_Travel_System_Centralized.EW_PROJECT_NAME).ConnectionString
    Private m_Conn As SqlConnection
    Private m_Trans As SqlTransaction
    ' The temp reader has a connection of its own, so it may be read while another reader is open
    Private m_TempConn As SqlConnection
    Private m_TempDataReader As SqlDataReader

    Public Sub New()
        m_Conn = New SqlConnection(ConnectionString)
        m_Conn.Open()
    End Sub

    ' Command with its values as parameters @p0, @p1, ...; it joins the open transaction
    Private Function Command(ByVal sql As String, ByVal values() As Object) As SqlCommand
        Dim cmd As New SqlCommand(sql, m_Conn, m_Trans)
        For i As Integer = 0 To values.Length - 1
            cmd.Parameters.AddWithValue("@p" & i, If(values(i), DBNull.Value))
        Next
        Return cmd
    End Function

    Public Function GetDataReader(ByVal sql As String, ByVal ParamArray values() As Object) As SqlDataReader
        Return Command(sql, values).ExecuteReader()
    End Function

    Public Function GetTempDataReader(ByVal sql As String) As SqlDataReader
        CloseTempDataReader()
        If m_TempConn Is Nothing Then
            m_TempConn = New SqlConnection(ConnectionString)
            m_TempConn.Open()
        End If
        m_TempDataReader = New SqlCommand(sql, m_TempConn).ExecuteReader()
        Return m_TempDataReader
    End Function

    Public Sub CloseTempDataReader()
        If m_TempDataReader IsNot Nothing Then m_TempDataReader.Close()
        m_TempDataReader = Nothing
    End Sub

    ' Current row by column name, in column order
    Public Function GetRow(ByVal dr As DbDataReader) As OrderedDictionary
        Dim row As New OrderedDictionary
        For i As Integer = 0 To dr.FieldCount - 1
            row(dr.GetName(i)) = dr(i)
        Next
        Return row
    End Function

    Public Function GetRows(ByVal dr As DbDataReader) As ArrayList
        Dim rows As New ArrayList
        While dr.Read()
            rows.Add(GetRow(dr))
        End While
        Return rows
    End Function

    Public Function GetRows(ByVal sql As String, ByVal ParamArray values() As Object) As ArrayList
        Using dr As SqlDataReader = GetDataReader(sql, values)
            Return GetRows(dr)
        End Using
    End Function

    Public Function ExecuteScalar(ByVal sql As String) As Object
        Return Command(sql, New Object() {}).ExecuteScalar()
    End Function

    ' Run a statement, return the rows affected
    Public Function Execute(ByVal sql As String, ByVal ParamArray values() As Object) As Integer
        Return Command(sql, values).ExecuteNonQuery()
    End Function

    Public Sub BeginTrans()
        m_Trans = m_Conn.BeginTransaction()
    End Sub

    Public Sub CommitTrans()
        m_Trans.Commit()
        m_Trans = Nothing
    End Sub

    Public Sub RollbackTrans()
        m_Trans.Rollback()
        m_Trans = Nothing
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        CloseTempDataReader()
        If m_TempConn IsNot Nothing Then m_TempConn.Dispose()
        m_Conn.Dispose()
    End Sub

End Class

'
' Signed-in state and the table permissions of the signed-in user's level
'
Public Class cAdvancedSecurity
    Private Const SESSION_PREFIX As String = AspNetMaker9_Travel_System_Centralized.EW_PROJECT_NAME & "_"
    ' Permission bits of UserLevelPermissions.Permission; the administrator level (-1) has all
    Private Const ALLOW_ADD As Integer = 1, ALLOW_DELETE As Integer = 2, ALLOW_EDIT As Integer = 4
    Private m_Page As AspNetMakerPage
    Private m_Permission As Integer

    Public Sub New(ByVal page As AspNetMakerPage)
        m_Page = page
    End Sub

    Public Function IsLoggedIn() As Boolean
        Return AspNetMaker9_Travel_System_Centralized.ew_SameStr(AspNetMaker9_Travel_System_Centralized.ew_Session(SESSION_PREFIX & "Status"), "login")
    End Function

    ' Sign in from the remembered-login cookie (keys username and password), checked against Users
    Public Sub AutoLogin()
        Dim cookie As HttpCookie = HttpContext.Current.Request.Cookies(AspNetMaker9_Travel_System_Centralized.EW_PROJECT_NAME)
        If cookie Is Nothing Then Exit Sub
        Dim rows As ArrayList = m_Page.Conn.GetRows("SELECT [UserID], [UserLevel] FROM [dbo].[Users] WHERE [UserName] = @p0 AND [Password] = @p1", cookie("username"), cookie("password"))
        If rows.Count = 0 Then Exit Sub
        Dim user As OrderedDictionary = rows(0)
        AspNetMaker9_Travel_System_Centralized.ew_Session(SESSION_PREFIX & "Status") = "login"
        AspNetMaker9_Travel_System_Centralized.ew_Session(SESSION_PREFIX & "UserID") = user("UserID")
        AspNetMaker9_Travel_System_Centralized.ew_Session(SESSION_PREFIX & "UserLevel") = user("UserLevel")
    End Sub

    ' Keep the requested address for the sign-in page to return to
    Public Sub SaveLastUrl()
        AspNetMaker9_Travel_System_Centralized.ew_Session(SESSION_PREFIX & "LastUrl") = HttpContext.Current.Request.RawUrl
    End Sub

    Public Sub LoadCurrentUserLevel(ByVal table As String)
        m_Permission = 0
        If Not IsLoggedIn() Then Exit Sub
        Dim level As Object = AspNetMaker9_Travel_System_Centralized.ew_Session(SESSION_PREFIX & "UserLevel")
        If AspNetMaker9_Travel_System_Centralized.ew_SameStr(level, "-1") Then
            m_Permission = ALLOW_ADD Or ALLOW_DELETE Or ALLOW_EDIT
        Else
            Dim rows As ArrayList = m_Page.Conn.GetRows("SELECT [Permission] FROM [dbo].[UserLevelPermissions] WHERE [UserLevelID] = @p0 AND [TableName] = @p1", level, table)
            If rows.Count > 0 Then m_Permission = CInt(CType(rows(0), OrderedDictionary)(0))
        End If
    End Sub

    Public ReadOnly Property CanAdd() As Boolean
        Get
            Return (m_Permission And ALLOW_ADD) <> 0
        End Get
    End Property

    Public ReadOnly Property CanDelete() As Boolean
        Get
            Return (m_Permission And ALLOW_DELETE) <> 0
        End Get
    End Property

    Public ReadOnly Property CanEdit() As Boolean
        Get
            Return (m_Permission And ALLOW_EDIT) <> 0
        End Get
    End Property

    ' The user id is kept in the session at sign-in (CurrentUserID reads it there)
    Public Sub LoadUserID()
    End Sub

    ' TablePermission Loading event
    Public Sub TablePermission_Loading()
    End Sub

    ' TablePermission Loaded event
    Public Sub TablePermission_Loaded()
    End Sub

    ' UserID Loading event
    Public Sub UserID_Loading()
    End Sub

    ' UserID Loaded event
    Public Sub UserID_Loaded()
    End Sub

End Class

'
' Phrases of the site (App_Data/english.xml)
'
Public Class cLanguage
    Private m_Phrases As New Dictionary(Of String, String)

    Public Sub New(ByVal page As AspNetMakerPage)
        Dim doc As New XmlDocument
        doc.Load(HttpContext.Current.Server.MapPath("~/App_Data/english.xml"))
        For Each node As XmlElement In doc.SelectNodes("//phrase")
            m_Phrases(node.GetAttribute("id")) = node.GetAttribute("value")
        Next
    End Sub

    Public Function Phrase(ByVal id As String) As String
        Dim value As String = ""
        m_Phrases.TryGetValue(id, value)
        Return value
    End Function

End Class

'
' Posted form values
'
Public Class cFormObj
    Public Index As Integer = -1

    Public Function GetValue(ByVal name As String) As String
        Return HttpContext.Current.Request.Form(name)
    End Function

    Public Function HasValue(ByVal name As String) As Boolean
        Return HttpContext.Current.Request.Form(name) IsNot Nothing
    End Function

End Class

'
' Field of a table: its column, caption and the values of the row being shown or edited
'
Public Class cField
    Public FldName As String
    Public FldCaption As String
    Public FldType As TypeCode
    Public FldErrMsg As String = ""
    Public FldIsDetailKey As Boolean
    Public [ReadOnly] As Boolean
    Public Visible As Boolean = True
    Public CellAttributes As String = ""
    Public EditCustomAttributes As String = ""
    Public ViewCustomAttributes As String = ""
    Public LinkCustomAttributes As String = ""
    Public HrefValue As String = ""
    Public TooltipValue As String = ""
    Public CustomMsg As String = ""
    Public CurrentValue As Object
    Public EditValue As Object
    Public ViewValue As Object
    Private m_FormValue As Object
    Private m_QueryStringValue As Object
    Private m_DbValue As Object

    Public Sub New(ByVal name As String, ByVal caption As String, ByVal type As TypeCode)
        FldName = name
        FldCaption = caption
        FldType = type
    End Sub

    Public ReadOnly Property EditAttributes() As String
        Get
            Return If(EditCustomAttributes <> "", " " & EditCustomAttributes, "")
        End Get
    End Property

    ' Captions of a Boolean field's options: none is set, so the pages use their own
    Public Function FldTagCaption(ByVal i As Integer) As String
        Return ""
    End Function

    Public Property FormValue() As Object
        Get
            Return m_FormValue
        End Get
        Set(ByVal v As Object)
            m_FormValue = v
            CurrentValue = v
        End Set
    End Property

    Public Property QueryStringValue() As Object
        Get
            Return m_QueryStringValue
        End Get
        Set(ByVal v As Object)
            m_QueryStringValue = v
            CurrentValue = v
        End Set
    End Property

    Public Property DbValue() As Object
        Get
            Return m_DbValue
        End Get
        Set(ByVal v As Object)
            m_DbValue = v
            CurrentValue = v
        End Set
    End Property

    ' Put a value into a new row by column name: an empty value as the default, an integer as a number
    Public Sub SetDbValue(ByVal rs As OrderedDictionary, ByVal value As Object, ByVal def As Object, ByVal skip As Boolean)
        If skip Then Exit Sub
        If AspNetMaker9_Travel_System_Centralized.ew_Empty(value) Then
            value = def
        ElseIf FldType = TypeCode.Int32 Then
            value = CInt(value)
        End If
        rs(FldName) = value
    End Sub

End Class

'
' Base of the table classes: the table's SQL, its key and its row writes
'
Public Class cTable
    Protected m_Page As AspNetMakerPage
    Protected KeyField As cField
    Protected Fields As New List(Of cField)
    Public TableVar As String
    Public TableCaption As String
    Public UseTokenInUrl As Boolean = False
    Public RowAttributes As String = ""
    Public CurrentAction As String
    Public EventCancelled As Boolean
    Public SendEmail As Boolean
    Public RowType As Integer
    Public CurrentFilter As String = ""
    Public CancelMessage As String = ""

    Public Sub New(ByVal page As AspNetMakerPage, ByVal name As String, ByVal caption As String)
        m_Page = page
        TableVar = name
        TableCaption = caption
    End Sub

    Protected Function AddField(ByVal name As String, ByVal caption As String, Optional ByVal type As TypeCode = TypeCode.String) As cField
        Dim fld As New cField(name, caption, type)
        Fields.Add(fld)
        Return fld
    End Function

    ' Page to return to: the one kept for this table, else its list page
    Public ReadOnly Property ReturnUrl() As String
        Get
            Dim url As Object = AspNetMaker9_Travel_System_Centralized.ew_Session(AspNetMaker9_Travel_System_Centralized.EW_PROJECT_NAME & "_" & TableVar & "_ReturnUrl")
            Return If(AspNetMaker9_Travel_System_Centralized.ew_NotEmpty(url), CStr(url), TableVar & "list.aspx")
        End Get
    End Property

    ' Filter on the key's current value; a key that is not a number selects nothing
    Public ReadOnly Property KeyFilter() As String
        Get
            If Not IsNumeric(KeyField.CurrentValue) Then Return "0=1"
            Return "[" & KeyField.FldName & "] = " & AspNetMaker9_Travel_System_Centralized.ew_AdjustSql(KeyField.CurrentValue)
        End Get
    End Property

    ' Numeric keys posted as key_m (or given as key_m in the query string), else the key field in the query string
    Public Function GetRecordKeys() As ArrayList
        Dim request As HttpRequest = HttpContext.Current.Request
        Dim keys() As String = If(request.Form.GetValues("key_m"), request.QueryString.GetValues("key_m"))
        If keys Is Nothing Then keys = request.QueryString.GetValues(KeyField.FldName)
        Dim recKeys As New ArrayList
        If keys IsNot Nothing Then
            For Each key As String In keys
                If IsNumeric(key) Then recKeys.Add(key)
            Next
        End If
        Return recKeys
    End Function

    ' Filter on all record keys, empty without one
    Public Function GetKeyFilter() As String
        Dim sFilter As String = ""
        For Each key As String In GetRecordKeys()
            KeyField.CurrentValue = key
            If sFilter <> "" Then sFilter &= " OR "
            sFilter &= "(" & KeyFilter & ")"
        Next
        Return sFilter
    End Function

    Private ReadOnly Property SqlFrom() As String
        Get
            Return " FROM [dbo].[" & TableVar & "]" & If(CurrentFilter <> "", " WHERE " & CurrentFilter, "")
        End Get
    End Property

    Public ReadOnly Property SQL() As String
        Get
            Return "SELECT *" & SqlFrom
        End Get
    End Property

    Public ReadOnly Property ListSQL() As String
        Get
            Return SQL & " ORDER BY [" & KeyField.FldName & "]"
        End Get
    End Property

    Public ReadOnly Property SelectCountSQL() As String
        Get
            Return "SELECT COUNT(*)" & SqlFrom
        End Get
    End Property

    ' Update the row of the key's current value; returns the rows affected
    Public Function Update(ByVal rs As OrderedDictionary) As Integer
        Dim sSet As String = ""
        Dim values As New ArrayList
        For Each entry As DictionaryEntry In rs
            If sSet <> "" Then sSet &= ", "
            sSet &= "[" & entry.Key & "] = @p" & values.Count
            values.Add(entry.Value)
        Next
        values.Add(KeyField.CurrentValue)
        Return m_Page.Conn.Execute("UPDATE [dbo].[" & TableVar & "] SET " & sSet & " WHERE [" & KeyField.FldName & "] = @p" & (values.Count - 1), values.ToArray())
    End Function

    Public Function Insert(ByVal rs As OrderedDictionary) As Integer
        Dim sNames As String = "", sValues As String = ""
        Dim values As New ArrayList
        For Each entry As DictionaryEntry In rs
            If sNames <> "" Then sNames &= ", " : sValues &= ", "
            sNames &= "[" & entry.Key & "]"
            sValues &= "@p" & values.Count
            values.Add(entry.Value)
        Next
        Return m_Page.Conn.Execute("INSERT INTO [dbo].[" & TableVar & "] (" & sNames & ") VALUES (" & sValues & ")", values.ToArray())
    End Function

    Public Function Delete(ByVal row As OrderedDictionary) As Integer
        Return m_Page.Conn.Execute("DELETE FROM [dbo].[" & TableVar & "] WHERE [" & KeyField.FldName & "] = @p0", row(KeyField.FldName))
    End Function

    Public Sub ResetAttrs()
        RowAttributes = ""
        For Each fld As cField In Fields
            fld.CellAttributes = ""
            fld.EditCustomAttributes = ""
            fld.ViewCustomAttributes = ""
            fld.LinkCustomAttributes = ""
        Next
    End Sub

    ' No field has a title to show in its input
    Public Sub SetupFieldTitles()
    End Sub

    Public Sub Dispose()
    End Sub

    ' Row Rendering event
    Public Sub Row_Rendering()
    End Sub

    ' Row Rendered event
    Public Sub Row_Rendered()
    End Sub

    ' Row Selecting event
    Public Sub Row_Selecting(ByRef filter As String)
    End Sub

    ' Row Selected event
    Public Sub Row_Selected(ByRef rs As OrderedDictionary)
    End Sub

    ' Row Updating event
    Public Function Row_Updating(ByVal rsold As OrderedDictionary, ByRef rsnew As OrderedDictionary) As Boolean
        Return True
    End Function

    ' Row Updated event
    Public Sub Row_Updated(ByVal rsold As OrderedDictionary, ByVal rsnew As OrderedDictionary)
    End Sub

    ' Row Inserting event
    Public Function Row_Inserting(ByRef rsnew As OrderedDictionary) As Boolean
        Return True
    End Function

    ' Row Inserted event
    Public Sub Row_Inserted(ByVal rsnew As OrderedDictionary)
    End Sub

    ' Row Deleting event
    Public Function Row_Deleting(ByVal rs As OrderedDictionary) As Boolean
        Return True
    End Function

    ' Row Deleted event
    Public Sub Row_Deleted(ByVal rs As OrderedDictionary)
    End Sub

    ' Recordset Selecting event
    Public Sub Recordset_Selecting(ByRef filter As String)
    End Sub

    ' Recordset Selected event
    Public Sub Recordset_Selected(ByVal rs As DbDataReader)
    End Sub

End Class
