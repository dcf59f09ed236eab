''' <summary>
''' Interactive command console. Each command typed in txtCmd or read from a file goes through
''' ProcessCmd. ProcessCmd handles "cls" and "run" itself and sends everything else to CommandParser
''' and then CommandExecutor, logging the outcome to txtLog. mCmdOutput holds the full log text and
''' is copied into txtLog after every line. mCmdHistory and mCmdPtr support Up/Down recall of
''' earlier commands.
''' </summary>
Public Class Form_Console
    Private mCmdHistory As New List(Of String)
    ''' <summary>
    ''' Index into mCmdHistory. It is set to Count after each Enter, so the first Up press shows the
    ''' most recent command.
    ''' </summary>
    Private mCmdPtr As Integer

    Private mCmdParser As New CommandParser(ZalvaRen.Cimera.Controls.CimeraGlobal.gzSession.Cache)

    Private mCmdOutput As New System.Text.StringBuilder

    Private Sub Form_Console_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        LoadLocationAndSize()
        WriteToLog("Cimera Console " & My.Application.Info.Version.ToString)
    End Sub

    ''' <summary>
    ''' Returns the executor's code. It returns 0 for cls, run or a command that parses to Nothing,
    ''' and 20 when an exception is caught. RunFromFile compares this result with
    ''' ge_ErrorCodes.Warning.
    ''' </summary>
    Private Function ProcessCmd(rCmdText As String) As Integer
        Try
            If rCmdText.Equals("cls", StringComparison.OrdinalIgnoreCase) Then
                ClearLog()
                Return 0
            End If

            If rCmdText.Equals("run", StringComparison.OrdinalIgnoreCase) Then
                RunFromFile()
                Return 0
            End If

            WriteToLog(rCmdText)

            Dim lCmd As Command = mCmdParser.Parse(rCmdText)

            If lCmd Is Nothing Then
                Return 0
            End If

            Dim lError As New ErrorInfo

            Dim lCode As Integer = CommandExecutor.Execute(lCmd, lError)

            ' A code above None prints the error details. A code below Warning reports success and
            ' one below Error reports warnings. Codes at Error or above print only the details.
            If lCode > ge_ErrorCodes.None Then
                WriteToLog(lError.ToString)
            End If

            If lCode < ge_ErrorCodes.Warning Then
                WriteToLog("Command completed successfully")
            ElseIf lCode < ge_ErrorCodes.Error Then
                WriteToLog("Command completed with warnings")
            End If

            Return lCode

        Catch ex As Exception
            WriteToLog(ex.Message)
            WriteToLog("Command failed")

            Return 20

        End Try
    End Function

    Public Sub WriteToLog(rLine As String)
        mCmdOutput.AppendLine(rLine)

        ' The whole buffer is copied into txtLog for every line. The caret is then moved to the
        ' end and scrolled into view so the newest line shows. DoEvents lets the form repaint
        ' during long file runs.
        txtLog.Text = mCmdOutput.ToString
        txtLog.SelectionStart = txtLog.Text.Length

        txtLog.ScrollToCaret()

        Application.DoEvents()
    End Sub

    Private Sub txtCmd_KeyDown(sender As Object, e As KeyEventArgs) Handles txtCmd.KeyDown
        'KeyDown rather than KeyPress, to avoid windows bell sound
        Select Case e.KeyCode
            Case Keys.Up
                ' Up stops at index 0 and Down stops at the last entry, so the arrow keys never
                ' move the pointer past either end of the list.
                If mCmdPtr > 0 Then
                    mCmdPtr -= 1
                    txtCmd.Text = mCmdHistory(mCmdPtr)
                    txtCmd.SelectionStart = txtCmd.Text.Length
                End If

            Case Keys.Down
                If mCmdPtr < mCmdHistory.Count - 1 Then
                    mCmdPtr += 1
                    txtCmd.Text = mCmdHistory(mCmdPtr)
                    txtCmd.SelectionStart = txtCmd.Text.Length
                End If
        End Select
    End Sub

    Private Sub txtCmd_KeyPress(sender As Object, e As KeyPressEventArgs) Handles txtCmd.KeyPress
        If e.KeyChar = vbCr Then
            e.Handled = True

            Dim lCmd As String = txtCmd.Text.Trim


            If lCmd = "" Then
                ' Pressing Enter on blank input only moves the pointer back to the end. Nothing is
                ' added to the history or run.
                mCmdPtr = mCmdHistory.Count
            Else
                'Remove previous instance of command, so last entry is not a duplicate
                If mCmdPtr >= 0 AndAlso mCmdPtr < mCmdHistory.Count AndAlso mCmdHistory(mCmdPtr) = lCmd Then mCmdHistory.RemoveAt(mCmdPtr)

                mCmdHistory.Add(lCmd)
                mCmdPtr = mCmdHistory.Count

                txtCmd.Text = ""

                ProcessCmd(lCmd)

            End If
        End If
    End Sub

    Private Sub ClearToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles mnuView_Clear.Click
        ClearLog()
    End Sub

    Private Sub RunFromFileToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles mnuFile_Run.Click
        RunFromFile()
    End Sub

    Private Sub RunFromFile()
        If FilePicker.ShowDialog <> DialogResult.OK Then Exit Sub

        RunFromFile(FilePicker.FileName)

    End Sub

    Private Sub RunFromFile(rFilePath As String)
        WriteToLog("Run from file: " & rFilePath)

        If IO.File.Exists(rFilePath) = False Then
            WriteToLog("File not found")
            Exit Sub
        End If

        Dim lLines() As String = IO.File.ReadAllLines(rFilePath)

        For Each lCmd As String In lLines
            ' Blank lines are skipped without being logged or counted.
            If lCmd.Trim = "" Then Continue For

            Dim lCode As Integer = ProcessCmd(lCmd)

            ' Processing stops only when a code is above Warning and Stop After Error is checked.
            ' Otherwise the remaining lines still run.
            If lCode > ge_ErrorCodes.Warning Then
                If mnuFile_StopAfterError.Checked Then
                    WriteToLog("File processing aborted")
                    Exit Sub
                End If
            End If

        Next

        WriteToLog("File processing complete")
    End Sub

    Private Sub ClearLog()
        ' Replacing the builder means later WriteToLog calls start from an empty log.
        mCmdOutput = New System.Text.StringBuilder
        txtLog.Text = ""

    End Sub

    Private Sub mnuFile_StopAfterError_Click(sender As Object, e As EventArgs) Handles mnuFile_StopAfterError.Click
        mnuFile_StopAfterError.Checked = Not mnuFile_StopAfterError.Checked
    End Sub
End Class
