<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmDebug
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
        Me.components = New System.ComponentModel.Container()
        Me.Panel1 = New System.Windows.Forms.Panel()
        Me.CheckBox1 = New System.Windows.Forms.CheckBox()
        Me.dgvDatabase = New System.Windows.Forms.DataGridView()
        Me.field1 = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.field2 = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.field3 = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.field4 = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.field5 = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.field6 = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.field7 = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.field8 = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.field9 = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.field10 = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.field11 = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.field12 = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.field13 = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.field14 = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.field15 = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.field16 = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.field17 = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.tmrRefresh = New System.Windows.Forms.Timer(Me.components)
        Me.NumericUpDown1 = New System.Windows.Forms.NumericUpDown()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.GroupBox1 = New System.Windows.Forms.GroupBox()
        Me.rdoUniqueID = New System.Windows.Forms.RadioButton()
        Me.rdoDateTime = New System.Windows.Forms.RadioButton()
        Me.btnDirection = New System.Windows.Forms.Button()
        Me.lblLastUpdate = New System.Windows.Forms.Label()
        Me.lstbuffer = New System.Windows.Forms.ListBox()
        Me.Panel1.SuspendLayout()
        CType(Me.dgvDatabase, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.NumericUpDown1, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.GroupBox1.SuspendLayout()
        Me.SuspendLayout()
        '
        'Panel1
        '
        Me.Panel1.Controls.Add(Me.lstbuffer)
        Me.Panel1.Controls.Add(Me.lblLastUpdate)
        Me.Panel1.Controls.Add(Me.GroupBox1)
        Me.Panel1.Controls.Add(Me.Label1)
        Me.Panel1.Controls.Add(Me.NumericUpDown1)
        Me.Panel1.Controls.Add(Me.CheckBox1)
        Me.Panel1.Dock = System.Windows.Forms.DockStyle.Top
        Me.Panel1.Location = New System.Drawing.Point(0, 0)
        Me.Panel1.Name = "Panel1"
        Me.Panel1.Size = New System.Drawing.Size(1125, 115)
        Me.Panel1.TabIndex = 0
        '
        'CheckBox1
        '
        Me.CheckBox1.AutoSize = True
        Me.CheckBox1.Location = New System.Drawing.Point(20, 25)
        Me.CheckBox1.Name = "CheckBox1"
        Me.CheckBox1.Size = New System.Drawing.Size(88, 17)
        Me.CheckBox1.TabIndex = 0
        Me.CheckBox1.Text = "Auto Refresh"
        Me.CheckBox1.UseVisualStyleBackColor = True
        '
        'dgvDatabase
        '
        Me.dgvDatabase.AllowUserToAddRows = False
        Me.dgvDatabase.AllowUserToDeleteRows = False
        Me.dgvDatabase.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.dgvDatabase.Columns.AddRange(New System.Windows.Forms.DataGridViewColumn() {Me.field1, Me.field2, Me.field3, Me.field4, Me.field5, Me.field6, Me.field7, Me.field8, Me.field9, Me.field10, Me.field11, Me.field12, Me.field13, Me.field14, Me.field15, Me.field16, Me.field17})
        Me.dgvDatabase.Dock = System.Windows.Forms.DockStyle.Fill
        Me.dgvDatabase.Location = New System.Drawing.Point(0, 115)
        Me.dgvDatabase.Name = "dgvDatabase"
        Me.dgvDatabase.ReadOnly = True
        Me.dgvDatabase.Size = New System.Drawing.Size(1125, 348)
        Me.dgvDatabase.TabIndex = 1
        '
        'field1
        '
        Me.field1.HeaderText = "1"
        Me.field1.Name = "field1"
        Me.field1.ReadOnly = True
        '
        'field2
        '
        Me.field2.HeaderText = "2"
        Me.field2.Name = "field2"
        Me.field2.ReadOnly = True
        '
        'field3
        '
        Me.field3.HeaderText = "3"
        Me.field3.Name = "field3"
        Me.field3.ReadOnly = True
        '
        'field4
        '
        Me.field4.HeaderText = "4"
        Me.field4.Name = "field4"
        Me.field4.ReadOnly = True
        '
        'field5
        '
        Me.field5.HeaderText = "5"
        Me.field5.Name = "field5"
        Me.field5.ReadOnly = True
        '
        'field6
        '
        Me.field6.HeaderText = "6"
        Me.field6.Name = "field6"
        Me.field6.ReadOnly = True
        '
        'field7
        '
        Me.field7.HeaderText = "7"
        Me.field7.Name = "field7"
        Me.field7.ReadOnly = True
        '
        'field8
        '
        Me.field8.HeaderText = "8"
        Me.field8.Name = "field8"
        Me.field8.ReadOnly = True
        '
        'field9
        '
        Me.field9.HeaderText = "9"
        Me.field9.Name = "field9"
        Me.field9.ReadOnly = True
        '
        'field10
        '
        Me.field10.HeaderText = "10"
        Me.field10.Name = "field10"
        Me.field10.ReadOnly = True
        '
        'field11
        '
        Me.field11.HeaderText = "11"
        Me.field11.Name = "field11"
        Me.field11.ReadOnly = True
        '
        'field12
        '
        Me.field12.HeaderText = "12"
        Me.field12.Name = "field12"
        Me.field12.ReadOnly = True
        '
        'field13
        '
        Me.field13.HeaderText = "13"
        Me.field13.Name = "field13"
        Me.field13.ReadOnly = True
        '
        'field14
        '
        Me.field14.HeaderText = "14"
        Me.field14.Name = "field14"
        Me.field14.ReadOnly = True
        '
        'field15
        '
        Me.field15.HeaderText = "15"
        Me.field15.Name = "field15"
        Me.field15.ReadOnly = True
        '
        'field16
        '
        Me.field16.HeaderText = "16"
        Me.field16.Name = "field16"
        Me.field16.ReadOnly = True
        '
        'field17
        '
        Me.field17.HeaderText = "17"
        Me.field17.Name = "field17"
        Me.field17.ReadOnly = True
        '
        'tmrRefresh
        '
        Me.tmrRefresh.Interval = 1000
        '
        'NumericUpDown1
        '
        Me.NumericUpDown1.Font = New System.Drawing.Font("Microsoft Sans Serif", 15.25!)
        Me.NumericUpDown1.Location = New System.Drawing.Point(219, 18)
        Me.NumericUpDown1.Name = "NumericUpDown1"
        Me.NumericUpDown1.Size = New System.Drawing.Size(80, 31)
        Me.NumericUpDown1.TabIndex = 1
        Me.NumericUpDown1.Value = New Decimal(New Integer() {50, 0, 0, 0})
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(155, 27)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(58, 13)
        Me.Label1.TabIndex = 2
        Me.Label1.Text = "Rec Count"
        '
        'GroupBox1
        '
        Me.GroupBox1.Controls.Add(Me.btnDirection)
        Me.GroupBox1.Controls.Add(Me.rdoDateTime)
        Me.GroupBox1.Controls.Add(Me.rdoUniqueID)
        Me.GroupBox1.Location = New System.Drawing.Point(362, 6)
        Me.GroupBox1.Name = "GroupBox1"
        Me.GroupBox1.Size = New System.Drawing.Size(252, 74)
        Me.GroupBox1.TabIndex = 3
        Me.GroupBox1.TabStop = False
        Me.GroupBox1.Text = "Order by"
        '
        'rdoUniqueID
        '
        Me.rdoUniqueID.AutoSize = True
        Me.rdoUniqueID.Checked = True
        Me.rdoUniqueID.Location = New System.Drawing.Point(17, 42)
        Me.rdoUniqueID.Name = "rdoUniqueID"
        Me.rdoUniqueID.Size = New System.Drawing.Size(70, 17)
        Me.rdoUniqueID.TabIndex = 0
        Me.rdoUniqueID.TabStop = True
        Me.rdoUniqueID.Text = "UniqueID"
        Me.rdoUniqueID.UseVisualStyleBackColor = True
        '
        'rdoDateTime
        '
        Me.rdoDateTime.AutoSize = True
        Me.rdoDateTime.Location = New System.Drawing.Point(155, 42)
        Me.rdoDateTime.Name = "rdoDateTime"
        Me.rdoDateTime.Size = New System.Drawing.Size(74, 17)
        Me.rdoDateTime.TabIndex = 1
        Me.rdoDateTime.TabStop = True
        Me.rdoDateTime.Text = "Date Time"
        Me.rdoDateTime.UseVisualStyleBackColor = True
        '
        'btnDirection
        '
        Me.btnDirection.Location = New System.Drawing.Point(17, 15)
        Me.btnDirection.Name = "btnDirection"
        Me.btnDirection.Size = New System.Drawing.Size(212, 21)
        Me.btnDirection.TabIndex = 4
        Me.btnDirection.Text = "Asc"
        Me.btnDirection.UseVisualStyleBackColor = True
        '
        'lblLastUpdate
        '
        Me.lblLastUpdate.AutoSize = True
        Me.lblLastUpdate.Location = New System.Drawing.Point(20, 66)
        Me.lblLastUpdate.Name = "lblLastUpdate"
        Me.lblLastUpdate.Size = New System.Drawing.Size(39, 13)
        Me.lblLastUpdate.TabIndex = 4
        Me.lblLastUpdate.Text = "Label2"
        '
        'lstbuffer
        '
        Me.lstbuffer.FormattingEnabled = True
        Me.lstbuffer.Location = New System.Drawing.Point(620, 6)
        Me.lstbuffer.Name = "lstbuffer"
        Me.lstbuffer.Size = New System.Drawing.Size(505, 108)
        Me.lstbuffer.TabIndex = 5
        '
        'frmDebug
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(1125, 463)
        Me.Controls.Add(Me.dgvDatabase)
        Me.Controls.Add(Me.Panel1)
        Me.Name = "frmDebug"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Debug"
        Me.Panel1.ResumeLayout(False)
        Me.Panel1.PerformLayout()
        CType(Me.dgvDatabase, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.NumericUpDown1, System.ComponentModel.ISupportInitialize).EndInit()
        Me.GroupBox1.ResumeLayout(False)
        Me.GroupBox1.PerformLayout()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents Panel1 As Panel
    Friend WithEvents dgvDatabase As DataGridView
    Friend WithEvents CheckBox1 As CheckBox
    Friend WithEvents tmrRefresh As Timer
    Friend WithEvents field1 As DataGridViewTextBoxColumn
    Friend WithEvents field2 As DataGridViewTextBoxColumn
    Friend WithEvents field3 As DataGridViewTextBoxColumn
    Friend WithEvents field4 As DataGridViewTextBoxColumn
    Friend WithEvents field5 As DataGridViewTextBoxColumn
    Friend WithEvents field6 As DataGridViewTextBoxColumn
    Friend WithEvents field7 As DataGridViewTextBoxColumn
    Friend WithEvents field8 As DataGridViewTextBoxColumn
    Friend WithEvents field9 As DataGridViewTextBoxColumn
    Friend WithEvents field10 As DataGridViewTextBoxColumn
    Friend WithEvents field11 As DataGridViewTextBoxColumn
    Friend WithEvents field12 As DataGridViewTextBoxColumn
    Friend WithEvents field13 As DataGridViewTextBoxColumn
    Friend WithEvents field14 As DataGridViewTextBoxColumn
    Friend WithEvents field15 As DataGridViewTextBoxColumn
    Friend WithEvents field16 As DataGridViewTextBoxColumn
    Friend WithEvents field17 As DataGridViewTextBoxColumn
    Friend WithEvents Label1 As Label
    Friend WithEvents NumericUpDown1 As NumericUpDown
    Friend WithEvents GroupBox1 As GroupBox
    Friend WithEvents rdoDateTime As RadioButton
    Friend WithEvents rdoUniqueID As RadioButton
    Friend WithEvents btnDirection As Button
    Friend WithEvents lblLastUpdate As Label
    Friend WithEvents lstbuffer As ListBox
End Class
