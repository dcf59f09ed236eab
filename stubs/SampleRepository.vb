' Stand-in data: the sample repository the stand-in server starts with. Item types (Server with a subtype
' Virtual Server, Application, Software), their fields of each kind, display items, valid links, buckets, a
' life cycle, groups and users, and a few items.
Imports ZalvaRen.Cimera.Common

Namespace ZalvaRen.Cimera.Controls

    Partial Public Class CimeraSession

        Private Sub LoadSampleRepository()
            Cache.Buckets.Add(New Bucket With {.ObjectID = "BKT:PROD", .Name = "Production"})
            Cache.Buckets.Add(New Bucket With {.ObjectID = "BKT:TEST", .Name = "Test"})
            Dim lLifeCycle As New LifeCycle With {.ObjectID = "LC:STANDARD", .Name = "Standard"}
            For Each lStatus As String In {"Planned", "Live", "Retired"}
                lLifeCycle.Statuses.Add(New Status With {.ObjectID = "STS:" & lStatus.ToUpper, .Name = lStatus})
            Next
            Cache.LifeCycles.Add(lLifeCycle)
            Cache.Users.Add(New User With {.ObjectID = "USR:1", .Name = "John Smith", .Userid = "jsmith"})
            Cache.Users.Add(New User With {.ObjectID = "USR:2", .Name = "Aisha Khan", .Userid = "akhan"})
            Cache.Users.Add(New User With {.ObjectID = "USR:3", .Name = "Mei Lee", .Userid = "mlee"})
            Cache.Groups.Add(New Group With {.ObjectID = "GRP:OPS", .Name = "Operations", .IsWorkflow = True, .Members = New KeyList From {"USR:1", "USR:2"}})
            Cache.Groups.Add(New Group With {.ObjectID = "GRP:DBA", .Name = "Database Admins", .IsWorkflow = True, .Members = New KeyList From {"USR:3"}})
            Cache.Groups.Add(New Group With {.ObjectID = "GRP:ALL", .Name = "Everyone", .Members = New KeyList From {"USR:1", "USR:2", "USR:3"}})

            Dim lRoot As ItemType = AddType("TYP:$ROOT", "Item", "")
            AddField(lRoot.CIFields, "FLD:O$CITYPE", "Item Type", FieldDef.FieldType.Unknown, lRoot.CIDisplayItems, "Type")
            AddField(lRoot.CIFields, "FLD:A$CINAME", "Name", FieldDef.FieldType.ShortText)
            AddField(lRoot.CIFields, "FLD:A$CIUID", "UID", FieldDef.FieldType.ShortText)
            AddField(lRoot.CIVFields, "FLD:A$CIVERSIONNAME", "Version Name", FieldDef.FieldType.ShortText, lRoot.CIVDisplayItems, "Release")
            AddDisplayItem(lRoot.CIVDisplayItems, "VLK:$HISTORY:F", "Previous Version")

            Dim lServer As ItemType = AddType("TYP:SERVER", "Server", lRoot.ObjectID, lLifeCycle.ObjectID)
            AddField(lServer.CIFields, "FLD:BUCKET", "Bucket", FieldDef.FieldType.Bucket)
            AddField(lServer.CIFields, "FLD:STATUS", "Status", FieldDef.FieldType.Status)
            AddField(lServer.CIFields, "FLD:SUPPORTGROUP", "Support Group", FieldDef.FieldType.RBA_Groups, lServer.CIDisplayItems, "Team")
            AddField(lServer.CIFields, "FLD:OWNER", "Owner", FieldDef.FieldType.RBA_Users)
            AddField(lServer.CIFields, "FLD:ASSIGNEE", "Assignee", FieldDef.FieldType.RBA_GroupUsers)
            AddField(lServer.CIFields, "FLD:REVIEWER", "Reviewer", FieldDef.FieldType.RBA_GroupOptionalUser)
            AddField(lServer.CIFields, "FLD:PURCHASED", "Purchased", FieldDef.FieldType.Date_, lServer.CIDisplayItems, "Bought")
            AddField(lServer.CIFields, "FLD:BACKUPTIME", "Backup Time", FieldDef.FieldType.Time_)
            AddField(lServer.CIFields, "FLD:LASTAUDIT", "Last Audit", FieldDef.FieldType.DateTime_)
            AddField(lServer.CIFields, "FLD:DESCRIPTION", "Description", FieldDef.FieldType.ShortText)
            AddField(lServer.CIFields, "FLD:NOTES", "Notes", FieldDef.FieldType.HistoryText)
            AddField(lServer.CIFields, "FLD:MANUAL", "Manual", FieldDef.FieldType.Attachment)
            AddField(lServer.CIFields, "FLD:CORES", "Cores", FieldDef.FieldType.Integer_)
            AddDisplayItem(lServer.CIDisplayItems, "VLK:RUNSON:R", "Hosts")
            AddDisplayItem(lServer.CIDisplayItems, "ACT:PING", "Ping").DisplaysACustomAction = True
            AddType("TYP:VIRTUALSERVER", "Virtual Server", lServer.ObjectID, lLifeCycle.ObjectID)

            Dim lApplication As ItemType = AddType("TYP:APPLICATION", "Application", lRoot.ObjectID, lLifeCycle.ObjectID)
            AddField(lApplication.CIFields, "FLD:STATUS", "Status", FieldDef.FieldType.Status)
            AddField(lApplication.CIFields, "FLD:DESCRIPTION", "Description", FieldDef.FieldType.ShortText)
            AddDisplayItem(lApplication.CIDisplayItems, "VLK:RUNSON:F", "Runs On")
            AddDisplayItem(lApplication.CIDisplayItems, "VLK:USES:F", "Uses")

            Dim lSoftware As ItemType = AddType("TYP:SOFTWARE", "Software", lRoot.ObjectID)
            AddField(lSoftware.CIVFields, "FLD:RELEASED", "Released", FieldDef.FieldType.Date_)
            AddDisplayItem(lSoftware.CIVDisplayItems, "VLK:USES:R", "Used By")

            Dim lRunsOn As Link = AddValidLink("VLK:RUNSON", "Runs On", lApplication.ObjectID, CIObject.CIObjectType.CIObject, lServer.ObjectID, CIObject.CIObjectType.CIObject)
            AddField(lRunsOn.Fields, "FLD:PORT", "Port", FieldDef.FieldType.ShortText)
            AddField(lRunsOn.Fields, "FLD:SINCE", "Since", FieldDef.FieldType.Date_)
            AddValidLink("VLK:USES", "Uses", lApplication.ObjectID, CIObject.CIObjectType.CIObject, lSoftware.ObjectID, CIObject.CIObjectType.Version)
            AddValidLink("VLK:$HISTORY", "History", lRoot.ObjectID, CIObject.CIObjectType.Version, lRoot.ObjectID, CIObject.CIObjectType.Version)

            Dim lErr As New ErrorInfo
            Dim lWeb01 As CIObject = NewItem(lServer.ObjectID, "web01", "FLD:STATUS", "STS:LIVE")
            AddObject(lWeb01, lErr)
            Dim lShop As CIObject = NewItem(lApplication.ObjectID, "shop", "FLD:STATUS", "STS:LIVE")
            Dim lRunsOnSet As New LinkSet(New ValidLinkKey("VLK:RUNSON:F"), ge_AccessLevel.FullAccess, False)
            lRunsOnSet.CILinks.Add(New CILink("", ge_CILinkDetail.SourceAndTarget, lRunsOnSet.ValidLinkKey, "", lWeb01.ObjectID, "", ""))
            lShop.LinkSets.Add(lRunsOnSet)
            AddObject(lShop, lErr)
            Dim lNginx As CIObject = NewItem(lSoftware.ObjectID, "nginx")
            AddObject(lNginx, lErr)
            Dim lVersion As New CIObject
            lVersion.Fields.Add(New FieldData("FLD:A$CIVERSIONNAME", "", ge_AccessLevel.Can_View, "1.24"))
            AddVersion(lNginx.ObjectID, lVersion, lErr)
        End Sub

        ''' <summary>
        ''' A type starts with its parent's fields and display items.
        ''' </summary>
        Private Function AddType(rId As String, rName As String, rParentId As String, Optional rLifeCycleId As String = "") As ItemType
            Dim lType As New ItemType With {.ObjectID = rId, .Name = rName, .ParentID = rParentId, .LifeCycleObjectId = rLifeCycleId}
            Dim lParent As ItemType = Cache.CITypes(rParentId)
            If lParent IsNot Nothing Then
                For Each lField As FieldDef In lParent.CIFields : lType.CIFields.Add(lField) : Next
                For Each lField As FieldDef In lParent.CIVFields : lType.CIVFields.Add(lField) : Next
                For Each lItem As FormDisplayItem In lParent.CIDisplayItems : lType.CIDisplayItems.Add(lItem) : Next
                For Each lItem As FormDisplayItem In lParent.CIVDisplayItems : lType.CIVDisplayItems.Add(lItem) : Next
            End If
            Cache.CITypes.Add(lType)
            Return lType
        End Function

        Private Shared Sub AddField(rFields As FieldDefCollection, rId As String, rName As String, rType As FieldDef.FieldType,
                                    Optional rDisplayItems As FormDisplayItemCollection = Nothing, Optional rLabel As String = "")
            rFields.Add(New FieldDef With {.ObjectID = rId, .Name = rName, .Type = rType})
            If rDisplayItems IsNot Nothing Then AddDisplayItem(rDisplayItems, rId, rLabel)
        End Sub

        Private Shared Function AddDisplayItem(rDisplayItems As FormDisplayItemCollection, rId As String, rLabel As String) As FormDisplayItem
            Dim lItem As New FormDisplayItem With {.ObjectID = rId, .LabelText = rLabel}
            rDisplayItems.Add(lItem)
            Return lItem
        End Function

        ''' <summary>
        ''' A valid link from Part1 to Part2, each end allowing one type as items or as versions, with its link
        ''' type.
        ''' </summary>
        Private Function AddValidLink(rId As String, rName As String, rPart1Type As String, rPart1ObjType As CIObject.CIObjectType,
                                      rPart2Type As String, rPart2ObjType As CIObject.CIObjectType) As Link
            Dim lLink As New Link With {.ObjectID = rId.Replace("VLK:", "LNK:"), .Name = rName}
            Cache.Links.Add(lLink)
            Dim lValidLink As New ValidLink With {.ObjectID = rId, .Name = rName, .LinkObjectID = lLink.ObjectID}
            lValidLink.Part1.ValidLinkTypes.Add(New ValidTypeCriteria With {.CITypeID = rPart1Type, .CIObjType = rPart1ObjType})
            lValidLink.Part2.ValidLinkTypes.Add(New ValidTypeCriteria With {.CITypeID = rPart2Type, .CIObjType = rPart2ObjType})
            Cache.ValidLinks.Add(lValidLink)
            Return lLink
        End Function

        Private Shared Function NewItem(rTypeId As String, rName As String, ParamArray rFieldsAndValues As String()) As CIObject
            Dim lItem As New CIObject
            lItem.Fields.Add(New FieldData("FLD:O$CITYPE", "", ge_AccessLevel.Can_View, rTypeId))
            lItem.Fields.Add(New FieldData("FLD:A$CINAME", "", ge_AccessLevel.Can_View, rName))
            For lIdx As Integer = 0 To rFieldsAndValues.Length - 1 Step 2
                lItem.Fields.Add(New FieldData(rFieldsAndValues(lIdx), "", ge_AccessLevel.Can_View, rFieldsAndValues(lIdx + 1)))
            Next
            Return lItem
        End Function

    End Class

End Namespace
