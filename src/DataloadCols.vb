' Turns a column reference from a load header into a field column or a link column. GetDataCol
' strips optional leading directives, passes the rest to ResolveColumnRef, and picks the column
' type from whether the resolved ID begins with FLD:. Resolution tries a listed valid link key,
' then a field by ID or name, then a unique display label; unresolved or ambiguous references
' raise DataloadInvalidDataException.
Imports ZalvaRen.Cimera.Common

Public MustInherit Class DataloadCol
    Public Id As String

    Protected Sub New(ByVal rId As String)
        Me.Id = rId
    End Sub

    Shared Function GetDataCol(ByVal rColRef As String, ByVal rFields As FieldDefCollection,
                                    ByVal rValidLinkKeys As KeyList,
                                    Optional ByVal rDisplayItems As FormDisplayItemCollection = Nothing) As DataloadCol
        Dim zstrId As String = rColRef
        Dim zbIgnoreMissingTarget As Boolean = False
        Dim zbDontSync As Boolean = False

        ' Directives are only recognised in the order ~ then +, so '~+X' sets both while '+~X'
        ' sets only the + flag and leaves '~X' to be resolved as a name.
        If zstrId.StartsWith("~") Then
            zbIgnoreMissingTarget = True
            zstrId = zstrId.Substring(1)
        End If

        If zstrId.StartsWith("+") Then
            zbDontSync = True
            zstrId = zstrId.Substring(1)
        End If

        Dim zstrColRef As String = DataloadCol.ResolveColumnRef(zstrId, rFields, rValidLinkKeys, rDisplayItems)

        If zstrColRef.StartsWith("FLD:", StringComparison.OrdinalIgnoreCase) Then
            ' Both directives only apply to links; a reference such as '~Name' that resolves to a
            ' field is rejected here.
            If zbIgnoreMissingTarget OrElse zbDontSync Then Throw New DataloadInvalidDataException("Directives ~ and + may not be used with fields")
            Return New DataloadColField(zstrColRef)
        Else : Return New DataloadColLink(zstrColRef, zbIgnoreMissingTarget, zbDontSync)
        End If

    End Function

    Private Shared Function ResolveColumnRef(ByVal rColRef As String, ByVal rFields As FieldDefCollection,
                                         ByVal rValidLinkKeys As KeyList,
                                         ByVal rDisplayItems As FormDisplayItemCollection) As String
        Dim zstrColRef As String
        ' VLK: references are used directly, upper-cased, only when rValidLinkKeys contains them;
        ' any other text goes on to field lookup.
        If rColRef.StartsWith("VLK:", StringComparison.OrdinalIgnoreCase) AndAlso rValidLinkKeys.Contains(rColRef) Then
            zstrColRef = rColRef.ToUpper
        Else
            Dim rzField As FieldDef = Helper.FindByNameOrId(rFields, rColRef)
            If rzField IsNot Nothing Then
                zstrColRef = rzField.ID
            Else
                If rDisplayItems Is Nothing Then Throw New DataloadInvalidDataException($"No match found for reference '{rColRef}'")
                Dim zMatchedId As New KeyList
                For Each rzItem As FormDisplayItem In rDisplayItems
                    If Not rzItem.DisplaysACustomAction AndAlso
                       rColRef.Equals(rzItem.LabelText, StringComparison.OrdinalIgnoreCase) Then
                        zMatchedId.Add(rzItem.ObjectID)
                    End If
                Next

                ' Display labels must match exactly one non-custom-action item, ignoring case; two
                ' items both labelled 'Owner' give a count of 2 and an error.
                Select Case zMatchedId.Count
                    Case 0 : Throw New DataloadInvalidDataException($"No match found for reference '{rColRef}'")
                    Case 1 : zstrColRef = zMatchedId(0)
                    Case Else : Throw New DataloadInvalidDataException($"Multiple matches for reference '{rColRef}' found. Be more specific")
                End Select
            End If
        End If
        Return zstrColRef
    End Function
End Class

Public Class DataloadInvalidDataException
    Inherits Exception

    Public Sub New(ByVal rMsg As String)
        MyBase.New(rMsg)
    End Sub
End Class
