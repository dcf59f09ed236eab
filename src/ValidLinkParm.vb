Public Class ValidLinkParm : Inherits CommandParameter

  Public ReadOnly Property LinkItems As List(Of LinkItem) = New List(Of LinkItem)
  ''' <summary>
  ''' Flag to ensure this object is linked to a source object.
  ''' </summary>
  Public Property SyncLinks As Boolean = False

  ''' <summary>
  ''' Only the reference is taken here; SyncLinks stays False and LinkItems empty until set
  ''' afterwards.
  ''' </summary>
  Public Sub New(rValidLinkRef As String)
    MyBase.New(rValidLinkRef)
  End Sub
End Class
