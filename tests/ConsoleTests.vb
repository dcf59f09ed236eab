Imports System.IO

''' <summary>
''' The console window's own jobs.
''' </summary>
Public Class ConsoleTests

    ''' <summary>
    ''' Closing the first console at the end of its Using block writes its bounds through
    ''' CimeraForm.OnFormClosed. The second console must come back at those same bounds.
    ''' </summary>
    <Fact>
    Public Sub OpensWithMenusAndVersionAndComesBackWhereItWasLeft()
        Using lConsole As New ConsoleDriver
            Dim lForm As Form_Console = lConsole.Form
            Assert.Equal("Console", lForm.Text)
            Assert.Equal({"&File", "&View"}, lForm.BetterMenuStrip1.Items.Cast(Of ToolStripItem).Select(Function(i) i.Text))
            Assert.Equal({"&Run from file", "Stop after &error"}, lForm.mnuFile.DropDownItems.Cast(Of ToolStripItem).Select(Function(i) i.Text))
            ' Stop after error starts out checked.
            Assert.True(lForm.mnuFile_StopAfterError.Checked)
            Assert.Equal("&Clear", lForm.mnuView_Clear.Text)
            ' The first log line is the product name followed by the assembly's full version.
            Assert.StartsWith("Cimera Console " & GetType(Form_Console).Assembly.GetName.Version.ToString & vbLf, lConsole.Log)
            lForm.Bounds = New Drawing.Rectangle(40, 50, 640, 480)
        End Using
        Using lConsole As New ConsoleDriver
            Assert.Equal(New Drawing.Rectangle(40, 50, 640, 480), lConsole.Form.Bounds)
        End Using
    End Sub

    <Fact>
    Public Sub EnterEchoesAndRunsTheLineAndAnEmptyEnterOnlyResetsRecall()
        Using lConsole As New ConsoleDriver
            ' Enter returns only what the log gained: the echoed line, then the result.
            Assert.Equal("DELETE web01" & vbLf & "Command completed successfully" & vbLf, lConsole.Enter("DELETE web01"))
            Assert.Equal("", lConsole.Form.txtCmd.Text)
            lConsole.Press(Keys.Up)
            Assert.Equal("DELETE web01", lConsole.Form.txtCmd.Text)
            ' A line of only spaces echoes and runs nothing, and the next Up still brings back the
            ' last line run.
            Assert.Equal("", lConsole.Enter("   "))
            lConsole.Press(Keys.Up)
            Assert.Equal("DELETE web01", lConsole.Form.txtCmd.Text)
        End Using
    End Sub

    ''' <summary>
    ''' History here is cls, a, b. Up twice gives a and Down gives b. Up then gives a again, and
    ''' rerunning it moves a to the end, so history becomes cls, b, a. The three Ups that follow
    ''' therefore give a, b, cls; cls itself is kept in history.
    ''' </summary>
    <Fact>
    Public Sub ArrowsRecallEarlierLinesAndARerunMovesToTheEnd()
        Using lConsole As New ConsoleDriver
            lConsole.Enter("cls")
            lConsole.Enter("UPDATE web01 Description=a")
            lConsole.Enter("UPDATE web01 Description=b")
            lConsole.Press(Keys.Up)
            lConsole.Press(Keys.Up)
            Assert.Equal("UPDATE web01 Description=a", lConsole.Form.txtCmd.Text)
            lConsole.Press(Keys.Down)
            Assert.Equal("UPDATE web01 Description=b", lConsole.Form.txtCmd.Text)
            lConsole.Press(Keys.Up)
            Assert.Contains("Command completed successfully", lConsole.Enter(lConsole.Form.txtCmd.Text))
            lConsole.Press(Keys.Up)
            Assert.Equal("UPDATE web01 Description=a", lConsole.Form.txtCmd.Text)
            lConsole.Press(Keys.Up)
            Assert.Equal("UPDATE web01 Description=b", lConsole.Form.txtCmd.Text)
            lConsole.Press(Keys.Up)
            Assert.Equal("cls", lConsole.Form.txtCmd.Text)
        End Using
    End Sub

    <Fact>
    Public Sub ClsAndViewClearEmptyTheLog()
        ' cls clears even its own echo, leaving the log empty.
        Using lConsole As New ConsoleDriver
            lConsole.Enter("cls")
            Assert.Equal("", lConsole.Log)
            lConsole.Enter("DELETE web01")
            lConsole.Form.mnuView_Clear.PerformClick()
            Assert.Equal("", lConsole.Log)
        End Using
    End Sub

    <Fact>
    Public Sub RunAndTheMenuRunEachLineOfThePickedFile()
        Dim lFile As String = Path.GetTempFileName
        ' The empty middle line gets no entry in the expected log, so blank lines in a file are
        ' skipped.
        File.WriteAllLines(lFile, {"ADD web02 Type=Server", "", "UPDATE web02 Description=filed"})
        Using lConsole As New ConsoleDriver
            ' Typing run opens the file picker, and PickFile fills in the path once the dialog is
            ' showing.
            lConsole.PickFile(lFile, Sub() lConsole.Enter("run"))
            Assert.EndsWith("Run from file: " & lFile & vbLf & "ADD web02 Type=Server" & vbLf & "Command completed successfully" & vbLf &
                            "UPDATE web02 Description=filed" & vbLf & "Command completed successfully" & vbLf & "File processing complete" & vbLf, lConsole.Log)
            Assert.Equal("filed", ConsoleDriver.Stored("web02").Fields("FLD:DESCRIPTION").Value)

            lConsole.Enter("DELETE web02")
            lConsole.PickFile(lFile, Sub() lConsole.Form.mnuFile_Run.PerformClick())
            Assert.EndsWith("File processing complete" & vbLf, lConsole.Log)
            ' Stored asserts exactly one match, so this checks that the menu run added web02 again
            ' after the delete.
            ConsoleDriver.Stored("web02")

            RunFromFile(lConsole, lFile & ".missing")
            Assert.EndsWith("Run from file: " & lFile & ".missing" & vbLf & "File not found" & vbLf, lConsole.Log)
        End Using
    End Sub

    <Fact>
    Public Sub StopAfterErrorAbortsTheFileAndUncheckedTheRestRuns()
        Dim lFile As String = Path.GetTempFileName
        ' nothere is no item, so the first line fails; with the default setting the ADD never
        ' runs.
        File.WriteAllLines(lFile, {"UPDATE nothere Description=x", "ADD web02 Type=Server"})
        Using lConsole As New ConsoleDriver
            RunFromFile(lConsole, lFile)
            Assert.EndsWith("Command failed" & vbLf & "File processing aborted" & vbLf, lConsole.Log)

            ' The click unchecks the option. The second run then logs the failure and goes on to
            ' the ADD, which succeeds because the first run stopped before adding web02.
            lConsole.Form.mnuFile_StopAfterError.PerformClick()
            Assert.False(lConsole.Form.mnuFile_StopAfterError.Checked)
            RunFromFile(lConsole, lFile)
            Assert.EndsWith("Command failed" & vbLf & "ADD web02 Type=Server" & vbLf & "Command completed successfully" & vbLf & "File processing complete" & vbLf, lConsole.Log)
        End Using
    End Sub

    ''' <summary>
    ''' Calls the form's private RunFromFile(String) directly with a path, so no file picker is
    ''' opened.
    ''' </summary>
    Private Shared Sub RunFromFile(rConsole As ConsoleDriver, rPath As String)
        GetType(Form_Console).GetMethod("RunFromFile", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance, Nothing, {GetType(String)}, Nothing).Invoke(rConsole.Form, {rPath})
    End Sub
End Class
