' Stand-in for Chilkat.Xml (Chilkat's XML node, here the document's root element), over System.Xml.XmlDocument.
Imports System.Xml

Namespace Chilkat
    Public Class Xml
        Private moDoc As New XmlDocument
        Public Property LastErrorText As String = ""

        ' A text that is not XML sets LastErrorText and throws (XmlException), so it is never read as an empty reply.
        Public Function LoadXml(ByVal xmlText As String) As Boolean
            Try
                moDoc.LoadXml(xmlText)
            Catch ex As XmlException
                LastErrorText = ex.Message
                Throw
            End Try
            LastErrorText = ""
            Return True
        End Function

        Public Sub AddAttribute(ByVal name As String, ByVal value As String)
            moDoc.DocumentElement.SetAttribute(name, value)
        End Sub

        Public Sub NewChild2(ByVal tag As String, ByVal content As String)
            moDoc.DocumentElement.AppendChild(moDoc.CreateElement(tag)).InnerText = content
        End Sub

        Public Function GetXml() As String
            Return moDoc.OuterXml
        End Function

        Public ReadOnly Property NumChildren As Integer
            Get
                Return moDoc.DocumentElement.SelectNodes("*").Count
            End Get
        End Property
    End Class
End Namespace
