Imports com.TheSilentGroup.Fluorine
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq

Namespace Converters

    ''' <summary>
    ''' JSON in the remoting object form: objects are ASObject, arrays are Array.
    ''' </summary>
    Public Class WJsonSerializer

        ''' <summary>
        ''' JToken.Parse accepts any JSON value, but the result is converted to ASObject on return,
        ''' so the text is expected to hold an object at its top level.
        ''' </summary>
        Public Function DeserializeObject(ByVal json As String) As ASObject
            Return toValue(JToken.Parse(json))
        End Function

        Private Function toValue(ByVal token As JToken) As Object
            Select Case token.Type
                Case JTokenType.Object
                    Dim o As New ASObject
                    ' Each property value is converted recursively, so nested objects become
                    ' ASObjects at every depth.
                    For Each p As JProperty In token.Children(Of JProperty)()
                        o(p.Name) = toValue(p.Value)
                    Next
                    Return o
                Case JTokenType.Array
                    ' Elements keep their order and come back as an Object array: [1,"a"] becomes
                    ' {1L, "a"}, because Json.NET reads integers as Long by default.
                    Return token.Select(Function(t) toValue(t)).ToArray()
                Case Else
                    ' Anything else is a JValue, which yields its .NET value, or Nothing for a
                    ' JSON null.
                    Return CType(token, JValue).Value
            End Select
        End Function

        ''' <summary>
        ''' Dates are written with dateFormat (a .NET custom format).
        ''' </summary>
        Public Function SerializeASObject(ByVal obj As ASObject, ByVal dateFormat As String) As String
            ' DateFormatString only affects DateTime values; every other member is written with
            ' the serializer's defaults.
            Return JsonConvert.SerializeObject(obj, New JsonSerializerSettings With {.DateFormatString = dateFormat})
        End Function

    End Class

End Namespace
