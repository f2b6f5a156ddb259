''' <summary>
''' Names that MacWebDAV.vb uses and that bind outside the project's own types. Nested types are
''' found before namespace types, so these win inside MacWebDAV only.
''' </summary>
Partial Public Class MacWebDAV
  ''' <summary>
  ''' ItemType.Resource (MacWebDAV.vb:23) is the WebDAV client's item type; the project enum
  ''' ItemType would hide it.
  ''' </summary>
  Public NotInheritable Class ItemType
    Public Const Resource As Global.ITHit.WebDAV.Client.ItemType = Global.ITHit.WebDAV.Client.ItemType.Resource
  End Class

  ''' <summary>
  ''' WebDAV.OverwriteOption as MacWebDAV.vb names it, with DoNothing (MacWebDAV.vb:142), which the
  ''' enum lacks. DoNothing is 3: no test before the copy and no overwrite, so an existing target
  ''' makes the copy fail with an error instead of throwing.
  ''' </summary>
  Public NotInheritable Class WebDAV
    Public NotInheritable Class OverwriteOption
      Public Const DoNothing As Global.GALTEVIO.Framework.WebDAV.OverwriteOption = CType(3, Global.GALTEVIO.Framework.WebDAV.OverwriteOption)
      Public Const REPLACE As Global.GALTEVIO.Framework.WebDAV.OverwriteOption = Global.GALTEVIO.Framework.WebDAV.OverwriteOption.REPLACE
    End Class
  End Class

  Private Sub appendReviewErrorAlias(message As String) Implements IReview.appendReviewError
    appendReviewError(message)
  End Sub
End Class
