Imports System.IO
Imports MimeKit
Imports GALTEVIO.Framework

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Builds remoting requests, runs services behind the licence check as design.md says, and writes
''' test rows through the library's own DAL.
''' </summary>
Public Module Support

    ''' <summary>
    ''' The tests run as the web application does: its web.config, copied beside them, gives the
    ''' connection string and settings through ASP.NET's configuration under Mono.
    ''' </summary>
    Sub New()
        AppDomain.CurrentDomain.SetData(".appPath", AppDomain.CurrentDomain.BaseDirectory)
        AppDomain.CurrentDomain.SetData(".appVPath", "/")
        AppDomain.CurrentDomain.SetData(".:!MonoAspNetHostedApp!:.", "yes")
        WebContext(registered:=False)
    End Sub

    ''' <summary>A request envelope whose parameters are the given name/value pairs.</summary>
    Public Function Request(ByVal ParamArray pairs() As Object) As ASObject
        Dim parameters As New ASObject
        For i As Integer = 0 To pairs.Length - 1 Step 2
            parameters(pairs(i)) = pairs(i + 1)
        Next
        Dim r As New ASObject
        r("parameters") = parameters
        Return r
    End Function

    ''' <summary>The service in the handler's own in-process mode for company 1, user 1.</summary>
    Public Function Behind(Of T As RemoteObjectHandler)(ByVal service As T) As T
        service.isSynchronous = True
        service.companyKey = 1
        service.userKey = 1
        Return service
    End Function

    Public Sub Sql(ByVal ParamArray statements() As String)
        Dim d As New DAL
        For Each statement As String In statements
            d.ExecNonQuery(CommandType.Text, statement)
        Next
    End Sub

    Public Function Scalar(ByVal text As String) As Object
        Return New DAL().ExecScalar(CommandType.Text, text)
    End Function

    ''' <summary>The Maildirs of mail/start-mail.sh: the SMTP sink's (sink) and the test mailbox's.</summary>
    Public ReadOnly MailRoot As String = Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "../../../../.data/mail"))

    Public Sub ClearFolder(ByVal folder As String)
        For Each sub_ As String In {"new", "cur"}
            Dim dir As String = Path.Combine(MailRoot, folder, sub_)
            If Directory.Exists(dir) Then
                For Each f As String In Directory.GetFiles(dir)
                    File.Delete(f)
                Next
            End If
        Next
    End Sub

    ''' <summary>The messages the SMTP sink received since it was last cleared.</summary>
    Public Function Received() As List(Of MimeMessage)
        Return Directory.GetFiles(Path.Combine(MailRoot, "sink", "new")).OrderBy(Function(f) File.GetLastWriteTimeUtc(f)) _
            .Select(Function(f) MimeMessage.Load(f)).ToList()
    End Function

    ''' <summary>
    ''' A current HttpContext; registered puts the application state that a passed licence check
    ''' writes (AppRegistrationKey), as design.md allows tests to do.
    ''' </summary>
    Public Sub WebContext(ByVal registered As Boolean)
        HttpContext.Current = New HttpContext(New HttpRequest("", "http://127.0.0.1/", ""), New HttpResponse(New StringWriter))
        HttpContext.Current.Application("AppRegistrationKey") = If(registered, "REGISTERED", "")
    End Sub

    Public Function Addresses(ByVal list As InternetAddressList) As String
        Return String.Join(",", list.Mailboxes.Select(Function(m) m.Address))
    End Function

End Module
