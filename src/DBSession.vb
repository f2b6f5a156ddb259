Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq

''' <summary>
''' The stored session values of one entity ("user", "style", "rights", "strings", or any entity
''' the client saves), kept as one JSON object a row through sptSessionGet / sptSessionUpdate.
''' </summary>
Public Class DBSession
    Public msEntity As String = ""
    Public mlEntityKey As Long = 0
    ''' <summary>
    ''' Holds the loaded values until Save writes them back. Keys are case-sensitive strings.
    ''' </summary>
    Friend values As New Hashtable
    ''' <summary>
    ''' This instance's own DAL, which auto-closes, so each Load or Save opens and closes its own
    ''' connection.
    ''' </summary>
    Private d As New DAL
    Private u As New Utilities

    ''' <summary>
    ''' flag is ignored. Values are cleared before the query, so when there is no row or no data the
    ''' session is left empty.
    ''' </summary>
    Public Sub Load(ByVal entity As String, ByVal entityKey As Long, Optional ByVal flag As Boolean = False)
        msEntity = entity
        mlEntityKey = entityKey
        values.Clear()
        d.RemoveParameters()
        d.AddParameter("@Entity", entity)
        d.AddParameter("@EntityKey", entityKey)
        Dim dr As DataRow = d.ExecuteDataRow("sptSessionGet")
        If dr Is Nothing OrElse u.OverrideNull(dr("Data")).Length = 0 Then Return
        ' Scalars keep their .NET value (integers as Long), while objects and arrays are stored as
        ' compact JSON text. So {"a":1,"b":[1,2]} loads as a=1L and b="[1,2]", and Save then
        ' writes b back as the string "[1,2]".
        For Each item As JProperty In JObject.Parse(dr("Data")).Properties
            If TypeOf item.Value Is JValue Then
                values(item.Name) = CType(item.Value, JValue).Value
            Else
                values(item.Name) = item.Value.ToString(Formatting.None)
            End If
        Next
    End Sub

    ''' <summary>
    ''' flag is ignored; the value is only held in memory until Save.
    ''' </summary>
    Public Sub SetValue(ByVal key As String, ByVal value As Object, ByVal flag As Boolean)
        values(key) = value
    End Sub

    Public Sub Save()
        d.RemoveParameters()
        d.AddParameter("@Entity", msEntity)
        d.AddParameter("@EntityKey", mlEntityKey)
        ' Every held value is written as one JSON object that replaces the stored data, so a value
        ' never loaded or set is dropped.
        d.AddParameter("@Data", JsonConvert.SerializeObject(values))
        d.ExecNonQuery("sptSessionUpdate")
    End Sub

    Public Function Session(ByVal key As String, Optional ByVal defaultValue As Object = Nothing) As Object
        ' A missing key, Nothing (a JSON null loads as Nothing) or DBNull all give defaultValue.
        If values(key) Is Nothing OrElse IsDBNull(values(key)) Then Return defaultValue
        Return values(key)
    End Function

    Public ReadOnly Property CompanyKey As Long
        Get
            Return u.OverrideBlank(Session("LoggedCompanyKey"), 0L, "")
        End Get
    End Property

    Public ReadOnly Property UserKey As Long
        Get
            Return u.OverrideBlank(Session("LoggedUserKey"), 0L, "")
        End Get
    End Property

    Public ReadOnly Property Culture As Integer
        Get
            Return u.OverrideBlank(Session("Culture"), 1033, "")
        End Get
    End Property

    Public ReadOnly Property TimeZoneIndex As Integer
        Get
            ' The session value is tried first, then the SystemTimeZoneIndex app setting, with 35
            ' passed as the last fallback.
            Return u.OverrideBlank(Session("LoggedTimeZoneIndex"), u.OverrideBlank(u.GetAppSetting("SystemTimeZoneIndex"), 35, ""), "")
        End Get
    End Property

    Public ReadOnly Property ProductVersion As String
        Get
            Return u.OverrideBlank(Session("LoggedProductVersion"))
        End Get
    End Property

    Public ReadOnly Property UserName As String
        Get
            ' Trim drops the joining space when one name part is blank.
            Return Trim(u.OverrideBlank(Session("LoggedFirstName")) & " " & u.OverrideBlank(Session("LoggedLastName")))
        End Get
    End Property

    Public ReadOnly Property UserEmail As String
        Get
            Return u.OverrideBlank(Session("LoggedEmail"))
        End Get
    End Property

    Public Function SystemEmail(ByVal defaultEmail As String) As String
        Return u.OverrideBlank(Session("SystemEmail"), defaultEmail, "")
    End Function

    Public ReadOnly Property UseGLCompanies As Boolean
        Get
            Return u.DBBool(Session("GL_UseGLCompany"))
        End Get
    End Property

    Public ReadOnly Property RestrictToGLCompany As Boolean
        Get
            Return u.DBBool(Session("RestrictToGLCompany"))
        End Get
    End Property

    ''' <summary>
    ''' Whether the session's user holds the right; rights are kept in the user's "rights" session.
    ''' </summary>
    Public Function Right(ByVal rightID As String) As Boolean
        ' This builds a new session and loads it on every call, so each right check costs one
        ' sptSessionGet query.
        Dim rights As New DBSession
        rights.Load("rights", UserKey)
        Return u.DBBool(rights.Session(rightID))
    End Function

End Class
