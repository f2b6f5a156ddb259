' Stand-in for Chilkat.StringArray (a list of strings).
Namespace Chilkat
    Public Class StringArray
        Private ReadOnly items As New List(Of String)

        Public Sub Append(ByVal value As String)
            items.Add(value)
        End Sub

        Public ReadOnly Property Count As Integer
            Get
                Return items.Count
            End Get
        End Property

        Public Function GetString(ByVal index As Integer) As String
            Return items(index)
        End Function
    End Class
End Namespace
