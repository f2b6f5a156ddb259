' Stand-in for the com.TheSilentGroup.Fluorine remoting gateway: a plain IHttpHandler that takes
' {"source": "<full class name>", "operation": "<method>", "body": {request}} as JSON, calls the
' method with the request as an ASObject and writes the returned ASObject as JSON.
Imports System.Web.Compilation
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq

Namespace com.TheSilentGroup.Fluorine
    Public Class Gateway
        Implements IHttpHandler

        Public ReadOnly Property IsReusable As Boolean Implements IHttpHandler.IsReusable
            Get
                Return True
            End Get
        End Property

        Public Sub ProcessRequest(ByVal context As HttpContext) Implements IHttpHandler.ProcessRequest
            Dim call1 As JObject
            Using reader As New IO.StreamReader(context.Request.InputStream)
                call1 = JObject.Parse(reader.ReadToEnd())
            End Using
            Dim service As Object = Activator.CreateInstance(BuildManager.GetType(CStr(call1("source")), True))
            Dim result As Object = CallByName(service, CStr(call1("operation")), CallType.Method, ToASObject(call1("body")))
            context.Response.ContentType = "application/json"
            context.Response.Write(JsonConvert.SerializeObject(result))
        End Sub

        ''' <summary>
        ''' JSON objects become ASObject, arrays Object(), and values their plain .NET value.
        ''' </summary>
        Public Shared Function ToASObject(ByVal token As JToken) As Object
            Select Case token.Type
                Case JTokenType.Object
                    Dim obj As New ASObject
                    For Each item As JProperty In CType(token, JObject).Properties
                        obj(item.Name) = ToASObject(item.Value)
                    Next
                    Return obj
                Case JTokenType.Array
                    Return CType(token, JArray).Select(Function(t) ToASObject(t)).ToArray()
                Case Else
                    Return CType(token, JValue).Value
            End Select
        End Function
    End Class
End Namespace
