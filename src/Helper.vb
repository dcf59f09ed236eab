' Shared lookup and link-building helpers. The FindByNameOrId family first tries the trimmed text
' as a collection key and only then scans for a case-insensitive name match, returning Nothing
' when neither fits; CreateLink adds a new link to an existing link set or creates the set first;
' GetGroupsAndUsersList builds group/user pairs for workflow groups from the global session.
Imports ZalvaRen.Cimera.Common

Public Class Helper

    Public Shared Function FindByNameOrId(ByVal rFields As FieldDefCollection, ByVal rNameOrId As String) As FieldDef
        rNameOrId = rNameOrId.Trim
        ' ID wins over name: text that is both a key and another field's name returns the keyed
        ' field.
        If rFields.Exists(rNameOrId) Then Return rFields(rNameOrId) Else Return FindByName(rFields, rNameOrId)
    End Function

    Public Shared Function FindByName(ByVal rFields As FieldDefCollection, ByVal rName As String) As FieldDef
        rName = rName.Trim
        For Each zField As FieldDef In rFields
            ' First match in collection order wins when names repeat.
            If zField.Name.Equals(rName, StringComparison.OrdinalIgnoreCase) Then Return zField
        Next
        Return Nothing
    End Function

    Public Shared Function FindByNameOrId(ByVal rBuckets As BucketCollection, ByVal rNameOrId As String) As Bucket
        rNameOrId = rNameOrId.Trim
        If rBuckets.Exists(rNameOrId) Then Return rBuckets(rNameOrId) Else Return FindByName(rBuckets, rNameOrId)
    End Function

    Public Shared Function FindByName(ByVal rBuckets As BucketCollection, ByVal rName As String) As Bucket
        rName = rName.Trim
        For Each zBucket As Bucket In rBuckets
            If zBucket.Name.Equals(rName, StringComparison.OrdinalIgnoreCase) Then Return zBucket
        Next
        Return Nothing
    End Function

    Public Shared Function FindByNameOrId(ByVal rGroups As GroupCollection, ByVal rNameOrId As String) As Group
        rNameOrId = rNameOrId.Trim
        If rGroups.Exists(rNameOrId) Then Return rGroups(rNameOrId) Else Return FindByName(rGroups, rNameOrId)
    End Function

    Public Shared Function FindByName(ByVal rGroups As GroupCollection, ByVal rName As String) As Group
        rName = rName.Trim
        For Each zGroup As Group In rGroups
            If zGroup.Name.Equals(rName, StringComparison.OrdinalIgnoreCase) Then Return zGroup
        Next
        Return Nothing
    End Function

    Public Shared Function FindByNameOrUseridOrId(ByVal rUsers As UserCollection, ByVal rNameUseridOrId As String) As User
        rNameUseridOrId = rNameUseridOrId.Trim
        ' The text is tried as a key first, then against each user's full name and then user ID,
        ' user by user, so an earlier user's user ID beats a later user's full name.
        If rUsers.Exists(rNameUseridOrId) Then Return rUsers(rNameUseridOrId) Else Return FindByNameOrUserid(rUsers, rNameUseridOrId)
    End Function

    Public Shared Function FindByNameOrUserid(ByVal rUsers As UserCollection, ByVal rstrUserNameOrId As String) As User
        rstrUserNameOrId = rstrUserNameOrId.Trim
        For Each zUser As User In rUsers
            If zUser.FullName.Equals(rstrUserNameOrId, StringComparison.OrdinalIgnoreCase) Then Return zUser
            If zUser.Userid.Equals(rstrUserNameOrId, StringComparison.OrdinalIgnoreCase) Then Return zUser
        Next
        Return Nothing
    End Function

    Public Shared Function FindLink(ByVal rLinkset As LinkSet, ByVal rTargetObjectId As String) As CILinkData
        For Each rzLinkData As CILinkData In rLinkset.CILinks
            ' Compares target IDs ignoring case and returns the first link found, or Nothing.
            If rzLinkData.CILink.TargetObjectID.Equals(rTargetObjectId, StringComparison.OrdinalIgnoreCase) Then Return rzLinkData
        Next
        Return Nothing
    End Function

    Public Shared Function FindLink(ByVal rLinksets As LinkSetCollection, ByVal rValidLinkKey As String, ByVal rTargetObjectId As String) As CILinkData
        ' A missing link set gives Nothing rather than an error.
        If Not rLinksets.Exists(rValidLinkKey) Then Return Nothing
        Return FindLink(rLinksets(rValidLinkKey), rTargetObjectId)
    End Function

    Public Shared Function CreateLink(ByVal rLinkset As LinkSet, ByVal rTargetObjectId As String) As CILink
        ' The link is built from the set's ValidLinkKey and the target ID, with empty strings for
        ' the other text arguments, and added to the set before being returned.
        Dim rzCILink As New CILink("", ge_CILinkDetail.SourceAndTarget, rLinkset.ValidLinkKey, "", rTargetObjectId, "", "")
        rLinkset.CILinks.Add(rzCILink)
        Return rzCILink
    End Function

    Public Shared Function CreateLink(ByVal rLinksets As LinkSetCollection, ByVal rValidLinkKey As String, ByVal rTargetObjectId As String) As CILink
        Dim rzVLK As New ValidLinkKey(rValidLinkKey)
        Return CreateLink(rLinksets, rzVLK, rTargetObjectId)
    End Function

    Public Shared Function CreateLink(ByVal rLinksets As LinkSetCollection, ByVal rValidLinkKey As ValidLinkKey, ByVal rTargetObjectId As String) As CILink
        Dim zstrVLK As String = rValidLinkKey.ToString
        Dim rzLinkSet As LinkSet = Nothing
        ' A link set for the key is created on demand with full access, so the first link for a
        ' key also creates its set.
        If rLinksets.Exists(zstrVLK) Then
            rzLinkSet = rLinksets(zstrVLK)
        Else
            rzLinkSet = New LinkSet(rValidLinkKey, ge_AccessLevel.FullAccess, False)
            rLinksets.Add(rzLinkSet)
        End If
        Return CreateLink(rzLinkSet, rTargetObjectId)
    End Function

    ''' <summary>
    ''' Replaces rzGroupsAndUsersList with a new list of 'groupID/userID' entries, one per user with
    ''' a role on each workflow group; the first lookup error above Warning stops the scan and
    ''' returns its code, leaving a partial list.
    ''' </summary>
    Public Shared Function GetGroupsAndUsersList(ByRef rzGroupsAndUsersList As KeyList, rzErr As ErrorInfo) As Integer
        rzGroupsAndUsersList = New KeyList
        For Each rzGroup As Group In ZalvaRen.Cimera.Controls.CimeraGlobal.gzSession.Cache.Groups
            If rzGroup.IsWorkflow Then
                Dim rUsers As UserCollection = Nothing
                Dim rc As Integer = ZalvaRen.Cimera.Controls.CimeraGlobal.gzSession.GetUsersWithRoleOnGroup(rzGroup.ObjectID, rUsers, rzErr)
                If rc > ge_ErrorCodes.Warning Then Return rc
                For Each rzUser As User In rUsers
                    rzGroupsAndUsersList.Add(rzGroup.ObjectID & "/" & rzUser.ObjectID)
                Next
            End If
        Next
        Return ge_ErrorCodes.None
    End Function
End Class
