' Converts one raw field value from a data-load row into the form the system stores. Each
' constructor finds the field definition by name or id, on an item type or on a link, keeps its
' ID, and passes the raw text to GetFieldValue. GetFieldValue turns bucket, status, group, user
' and group/user references into object IDs and reformats dates and times. It also truncates short
' text and wraps history text; other types keep their text unchanged. A field or reference that
' cannot be resolved raises DataloadInvalidDataException.
Imports ZalvaRen.Cimera.Common

Public Class DataloadRowValueFieldNEW
    Inherits DataloadRowValue

    Public Id As String
    Public Value As String

    ''' <summary>
    ''' rVersion picks the item type's CIVFields instead of its CIFields. A name or id found in
    ''' neither raises an exception that names the item type.
    ''' </summary>
    Public Sub New(rNameOrId As String, rRawValue As String, rCache As CacheBase, rGroupsAndUsersList As KeyList, rItemType As ItemType, rVersion As Boolean)
        Dim lFieldDef As FieldDef = Nothing

        If (rVersion) Then
            lFieldDef = rItemType.CIVFields.FindByNameOrId(rNameOrId)
        Else
            lFieldDef = rItemType.CIFields.FindByNameOrId(rNameOrId)
        End If

        If lFieldDef Is Nothing Then
            Throw New DataloadInvalidDataException(String.Format("Field '{0}' does not exist on Item Type {1}", rNameOrId, rItemType.Name))
        End If

        Me.Id = lFieldDef.ID

        ' Passing rItemType lets a Status field be resolved through that item type's lifecycle.
        Value = GetFieldValue(lFieldDef, rRawValue, rCache, rGroupsAndUsersList, rItemType)
    End Sub

    Public Sub New(rNameOrId As String, rRawValue As String, rCache As CacheBase, rGroupsAndUsersList As KeyList, rLink As Link)
        Dim lFieldDef As FieldDef = rLink.Fields.FindByNameOrId(rNameOrId)

        If lFieldDef Is Nothing Then
            Throw New DataloadInvalidDataException(String.Format("Field '{0}' does not exist on LinkItem Type {1}", rNameOrId, rLink.Name))
        End If

        Me.Id = lFieldDef.ID

        Value = GetFieldValue(lFieldDef, rRawValue, rCache, rGroupsAndUsersList)
    End Sub

    Public Shared Function GetFieldValue(rFieldDef As FieldDef, rValue As String, rCache As CacheBase, rGroupsAndUsersList As KeyList, Optional rzItemType As ItemType = Nothing) As String
        ' An empty value is returned as is, without any lookup. VB string comparison also treats
        ' Nothing as equal to "", so Nothing is returned unchanged too.
        If rValue = "" Then Return rValue

        ' This upper-cased, trimmed copy is used only for lookups, so " Open " is searched as
        ' "OPEN". Error messages and date parsing still use the original rValue.
        Dim lValue As String = rValue.ToUpper.Trim

        Select Case rFieldDef.Type
            Case FieldDef.FieldType.Bucket
                Dim lBucket As Bucket = rCache.Buckets.FindByNameOrId(lValue)

                If lBucket Is Nothing Then
                    Throw New DataloadInvalidDataException(String.Format("Invalid Bucket specified '{0}'", rValue))
                Else
                    Return lBucket.ObjectID
                End If

            Case FieldDef.FieldType.Status
                ' Without rzItemType the lifecycle lookup is skipped and lStatus stays Nothing, so
                ' the value is rejected as an invalid status.
                Dim lStatus As Status = If(rzItemType Is Nothing, Nothing, rCache.LifeCycles(rzItemType.LifeCycleObjectId).GetAllStatuses(rCache).FindByNameOrId(lValue))

                If lStatus Is Nothing Then
                    Throw New DataloadInvalidDataException(String.Format("Invalid Status specified '{0}'", rValue))
                Else
                    Return lStatus.ObjectID
                End If

            Case FieldDef.FieldType.RBA_Groups
                Dim lGroup As Group = rCache.Groups.FindByNameOrId(lValue)

                If lGroup Is Nothing Then
                    Throw New DataloadInvalidDataException(String.Format("Invalid Group specified '{0}'", rValue))
                Else
                    Return lGroup.ObjectID
                End If

            Case FieldDef.FieldType.RBA_Users
                Dim lUser As User = rCache.Users.FindByNameOrUseridOrId(lValue)

                If lUser Is Nothing Then
                    Throw New DataloadInvalidDataException(String.Format("Invalid User specified '{0}'", rValue))
                Else
                    Return lUser.ObjectID
                End If


            Case FieldDef.FieldType.RBA_GroupUsers, FieldDef.FieldType.RBA_GroupOptionalUser
                ' Splits the value on "/", so "ADMINS/JSMITH" gives ["ADMINS", "JSMITH"]. Any
                ' parts after the second are ignored.
                Dim lParts() As String = lValue.Split("/")

                Dim lTempGroup As Group = rCache.Groups.FindByNameOrId(lParts(0))
                If lTempGroup Is Nothing Then
                    Throw New DataloadInvalidDataException(String.Format("Invalid Group specified '{0}'", lParts(0)))
                End If

                ' Only a group was given. RBA_GroupUsers requires a user. RBA_GroupOptionalUser
                ' returns the group ID followed by a trailing "/".
                If lParts.Length = 1 Then
                    If rFieldDef.Type = FieldDef.FieldType.RBA_GroupUsers Then
                        Throw New DataloadInvalidDataException("User is not optional and must be provided")
                    End If

                    Return String.Format("{0}/", lTempGroup.ObjectID)
                Else
                    Dim lTempUser As User = rCache.Users.FindByNameOrUseridOrId(lParts(1))
                    If lTempUser Is Nothing Then
                        Throw New DataloadInvalidDataException(String.Format("Invalid User specified '{0}'", lParts(1)))
                    End If

                    Dim lTempGroupUser As String = String.Format("{0}/{1}", lTempGroup.ObjectID, lTempUser.ObjectID)

                    ' rGroupsAndUsersList is checked using the same "groupId/userId" key built
                    ' above. That user must already belong to the group.
                    If rGroupsAndUsersList.Exists(lTempGroupUser) = False Then
                        Throw New DataloadInvalidDataException(String.Format("User '{0}' is not a member of group '{1}'", lParts(1), lParts(0)))
                    End If

                    Return lTempGroupUser
                End If


            Case FieldDef.FieldType.Date_
                ' CDate parses the untrimmed original text using the current culture. Text it
                ' cannot parse throws from CDate rather than raising DataloadInvalidDataException.
                Return New CimeraDate(CDate(rValue)).ToString

            Case FieldDef.FieldType.Time_
                Return New CimeraTime(CDate(rValue)).ToString

            Case FieldDef.FieldType.DateTime_
                ' The parsed value is taken as local time and converted to UTC before it is
                ' formatted.
                Return New CimeraDateTime(CDate(rValue), CimeraDateTime.TimeZoneMode.LocalToUTC).ToString

            Case FieldDef.FieldType.ShortText
                ' Text over 255 characters is cut to its first 255. Shorter text falls through to
                ' the final Return and is kept unchanged.
                If rValue.Length > 255 Then Return rValue.Substring(0, 255)

            Case FieldDef.FieldType.HistoryText
                If rValue <> "" Then
                    Dim lList As New HistoryEntryListChanges
                    ' Builds a single history entry, tagged with the current time zone's standard
                    ' name, that holds the raw text. The list is then serialized and returned.
                    Dim lEntry As New HistoryEntry(TimeZone.CurrentTimeZone.StandardName)
                    lEntry.Text = rValue
                    lList.Add(lEntry)

                    Return lList.SerializeData.ToString
                End If

            ' These empty Case arms fall through to Return rValue, so these types keep their
            ' original case and spacing.
            Case FieldDef.FieldType.Unknown, FieldDef.FieldType.Integer_, FieldDef.FieldType.Decimal_, FieldDef.FieldType.Currency_, FieldDef.FieldType.Boolean_
            Case FieldDef.FieldType.Set_, FieldDef.FieldType.SBA_Link, FieldDef.FieldType.List, FieldDef.FieldType.ListMulti

        End Select

        Return rValue
    End Function
End Class
