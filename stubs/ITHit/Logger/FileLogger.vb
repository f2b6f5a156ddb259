' Stand-in for ITHit.WebDAV.Client.Logger.FileLogger (IT Hit WebDAV client): the client's size-limited log file.
Imports System.IO

Namespace ITHit.WebDAV.Client.Logger
    Public Class FileLogger
        Public Shared FileSize As Long = 1048576
        Public Shared MaxBackups As Long = 1
        Public Shared LogFile As String = ""
        Public Shared Level As LogLevel
        Private Shared ReadOnly lock As New Object

        ''' <summary>
        ''' Appends the message when level passes Level. A file grown past FileSize becomes
        ''' LogFile.1 (older backups shift up, past MaxBackups they go).
        ''' </summary>
        Public Shared Sub WriteMessage(ByVal message As String, ByVal level As LogLevel)
            If FileLogger.Level = LogLevel.Off OrElse level < FileLogger.Level OrElse String.IsNullOrEmpty(LogFile) Then Return
            SyncLock lock
                If File.Exists(LogFile) AndAlso New FileInfo(LogFile).Length > FileSize Then
                    For i As Long = MaxBackups To 1 Step -1
                        Dim older As String = LogFile & "." & i
                        If File.Exists(older) Then File.Delete(older)
                        Dim newer As String = If(i = 1, LogFile, LogFile & "." & (i - 1))
                        If File.Exists(newer) Then File.Move(newer, older)
                    Next
                    If File.Exists(LogFile) Then File.Delete(LogFile)
                End If
                File.AppendAllText(LogFile, Now.ToString("yyyy-MM-dd HH:mm:ss") & vbTab & level.ToString() & vbTab & message & Environment.NewLine)
            End SyncLock
        End Sub
    End Class
End Namespace
