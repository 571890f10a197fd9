Imports System.Globalization
Imports System.Text.RegularExpressions

'
' Base page of the site's pages: the shared ew_ helpers and what the page objects reach through ParentPage
'
Public Class AspNetMaker9_Travel_System_Centralized
    Inherits System.Web.UI.Page
    Implements System.Web.SessionState.IRequiresSessionState

    Public Const EW_PROJECT_NAME As String = "Travel_System_Centralized"

    Public Language As cLanguage
    Public CurrentPage As AspNetMakerPage

    ' Table objects
    Public CompanyVideos As cCompanyVideos
    Public CompanyVideosType As cCompanyVideosType
    Public LogUsers As cLogUsers
    Public Users As cUsers

    ' Render work fields of the page classes
    Public selwrk As String
    Public emptywrk As Boolean
    Public alwrk As ArrayList
    Public odwrk As OrderedDictionary

    ' Page Loading event
    Public Sub Page_Loading()
    End Sub

    ' Page Unloaded event
    Public Sub Page_Unloaded()
    End Sub

    Public Shared Property ew_Session(ByVal name As String) As Object
        Get
            Return HttpContext.Current.Session(name)
        End Get
        Set(ByVal value As Object)
            HttpContext.Current.Session(name) = value
        End Set
    End Property

    ' Append a message, one per line
    Public Shared Sub ew_AddMessage(ByRef msg As String, ByVal add As String)
        If ew_Empty(add) Then Exit Sub
        If ew_NotEmpty(msg) Then msg &= "<br />"
        msg &= add
    End Sub

    Public Shared Function ew_Empty(ByVal value As Object) As Boolean
        Return value Is Nothing OrElse IsDBNull(value) OrElse Convert.ToString(value) = ""
    End Function

    Public Shared Function ew_NotEmpty(ByVal value As Object) As Boolean
        Return Not ew_Empty(value)
    End Function

    Public Shared Sub ew_Write(ByVal value As Object)
        HttpContext.Current.Response.Write(value)
    End Sub

    ' File name of the requested page
    Public Shared Function ew_CurrentPage() As String
        Return VirtualPathUtility.GetFileName(HttpContext.Current.Request.Path)
    End Function

    Public Shared Function ew_Get(ByVal name As String) As String
        Return Convert.ToString(HttpContext.Current.Request.QueryString(name))
    End Function

    Public Shared Function ew_Post(ByVal name As String) As String
        Return Convert.ToString(HttpContext.Current.Request.Form(name))
    End Function

    ' Write the page's cache headers
    Public Shared Sub ew_Header(ByVal cache As Boolean)
        If Not cache Then HttpContext.Current.Response.Cache.SetCacheability(HttpCacheability.NoCache)
    End Sub

    ' Encode a value for a JavaScript string in double quotes
    Public Shared Function ew_JsEncode2(ByVal value As Object) As String
        Return Convert.ToString(value).Replace("\", "\\").Replace("""", "\""").Replace(vbCr, "\r").Replace(vbLf, "\n")
    End Function

    Public Shared Function ew_HtmlEncode(ByVal value As Object) As String
        Return HttpUtility.HtmlEncode(Convert.ToString(value))
    End Function

    Public Shared Function ew_BtnCaption(ByVal caption As String) As String
        Return caption
    End Function

    Public Shared Function ew_IsArrayList(ByVal value As Object) As Boolean
        Return TypeOf value Is ArrayList
    End Function

    Public Shared Function ew_SameStr(ByVal v1 As Object, ByVal v2 As Object) As Boolean
        Return Convert.ToString(v1).Trim() = Convert.ToString(v2).Trim()
    End Function

    ' Escape a value for a SQL string or number literal
    Public Shared Function ew_AdjustSql(ByVal value As Object) As String
        Return Convert.ToString(value).Trim().Replace("'", "''")
    End Function

    ' An empty value passes: the required check is separate
    Public Shared Function ew_CheckInteger(ByVal value As String) As Boolean
        Return ew_Empty(value) OrElse Regex.IsMatch(value, "^[+-]?\d+$")
    End Function

    Public Shared Function ew_ConvertToBool(ByVal value As Object) As Boolean
        If TypeOf value Is Boolean Then Return CBool(value)
        Select Case Convert.ToString(value).ToLower()
            Case "1", "true", "y", "yes"
                Return True
        End Select
        Return False
    End Function

    Public Shared Function ew_CurrentDateTime() As DateTime
        Return DateTime.Now
    End Function

    ' Named date formats: 11 is dd/mm/yyyy hh:mm:ss, the one these pages use
    Private Shared Function DateFormat(ByVal format As Integer) As String
        If format = 11 Then Return "dd/MM/yyyy HH:mm:ss"
        Return "yyyy/MM/dd HH:mm:ss"
    End Function

    Public Shared Function ew_FormatDateTime(ByVal value As Object, ByVal format As Integer) As Object
        If Not TypeOf value Is DateTime Then Return value
        Return CDate(value).ToString(DateFormat(format), CultureInfo.InvariantCulture)
    End Function

    ' Turn a formatted date back into a date; an empty or unreadable value passes through
    Public Shared Function ew_UnformatDateTime(ByVal value As Object, ByVal format As Integer) As Object
        Dim d As DateTime
        If DateTime.TryParseExact(Convert.ToString(value), DateFormat(format), CultureInfo.InvariantCulture, DateTimeStyles.None, d) Then Return d
        Return value
    End Function

    ' Signed-in user's id, kept in the session by the security object
    Public Shared Function CurrentUserID() As Object
        Return ew_Session(EW_PROJECT_NAME & "_UserID")
    End Function

End Class

'
' Base of the page objects (cCompanyVideos_edit, ...): one per request, made by the page in Page_Load
'
Public Class AspNetMakerPage
    Protected m_ParentPage As AspNetMaker9_Travel_System_Centralized
    Protected m_Page As AspNetMakerPage
    Protected m_PageID As String
    Protected m_PageObjName As String
    Protected m_PageObjTypeName As String
    Protected m_TableName As String
    Protected m_Table As cTable

    Public Conn As cConnection
    Public Security As cAdvancedSecurity
    Public ObjForm As cFormObj
    Public CurrentTable As cTable
    Public gsFormError As String = ""
    Public sLookupTblFilter As String = ""

    Public ReadOnly Property ParentPage() As AspNetMaker9_Travel_System_Centralized
        Get
            Return m_ParentPage
        End Get
    End Property

    Public ReadOnly Property TableName() As String
        Get
            Return m_TableName
        End Get
    End Property

    Public Property Language() As cLanguage
        Get
            Return m_ParentPage.Language
        End Get
        Set(ByVal v As cLanguage)
            m_ParentPage.Language = v
        End Set
    End Property

End Class
