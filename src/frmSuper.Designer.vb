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
        Me.btnSuper2 = New System.Windows.Forms.Button()
        Me.chkBoxSuper1 = New System.Windows.Forms.CheckBox()
        Me.chkBoxSuper2 = New System.Windows.Forms.CheckBox()
        Me.chkBoxSuper3 = New System.Windows.Forms.CheckBox()
        Me.chkBoxSuper4 = New System.Windows.Forms.CheckBox()
        Me.chkBoxSuper5 = New System.Windows.Forms.CheckBox()
        Me.lblSuper = New System.Windows.Forms.Label()
        Me.chkBoxSuper6 = New System.Windows.Forms.CheckBox()
        Me.chkBoxSuper7 = New System.Windows.Forms.CheckBox()
        Me.SuspendLayout()
        '
        'btnSuper2
        '
        Me.btnSuper2.Location = New System.Drawing.Point(91, 198)
        Me.btnSuper2.Name = "btnSuper2"
        Me.btnSuper2.Size = New System.Drawing.Size(75, 23)
        Me.btnSuper2.TabIndex = 0
        Me.btnSuper2.Text = "Close"
        Me.btnSuper2.UseVisualStyleBackColor = True
        '
        'chkBoxSuper1
        '
        Me.chkBoxSuper1.AutoSize = True
        Me.chkBoxSuper1.Location = New System.Drawing.Point(12, 74)
        Me.chkBoxSuper1.Name = "chkBoxSuper1"
        Me.chkBoxSuper1.Size = New System.Drawing.Size(118, 17)
        Me.chkBoxSuper1.TabIndex = 2
        Me.chkBoxSuper1.Text = "w_db_DTFormat.tis"
        Me.chkBoxSuper1.UseVisualStyleBackColor = True
        '
        'chkBoxSuper2
        '
        Me.chkBoxSuper2.AutoSize = True
        Me.chkBoxSuper2.Location = New System.Drawing.Point(12, 97)
        Me.chkBoxSuper2.Name = "chkBoxSuper2"
        Me.chkBoxSuper2.Size = New System.Drawing.Size(103, 17)
        Me.chkBoxSuper2.TabIndex = 3
        Me.chkBoxSuper2.Text = "w_db_WinAu.tis"
        Me.chkBoxSuper2.UseVisualStyleBackColor = True
        '
        'chkBoxSuper3
        '
        Me.chkBoxSuper3.AutoSize = True
        Me.chkBoxSuper3.Location = New System.Drawing.Point(12, 119)
        Me.chkBoxSuper3.Name = "chkBoxSuper3"
        Me.chkBoxSuper3.Size = New System.Drawing.Size(97, 17)
        Me.chkBoxSuper3.TabIndex = 4
        Me.chkBoxSuper3.Text = "UseAllFields.txt"
        Me.chkBoxSuper3.UseVisualStyleBackColor = True
        '
        'chkBoxSuper4
        '
        Me.chkBoxSuper4.AutoSize = True
        Me.chkBoxSuper4.Location = New System.Drawing.Point(138, 74)
        Me.chkBoxSuper4.Name = "chkBoxSuper4"
        Me.chkBoxSuper4.Size = New System.Drawing.Size(74, 17)
        Me.chkBoxSuper4.TabIndex = 5
        Me.chkBoxSuper4.Text = "BICOM.txt"
        Me.chkBoxSuper4.UseVisualStyleBackColor = True
        '
        'chkBoxSuper5
        '
        Me.chkBoxSuper5.AutoSize = True
        Me.chkBoxSuper5.Location = New System.Drawing.Point(138, 97)
        Me.chkBoxSuper5.Name = "chkBoxSuper5"
        Me.chkBoxSuper5.Size = New System.Drawing.Size(164, 17)
        Me.chkBoxSuper5.TabIndex = 6
        Me.chkBoxSuper5.Text = "w_DontLookForNewTable.tis"
        Me.chkBoxSuper5.UseVisualStyleBackColor = True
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
        'chkBoxSuper6
        '
        Me.chkBoxSuper6.AutoSize = True
        Me.chkBoxSuper6.Location = New System.Drawing.Point(138, 120)
        Me.chkBoxSuper6.Name = "chkBoxSuper6"
        Me.chkBoxSuper6.Size = New System.Drawing.Size(82, 17)
        Me.chkBoxSuper6.TabIndex = 8
        Me.chkBoxSuper6.Text = "w_db_qs.tis"
        Me.chkBoxSuper6.UseVisualStyleBackColor = True
        '
        'chkBoxSuper7
        '
        Me.chkBoxSuper7.AutoSize = True
        Me.chkBoxSuper7.Location = New System.Drawing.Point(12, 142)
        Me.chkBoxSuper7.Name = "chkBoxSuper7"
        Me.chkBoxSuper7.Size = New System.Drawing.Size(113, 17)
        Me.chkBoxSuper7.TabIndex = 9
        Me.chkBoxSuper7.Text = "MustUseDebug.tis"
        Me.chkBoxSuper7.UseVisualStyleBackColor = True
        '
        'frmSuper
        '
        Me.ClientSize = New System.Drawing.Size(303, 261)
        Me.Controls.Add(Me.chkBoxSuper7)
        Me.Controls.Add(Me.chkBoxSuper6)
        Me.Controls.Add(Me.lblSuper)
        Me.Controls.Add(Me.chkBoxSuper5)
        Me.Controls.Add(Me.chkBoxSuper4)
        Me.Controls.Add(Me.chkBoxSuper3)
        Me.Controls.Add(Me.chkBoxSuper2)
        Me.Controls.Add(Me.chkBoxSuper1)
        Me.Controls.Add(Me.btnSuper2)
        Me.Name = "frmSuper"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents lblCopyrights As System.Windows.Forms.Label
    Friend WithEvents Button1 As System.Windows.Forms.Button
    Friend WithEvents lblBuffer As System.Windows.Forms.Label
    Friend WithEvents lstBuffer As System.Windows.Forms.ListBox
    Friend WithEvents btnSuper2 As System.Windows.Forms.Button
    Friend WithEvents chkBoxSuper1 As System.Windows.Forms.CheckBox
    Friend WithEvents chkBoxSuper2 As System.Windows.Forms.CheckBox
    Friend WithEvents chkBoxSuper3 As System.Windows.Forms.CheckBox
    Friend WithEvents chkBoxSuper4 As System.Windows.Forms.CheckBox
    Friend WithEvents chkBoxSuper5 As System.Windows.Forms.CheckBox
    Friend WithEvents lblSuper As System.Windows.Forms.Label
    Friend WithEvents chkBoxSuper6 As System.Windows.Forms.CheckBox
    Friend WithEvents chkBoxSuper7 As System.Windows.Forms.CheckBox
End Class
