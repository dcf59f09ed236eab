' Stand-in for the configuration database server and the console's session with it: the schema cache and the
' stored items and versions live in memory, loaded with a small sample repository when the session is made.
Imports ZalvaRen.Cimera.Common

Namespace ZalvaRen.Cimera.Controls

    Public Class CimeraSession
        Public ReadOnly Property Cache As New CacheBase

        Private ReadOnly mObjects As New Dictionary(Of String, CIObject)(StringComparer.OrdinalIgnoreCase)
        Private mLastId As Integer

        Public Sub New()
            LoadSampleRepository()
        End Sub

        ''' <summary>
        ''' Every stored object, item or version, that meets the query's block. Returns OS_NoMatch when none
        ''' does.
        ''' </summary>
        Public Function Query(rQuery As CIQuery, ByRef rResults As LiveObjects, ByRef rErr As ErrorInfo) As Integer
            rResults = New LiveObjects
            For Each lObject As CIObject In mObjects.Values
                If rQuery.Block.Matches(Function(f) FieldValue(lObject, f)) Then
                    rResults.Add(New ObjectSpec With {.ObjectID = lObject.ObjectID, .CIType = FieldValue(lObject, "O$CITYPE"),
                                 .ObjType = If(lObject.ItemID = "", CIObject.CIObjectType.CIObject, CIObject.CIObjectType.ValidityGroup)})
                End If
            Next
            Return If(rResults.Count = 0, OSERVER_RESPONSE.OS_NoMatch, ge_ErrorCodes.None)
        End Function

        ''' <summary>
        ''' A version answers with its item's name and type; a field an object doesn't hold reads as "".
        ''' </summary>
        Private Function FieldValue(rObject As CIObject, rField As String) As String
            Select Case rField.ToUpper
                Case "A$CIOBJID" : Return rObject.ObjectID
                Case "A$CINAME", "O$CITYPE" : If rObject.ItemID <> "" Then Return FieldValue(mObjects(rObject.ItemID), rField)
            End Select
            Dim lField As FieldData = rObject.Fields("FLD:" & rField)
            Return If(lField Is Nothing, "", lField.Value)
        End Function

        Public Function GetUsersWithRoleOnGroup(rGroupId As String, ByRef rUsers As UserCollection, rErr As ErrorInfo) As Integer
            Dim lGroup As Group = Cache.Groups(rGroupId)
            If lGroup Is Nothing Then Return Fail(rErr, String.Format("Group '{0}' not found", rGroupId))
            rUsers = New UserCollection
            For Each lUserId As String In lGroup.Members
                rUsers.Add(Cache.Users(lUserId))
            Next
            Return ge_ErrorCodes.None
        End Function

        ''' <summary>
        ''' Hands out the stored object itself; UpdateObject then confirms it is still there.
        ''' </summary>
        Public Function GetObject(rId As String, ByRef rObject As CIObject, rErr As ErrorInfo) As Integer
            If Not mObjects.TryGetValue(rId, rObject) Then Return Fail(rErr, String.Format("Object '{0}' not found", rId))
            Return ge_ErrorCodes.None
        End Function

        Public Function AddObject(rObject As CIObject, rErr As ErrorInfo) As Integer
            mLastId += 1
            rObject.ObjectID = "CI:" & mLastId
            mObjects.Add(rObject.ObjectID, rObject)
            MirrorLinks(rObject)
            Return ge_ErrorCodes.None
        End Function

        ''' <summary>
        ''' Stores rVersion as a new version of the item, tied to it.
        ''' </summary>
        Public Function AddVersion(rItemId As String, rVersion As CIObject, rErr As ErrorInfo) As Integer
            If Not mObjects.ContainsKey(rItemId) Then Return Fail(rErr, String.Format("Object '{0}' not found", rItemId))
            mLastId += 1
            rVersion.ObjectID = "CIV:" & mLastId
            rVersion.ItemID = rItemId
            mObjects.Add(rVersion.ObjectID, rVersion)
            MirrorLinks(rVersion)
            Return ge_ErrorCodes.None
        End Function

        Public Function UpdateObject(rObject As CIObject, rErr As ErrorInfo) As Integer
            If Not mObjects.ContainsKey(rObject.ObjectID) Then Return Fail(rErr, String.Format("Object '{0}' not found", rObject.ObjectID))
            mObjects(rObject.ObjectID) = rObject
            MirrorLinks(rObject)
            Return ge_ErrorCodes.None
        End Function

        ''' <summary>
        ''' Deletes the object, and with an item its versions, and the links to them.
        ''' </summary>
        Public Function DeleteObject(rId As String, rErr As ErrorInfo) As Integer
            If Not mObjects.Remove(rId) Then Return Fail(rErr, String.Format("Object '{0}' not found", rId))
            Unlink(rId)
            For Each lVersion As CIObject In mObjects.Values.Where(Function(o) o.ItemID.Equals(rId, StringComparison.OrdinalIgnoreCase)).ToList
                mObjects.Remove(lVersion.ObjectID)
                Unlink(lVersion.ObjectID)
            Next
            Return ge_ErrorCodes.None
        End Function

        ''' <summary>
        ''' A link is kept at both its ends: each object that rObject links to holds the link under the reversed
        ''' key (VLK:X:F and VLK:X:R), pointing back with the same link fields, and no other links to it.
        ''' </summary>
        Private Sub MirrorLinks(rObject As CIObject)
            Unlink(rObject.ObjectID)
            For Each lSet As LinkSet In rObject.LinkSets
                Dim lKey As String = lSet.ObjectID
                Dim lReverseKey As New ValidLinkKey(lKey.Remove(lKey.Length - 1) & If(lKey.EndsWith("F"), "R", "F"))
                For Each lLink As CILinkData In lSet.CILinks
                    Dim lTarget As CIObject = Nothing
                    If Not mObjects.TryGetValue(lLink.CILink.TargetObjectID, lTarget) OrElse lTarget Is rObject Then Continue For
                    If Not lTarget.LinkSets.Exists(lReverseKey.ToString) Then lTarget.LinkSets.Add(New LinkSet(lReverseKey, ge_AccessLevel.FullAccess, False))
                    Dim lMirror As New CILink("", ge_CILinkDetail.SourceAndTarget, lReverseKey, lTarget.ObjectID, rObject.ObjectID, "", "")
                    For Each lField As FieldData In lLink.CILink.Fields : lMirror.Fields.Add(lField) : Next
                    lTarget.LinkSets(lReverseKey.ToString).CILinks.Add(lMirror)
                Next
            Next
        End Sub

        ''' <summary>
        ''' Removes the links to rId from every other object.
        ''' </summary>
        Private Sub Unlink(rId As String)
            For Each lObject As CIObject In mObjects.Values.Where(Function(o) Not mObjects.Comparer.Equals(o.ObjectID, rId))
                For Each lSet As LinkSet In lObject.LinkSets
                    For Each lLink As CILinkData In lSet.CILinks
                        If mObjects.Comparer.Equals(lLink.CILink.TargetObjectID, rId) Then lSet.CILinks.Delete(lLink.ObjectID)
                    Next
                Next
            Next
        End Sub

        Private Shared Function Fail(rErr As ErrorInfo, rText As String) As Integer
            rErr.Text = rText
            Return ge_ErrorCodes.Error
        End Function

    End Class

End Namespace
