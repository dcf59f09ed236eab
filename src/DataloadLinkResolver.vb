' Converts a load cell's link text into resolved target object IDs with optional link field
' values. ParseAndResolveLinks splits the cell, FindLinkedItem builds a query for each target name
' and runs it through the subclass's RunQuery, and ResolveLinkFields parses trailing field=data
' pairs against the link definition. Successful lookups are cached per valid link and direction in
' mLinkedItemsLookup for the resolver's lifetime, so repeated names query once.
Imports ZalvaRen.Cimera.Common

Public MustInherit Class DataloadLinkResolver
    Private mCache As CacheBase
    Private mGroupsAndUsersList As KeyList
    Private mItemType As ItemType
    ''' <summary>
    ''' Shared by every FindLinkedItem call on this instance and never cleared here.
    ''' </summary>
    Private mLinkedItemsLookup As New DataloadLinkedItemsLookup

    Protected Sub New(ByVal rCache As CacheBase, ByVal rGroupsAndUsersList As KeyList, ByVal rItemType As ItemType)
        Me.mCache = rCache
        Me.mGroupsAndUsersList = rGroupsAndUsersList
        Me.mItemType = rItemType
    End Sub

    ''' <summary>
    ''' Format: targets separated by '||', each optionally followed by '|' and field=data pairs;
    ''' 'Server A|Role=Primary|Port=80||Server B' yields two links, the first with two field values.
    ''' </summary>
    Function ParseAndResolveLinks(ByVal rValidLinkKey As String, ByVal rLinkRefs As String,
                                  ByVal rIgnoreMissingTarget As Boolean) As DataloadRowValueLinks

        Dim rzValidLinkAndDirection As ValidLinkAndDirection = Me.mCache.ValidLinks.GetValidLinkFromKey(rValidLinkKey)
        Dim rzData As New DataloadRowValueLinks

        ' An empty cell gives a value with no links rather than Nothing.
        If rLinkRefs = "" Then Return rzData
        Dim zstrLinkedItems As String() = Split(rLinkRefs, "||")
        For Each zstrLinkedItem In zstrLinkedItems
            ' Parse out fields in name
            Dim zstrSplitInfo As String() = Split(zstrLinkedItem, "|", 2)
            ' Upper-casing makes 'server a' and 'Server A' share one cache key and query text.
            Dim zstrLinkedItemRef As String = zstrSplitInfo(0).Trim.ToUpper
            Dim zstrLinkedItemCIObjid As String
            Try
                zstrLinkedItemCIObjid = FindLinkedItem(rzValidLinkAndDirection, zstrLinkedItemRef)
            Catch ex As DataloadItemNotFoundException
                ' Only a missing target is skippable; ambiguity, bad types and query errors still
                ' propagate.
                If rIgnoreMissingTarget Then Continue For Else Throw ex
            End Try

            If zstrSplitInfo.Length = 1 Then
                rzData.Links.Add(New DataloadRowValueLink(zstrLinkedItemCIObjid))
            Else
                rzData.Links.Add(New DataloadRowValueLink(zstrLinkedItemCIObjid, Me.ResolveLinkFields(Me.mCache.Links(rzValidLinkAndDirection.ValidLink.LinkObjectID), zstrSplitInfo(1))))
            End If
        Next
        Return rzData
    End Function

    ''' <summary>
    ''' Each pair splits at its first '=', so 'Note=a=b' gives field 'Note' and data 'a=b'; a pair
    ''' without '=' fails the whole cell.
    ''' </summary>
    Private Function ResolveLinkFields(ByVal rLink As Link, ByVal rLinkFields As String) As List(Of DataloadRowValueField)
        Dim zstrSplitInfo() As String = rLinkFields.Split("|"c)
        Dim zList As New Generic.List(Of DataloadRowValueField)
        For Each zstrLinkField In zstrSplitInfo
            Dim zstrFieldValueData As String() = Split(zstrLinkField, "=", 2)
            If zstrFieldValueData.Length <> 2 Then Throw New DataloadInvalidDataException($"Invalid field data format '{zstrLinkField}'. Expected format: field=data")
            Dim zstrFieldRef As String = zstrFieldValueData(0)
            Dim zstrFieldData As String = zstrFieldValueData(1)
            zList.Add(New DataloadRowValueField(zstrFieldRef, zstrFieldData, Me.mCache, Me.mGroupsAndUsersList, rLink))
        Next
        Return zList
    End Function

    Private Function FindLinkedItem(ByVal rValidLinkAndDir As ValidLinkAndDirection, ByVal rName As String) As String
        Dim zstrVLKAndDirection As String = rValidLinkAndDir.ToString

        ' First see if the item has been previously found (must be done here due to use of rValidLink parameter)
        If Me.mLinkedItemsLookup.Exists(zstrVLKAndDirection, rName) Then Return Me.mLinkedItemsLookup.GetLinkedItem(zstrVLKAndDirection, rName)

        ' Determine if an item type is specified, and resolve to livetype or citype
        Dim zstrItemType As String = ""
        Dim zstrItemName As String
        ' 'Type\Name' restricts the search to that item type; the type text is resolved to its
        ' object ID below.
        If rName.Contains("\") Then
            Dim zstrItemSpec As String() = Split(rName, "\", 2)
            zstrItemType = zstrItemSpec(0).Trim
            zstrItemName = zstrItemSpec(1).Trim
        Else
            zstrItemName = rName.Trim
        End If
        If Not zstrItemType = "" Then
            Dim rziItemType As ItemType = Me.mCache.CITypes.BuiltItemTypes.FindByNameOrId(zstrItemType)
            If rziItemType Is Nothing Then Throw New DataloadInvalidDataException("Invalid Item Type specified")
            zstrItemType = rziItemType.ObjectID
        End If

        ' Determine if a group is specified, and modify search to be restricted to that group
        Dim zstrGroup As String = ""
        Dim zstrItem As String = ""
        If zstrItemName.Contains("-") Then
            Dim zstrItemSpec As String() = Split(zstrItemName, "-", 2)
            zstrGroup = zstrItemSpec(0).Trim
            zstrItem = zstrItemSpec(1).Trim
            ' A trailing hyphen, as in 'WEB-', leaves no item part, so the group is dropped and
            ' the whole 'WEB-' is used where branches fall back to the full name.
            If zstrItem = "" Then zstrGroup = ""
        End If

        Dim zOR As QueryLogicBlock

        ' History links match only items of the loaded type, by CI name (the group part) and
        ' version name; without a hyphen the group is empty and the whole name is the version
        ' name.
        If rValidLinkAndDir.ValidLink.ObjectID = "VLK:$HISTORY" Then
            If Not zstrItemType = "" AndAlso Not zstrItemType = Me.mItemType.ObjectID Then
                Throw New DataloadInvalidDataException("Invalid Item Type specified")
            End If
            Dim zItemName As String = zstrItemName
            If Not zstrItem = "" Then zItemName = zstrItem
            zOR = New QueryAND(New QueryCondition("FLD:O$CITYPE", QueryCondition.QueryOperator.Equals, Me.mItemType.ObjectID),
                             New QueryCondition("FLD:A$CINAME", QueryCondition.QueryOperator.Equals, zstrGroup),
                             New QueryCondition("FLD:A$CIVERSIONNAME", QueryCondition.QueryOperator.Equals, zItemName))
        Else
            ' Determine place restrictions based on direction
            Dim zValidTypeCriteria As ValidLinkTypes = Nothing
            ' Targets sit on the opposite part: going Part1 to Part2, Part2's valid types apply.
            If rValidLinkAndDir.Direction = ValidLink.Direction.Part1ToPart2 _
                    Then zValidTypeCriteria = rValidLinkAndDir.ValidLink.Part2.ValidLinkTypes _
                    Else zValidTypeCriteria = rValidLinkAndDir.ValidLink.Part1.ValidLinkTypes

            ' Add in item criteria restrictions
            zOR = New QueryOR
            For Each rzValidTypeCriteria As ValidTypeCriteria In zValidTypeCriteria
                ' With no type prefix every criterion adds an alternative; with one, only criteria
                ' of that exact type ID do.
                If zstrItemType = "" OrElse rzValidTypeCriteria.CITypeID = zstrItemType Then
                    If rzValidTypeCriteria.CIObjType = CIObject.CIObjectType.LiveObject Then
                        ' Live item object create queries that use name or objid, but not version name
                        If CIObject.IsVersion(zstrItemName) Then
                            zOR.QueryBlocks.Add(New QueryAND(New QueryCondition("FLD:A$CIOBJID", QueryCondition.QueryOperator.Equals, zstrItemName),
                                                               New QueryCondition("O$CITYPE", QueryCondition.QueryOperator.InList, Me.mCache.CITypes.GetDescendents(rzValidTypeCriteria.CITypeID))))
                        Else
                            If Not zstrItem = "" Then
                                zOR.QueryBlocks.Add(New QueryAND(New QueryCondition("FLD:A$CINAME", QueryCondition.QueryOperator.Equals, zstrGroup),
                                           New QueryCondition("FLD:A$CIVERSIONNAME", QueryCondition.QueryOperator.Equals, zstrItem),
                                           New QueryCondition("O$CITYPE", QueryCondition.QueryOperator.InList, Me.mCache.CITypes.GetDescendents(rzValidTypeCriteria.CITypeID))))
                            Else
                                ' do nothing as code below will create incorrect version if zstritemname is a version
                            End If

                        End If
                    Else
                        ' Other kinds match object ID when the text is a CI ID, else CI name,
                        ' limited to the criterion's type and its descendants.
                        zOR.QueryBlocks.Add(New QueryAND(New QueryCondition(If(CIObject.IsCI(zstrItemName), "FLD:A$CIOBJID", "FLD:A$CINAME"), QueryCondition.QueryOperator.Equals, zstrItemName),
                                                         New QueryCondition("O$CITYPE", QueryCondition.QueryOperator.InList, Me.mCache.CITypes.GetDescendents(rzValidTypeCriteria.CITypeID))))
                    End If
                End If
            Next
        End If

        ' Empty when no criterion fit, e.g. a type prefix invalid for this link or a plain
        ' non-version name where every target type is live.
        If zOR.QueryBlocks.Count = 0 Then Throw New DataloadInvalidDataException("Specified Item Type Is Not valid for this type of link")

        ' Perform query to see if item exists
        Dim zQuery As New CIQuery(CIObject.CIObjectType.LinkableItem, ge_CIDetail.ObjectID, ge_CIDetail.ObjectID, ge_CIDetail.SelectedContext, zOR, False, False, Nothing, False)
        Dim rzErr As New ErrorInfo
        Dim rzResults As New LiveObjects
        Dim rRC As Integer = Me.RunQuery(zQuery, rzResults, rzErr)
        ' Codes above Warning fail; a warning still uses the results.
        If rRC > ge_ErrorCodes.Warning Then Throw New DataloadProcessingException($"Error searching for linkable items:{vbNewLine}{rzErr.ToString(True, False)}")

        ' Handle if link cannot be resolved
        Select Case rzResults.Count
            Case 0 : Throw New DataloadItemNotFoundException($"No linkable item found '{rName}'")
            Case 1 ' nop
            Case Else : Throw New DataloadInvalidDataException($"Multiple linkable items found for '{rName}'")
        End Select


        ' Only unique matches are cached, so failing names are queried again each time.
        Me.mLinkedItemsLookup.AddLinkedItem(zstrVLKAndDirection, rName, rzResults.GetLiveObject(1).ObjectID)
        Return rzResults.GetLiveObject(1).ObjectID
    End Function

    ' Must be overridden to allow child class to run queries
    Public MustOverride Function RunQuery(ByVal rQuery As CIQuery, ByRef rResults As LiveObjects, ByRef rErr As ErrorInfo) As Integer

End Class

''' <summary>
''' Thrown only when a target query finds nothing, which ParseAndResolveLinks can skip for
''' ignore-missing-target columns.
''' </summary>
Public Class DataloadItemNotFoundException
    Inherits Exception

    Public Sub New(ByVal rMsg As String)
        MyBase.New(rMsg)
    End Sub
End Class

Public Class DataloadProcessingException
    Inherits Exception

    Public Sub New(ByVal rMsg As String)
        MyBase.New(rMsg)
    End Sub
End Class
