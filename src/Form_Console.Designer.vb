<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class Form_Console
    Inherits ZalvaRen.Cimera.Controls.CimeraForm

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(Form_Console))
        Me.txtCmd = New Infragistics.Win.UltraWinEditors.UltraTextEditor()
        Me.txtLog = New Infragistics.Win.UltraWinEditors.UltraTextEditor()
        Me.BetterMenuStrip1 = New ZalvaRen.Cimera.Controls.BetterMenuStrip()
        Me.mnuFile = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuFile_Run = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuFile_StopAfterError = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuView = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuView_Clear = New System.Windows.Forms.ToolStripMenuItem()
        Me.FilePicker = New System.Windows.Forms.OpenFileDialog()
        CType(Me.txtCmd, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.txtLog, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.BetterMenuStrip1.SuspendLayout()
        Me.SuspendLayout()
        '
        'txtCmd
        '
        Me.txtCmd.AlwaysInEditMode = True
        Me.txtCmd.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.txtCmd.Font = New System.Drawing.Font("Courier New", 10.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtCmd.Location = New System.Drawing.Point(0, 384)
        Me.txtCmd.Multiline = True
        Me.txtCmd.Name = "txtCmd"
        Me.txtCmd.Scrollbars = System.Windows.Forms.ScrollBars.Both
        Me.txtCmd.Size = New System.Drawing.Size(800, 66)
        Me.txtCmd.TabIndex = 0
        '
        'txtLog
        '
        Me.txtLog.AlwaysInEditMode = True
        Me.txtLog.Dock = System.Windows.Forms.DockStyle.Fill
        Me.txtLog.Font = New System.Drawing.Font("Courier New", 10.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtLog.Location = New System.Drawing.Point(0, 24)
        Me.txtLog.Multiline = True
        Me.txtLog.Name = "txtLog"
        Me.txtLog.ReadOnly = True
        Me.txtLog.Scrollbars = System.Windows.Forms.ScrollBars.Vertical
        Me.txtLog.Size = New System.Drawing.Size(800, 360)
        Me.txtLog.TabIndex = 2
        '
        'BetterMenuStrip1
        '
        Me.BetterMenuStrip1.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuFile, Me.mnuView})
        Me.BetterMenuStrip1.Location = New System.Drawing.Point(0, 0)
        Me.BetterMenuStrip1.Name = "BetterMenuStrip1"
        Me.BetterMenuStrip1.Size = New System.Drawing.Size(800, 24)
        Me.BetterMenuStrip1.TabIndex = 3
        Me.BetterMenuStrip1.Text = "BetterMenuStrip1"
        '
        'mnuFile
        '
        Me.mnuFile.Checked = True
        Me.mnuFile.CheckState = System.Windows.Forms.CheckState.Checked
        Me.mnuFile.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuFile_Run, Me.mnuFile_StopAfterError})
        Me.mnuFile.Name = "mnuFile"
        Me.mnuFile.Size = New System.Drawing.Size(37, 20)
        Me.mnuFile.Text = "&File"
        '
        'mnuFile_Run
        '
        Me.mnuFile_Run.Name = "mnuFile_Run"
        Me.mnuFile_Run.Size = New System.Drawing.Size(153, 22)
        Me.mnuFile_Run.Text = "&Run from file"
        '
        'mnuFile_StopAfterError
        '
        Me.mnuFile_StopAfterError.Checked = True
        Me.mnuFile_StopAfterError.CheckState = System.Windows.Forms.CheckState.Checked
        Me.mnuFile_StopAfterError.Name = "mnuFile_StopAfterError"
        Me.mnuFile_StopAfterError.Size = New System.Drawing.Size(153, 22)
        Me.mnuFile_StopAfterError.Text = "Stop after &error"
        '
        'mnuView
        '
        Me.mnuView.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuView_Clear})
        Me.mnuView.Name = "mnuView"
        Me.mnuView.Size = New System.Drawing.Size(44, 20)
        Me.mnuView.Text = "&View"
        '
        'mnuView_Clear
        '
        Me.mnuView_Clear.Name = "mnuView_Clear"
        Me.mnuView_Clear.Size = New System.Drawing.Size(101, 22)
        Me.mnuView_Clear.Text = "&Clear"
        '
        'FilePicker
        '
        Me.FilePicker.Filter = "Text files|*.txt|All files|*.*"
        '
        'Form_Console
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(800, 450)
        Me.Controls.Add(Me.txtLog)
        Me.Controls.Add(Me.txtCmd)
        Me.Controls.Add(Me.BetterMenuStrip1)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MainMenuStrip = Me.BetterMenuStrip1
        Me.Name = "Form_Console"
        Me.Text = "Console"
        CType(Me.txtCmd, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.txtLog, System.ComponentModel.ISupportInitialize).EndInit()
        Me.BetterMenuStrip1.ResumeLayout(False)
        Me.BetterMenuStrip1.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Friend WithEvents txtCmd As Infragistics.Win.UltraWinEditors.UltraTextEditor
    Friend WithEvents txtLog As Infragistics.Win.UltraWinEditors.UltraTextEditor
    Friend WithEvents BetterMenuStrip1 As ZalvaRen.Cimera.Controls.BetterMenuStrip
    Friend WithEvents mnuFile As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuFile_Run As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuView As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuView_Clear As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents FilePicker As OpenFileDialog
    Friend WithEvents mnuFile_StopAfterError As System.Windows.Forms.ToolStripMenuItem
End Class
