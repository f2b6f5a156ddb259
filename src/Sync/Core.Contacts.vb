Namespace Sync
Partial Public Class Core

    ''' <summary>
    ''' Deletes the contact whose data store item was deleted, as dorlemexDeleteEvent does for events: only when
    ''' the user's preference lets sync delete contacts; otherwise the truth row alone records the deletion.
    ''' </summary>
    Public Sub dorlemexDeleteContact(ByVal contactItem As Contact)

        Try
            If syncDeleteContacts Then
                d.RemoveParameters()
                d.AddParameter("@UserKey", contactItem.applicationItemKey)
                d.AddParameter("@OwnerCompanyKey", companyKey)
                d.ExecNonQuery("sptUserContactSyncDelete")
            End If
        Catch ex As Exception
            u.EmailError("Error on Sync", ex.Message & ex.StackTrace)
        End Try

    End Sub

End Class
End Namespace
