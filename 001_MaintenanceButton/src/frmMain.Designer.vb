<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmMain
    Inherits System.Windows.Forms.Form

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
        Me.components = New System.ComponentModel.Container
        Me.btnBackup = New System.Windows.Forms.Button
        Me.btnExit = New System.Windows.Forms.Button
        Me.rbtnDefault = New System.Windows.Forms.RadioButton
        Me.rbtnAdvanced = New System.Windows.Forms.RadioButton
        Me.gboxOptions = New System.Windows.Forms.GroupBox
        Me.lblStatusText = New System.Windows.Forms.Label
        Me.gboxAdvanced = New System.Windows.Forms.GroupBox
        Me.NumericUpDown1 = New System.Windows.Forms.NumericUpDown
        Me.lblAmeDays = New System.Windows.Forms.Label
        Me.chkReports = New System.Windows.Forms.CheckBox
        Me.chkJournalFiles = New System.Windows.Forms.CheckBox
        Me.chkDataBase = New System.Windows.Forms.CheckBox
        Me.chkImport = New System.Windows.Forms.CheckBox
        Me.chkGraphic = New System.Windows.Forms.CheckBox
        Me.chkAme = New System.Windows.Forms.CheckBox
        Me.Label1 = New System.Windows.Forms.Label
        Me.TimerSpread = New System.Windows.Forms.Timer(Me.components)
        Me.txtBoxFilePath = New System.Windows.Forms.TextBox
        Me.btnBrowse = New System.Windows.Forms.Button
        Me.lblSaveAs = New System.Windows.Forms.Label
        Me.gboxOptions.SuspendLayout()
        Me.gboxAdvanced.SuspendLayout()
        CType(Me.NumericUpDown1, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'btnBackup
        '
        Me.btnBackup.Location = New System.Drawing.Point(21, 241)
        Me.btnBackup.Name = "btnBackup"
        Me.btnBackup.Size = New System.Drawing.Size(75, 23)
        Me.btnBackup.TabIndex = 3
        Me.btnBackup.Text = "Backup"
        Me.btnBackup.UseVisualStyleBackColor = True
        '
        'btnExit
        '
        Me.btnExit.Location = New System.Drawing.Point(121, 241)
        Me.btnExit.Name = "btnExit"
        Me.btnExit.Size = New System.Drawing.Size(75, 23)
        Me.btnExit.TabIndex = 4
        Me.btnExit.Text = "Exit"
        Me.btnExit.UseVisualStyleBackColor = True
        '
        'rbtnDefault
        '
        Me.rbtnDefault.AutoSize = True
        Me.rbtnDefault.Checked = True
        Me.rbtnDefault.Location = New System.Drawing.Point(6, 18)
        Me.rbtnDefault.Name = "rbtnDefault"
        Me.rbtnDefault.Size = New System.Drawing.Size(59, 17)
        Me.rbtnDefault.TabIndex = 5
        Me.rbtnDefault.TabStop = True
        Me.rbtnDefault.Text = "Default"
        Me.rbtnDefault.UseVisualStyleBackColor = True
        '
        'rbtnAdvanced
        '
        Me.rbtnAdvanced.AutoSize = True
        Me.rbtnAdvanced.Location = New System.Drawing.Point(6, 59)
        Me.rbtnAdvanced.Name = "rbtnAdvanced"
        Me.rbtnAdvanced.Size = New System.Drawing.Size(74, 17)
        Me.rbtnAdvanced.TabIndex = 6
        Me.rbtnAdvanced.Text = "Advanced"
        Me.rbtnAdvanced.UseVisualStyleBackColor = True
        '
        'gboxOptions
        '
        Me.gboxOptions.Controls.Add(Me.rbtnDefault)
        Me.gboxOptions.Controls.Add(Me.rbtnAdvanced)
        Me.gboxOptions.Location = New System.Drawing.Point(21, 61)
        Me.gboxOptions.Name = "gboxOptions"
        Me.gboxOptions.Size = New System.Drawing.Size(193, 82)
        Me.gboxOptions.TabIndex = 7
        Me.gboxOptions.TabStop = False
        '
        'lblStatusText
        '
        Me.lblStatusText.AutoSize = True
        Me.lblStatusText.Location = New System.Drawing.Point(24, 207)
        Me.lblStatusText.Name = "lblStatusText"
        Me.lblStatusText.Size = New System.Drawing.Size(0, 13)
        Me.lblStatusText.TabIndex = 8
        '
        'gboxAdvanced
        '
        Me.gboxAdvanced.Controls.Add(Me.NumericUpDown1)
        Me.gboxAdvanced.Controls.Add(Me.lblAmeDays)
        Me.gboxAdvanced.Controls.Add(Me.chkReports)
        Me.gboxAdvanced.Controls.Add(Me.chkJournalFiles)
        Me.gboxAdvanced.Controls.Add(Me.chkDataBase)
        Me.gboxAdvanced.Controls.Add(Me.chkImport)
        Me.gboxAdvanced.Controls.Add(Me.chkGraphic)
        Me.gboxAdvanced.Controls.Add(Me.chkAme)
        Me.gboxAdvanced.Enabled = False
        Me.gboxAdvanced.Location = New System.Drawing.Point(221, 61)
        Me.gboxAdvanced.Name = "gboxAdvanced"
        Me.gboxAdvanced.Size = New System.Drawing.Size(262, 142)
        Me.gboxAdvanced.TabIndex = 9
        Me.gboxAdvanced.TabStop = False
        '
        'NumericUpDown1
        '
        Me.NumericUpDown1.Location = New System.Drawing.Point(27, 107)
        Me.NumericUpDown1.Maximum = New Decimal(New Integer() {60, 0, 0, 0})
        Me.NumericUpDown1.Name = "NumericUpDown1"
        Me.NumericUpDown1.Size = New System.Drawing.Size(38, 20)
        Me.NumericUpDown1.TabIndex = 14
        Me.NumericUpDown1.Value = New Decimal(New Integer() {10, 0, 0, 0})
        '
        'lblAmeDays
        '
        Me.lblAmeDays.AutoSize = True
        Me.lblAmeDays.Location = New System.Drawing.Point(71, 114)
        Me.lblAmeDays.Name = "lblAmeDays"
        Me.lblAmeDays.Size = New System.Drawing.Size(91, 13)
        Me.lblAmeDays.TabIndex = 6
        Me.lblAmeDays.Text = "(Empty or 0 for all)"
        '
        'chkReports
        '
        Me.chkReports.AutoSize = True
        Me.chkReports.Checked = True
        Me.chkReports.CheckState = System.Windows.Forms.CheckState.Checked
        Me.chkReports.Location = New System.Drawing.Point(7, 70)
        Me.chkReports.Name = "chkReports"
        Me.chkReports.Size = New System.Drawing.Size(84, 17)
        Me.chkReports.TabIndex = 4
        Me.chkReports.Text = "Reports files"
        Me.chkReports.UseVisualStyleBackColor = True
        '
        'chkJournalFiles
        '
        Me.chkJournalFiles.AutoSize = True
        Me.chkJournalFiles.Checked = True
        Me.chkJournalFiles.CheckState = System.Windows.Forms.CheckState.Checked
        Me.chkJournalFiles.Location = New System.Drawing.Point(109, 19)
        Me.chkJournalFiles.Name = "chkJournalFiles"
        Me.chkJournalFiles.Size = New System.Drawing.Size(60, 17)
        Me.chkJournalFiles.TabIndex = 3
        Me.chkJournalFiles.Text = "Journal"
        Me.chkJournalFiles.UseVisualStyleBackColor = True
        '
        'chkDataBase
        '
        Me.chkDataBase.AutoSize = True
        Me.chkDataBase.Checked = True
        Me.chkDataBase.CheckState = System.Windows.Forms.CheckState.Checked
        Me.chkDataBase.Location = New System.Drawing.Point(6, 19)
        Me.chkDataBase.Name = "chkDataBase"
        Me.chkDataBase.Size = New System.Drawing.Size(75, 17)
        Me.chkDataBase.TabIndex = 3
        Me.chkDataBase.Text = "Database "
        Me.chkDataBase.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        Me.chkDataBase.UseVisualStyleBackColor = True
        '
        'chkImport
        '
        Me.chkImport.AutoSize = True
        Me.chkImport.Checked = True
        Me.chkImport.CheckState = System.Windows.Forms.CheckState.Checked
        Me.chkImport.Location = New System.Drawing.Point(6, 53)
        Me.chkImport.Name = "chkImport"
        Me.chkImport.Size = New System.Drawing.Size(76, 17)
        Me.chkImport.TabIndex = 2
        Me.chkImport.Text = "Import files"
        Me.chkImport.UseVisualStyleBackColor = True
        '
        'chkGraphic
        '
        Me.chkGraphic.AutoSize = True
        Me.chkGraphic.Checked = True
        Me.chkGraphic.CheckState = System.Windows.Forms.CheckState.Checked
        Me.chkGraphic.Location = New System.Drawing.Point(6, 36)
        Me.chkGraphic.Name = "chkGraphic"
        Me.chkGraphic.Size = New System.Drawing.Size(84, 17)
        Me.chkGraphic.TabIndex = 1
        Me.chkGraphic.Text = "Graphic files"
        Me.chkGraphic.UseVisualStyleBackColor = True
        '
        'chkAme
        '
        Me.chkAme.AutoSize = True
        Me.chkAme.Checked = True
        Me.chkAme.CheckState = System.Windows.Forms.CheckState.Checked
        Me.chkAme.Location = New System.Drawing.Point(7, 87)
        Me.chkAme.Name = "chkAme"
        Me.chkAme.Size = New System.Drawing.Size(167, 17)
        Me.chkAme.TabIndex = 0
        Me.chkAme.Text = "Errors Files. Insert no. of days:"
        Me.chkAme.UseVisualStyleBackColor = True
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(21, -4)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(0, 13)
        Me.Label1.TabIndex = 10
        '
        'txtBoxFilePath
        '
        Me.txtBoxFilePath.Location = New System.Drawing.Point(21, 33)
        Me.txtBoxFilePath.Name = "txtBoxFilePath"
        Me.txtBoxFilePath.Size = New System.Drawing.Size(425, 20)
        Me.txtBoxFilePath.TabIndex = 11
        '
        'btnBrowse
        '
        Me.btnBrowse.Location = New System.Drawing.Point(452, 31)
        Me.btnBrowse.Name = "btnBrowse"
        Me.btnBrowse.Size = New System.Drawing.Size(31, 23)
        Me.btnBrowse.TabIndex = 12
        Me.btnBrowse.Text = "..."
        Me.btnBrowse.UseVisualStyleBackColor = True
        '
        'lblSaveAs
        '
        Me.lblSaveAs.AutoSize = True
        Me.lblSaveAs.Location = New System.Drawing.Point(18, 9)
        Me.lblSaveAs.Name = "lblSaveAs"
        Me.lblSaveAs.Size = New System.Drawing.Size(58, 13)
        Me.lblSaveAs.TabIndex = 13
        Me.lblSaveAs.Text = "Save as ..."
        '
        'frmMain
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(498, 270)
        Me.Controls.Add(Me.lblSaveAs)
        Me.Controls.Add(Me.btnBrowse)
        Me.Controls.Add(Me.txtBoxFilePath)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.gboxAdvanced)
        Me.Controls.Add(Me.lblStatusText)
        Me.Controls.Add(Me.gboxOptions)
        Me.Controls.Add(Me.btnExit)
        Me.Controls.Add(Me.btnBackup)
        Me.Name = "frmMain"
        Me.Text = "Save files"
        Me.gboxOptions.ResumeLayout(False)
        Me.gboxOptions.PerformLayout()
        Me.gboxAdvanced.ResumeLayout(False)
        Me.gboxAdvanced.PerformLayout()
        CType(Me.NumericUpDown1, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents btnBackup As System.Windows.Forms.Button
    Friend WithEvents btnExit As System.Windows.Forms.Button
    Friend WithEvents rbtnDefault As System.Windows.Forms.RadioButton
    Friend WithEvents rbtnAdvanced As System.Windows.Forms.RadioButton
    Friend WithEvents gboxOptions As System.Windows.Forms.GroupBox
    Friend WithEvents lblStatusText As System.Windows.Forms.Label
    Friend WithEvents gboxAdvanced As System.Windows.Forms.GroupBox
    Friend WithEvents chkReports As System.Windows.Forms.CheckBox
    Friend WithEvents chkDataBase As System.Windows.Forms.CheckBox
    Friend WithEvents chkImport As System.Windows.Forms.CheckBox
    Friend WithEvents chkGraphic As System.Windows.Forms.CheckBox
    Friend WithEvents chkAme As System.Windows.Forms.CheckBox
    Friend WithEvents lblAmeDays As System.Windows.Forms.Label
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents chkJournalFiles As System.Windows.Forms.CheckBox
    Friend WithEvents TimerSpread As System.Windows.Forms.Timer
    Friend WithEvents txtBoxFilePath As System.Windows.Forms.TextBox
    Friend WithEvents btnBrowse As System.Windows.Forms.Button
    Friend WithEvents lblSaveAs As System.Windows.Forms.Label
    Friend WithEvents NumericUpDown1 As System.Windows.Forms.NumericUpDown
End Class
