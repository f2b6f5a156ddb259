' Stand-in for ITHit.WebDAV.Client.Logger.LogLevel (IT Hit WebDAV client): log levels, from everything to nothing.
Namespace ITHit.WebDAV.Client.Logger
    Public Enum LogLevel
        All = 0
        [Error] = 1
        Off = 2
    End Enum
End Namespace
