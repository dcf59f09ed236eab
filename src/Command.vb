''' <summary>
''' A parsed command: what to do, to which existing item (none for ADD) of which item type, with the
''' resolved field values and links.
''' </summary>
Public Class Command
    Public ReadOnly Property CommandType As CommandType
    Public Property ExistingItem As ObjectSpec
    Public Property ItemType As ItemType
    Public ReadOnly Property FieldParameters As New List(Of ResolvedFieldParm)
    Public ReadOnly Property ValidLinkParameters As New List(Of ResolvedValidLinkParm)

    Public Sub New(ByVal rCommandType As CommandType)
        CommandType = rCommandType
    End Sub
End Class
