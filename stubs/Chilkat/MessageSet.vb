' Stand-in for Chilkat.MessageSet (a set of IMAP message UIDs or sequence numbers).
Namespace Chilkat
    Public Class MessageSet
        Friend ReadOnly Ids As New List(Of Integer)

        Public ReadOnly Property Count As Integer
            Get
                Return Ids.Count
            End Get
        End Property

        Public Function GetId(ByVal index As Integer) As Integer
            Return Ids(index)
        End Function
    End Class
End Namespace
