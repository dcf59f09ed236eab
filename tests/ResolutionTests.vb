''' <summary>
''' How the console resolves what a command names: items, fields, values and links, against the stand-in
''' server's sample repository (web01 CI:1, shop CI:2 running on web01, nginx CI:3 with version 1.24).
''' </summary>
Public Class ResolutionTests

    ''' <summary>
    ''' The four references name the same item by its name, by its UID written in different case
    ''' from the stored shop-1, by a quoted '[type]\name', and by its object ID in lower case.
    ''' </summary>
    <Theory>
    <InlineData("shop")>
    <InlineData("SHOP-1")>
    <InlineData("'[Application]\shop'")>
    <InlineData("ci:2")>
    Public Sub AnItemIsFoundByNameUidTypeAndNameOrId(rRef As String)
        Using lConsole As New ConsoleDriver
            ' The UID has to be set first so that the SHOP-1 case can match.
            lConsole.Succeeds("UPDATE shop UID=shop-1")
            lConsole.Succeeds("UPDATE " & rRef & " Description=found")
            Assert.Equal("found", ConsoleDriver.Stored("shop").Fields("FLD:DESCRIPTION").Value)
        End Using
    End Sub

    <Fact>
    Public Sub AVersionIsFoundByNameDashVersionAndAMissingOrRepeatedItemFails()
        Using lConsole As New ConsoleDriver
            lConsole.Succeeds("UPDATE nginx-1.24 Released=2023-04-11")
            Assert.Equal("2023-04-11", ConsoleDriver.Stored("nginx", "1.24").Fields("FLD:RELEASED").Value)
            ' shop is an Application, so no Server of that name exists; a type name that does not
            ' exist fails earlier, with its own message.
            lConsole.Fails("UPDATE '[Server]\shop' Description=x", "Invalid CQL syntax: No item found '[Server]\shop'")
            lConsole.Fails("UPDATE '[Nothing]\shop' Description=x", "Invalid CQL syntax: Invalid Item Type specified")
            ' Two items may share a name when their types differ, but the bare name is then
            ' ambiguous and fails.
            lConsole.Succeeds("ADD twin Type=Server")
            lConsole.Succeeds("ADD twin Type=Application")
            lConsole.Fails("DELETE twin", "Invalid CQL syntax: Multiple matches found for 'twin'")
        End Using
    End Sub

    <Fact>
    Public Sub AFieldIsNamedByIdNameOrLabel()
        Using lConsole As New ConsoleDriver
            ' Fields are named case-insensitively by type name, by ID (FLD:CORES), by name
            ' ('backup time') or by display label (Bought for FLD:PURCHASED). The time 23:30 is
            ' stored with seconds as 23:30:00.
            lConsole.Succeeds("ADD web02 type=Server FLD:CORES=8 'backup time'=23:30 Bought=2024-01-05")
            Dim lItem As CIObject = ConsoleDriver.Stored("web02")
            Assert.Equal("8", lItem.Fields("FLD:CORES").Value)
            Assert.Equal("23:30:00", lItem.Fields("FLD:BACKUPTIME").Value)
            Assert.Equal("2024-01-05", lItem.Fields("FLD:PURCHASED").Value)
        End Using
    End Sub

    <Theory>
    <InlineData("UPDATE web01 Colour=red", "Invalid CQL syntax: Invalid Field 'Colour' specified")>
    <InlineData("UPDATE web01 Hosts=shop", "Invalid CQL syntax: 'Hosts' is a link, not a field. Use format link-name(links)")>
    <InlineData("UPDATE web01 Manual=guide.pdf", "Invalid CQL syntax: Cannot process field 'Manual (FLD:MANUAL)' as Attachments are not supported")>
    <InlineData("UPDATE web01 Description=a FLD:DESCRIPTION=b", "Invalid CQL syntax: Duplicate field 'FLD:DESCRIPTION (FLD:DESCRIPTION)' specified")>
    <InlineData("ADD web02 Description=x", "No Item Type supplied")>
    Public Sub ABadFieldFails(rLine As String, rMessage As String)
        Using lConsole As New ConsoleDriver
            lConsole.Fails(rLine, rMessage)
        End Using
    End Sub

    <Fact>
    Public Sub ValuesAreStoredInTheirStoredForm()
        Using lConsole As New ConsoleDriver
            Dim lLong As New String("x"c, 300)
            ' Each value goes in by its display name and is stored by ID. The bucket production
            ' becomes BKT:PROD, the team operations becomes GRP:OPS, and the owner 'Aisha Khan'
            ' becomes USR:2. Operations/jsmith becomes GRP:OPS/USR:1. The optional-user reviewer
            ' [Database Admins] is stored as GRP:DBA/ with an empty user part.
            lConsole.Succeeds("ADD web02 Type=Server Bucket=production Status=live Team=operations Owner='Aisha Khan' Assignee='Operations/jsmith' " &
                              "Reviewer=[Database Admins] 'Last Audit'='2024-02-01 10:00' Description=" & lLong & " Notes='first note'")
            Dim lFields As FieldDataCollection = ConsoleDriver.Stored("web02").Fields
            Assert.Equal("BKT:PROD", lFields("FLD:BUCKET").Value)
            Assert.Equal("STS:LIVE", lFields("FLD:STATUS").Value)
            Assert.Equal("GRP:OPS", lFields("FLD:SUPPORTGROUP").Value)
            Assert.Equal("USR:2", lFields("FLD:OWNER").Value)
            Assert.Equal("GRP:OPS/USR:1", lFields("FLD:ASSIGNEE").Value)
            Assert.Equal("GRP:DBA/", lFields("FLD:REVIEWER").Value)
            ' The local time 2024-02-01 10:00 is stored converted to UTC, with a trailing Z.
            Assert.Equal(New Date(2024, 2, 1, 10, 0, 0).ToUniversalTime.ToString("yyyy-MM-ddTHH:mm:ss") & "Z", lFields("FLD:LASTAUDIT").Value)
            ' The 300-character description is cut to its first 255 characters.
            Assert.Equal(lLong.Substring(0, 255), lFields("FLD:DESCRIPTION").Value)
            ' A history note is stored after a prefix that ends with the local time zone's
            ' standard name in brackets, and a line end is appended.
            Assert.EndsWith("(" & TimeZone.CurrentTimeZone.StandardName & ") first note" & Environment.NewLine, lFields("FLD:NOTES").Value)
        End Using
    End Sub

    <Theory>
    <InlineData("Bucket=Archive", "Invalid Bucket specified 'Archive'")>
    <InlineData("Status=Broken", "Invalid Status specified 'Broken'")>
    <InlineData("Team=Nobody", "Invalid Group specified 'Nobody'")>
    <InlineData("Owner=nobody", "Invalid User specified 'nobody'")>
    <InlineData("Assignee=Operations", "User is not optional and must be provided")>
    <InlineData("Assignee='Operations/mlee'", "User 'MLEE' is not a member of group 'OPERATIONS'")>
    <InlineData("Assignee='Everyone/mlee'", "User 'MLEE' is not a member of group 'EVERYONE'")>
    Public Sub ABadValueFails(rField As String, rMessage As String)
        Using lConsole As New ConsoleDriver
            lConsole.Fails("UPDATE web01 " & rField, rMessage)
        End Using
    End Sub

    <Fact>
    Public Sub LinksAreNamedByLabelOrKeyAndTargetsByNameTypeVersionOrId()
        Using lConsole As New ConsoleDriver
            ' A Virtual Server inherits the Server display items, Hosts among them.
            lConsole.Succeeds("ADD vm01 Type='Virtual Server' Hosts(shop)")
            ' A link can be named by its key, and a target by Type\name without brackets. CI:1 is
            ' web01, so the later 'Runs On' entry adds Since to the existing web01 link instead of
            ' making a third link. That is why the first link holds both 443 and 2024-03-01.
            lConsole.Succeeds("ADD app Type=Application VLK:RUNSON:F('Server\web01' Port=443, vm01, ~nothere) Uses(nginx-1.24) 'Runs On'(CI:1 Since=2024-03-01)")
            Dim lApp As CIObject = ConsoleDriver.Stored("app")
            Assert.Equal({"web01", "vm01"}, ConsoleDriver.Targets(lApp, "VLK:RUNSON:F"))
            Assert.Equal({"443", "2024-03-01"}, lApp.LinkSets("VLK:RUNSON:F").CILinks.First.CILink.Fields.Select(Function(f) f.Value))
            Assert.Equal({"nginx-1.24"}, ConsoleDriver.Targets(lApp, "VLK:USES:F"))
            ' vm01's reverse links list shop, then app, in the order they were made.
            Assert.Equal({"shop", "app"}, ConsoleDriver.Targets(ConsoleDriver.Stored("vm01"), "VLK:RUNSON:R"))
        End Using
    End Sub

    <Theory>
    <InlineData("'Runs On'(nothere)", "No linkable item found 'nothere'")>
    <InlineData("Uses(nginx)", "Item specification nginx is not a valid linkable item")>
    <InlineData("'Used By'(nginx)", "Invalid CQL syntax: No match found for reference 'Used By'")>
    <InlineData("'Runs On'(web01 Colour=red)", "Field 'Colour' does not exist on LinkItem Type Runs On")>
    Public Sub ABadLinkFails(rLink As String, rMessage As String)
        Using lConsole As New ConsoleDriver
            lConsole.Fails("UPDATE shop " & rLink, rMessage)
        End Using
    End Sub
End Class
