' Turns the item references in a link parameter into object IDs and converts its field values,
' producing a resolved parameter that is ready to load. ParseAndResolveLinks looks up the valid
' link and its link definition in the cache. It sends each link item's reference through
' FindLinkedItem, which builds a query from the reference text and the link's allowed target types
' and then runs it through RunQuery. Each successful resolution is remembered in
' mLinkedItemsLookup, keyed by the link-and-direction string and the raw reference, so a repeated
' reference on the same resolver instance does not query again.
Imports ZalvaRen.Cimera.Common
Imports ZalvaRen.Cimera.Controls

Public MustInherit Class CommandParameter
    ''' <summary>
    ''' Set only by the constructor of a derived class.
    ''' </summary>
    Public ReadOnly Property Ref As String

    Protected Sub New(ByVal rRef As String)
        Ref = rRef
    End Sub
End Class

Public Class CommandLinkResolver
    Private mCache As CacheBase
    Private mGroupsAndUsersList As KeyList
    Private mItemType As ItemType
    ''' <summary>
    ''' Lives as long as this resolver, so resolutions are shared across all ParseAndResolveLinks
    ''' calls made on it.
    ''' </summary>
    Private mLinkedItemsLookup As New DataloadLinkedItemsLookup

    Public Sub New(ByVal rCache As CacheBase, ByVal rGroupsAndUsersList As KeyList, ByVal rItemType As ItemType)
        mCache = rCache
        mGroupsAndUsersList = rGroupsAndUsersList
        mItemType = rItemType
    End Sub

    ''' <summary>
    ''' Returns the session's response code; FindLinkedItem treats any value above OS_NoMatch as an
    ''' error.
    ''' </summary>
    Public Function RunQuery(ByVal rQuery As CIQuery, ByRef rResults As LiveObjects, ByRef rErr As ErrorInfo) As Integer
        Return gzSession.Query(rQuery, rResults, rErr)
    End Function

    Public Function ParseAndResolveLinks(ByVal rValidLinkKey As String, ByVal rValidLinkParm As ValidLinkParm) As ResolvedValidLinkParm
        Dim xValidLink As ValidLinkAndDirection = mCache.ValidLinks.GetValidLinkFromKey(rValidLinkKey)

        ' The link definition supplies the field definitions that each link item's field values
        ' are checked against.
        Dim xLink As Link = mCache.Links(xValidLink.ValidLink.LinkObjectID)

        Dim xResolvedValidLinkParm As New ResolvedValidLinkParm(rValidLinkKey, rValidLinkParm.SyncLinks)

        For Each xLinkItem As LinkItem In rValidLinkParm.LinkItems
            Dim xLinkedItemRef As String
            Try
                xLinkedItemRef = FindLinkedItem(xValidLink, xLinkItem.LinkedItemRef)
            Catch ex As DataloadItemNotFoundException
                ' With AddIfExists, a reference that cannot be found drops only that item; any
                ' other action lets the not-found exception stop the whole parse.
                If xLinkItem.Action = CommandLinkAction.AddIfExists Then
                    Continue For
                Else
                    Throw ex
                End If
            End Try
            Dim xResolvedLinkItem As New ResolvedLinkItem(xLinkItem.Action, xLinkedItemRef)

            For Each xField As FieldParm In xLinkItem.FieldValues
                ' Fields may be named or given by ID, and an unknown field aborts the entire
                ' parameter.
                Dim xFieldDef As FieldDef = xLink.Fields.FindByNameOrId(xField.Ref)
                If xFieldDef Is Nothing Then
                    Throw New DataloadInvalidDataException(String.Format("Field '{0}' does not exist on LinkItem Type {1}", xField.Ref, xLink.Name))
                End If

                ' The raw value is converted in the context of the field, cache, group/user list
                ' and link, and only the converted Value is kept.
                Dim xValue As New DataloadRowValueFieldNEW(xFieldDef.ID, xField.Value, mCache, mGroupsAndUsersList, xLink)
                xResolvedLinkItem.FieldValues.Add(New ResolvedFieldParm(xFieldDef.ID, xValue.Value))
            Next

            xResolvedValidLinkParm.LinkItems.Add(xResolvedLinkItem)
        Next

        Return xResolvedValidLinkParm
    End Function

    Private Function FindLinkedItem(ByVal rValidLinkAndDir As ValidLinkAndDirection, ByVal rName As String) As String
        Dim xLinkAndDirString As String = rValidLinkAndDir.ToString
        If mLinkedItemsLookup.Exists(xLinkAndDirString, rName) Then
            Return mLinkedItemsLookup.GetLinkedItem(xLinkAndDirString, rName)
        End If

        Dim xITypeRef As String = ""
        Dim xName As String

        ' The split is limited to two parts, so only the first backslash separates the type:
        ' "Server\web01-2" gives type "Server" and name "web01-2".
        If rName.Contains("\") Then
            Dim xBits() As String = Split(rName, "\", 2)
            xITypeRef = xBits(0).Trim
            xName = xBits(1).Trim
        Else
            xName = rName.Trim
        End If

        If xITypeRef <> "" Then
            Dim xITypeFound As ItemType = mCache.CITypes.BuiltItemTypes.FindByNameOrId(xITypeRef)
            If xITypeFound Is Nothing Then
                Throw New DataloadInvalidDataException("Invalid Item Type specified")
            End If
            ' The type is replaced by its ObjectID so that later comparisons against CITypeID and
            ' mItemType work.
            xITypeRef = xITypeFound.ObjectID
        End If

        Dim xCIName As String = ""
        Dim xCIVersionName As String = ""

        ' "web01-2" gives CI name "web01" and version "2". "web01-" has an empty version, so both
        ' parts are cleared and only the whole name remains usable.
        If xName.Contains("-") Then
            Dim xBits() As String = Split(xName, "-", 2)
            xCIName = xBits(0).Trim
            xCIVersionName = xBits(1).Trim
            If xCIVersionName = "" Then
                xCIName = ""
            End If
        End If

        Dim xQueryBlock As QueryLogicBlock
        ' A history link targets a version of the resolver's own item type. With no dash, the
        ' whole name is treated as the version name and the CI name stays empty.
        If rValidLinkAndDir.ValidLink.ObjectID = "VLK:$HISTORY" Then
            If xITypeRef <> "" AndAlso xITypeRef <> mItemType.ObjectID Then
                Throw New DataloadInvalidDataException("Invalid Item Type specified")
            End If

            Dim xHistoryVersionName As String = xName
            If xCIVersionName <> "" Then
                xHistoryVersionName = xCIVersionName
            End If
            xQueryBlock = New QueryAND(New QueryCondition("FLD:O$CITYPE", QueryCondition.QueryOperator.Equals, mItemType.ObjectID), New QueryCondition("FLD:A$CINAME", QueryCondition.QueryOperator.Equals, xCIName), New QueryCondition("FLD:A$CIVERSIONNAME", QueryCondition.QueryOperator.Equals, xHistoryVersionName))
        Else

            Dim xValidTypes As ArrayList
            ' The target side depends on direction: forward links look at Part2's allowed types,
            ' and reverse links look at Part1's.
            If rValidLinkAndDir.Direction = ValidLink.Direction.Forward Then
                xValidTypes = rValidLinkAndDir.ValidLink.Part2.ValidLinkTypes
            Else
                xValidTypes = rValidLinkAndDir.ValidLink.Part1.ValidLinkTypes
            End If

            xQueryBlock = New QueryOR()
            For Each xValidType As ValidTypeCriteria In xValidTypes
                ' When a type prefix was given, only criteria for exactly that type are kept,
                ' although the query still matches descendant types.
                If xITypeRef <> "" AndAlso xValidType.CITypeID <> xITypeRef Then
                    Continue For
                End If

                If xValidType.CIObjType = CIObject.CIObjectType.Version Then
                    If CIObject.IsVersion(xName) Then
                        'We have absolute versionID, use it!
                        xQueryBlock.QueryBlocks.Add(New QueryAND(New QueryCondition("FLD:A$CIOBJID", QueryCondition.QueryOperator.Equals, xName), New QueryCondition("O$CITYPE", QueryCondition.QueryOperator.IsAValueNoOverride, mCache.CITypes.GetDescendents(xValidType.CITypeID))))
                    Else
                        ' A plain name without a version part adds nothing for version criteria.
                        If xCIVersionName <> "" Then
                            xQueryBlock.QueryBlocks.Add(New QueryAND(New QueryCondition("FLD:A$CINAME", QueryCondition.QueryOperator.Equals, xCIName), New QueryCondition("FLD:A$CIVERSIONNAME", QueryCondition.QueryOperator.Equals, xCIVersionName), New QueryCondition("O$CITYPE", QueryCondition.QueryOperator.IsAValueNoOverride, mCache.CITypes.GetDescendents(xValidType.CITypeID))))
                        End If
                    End If
                Else
                    ' A CI criterion matches by object ID when the name is in CI ID form, and by
                    ' name otherwise; in both cases it is restricted to entries with an empty
                    ' version name.
                    xQueryBlock.QueryBlocks.Add(New QueryAND(New QueryCondition(If(CIObject.IsCI(xName), "FLD:A$CIOBJID", "FLD:A$CINAME"), QueryCondition.QueryOperator.Equals, xName), New QueryCondition("FLD:A$CIVERSIONNAME", QueryCondition.QueryOperator.Equals, ""), New QueryCondition("O$CITYPE", QueryCondition.QueryOperator.IsAValueNoOverride, mCache.CITypes.GetDescendents(xValidType.CITypeID))))
                End If
            Next
        End If

        ' Reached when every criterion was filtered out or skipped, so there is nothing to search
        ' for.
        If xQueryBlock.QueryBlocks.Count = 0 Then
            Throw New DataloadInvalidDataException(String.Format("Item specification {0} is not a valid linkable item", rName))
        End If

        Dim xCIQuery As New CIQuery(CIObject.CIObjectType.Version, ge_CIDetail.ObjectID, ge_CIDetail.Latest, ge_CIDetail.None, xQueryBlock, False, False)
        Dim xErr As New ErrorInfo
        Dim xResults As New LiveObjects
        Dim xReturn As Integer = RunQuery(xCIQuery, xResults, xErr)
        ' A no-match response is not an error here; it is handled by the count check below.
        If xReturn > OSERVER_RESPONSE.OS_NoMatch Then
            Throw New DataloadProcessingException(String.Format("Error searching for linkable items:{0}{1}", vbCrLf, xErr.ToString))
        End If

        ' Exactly one match is required. Zero raises the not-found exception that the AddIfExists
        ' handling catches, and more than one is treated as ambiguous.
        Select Case xResults.Count
            Case 0
                Throw New DataloadItemNotFoundException("No linkable item found '" & rName & "'")
            Case 1
                'Okay
            Case Else
                Throw New DataloadInvalidDataException("Multiple linkable items found for '" & rName & "'")
        End Select

        ' Only successful resolutions are cached, so a failing reference is queried again each
        ' time it appears.
        mLinkedItemsLookup.AddLinkedItem(xLinkAndDirString, rName, xResults.GetLiveObject(1).ObjectID)

        Return xResults.GetLiveObject(1).ObjectID
    End Function

End Class
