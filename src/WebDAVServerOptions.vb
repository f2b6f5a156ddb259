Imports Newtonsoft.Json

''' <summary>
''' Settings of one storage server. optionsString is the JSON of the fields, which New(String)
''' reads back; the DORLEMEX server's ServerOptions property uses the same form.
''' </summary>
<JsonObject(MemberSerialization.Fields)>
Public Class WebDAVServerOptions
    ''' <summary>
    ''' What a client or project folder is named after. Project folders use the same values, and
    ''' NOT_USED there means ID, since every project has a folder.
    ''' </summary>
    Public Enum ClientOption
        NOT_USED = 0
        ''' <summary>client ID or project number</summary>
        ID = 1
        NAME = 2
        ''' <summary>ID, separator, name</summary>
        ID_NAME = 3
    End Enum

    Public serverURL As String = ""
    Public clientFolder As ClientOption
    Public clientSep As String = ""
    Public projectFolder As ClientOption
    Public projectSep As String = ""
    Public type As WebDAV.ServerType
    Public alternatePath As String = ""
    Public userID As String = ""
    Public password As String = ""
    ''' <summary>
    ''' Box root folder or S3 bucket.
    ''' </summary>
    Public rootPath As String = ""
    ''' <summary>
    ''' Encrypted S3 keys.
    ''' </summary>
    Public authToken As String = ""
    Public webDavServerKey As Long
    Public useSafeFileName As Boolean
    Public serverVersion As String = ""

    Public Sub New(ByVal optionsString As String)
        JsonConvert.PopulateObject(optionsString, Me)
    End Sub

    Public Sub New(ByVal serverOptions As String, ByVal serverVersion As String)
        Me.New(serverOptions)
        Me.serverVersion = serverVersion
    End Sub

    ''' <summary>
    ''' The folder options arrive as numbers in text (ClientFolder / ProjectFolder columns, or the
    ''' ClientFolderOption / ProjectFolderOption app settings); blank is 0.
    ''' </summary>
    Public Sub New(ByVal url As String, ByVal clientFolderOption As String, ByVal clientSep As String, ByVal projectFolderOption As String, ByVal projectSep As String, ByVal type As WebDAV.ServerType, ByVal alternatePath As String, ByVal userID As String, ByVal password As String, ByVal rootPath As String, ByVal authToken As String, ByVal serverKey As Long)
        serverURL = url
        clientFolder = Val(clientFolderOption)
        Me.clientSep = clientSep
        projectFolder = Val(projectFolderOption)
        Me.projectSep = projectSep
        Me.type = type
        Me.alternatePath = alternatePath
        Me.userID = userID
        Me.password = password
        Me.rootPath = rootPath
        Me.authToken = authToken
        webDavServerKey = serverKey
    End Sub

    Public ReadOnly Property optionsString As String
        Get
            Return JsonConvert.SerializeObject(Me)
        End Get
    End Property

    Public ReadOnly Property isBox As Boolean
        Get
            Return type = WebDAV.ServerType.BOX_NET
        End Get
    End Property

    Public ReadOnly Property isAmazon As Boolean
        Get
            Return type = WebDAV.ServerType.AMAZON
        End Get
    End Property

    Public ReadOnly Property isDORLEMEXAmazon As Boolean
        Get
            Return WebDAV.usingDORLEMEXAmazon(Me)
        End Get
    End Property

    ''' <summary>
    ''' The client folder name, "" when client folders are not used. With explode the name ends in
    ''' "/" so that it can be joined into a path.
    ''' </summary>
    Public Function getClientNode(ByVal clientID As String, ByVal clientName As String, ByVal explode As Boolean) As String
        If clientFolder = ClientOption.NOT_USED Then Return ""
        Return node(clientFolder, clientSep, clientID, clientName, explode)
    End Function

    Public Function getProjectNode(ByVal projectNumber As String, ByVal projectName As String, ByVal explode As Boolean) As String
        Return node(projectFolder, projectSep, projectNumber, projectName, explode)
    End Function

    Private Shared Function node(ByVal opt As ClientOption, ByVal sep As String, ByVal id As String, ByVal name As String, ByVal explode As Boolean) As String
        Dim s As String
        Select Case opt
            Case ClientOption.NAME
                s = name
            Case ClientOption.ID_NAME
                s = id & sep & name
            Case Else
                s = id
        End Select
        Return s & If(explode, "/", "")
    End Function
End Class
