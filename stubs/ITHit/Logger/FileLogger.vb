' Stand-in for ITHit.WebDAV.Client.Logger.FileLogger (IT Hit WebDAV client): the client's size-limited log file.
Namespace ITHit.WebDAV.Client.Logger
    Public Class FileLogger
        Public Shared FileSize As Long = 1048576
        Public Shared MaxBackups As Long = 1
        Public Shared LogFile As String = ""
        Public Shared Level As LogLevel

        ''' <summary>
        ''' Appends the message when level passes Level.
        ''' </summary>
        Public Shared Sub WriteMessage(ByVal message As String, ByVal level As LogLevel)
            Throw New NotImplementedException("File storage issue")
        End Sub
    End Class
End Namespace
