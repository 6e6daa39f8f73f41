<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmAbout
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
        Me.lblCopyrights = New System.Windows.Forms.Label()
        Me.Button1 = New System.Windows.Forms.Button()
        Me.lblBuffer = New System.Windows.Forms.Label()
        Me.lstBuffer = New System.Windows.Forms.ListBox()
        Me.SuspendLayout()
        '
        'lblCopyrights
        '
        Me.lblCopyrights.Dock = System.Windows.Forms.DockStyle.Top
        Me.lblCopyrights.Font = New System.Drawing.Font("Microsoft Sans Serif", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblCopyrights.Location = New System.Drawing.Point(0, 0)
        Me.lblCopyrights.Name = "lblCopyrights"
        Me.lblCopyrights.Size = New System.Drawing.Size(384, 108)
        Me.lblCopyrights.TabIndex = 0
        Me.lblCopyrights.Text = "Dranolia Ptd Ltd" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "Telephone Information Systems" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "Copyright 2013 - XXXXXX"
        Me.lblCopyrights.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'Button1
        '
        Me.Button1.Location = New System.Drawing.Point(15, 215)
        Me.Button1.Name = "Button1"
        Me.Button1.Size = New System.Drawing.Size(341, 23)
        Me.Button1.TabIndex = 1
        Me.Button1.Text = "Close"
        Me.Button1.UseVisualStyleBackColor = True
        '
        'lblBuffer
        '
        Me.lblBuffer.AutoSize = True
        Me.lblBuffer.Location = New System.Drawing.Point(15, 124)
        Me.lblBuffer.Name = "lblBuffer"
        Me.lblBuffer.Size = New System.Drawing.Size(114, 13)
        Me.lblBuffer.TabIndex = 2
        Me.lblBuffer.Text = "Calls Currently in buffer"
        '
        'lstBuffer
        '
        Me.lstBuffer.FormattingEnabled = True
        Me.lstBuffer.HorizontalScrollbar = True
        Me.lstBuffer.Location = New System.Drawing.Point(18, 143)
        Me.lstBuffer.Name = "lstBuffer"
        Me.lstBuffer.Size = New System.Drawing.Size(338, 69)
        Me.lstBuffer.TabIndex = 3
        '
        'frmAbout
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(384, 246)
        Me.ControlBox = False
        Me.Controls.Add(Me.lstBuffer)
        Me.Controls.Add(Me.lblBuffer)
        Me.Controls.Add(Me.Button1)
        Me.Controls.Add(Me.lblCopyrights)
        Me.Name = "frmAbout"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "About"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents lblCopyrights As System.Windows.Forms.Label
    Friend WithEvents Button1 As System.Windows.Forms.Button
    Friend WithEvents lblBuffer As System.Windows.Forms.Label
    Friend WithEvents lstBuffer As System.Windows.Forms.ListBox
End Class
