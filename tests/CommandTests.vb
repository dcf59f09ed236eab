Imports ZalvaRen.Cimera.Controls

''' <summary>
''' ADD, UPDATE, DELETE and ADDVERSION typed into the console, checked in the stored data. The sample
''' repository holds web01 (a Server), shop (an Application running on web01) and nginx with version 1.24.
''' </summary>
Public Class CommandTests

    ''' <summary>
    ''' Hosts is the Server display label for VLK:RUNSON:R, the reverse end of Runs On, so shop is
    ''' linked from web02's side. Port=443 inside the parentheses sets a field of that link, which
    ''' Runs On defines, not a field of either item; Single also checks that exactly one link was
    ''' made.
    ''' </summary>
    <Fact>
    Public Sub AddStoresTheItemWithItsNameTypeFieldsAndLinks()
        Using lConsole As New ConsoleDriver
            lConsole.Succeeds("ADD web02 Type=Server Description=new Hosts(shop Port=443)")
            Dim lItem As CIObject = ConsoleDriver.Stored("web02")
            Assert.Equal("TYP:SERVER", lItem.Fields("FLD:O$CITYPE").Value)
            Assert.Equal("new", lItem.Fields("FLD:DESCRIPTION").Value)
            Assert.Equal({"shop"}, ConsoleDriver.Targets(lItem, "VLK:RUNSON:R"))
            Assert.Equal("443", lItem.LinkSets("VLK:RUNSON:R").CILinks.Single.CILink.Fields("FLD:PORT").Value)
        End Using
    End Sub

    <Fact>
    Public Sub UpdateOverwritesFieldsAndAppliesEachLinkAction()
        Using lConsole As New ConsoleDriver
            lConsole.Succeeds("ADD web02 Type=Server")
            lConsole.Succeeds("ADD web03 Type=Server")
            ' shop already runs on web01. The bare web01 entry updates that existing link in
            ' place, so it keeps first place and gets Port 22, while +web02 appends a new link
            ' with Port 80. The line succeeds although nothere is no item, so a target marked with
            ' ~ may be missing; without ~ the same name fails in ResolutionTests.
            lConsole.Succeeds("UPDATE shop Status=Retired Description=changed 'Runs On'(+web02 Port=80, ~nothere, web01 Port=22)")
            Dim lShop As CIObject = ConsoleDriver.Stored("shop")
            Assert.Equal("STS:RETIRED", lShop.Fields("FLD:STATUS").Value)
            Assert.Equal("changed", lShop.Fields("FLD:DESCRIPTION").Value)
            Assert.Equal({"web01", "web02"}, ConsoleDriver.Targets(lShop, "VLK:RUNSON:F"))
            Assert.Equal({"22", "80"}, lShop.LinkSets("VLK:RUNSON:F").CILinks.Select(Function(l) l.CILink.Fields("FLD:PORT").Value))

            ' web03 exists but was never linked to shop, and the line still succeeds, so removing
            ' a link that is not there is not an error.
            lConsole.Succeeds("UPDATE shop 'Runs On'(-web01, -web03)")
            Assert.Equal({"web02"}, ConsoleDriver.Targets(lShop, "VLK:RUNSON:F"))

            ' SYNC replaces the whole set with exactly the listed targets, in the listed order:
            ' web02 is dropped and web03 comes before web01.
            lConsole.Succeeds("UPDATE shop 'Runs On'(SYNC web03, web01)")
            Assert.Equal({"web03", "web01"}, ConsoleDriver.Targets(lShop, "VLK:RUNSON:F"))
        End Using
    End Sub

    <Fact>
    Public Sub DeleteRemovesTheItem()
        Using lConsole As New ConsoleDriver
            ' After the delete, the name no longer resolves, so the failure is a CQL syntax
            ' message from looking up the item rather than a server error.
            lConsole.Succeeds("DELETE shop")
            lConsole.Fails("UPDATE shop Description=x", "Invalid CQL syntax: No item found 'shop'")
        End Using
    End Sub

    <Fact>
    Public Sub AddVersionStoresANewVersionThatUpdateThenFinds()
        Using lConsole As New ConsoleDriver
            ' Release is the root type's version label for FLD:A$CIVERSIONNAME, and Released is a
            ' version field that only Software has. 'Previous Version' is VLK:$HISTORY:F and 'Used
            ' By' is VLK:USES:R, both display items on versions.
            lConsole.Succeeds("ADDVERSION nginx Release=1.25 Released=2024-05-01 'Previous Version'(nginx-1.24) 'Used By'(shop)")
            Dim lVersion As CIObject = ConsoleDriver.Stored("nginx", "1.25")
            Assert.Equal(ConsoleDriver.Stored("nginx").ObjectID, lVersion.ItemID)
            Assert.Equal("2024-05-01", lVersion.Fields("FLD:RELEASED").Value)
            Assert.Equal({"nginx-1.24"}, ConsoleDriver.Targets(lVersion, "VLK:$HISTORY:F"))
            Assert.Equal({"shop"}, ConsoleDriver.Targets(lVersion, "VLK:USES:R"))

            ' The name-dash-version form finds the version just added, not the item.
            lConsole.Succeeds("UPDATE nginx-1.25 Released=2024-06-01")
            Assert.Equal("2024-06-01", lVersion.Fields("FLD:RELEASED").Value)
        End Using
    End Sub

    ''' <summary>
    ''' Character positions count from 1. "ADD 'unclosed" is 13 characters, so the missing quote is
    ''' reported at 14, one past the end. In "UPDATE shop Description=a;" the ';' itself is
    ''' character 26. In "…Uses(-nginx-1.24)" the '-' is at 31, and in "…'Runs On'(SYNC +web01)" the
    ''' '+' is at 28. Structure errors write "Position:", syntax errors write "Position" without a
    ''' colon.
    ''' </summary>
    <Theory>
    <InlineData("ADD 'unclosed", "Invalid CQL structure: No closing quote found. Position: Line 1,Character 14")>
    <InlineData("ADD [unclosed", "Invalid CQL structure: No closing ']' found. Position: Line 1,Character 14")>
    <InlineData("UPDATE shop Uses(nginx-1.24", "Invalid CQL structure: Mismatched parentheses. Position: Line 1,Character 28")>
    <InlineData("UPDATE shop Description=a;", "Invalid CQL structure: Invalid character ';' found. Position: Line 1,Character 26")>
    <InlineData("FIND shop", "Invalid CQL syntax: Invalid command at position Line 1,Character 1")>
    <InlineData("ADDVERSION", "Invalid CQL syntax: No Item specified. Position Line 1,Character 11")>
    <InlineData("UPDATE shop", "Invalid CQL syntax: No field or link data specified")>
    <InlineData("DELETE shop now", "Invalid CQL syntax: Unexpected text after item. Position Line 1,Character 13")>
    <InlineData("UPDATE shop Description=", "Invalid CQL syntax: Value for 'Description' expected. Position Line 1,Character 25")>
    <InlineData("ADD app Type=Application Uses(-nginx-1.24)", "Invalid CQL syntax: Cannot remove a link when adding item. Position Line 1,Character 31")>
    <InlineData("UPDATE shop 'Runs On'(SYNC +web01)", "Invalid CQL syntax: Cannot specify link action when using SYNC option. Position Line 1,Character 28")>
    <InlineData("ADD x Type=NoSuchType", "Item Type 'NoSuchType' not found")>
    Public Sub ABadCommandFailsWithItsMessage(rLine As String, rMessage As String)
        Using lConsole As New ConsoleDriver
            lConsole.Fails(rLine, rMessage)
        End Using
    End Sub

    <Fact>
    Public Sub ExecuteReturnsTheServersErrorWithItsText()
        Using lConsole As New ConsoleDriver
            ' The command is parsed, and shop resolved, while shop still exists. Executing it
            ' after the delete therefore gets past the parser and fails only when it is executed.
            Dim lCmd As Command = New CommandParser(gzSession.Cache).Parse("UPDATE shop Description=late")
            lConsole.Succeeds("DELETE shop")
            Dim lError As New ErrorInfo
            ' Execute returns 8 here and puts the not-found text, naming the already-resolved ID,
            ' into lError.
            Assert.Equal(8, CommandExecutor.Execute(lCmd, lError))
            Assert.Equal("Object '" & lCmd.ExistingItem.ObjectID & "' not found", lError.ToString)
        End Using
    End Sub
End Class
