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
            Return ge_ErrorCodes.None
        End Function

        Public Function UpdateObject(rObject As CIObject, rErr As ErrorInfo) As Integer
            If Not mObjects.ContainsKey(rObject.ObjectID) Then Return Fail(rErr, String.Format("Object '{0}' not found", rObject.ObjectID))
            mObjects(rObject.ObjectID) = rObject
            Return ge_ErrorCodes.None
        End Function

        ''' <summary>
        ''' Deletes the object, and with an item its versions.
        ''' </summary>
        Public Function DeleteObject(rId As String, rErr As ErrorInfo) As Integer
            If Not mObjects.Remove(rId) Then Return Fail(rErr, String.Format("Object '{0}' not found", rId))
            For Each lVersion As CIObject In mObjects.Values.Where(Function(o) o.ItemID.Equals(rId, StringComparison.OrdinalIgnoreCase)).ToList
                mObjects.Remove(lVersion.ObjectID)
            Next
            Return ge_ErrorCodes.None
        End Function

        Private Shared Function Fail(rErr As ErrorInfo, rText As String) As Integer
            rErr.Text = rText
            Return ge_ErrorCodes.Error
        End Function

    End Class

End Namespace
