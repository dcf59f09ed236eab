''' <summary>
''' Unspecified comes first, so it is the value 0 that an unset CommandLinkAction holds.
''' </summary>
Public Enum CommandLinkAction
    Unspecified
    Add
    AddIfExists
    Remove
End Enum

Public Class ResolvedCommandParameter

    Public ReadOnly Property Id As String

    ''' <summary>
    ''' Protected, so only derived parameter types are created; Id is fixed at construction.
    ''' </summary>
    Protected Sub New(rId As String)
        Id = rId
    End Sub
End Class

Public Class ResolvedFieldParm
    Inherits ResolvedCommandParameter

    Public Property Value As String

    Public Sub New(rFieldId As String, rValue As String)
        MyBase.New(rFieldId)
        Value = rValue
    End Sub
End Class

Public Class ResolvedLinkItem
    ''' <summary>
    ''' The default action that needs to be performed on the linked item status.
    ''' </summary>
    ''' <remarks>
    '''   This can vary in your UI and where possible should aim to minimize the workflow.
    '''   Typically this can ref the calling UI which then negotiates the relevant actions.
    '''   In circumstances of no UI (i.e. python) then the most optimal setting should be used.
    ''' </remarks>
    Public Property Action As CommandLinkAction
    Public Property LinkedItemId As String

    ''' <summary>
    ''' Created empty with each item and read-only, so it is never null; add field values to it
    ''' rather than replace it.
    ''' </summary>
    Public ReadOnly Property FieldValues As List(Of ResolvedFieldParm) = New List(Of ResolvedFieldParm)

    Public Sub New(rAction As CommandLinkAction, rLinkedItemId As String)
        Action = rAction
        LinkedItemId = rLinkedItemId
    End Sub
End Class

Public Class ResolvedValidLinkParm
    Inherits ResolvedCommandParameter
    ''' <summary>
    ''' Flag to ensure this object is linked to a source object.
    ''' </summary>
    Public Property SyncLinks As Boolean = False

    Public ReadOnly Property LinkItems As List(Of ResolvedLinkItem) = New List(Of ResolvedLinkItem)

    ''' <summary>
    ''' The key becomes Id; SyncLinks stays False unless passed.
    ''' </summary>
    Public Sub New(rValidLinkKey As String, Optional rSyncLinks As Boolean = False)
        MyBase.New(rValidLinkKey)
        SyncLinks = rSyncLinks
    End Sub
End Class
