<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmSuper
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
        Me.btnClose = New System.Windows.Forms.Button()
        Me.chkDTFormat = New System.Windows.Forms.CheckBox()
        Me.chkWinAu = New System.Windows.Forms.CheckBox()
        Me.chkUseAllFields = New System.Windows.Forms.CheckBox()
        Me.chkBICOM = New System.Windows.Forms.CheckBox()
        Me.chkDontLookForNewTable = New System.Windows.Forms.CheckBox()
        Me.lblSuper = New System.Windows.Forms.Label()
        Me.chkQuerySpeed = New System.Windows.Forms.CheckBox()
        Me.chkMustUseDebug = New System.Windows.Forms.CheckBox()
        Me.SuspendLayout()
        '
        'btnClose
        '
        Me.btnClose.Location = New System.Drawing.Point(91, 198)
        Me.btnClose.Name = "btnClose"
        Me.btnClose.Size = New System.Drawing.Size(75, 23)
        Me.btnClose.TabIndex = 0
        Me.btnClose.Text = "Close"
        Me.btnClose.UseVisualStyleBackColor = True
        '
        'chkDTFormat
        '
        Me.chkDTFormat.AutoSize = True
        Me.chkDTFormat.Location = New System.Drawing.Point(12, 74)
        Me.chkDTFormat.Name = "chkDTFormat"
        Me.chkDTFormat.Size = New System.Drawing.Size(118, 17)
        Me.chkDTFormat.TabIndex = 2
        Me.chkDTFormat.Text = "w_db_DTFormat.tis"
        Me.chkDTFormat.UseVisualStyleBackColor = True
        '
        'chkWinAu
        '
        Me.chkWinAu.AutoSize = True
        Me.chkWinAu.Location = New System.Drawing.Point(12, 97)
        Me.chkWinAu.Name = "chkWinAu"
        Me.chkWinAu.Size = New System.Drawing.Size(103, 17)
        Me.chkWinAu.TabIndex = 3
        Me.chkWinAu.Text = "w_db_WinAu.tis"
        Me.chkWinAu.UseVisualStyleBackColor = True
        '
        'chkUseAllFields
        '
        Me.chkUseAllFields.AutoSize = True
        Me.chkUseAllFields.Location = New System.Drawing.Point(12, 119)
        Me.chkUseAllFields.Name = "chkUseAllFields"
        Me.chkUseAllFields.Size = New System.Drawing.Size(97, 17)
        Me.chkUseAllFields.TabIndex = 4
        Me.chkUseAllFields.Text = "UseAllFields.txt"
        Me.chkUseAllFields.UseVisualStyleBackColor = True
        '
        'chkBICOM
        '
        Me.chkBICOM.AutoSize = True
        Me.chkBICOM.Location = New System.Drawing.Point(138, 74)
        Me.chkBICOM.Name = "chkBICOM"
        Me.chkBICOM.Size = New System.Drawing.Size(74, 17)
        Me.chkBICOM.TabIndex = 5
        Me.chkBICOM.Text = "BICOM.txt"
        Me.chkBICOM.UseVisualStyleBackColor = True
        '
        'chkDontLookForNewTable
        '
        Me.chkDontLookForNewTable.AutoSize = True
        Me.chkDontLookForNewTable.Location = New System.Drawing.Point(138, 97)
        Me.chkDontLookForNewTable.Name = "chkDontLookForNewTable"
        Me.chkDontLookForNewTable.Size = New System.Drawing.Size(164, 17)
        Me.chkDontLookForNewTable.TabIndex = 6
        Me.chkDontLookForNewTable.Text = "w_DontLookForNewTable.tis"
        Me.chkDontLookForNewTable.UseVisualStyleBackColor = True
        '
        'lblSuper
        '
        Me.lblSuper.AutoSize = True
        Me.lblSuper.Location = New System.Drawing.Point(54, 25)
        Me.lblSuper.Name = "lblSuper"
        Me.lblSuper.Size = New System.Drawing.Size(144, 13)
        Me.lblSuper.TabIndex = 7
        Me.lblSuper.Text = "Select the files that you need"
        '
        'chkQuerySpeed
        '
        Me.chkQuerySpeed.AutoSize = True
        Me.chkQuerySpeed.Location = New System.Drawing.Point(138, 120)
        Me.chkQuerySpeed.Name = "chkQuerySpeed"
        Me.chkQuerySpeed.Size = New System.Drawing.Size(82, 17)
        Me.chkQuerySpeed.TabIndex = 8
        Me.chkQuerySpeed.Text = "w_db_qs.tis"
        Me.chkQuerySpeed.UseVisualStyleBackColor = True
        '
        'chkMustUseDebug
        '
        Me.chkMustUseDebug.AutoSize = True
        Me.chkMustUseDebug.Location = New System.Drawing.Point(12, 142)
        Me.chkMustUseDebug.Name = "chkMustUseDebug"
        Me.chkMustUseDebug.Size = New System.Drawing.Size(113, 17)
        Me.chkMustUseDebug.TabIndex = 9
        Me.chkMustUseDebug.Text = "MustUseDebug.tis"
        Me.chkMustUseDebug.UseVisualStyleBackColor = True
        '
        'frmSuper
        '
        Me.ClientSize = New System.Drawing.Size(303, 261)
        Me.Controls.Add(Me.chkMustUseDebug)
        Me.Controls.Add(Me.chkQuerySpeed)
        Me.Controls.Add(Me.lblSuper)
        Me.Controls.Add(Me.chkDontLookForNewTable)
        Me.Controls.Add(Me.chkBICOM)
        Me.Controls.Add(Me.chkUseAllFields)
        Me.Controls.Add(Me.chkWinAu)
        Me.Controls.Add(Me.chkDTFormat)
        Me.Controls.Add(Me.btnClose)
        Me.Name = "frmSuper"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents lblCopyrights As System.Windows.Forms.Label
    Friend WithEvents Button1 As System.Windows.Forms.Button
    Friend WithEvents lblBuffer As System.Windows.Forms.Label
    Friend WithEvents lstBuffer As System.Windows.Forms.ListBox
    Friend WithEvents btnClose As System.Windows.Forms.Button
    Friend WithEvents chkDTFormat As System.Windows.Forms.CheckBox
    Friend WithEvents chkWinAu As System.Windows.Forms.CheckBox
    Friend WithEvents chkUseAllFields As System.Windows.Forms.CheckBox
    Friend WithEvents chkBICOM As System.Windows.Forms.CheckBox
    Friend WithEvents chkDontLookForNewTable As System.Windows.Forms.CheckBox
    Friend WithEvents lblSuper As System.Windows.Forms.Label
    Friend WithEvents chkQuerySpeed As System.Windows.Forms.CheckBox
    Friend WithEvents chkMustUseDebug As System.Windows.Forms.CheckBox
End Class
