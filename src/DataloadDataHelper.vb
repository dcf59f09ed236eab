' Turns parsed data-load rows into field values and links and writes them onto an item.
' DataloadRowValueField converts each raw text cell into the stored format through GetFieldValue,
' which looks names up in the cache and throws DataloadInvalidDataException on bad input. A
' DataloadRow holds one value per column, in the same order as its Cols list. LoadDataIntoItem
' walks those columns to set or add fields, to create or update links and their link fields, and,
' unless a column opts out, to delete links the row no longer names.
Imports ZalvaRen.Cimera.Common


''' <summary>
''' Values pair with columns by index, so value i belongs to Cols(i). A DataloadColField column must
''' have a DataloadRowValueField at the same index, and any other column must have a
''' DataloadRowValueLinks there, or the DirectCast calls in LoadDataIntoItem throw
''' InvalidCastException.
''' </summary>
Public Class DataloadRow
    Inherits List(Of DataloadRowValue)
    Public ReadOnly Property Cols As List(Of DataloadCol)
    Public Sub New(rCols As List(Of DataloadCol))
        MyBase.New()
        ' Keeps the reference that was passed in, so several rows can share one column list.
        _Cols = rCols
    End Sub

    Public Sub LoadDataIntoItem(rItem As ZalvaRen.Cimera.Common.CIObject)
        For mIdx = 0 To Cols.Count - 1
            If TypeOf Cols(mIdx) Is DataloadColField Then
                Dim mCol As DataloadColField = DirectCast(Cols(mIdx), DataloadColField)
                Dim mVal As String = DirectCast(Me(mIdx), DataloadRowValueField).Value

                ' An empty cell takes the column's default, so a blank never clears a field that
                ' has a default.
                If mVal = "" Then
                    mVal = mCol.GetDefaultValue()
                End If

                ' An existing field is overwritten. A missing one is added with an empty second
                ' argument and Can_View access.
                If rItem.Fields.Exists(mCol.Id) Then
                    rItem.Fields(mCol.Id).Value = mVal
                Else
                    rItem.Fields.Add(New ZalvaRen.Cimera.Common.FieldData(mCol.Id, "", ZalvaRen.Cimera.Common.ge_AccessLevel.Can_View, mVal))
                End If
            Else
                Dim mCol As DataloadColLink = DirectCast(Cols(mIdx), DataloadColLink)
                Dim mLinks As DataloadRowValueLinks = DirectCast(Me(mIdx), DataloadRowValueLinks)
                ' Collects every target this row names for the column, so the sync step below
                ' knows which existing links to keep.
                Dim mLinkTargets As New KeyList
                For Each mLink In mLinks.Links
                    mLinkTargets.Add(mLink.TargetId)
                    ' A link that already exists for this link set and target only has its fields
                    ' updated, which avoids creating a duplicate link to the same target.
                    Dim mCurrLnk As ZalvaRen.Cimera.Common.CILinkData = Helper.FindLink(rItem.LinkSets, mCol.Id, mLink.TargetId)
                    If mCurrLnk IsNot Nothing Then
                        LoadFieldDataIntoLink(mCurrLnk.CILink, mLink)
                    Else
                        Dim mNewLink = Helper.CreateLink(rItem.LinkSets, mCol.Id, mLink.TargetId)
                        LoadFieldDataIntoLink(mNewLink, mLink)
                    End If
                Next

                ' With DontSync False, the item's link set is made to match the row. For example,
                ' if the item links to A, B and C and the row lists A and D, then A is updated, D
                ' is created, and B and C are deleted. With DontSync True, B and C stay.
                If mCol.DontSync = False Then
                    If rItem.LinkSets.Exists(mCol.Id) Then
                        For Each mLnk As ZalvaRen.Cimera.Common.CILinkData In rItem.LinkSets(mCol.Id).CILinks 'See if we have any links we want to delete
                            If mLinkTargets.Contains(mLnk.CILink.TargetObjectID) = False Then
                                rItem.LinkSets(mCol.Id).CILinks.Delete(mLnk.ObjectID)
                            End If
                        Next
                    End If
                End If

            End If

        Next
    End Sub

    ''' <summary>
    ''' Only the fields the row supplies for this link are written. Other fields already on the link
    ''' keep their values.
    ''' </summary>
    Private Sub LoadFieldDataIntoLink(rLink As ZalvaRen.Cimera.Common.CILink, rLinkData As DataloadRowValueLink)
        For Each mField In rLinkData.LinkFields

            If rLink.Fields.Exists(mField.Id) Then
                rLink.Fields(mField.Id).Value = mField.Value
            Else
                rLink.Fields.Add(New ZalvaRen.Cimera.Common.FieldData(mField.Id, "", ZalvaRen.Cimera.Common.ge_AccessLevel.Can_View, mField.Value))
            End If
        Next
    End Sub
End Class


''' <summary>
''' Id holds the resolved field definition ID, not the name or ID text that was supplied.
''' </summary>
Public Class DataloadRowValueField
    Inherits DataloadRowValue
    Public Id As String
    Public Value As String

    Public Shared Function GetFieldValue(rFieldDef As FieldDef, rValue As String, rCache As CacheBase, rGroupsAndUsersList As KeyList, Optional rzItemType As ZalvaRen.Cimera.Common.ItemType = Nothing) As String
        'Converts the string input value into the internal value format. Performs simple type validation.
        If rValue = "" Then Return rValue
        ' The upper-cased, trimmed copy is used only for name lookups. Error messages quote the
        ' raw text, and the date, time and string cases use rValue as given.
        Dim mVal As String = rValue.ToUpper.Trim
        Select Case rFieldDef.Type
            Case ZalvaRen.Cimera.Common.FieldDef.FieldType.LinkBucket
                Dim mBckt As ZalvaRen.Cimera.Common.Bucket = Helper.FindByNameOrId(rCache.Buckets, mVal)
                If mBckt Is Nothing Then
                    Throw New DataloadInvalidDataException(String.Format("Invalid Bucket specified '{0}'", rValue))
                Else
                    Return mBckt.ObjectID
                End If
            Case ZalvaRen.Cimera.Common.FieldDef.FieldType.LinkLifecycleTransition
                ' When no item type is supplied, as from the link-field constructor, mStatus stays
                ' Nothing and any non-empty transition value throws.
                Dim mStatus As ZalvaRen.Cimera.Common.Status = If(rzItemType Is Nothing, Nothing, rCache.LifeCycles(rzItemType.LifeCycleObjectId).GetAllStatuses(rCache).FindByNameOrId(mVal))
                If mStatus Is Nothing Then
                    Throw New DataloadInvalidDataException(String.Format("Invalid Status specified '{0}'", rValue))
                Else
                    Return mStatus.ObjectID
                End If
            Case ZalvaRen.Cimera.Common.FieldDef.FieldType.LinkUserGroup
                Dim mGroup As Group = Helper.FindByNameOrId(rCache.Groups, mVal)
                If mGroup Is Nothing Then
                    Throw New DataloadInvalidDataException(String.Format("Invalid Group specified '{0}'", rValue))
                Else
                    Return mGroup.ObjectID
                End If
            Case ZalvaRen.Cimera.Common.FieldDef.FieldType.LinkUser
                Dim mUser As User = Helper.FindByNameOrUseridOrId(rCache.Users, mVal)
                If mUser Is Nothing Then
                    Throw New DataloadInvalidDataException(String.Format("Invalid User specified '{0}'", rValue))
                Else
                    Return mUser.ObjectID
                End If
            Case ZalvaRen.Cimera.Common.FieldDef.FieldType.LinkGroupAndMemberOfGroup, ZalvaRen.Cimera.Common.FieldDef.FieldType.LinkGroupAndUserInGroup
                ' Expects "group/user". For example, "Admins/jsmith" resolves both parts to
                ' "groupId/userId", and that pair must appear in rGroupsAndUsersList. "Admins"
                ' alone gives "groupId/" for LinkGroupAndMemberOfGroup and an error for
                ' LinkGroupAndUserInGroup. Parts after the second slash are ignored.
                Dim mBits() As String = mVal.Split("/"c)
                Dim mGroup As Group = Helper.FindByNameOrId(rCache.Groups, mBits(0))
                If mGroup Is Nothing Then Throw New DataloadInvalidDataException(String.Format("Invalid Group specified '{0}'", mBits(0)))
                If mBits.Length = 1 Then
                    If rFieldDef.Type = ZalvaRen.Cimera.Common.FieldDef.FieldType.LinkGroupAndUserInGroup Then
                        Throw New DataloadInvalidDataException("User is not optional and must be provided")
                    Else
                        Return String.Format("{0}/", mGroup.ObjectID)
                    End If
                Else
                    Dim mUser As User = Helper.FindByNameOrUseridOrId(rCache.Users, mBits(1))
                    If mUser Is Nothing Then
                        Throw New DataloadInvalidDataException(String.Format("Invalid User specified '{0}'", mBits(1)))
                    Else
                        Dim mGroupUser As String = String.Format("{0}/{1}", mGroup.ObjectID, mUser.ObjectID)
                        If rGroupsAndUsersList.Exists(mGroupUser) = False Then
                            Throw New DataloadInvalidDataException(String.Format("User '{0}' is not a member of group '{1}'", mBits(1), mBits(0)))
                        End If
                        Return mGroupUser
                    End If
                End If
            Case ZalvaRen.Cimera.Common.FieldDef.FieldType.Date_
                ' CType parses the text with the current culture. Text that cannot be parsed
                ' raises InvalidCastException rather than DataloadInvalidDataException.
                Return New CimeraDate(CType(rValue, Date)).ToString
            Case ZalvaRen.Cimera.Common.FieldDef.FieldType.Time
                Return New CimeraTime(CType(rValue, Date)).ToString
            Case ZalvaRen.Cimera.Common.FieldDef.FieldType.DateTime
                Return New CimeraDateTime(CType(rValue, Date), CimeraDateTime.TimeZoneMode.Local).ToString
            Case ZalvaRen.Cimera.Common.FieldDef.FieldType.String
                ' Over-long text is cut rather than rejected: a 300-character value keeps its
                ' first 255 characters. Text of 255 characters or fewer falls through to the final
                ' Return.
                If rValue.Length > 255 Then
                    Return rValue.Substring(0, 255)
                End If
            ' This case and the ones below do nothing, so those types return the raw value
            ' unchanged, not upper-cased.
            Case ZalvaRen.Cimera.Common.FieldDef.FieldType.RichText
            Case ZalvaRen.Cimera.Common.FieldDef.FieldType.DirectoryUserName
            Case ZalvaRen.Cimera.Common.FieldDef.FieldType.FileAttachment
            Case ZalvaRen.Cimera.Common.FieldDef.FieldType.Guid
            Case ZalvaRen.Cimera.Common.FieldDef.FieldType.IsComplex
            Case ZalvaRen.Cimera.Common.FieldDef.FieldType.LinkBOM
            Case ZalvaRen.Cimera.Common.FieldDef.FieldType.LinkFolder
            Case ZalvaRen.Cimera.Common.FieldDef.FieldType.UserLookup
        End Select
        Return rValue
    End Function
    ''' <summary>
    ''' rVersion chooses whether the name is looked up among the item type's CIVFields or its
    ''' CIFields.
    ''' </summary>
    Public Sub New(rNameOrId As String, rRawValue As String, rCache As CacheBase, rGroupsAndUsersList As KeyList, rItemType As ItemType, rVersion As Boolean)
        Dim mFieldDef As FieldDef = Nothing
        If rVersion Then
            mFieldDef = Helper.FindByNameOrId(rItemType.CIVFields, rNameOrId)
        Else
            mFieldDef = Helper.FindByNameOrId(rItemType.CIFields, rNameOrId)
        End If

        If mFieldDef Is Nothing Then
            Throw New DataloadInvalidDataException(String.Format("Field '{0}' does not exist on Item Type {1}", rNameOrId, rItemType.Name))
        End If
        ' The Id is set before the value is converted, but if conversion throws, the caller never
        ' receives the object.
        Id = mFieldDef.ID
        Value = GetFieldValue(mFieldDef, rRawValue, rCache, rGroupsAndUsersList, rItemType)
    End Sub

    ''' <summary>
    ''' Builds a value for a field on a link. No item type is passed on, so LinkLifecycleTransition
    ''' fields cannot resolve here.
    ''' </summary>
    Public Sub New(rNameOrId As String, rRawValue As String, rCache As CacheBase, rGroupsAndUsersList As KeyList, rLink As ZalvaRen.Cimera.Common.Link)
        Dim mFieldDef As FieldDef = Helper.FindByNameOrId(rLink.Fields, rNameOrId)
        If mFieldDef Is Nothing Then
            Throw New DataloadInvalidDataException(String.Format("Field '{0}' does not exist on LinkItem Type {1}", rNameOrId, rLink.Name))
        End If
        Id = mFieldDef.ID
        Value = GetFieldValue(mFieldDef, rRawValue, rCache, rGroupsAndUsersList)
    End Sub
End Class

''' <summary>
''' Common base that lets a DataloadRow hold field values and link lists in one list.
''' </summary>
Public MustInherit Class DataloadRowValue

End Class

''' <summary>
''' One cell of a link column. Links may be empty, and then a syncing column deletes all of the
''' item's links in that set.
''' </summary>
Public Class DataloadRowValueLinks
    Inherits DataloadRowValue
    Public Links As List(Of DataloadRowValueLink)

    Public Sub New()
        MyBase.New()
        Links = New List(Of DataloadRowValueLink)

    End Sub

End Class

''' <summary>
''' One target within DataloadRowValueLinks, together with the field values to write onto that link.
''' It does not derive from DataloadRowValue.
''' </summary>
Public Class DataloadRowValueLink
    Public ReadOnly Property TargetId As String
    Public ReadOnly Property LinkFields As List(Of DataloadRowValueField)
    Public Sub New(rTargetId As String)
        MyBase.New()
        _TargetId = rTargetId
        _LinkFields = New List(Of DataloadRowValueField)
    End Sub
    Public Sub New(rTargetId As String, rLinkFields As List(Of DataloadRowValueField))
        MyBase.New()
        _TargetId = rTargetId
        ' Stores the caller's list itself, so later changes the caller makes to that list show up
        ' in LinkFields.
        _LinkFields = rLinkFields
    End Sub
End Class
