'
' Table classes of the pages
'
Public Class cCompanyVideos
    Inherits cTable
    ''' <summary>
    ''' Declared in column order. AddField also adds each field to Fields, so ResetAttrs clears all
    ''' eleven.
    ''' </summary>
    Public CompanyVideosID, CompanyID, TypeID, LanguageID, VideoURL, Sort, Show, UserID_Add, Date_Add, UserID_Edit, Date_Edit As cField

    Public Sub New(ByVal page As AspNetMakerPage)
        MyBase.New(page, "CompanyVideos", "Company Videos")
        CompanyVideosID = AddField("CompanyVideosID", "Company Videos ID", TypeCode.Int32)
        CompanyID = AddField("CompanyID", "Company", TypeCode.Int32)
        TypeID = AddField("TypeID", "Type", TypeCode.Int32)
        LanguageID = AddField("LanguageID", "Language", TypeCode.Int32)
        VideoURL = AddField("VideoURL", "Video URL")
        Sort = AddField("Sort", "Sort", TypeCode.Int32)
        ' Reads page.Language, which is the parent page's Language, so that cLanguage must exist
        ' before a table object is built.
        Sort.FldErrMsg = page.Language.Phrase("IncorrectInteger")
        ' SetDbValue converts only Int32 fields; Boolean and DateTime values are stored as given.
        Show = AddField("Show", "Show", TypeCode.Boolean)
        UserID_Add = AddField("UserID_Add", "Added By", TypeCode.Int32)
        Date_Add = AddField("Date_Add", "Date Added", TypeCode.DateTime)
        UserID_Edit = AddField("UserID_Edit", "Edited By", TypeCode.Int32)
        Date_Edit = AddField("Date_Edit", "Date Edited", TypeCode.DateTime)
        ' KeyFilter, ListSQL, Update and Delete all use this key. A current value of 5 gives the
        ' filter [CompanyVideosID] = 5.
        KeyField = CompanyVideosID
    End Sub

End Class

Public Class cCompanyVideosType
    Inherits cTable
    Public TypeID, TypeName, Sort, Show As cField

    Public Sub New(ByVal page As AspNetMakerPage)
        MyBase.New(page, "CompanyVideosType", "Company Videos Type")
        TypeID = AddField("TypeID", "Type ID", TypeCode.Int32)
        TypeName = AddField("TypeName", "Type Name")
        Sort = AddField("Sort", "Sort", TypeCode.Int32)
        Sort.FldErrMsg = page.Language.Phrase("IncorrectInteger")
        Show = AddField("Show", "Show", TypeCode.Boolean)
        KeyField = TypeID
    End Sub

End Class

Public Class cLogUsers
    Inherits cTable
    ''' <summary>
    ''' zTable and zField hold the Table and Field columns. The caption Log Users is what the delete
    ''' page's heading shows.
    ''' </summary>
    Public Id, DateTime, Script, User, Action, zTable, zField, KeyValue, OldValue, NewValue As cField

    Public Sub New(ByVal page As AspNetMakerPage)
        MyBase.New(page, "LogUsers", "Log Users")
        Id = AddField("Id", "Id", TypeCode.Int32)
        DateTime = AddField("DateTime", "Date Time", TypeCode.DateTime)
        Script = AddField("Script", "Script")
        User = AddField("User", "User")
        Action = AddField("Action", "Action")
        zTable = AddField("Table", "Table")
        zField = AddField("Field", "Field")
        KeyValue = AddField("KeyValue", "Key Value")
        OldValue = AddField("OldValue", "Old Value")
        NewValue = AddField("NewValue", "New Value")
        ' Keys 3 and 7 posted as key_m make GetKeyFilter return ([Id] = 3) OR ([Id] = 7).
        KeyField = Id
    End Sub

End Class

Public Class cUsers
    Inherits cTable

    ''' <summary>
    ''' Sets only the table name and caption, with no fields or key registered, so SQL gives SELECT
    ''' * FROM [dbo].[Users].
    ''' </summary>
    Public Sub New(ByVal page As AspNetMakerPage)
        MyBase.New(page, "Users", "Users")
    End Sub

End Class
