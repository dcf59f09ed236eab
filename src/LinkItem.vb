''' <summary>
''' Holds one link command entry: its action, the linked item's reference, and the field values to
''' set on it.
''' </summary>
Public Class LinkItem
    Public Property Action As CommandLinkAction

    Public Property LinkedItemRef As String
    Public ReadOnly Property FieldValues As New List(Of FieldParm)

    Public Sub New(rAction As CommandLinkAction, rLinkedItemRef As String)
        Me.Action = rAction
        Me.LinkedItemRef = rLinkedItemRef

    End Sub

End Class
