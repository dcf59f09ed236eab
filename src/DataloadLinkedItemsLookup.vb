' Stores object IDs under one key joined as link key, '|', item name, so Exists, GetLinkedItem and
' AddLinkedItem must build it the same way; FindLinkedItem checks Exists before reading.
Imports ZalvaRen.Cimera.Common

Public Class DataloadLinkedItemsLookup
    Private mzSavedItemList As New StringCollection

    Function GetLinkedItem(ByVal rstrValidLinkKey As String, ByVal rstrItemName As String) As String
        Return Me.mzSavedItemList(rstrValidLinkKey & "|" & rstrItemName)
    End Function

    Function Exists(ByVal rstrValidLinkKey As String, ByVal rstrItemName As String) As Boolean
        Return Me.mzSavedItemList.Exists(rstrValidLinkKey & "|" & rstrItemName)
    End Function

    Sub AddLinkedItem(ByVal rstrValidLinkKey As String, ByVal rstrItemName As String, ByVal rstrCIObjID As String)
        Me.mzSavedItemList.Add(rstrCIObjID, rstrValidLinkKey & "|" & rstrItemName)
    End Sub

End Class
