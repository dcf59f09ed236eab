Imports ZalvaRen.Cimera.Controls

''' <summary>
''' Carries a parsed command out on the session.
''' </summary>
Public Class CommandExecutor

    ''' <summary>
    ''' Returns the server's code: below 4 success, 4 to 7 warnings, from 8 up an error whose text is in
    ''' rError.
    ''' </summary>
    Public Shared Function Execute(ByVal rCmd As Command, ByVal rError As ErrorInfo) As Integer
        Select Case rCmd.CommandType
            Case CommandType.Delete
                Return gzSession.DeleteObject(rCmd.ExistingItem.ObjectID, rError)

            Case CommandType.Add, CommandType.AddVersion
                Dim lObject As New CIObject
                LoadParameters(rCmd, lObject)
                If rCmd.CommandType = CommandType.Add Then Return gzSession.AddObject(lObject, rError)
                ' The server ties the new version to its item.
                Return gzSession.AddVersion(rCmd.ExistingItem.ObjectID, lObject, rError)

            Case Else
                Dim lObject As CIObject = Nothing
                Dim lCode As Integer = gzSession.GetObject(rCmd.ExistingItem.ObjectID, lObject, rError)
                If lCode > ge_ErrorCodes.Warning Then Return lCode
                LoadParameters(rCmd, lObject)
                Return gzSession.UpdateObject(lObject, rError)
        End Select
    End Function

    ''' <summary>
    ''' Fields are overwritten or added. A link item without an action, with + or with ~ makes the link to
    ''' its target, or updates the one there, with its link fields; - deletes it. SYNC then deletes the
    ''' link type's links to targets not named.
    ''' </summary>
    Private Shared Sub LoadParameters(ByVal rCmd As Command, ByVal rObject As CIObject)
        For Each lField As ResolvedFieldParm In rCmd.FieldParameters
            SetField(rObject.Fields, lField)
        Next

        For Each lParm As ResolvedValidLinkParm In rCmd.ValidLinkParameters
            Dim lTargets As New KeyList
            For Each lItem As ResolvedLinkItem In lParm.LinkItems
                lTargets.Add(lItem.LinkedItemId)
                Dim lLink As CILinkData = Helper.FindLink(rObject.LinkSets, lParm.Id, lItem.LinkedItemId)
                If lItem.Action = CommandLinkAction.Remove Then
                    If lLink IsNot Nothing Then rObject.LinkSets(lParm.Id).CILinks.Delete(lLink.ObjectID)
                Else
                    Dim lCILink As CILink = If(lLink Is Nothing, Helper.CreateLink(rObject.LinkSets, lParm.Id, lItem.LinkedItemId), lLink.CILink)
                    For Each lField As ResolvedFieldParm In lItem.FieldValues
                        SetField(lCILink.Fields, lField)
                    Next
                End If
            Next

            If lParm.SyncLinks AndAlso rObject.LinkSets.Exists(lParm.Id) Then
                For Each lLink As CILinkData In rObject.LinkSets(lParm.Id).CILinks
                    If lTargets.Contains(lLink.CILink.TargetObjectID) = False Then rObject.LinkSets(lParm.Id).CILinks.Delete(lLink.ObjectID)
                Next
            End If
        Next
    End Sub

    Private Shared Sub SetField(ByVal rFields As FieldDataCollection, ByVal rField As ResolvedFieldParm)
        If rFields.Exists(rField.Id) Then
            rFields(rField.Id).Value = rField.Value
        Else
            rFields.Add(New FieldData(rField.Id, "", ge_AccessLevel.Can_View, rField.Value))
        End If
    End Sub

End Class
