' Stand-in for the Box and Dropbox cloud services (which can't be had): one HTTP server answering the calls that
' BoxWebDAV and DropBoxWebDAV make, under <prefix>box/ (Box.vb) and <prefix>dropbox/ (Dropbox.vb). What they
' store is kept in memory while the server runs.
' Run: mono CloudServer.exe <prefix URL, e.g. http://127.0.0.1:8470/>
Imports System.Text.RegularExpressions

Module Program
    Private ReadOnly gate As New Object

    Sub Main(ByVal args As String())
        Dim listener As New HttpListener
        listener.Prefixes.Add(args(0).TrimEnd("/"c) & "/")
        listener.Start()
        Console.WriteLine("Box and Dropbox stand-in on " & args(0))
        Do
            Dim ctx As HttpListenerContext = listener.GetContext()
            Threading.ThreadPool.QueueUserWorkItem(Sub() Handle(ctx))
        Loop
    End Sub

    Private Sub Handle(ByVal ctx As HttpListenerContext)
        Dim r As Reply
        Try
            Dim body As New MemoryStream
            ctx.Request.InputStream.CopyTo(body)
            Dim path As String = Regex.Replace(ctx.Request.Url.AbsolutePath, "/{2,}", "/")
            SyncLock gate
                If path.StartsWith("/box/") Then
                    r = Box.Handle(ctx.Request, path.Substring(5), body.ToArray())
                ElseIf path.StartsWith("/dropbox/") Then
                    r = Dropbox.Handle(ctx.Request, path.Substring(9), body.ToArray())
                Else
                    r = Reply.Json(404, New JObject From {{"error", "not_found"}})
                End If
            End SyncLock
        Catch ex As Exception
            Console.WriteLine(ex.ToString())
            r = Reply.Json(500, New JObject From {{"error", ex.Message}})
        End Try
        r.Send(ctx.Response)
    End Sub
End Module

''' <summary>
''' An answer: status, headers and body.
''' </summary>
Public Class Reply
    Public status As Integer
    Public body As Byte() = {}
    Public contentType As String = "application/json"
    Public headers As New Dictionary(Of String, String)

    Public Shared Function Json(ByVal status As Integer, ByVal value As JToken) As Reply
        Return New Reply With {.status = status, .body = Encoding.UTF8.GetBytes(value.ToString(Newtonsoft.Json.Formatting.None))}
    End Function

    Public Shared Function Bytes(ByVal data As Byte(), Optional ByVal contentType As String = "application/octet-stream") As Reply
        Return New Reply With {.status = 200, .body = data, .contentType = contentType}
    End Function

    Public Shared Function Empty(ByVal status As Integer) As Reply
        Return New Reply With {.status = status}
    End Function

    Public Sub Send(ByVal resp As HttpListenerResponse)
        resp.StatusCode = status
        For Each h As KeyValuePair(Of String, String) In headers
            resp.AddHeader(h.Key, h.Value)
        Next
        If body.Length > 0 Then
            resp.ContentType = contentType
            resp.ContentLength64 = body.Length
            resp.OutputStream.Write(body, 0, body.Length)
        End If
        resp.Close()
    End Sub

    ''' <summary>
    ''' The server's own address, for the links it gives.
    ''' </summary>
    Public Shared Function Base(ByVal req As HttpListenerRequest) As String
        Return req.Url.Scheme & "://" & req.Url.Authority & "/"
    End Function

    Public Shared Function NewToken() As String
        Return Guid.NewGuid().ToString("N")
    End Function
End Class
