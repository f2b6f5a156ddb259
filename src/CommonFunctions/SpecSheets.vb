Imports System.Data
Imports System.Data.SqlClient

Imports com.TheSilentGroup.Fluorine

Namespace CommonFunctions

Public Class SpecSheets
	Inherits RemoteObjectHandler

	Public Sub New()
	End Sub
	Public Function deleteSpecSheet(ByVal request As ASObject) As ASObject
		'sptSpecSheetDelete
		If Not initRequest(request, True) Then Return response
		db.RemoveParameters(False)
		' The sheet key comes from the request's parameters, while the user key below comes from
		' inherited state rather than the request.
		db.AddParameter("@SpecSheetKey", parms("SpecSheetKey"), 0, 0)
		db.AddParameter("@UserKey", SqlDbType.Int, 16, userKey, 0, 0)

		db.ExecNonQuery("sptSpecSheetDelete")
		setEndTime()
		Return response
	End Function


End Class
End Namespace
