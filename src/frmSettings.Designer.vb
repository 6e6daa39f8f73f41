<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmSettings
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmSettings))
        Me.btnSave = New System.Windows.Forms.Button()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.txtDatabaseIp = New System.Windows.Forms.TextBox()
        Me.txtdatabasename = New System.Windows.Forms.TextBox()
        Me.txtusername = New System.Windows.Forms.TextBox()
        Me.txtpassword = New System.Windows.Forms.TextBox()
        Me.btnClear = New System.Windows.Forms.Button()
        Me.grpDatabaseinfo = New System.Windows.Forms.GroupBox()
        Me.txtDisplayName = New System.Windows.Forms.TextBox()
        Me.Label10 = New System.Windows.Forms.Label()
        Me.chkRoutine1SSeries = New System.Windows.Forms.CheckBox()
        Me.chkUseWindowsAuth = New System.Windows.Forms.CheckBox()
        Me.txtGmt = New System.Windows.Forms.TextBox()
        Me.Label9 = New System.Windows.Forms.Label()
        Me.Label8 = New System.Windows.Forms.Label()
        Me.cboQuerySpeed = New System.Windows.Forms.ComboBox()
        Me.txttablename = New System.Windows.Forms.TextBox()
        Me.Label6 = New System.Windows.Forms.Label()
        Me.txtportnumber = New System.Windows.Forms.TextBox()
        Me.Label7 = New System.Windows.Forms.Label()
        Me.cboRoutineNumber = New System.Windows.Forms.ComboBox()
        Me.Label5 = New System.Windows.Forms.Label()
        Me.grpDatabaseinfo.SuspendLayout()
        Me.SuspendLayout()
        '
        'btnSave
        '
        Me.btnSave.Location = New System.Drawing.Point(110, 429)
        Me.btnSave.Name = "btnSave"
        Me.btnSave.Size = New System.Drawing.Size(75, 37)
        Me.btnSave.TabIndex = 3
        Me.btnSave.Text = "Save"
        Me.btnSave.UseVisualStyleBackColor = True
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(12, 26)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(66, 13)
        Me.Label1.TabIndex = 1
        Me.Label1.Text = "Database IP"
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(12, 85)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(84, 13)
        Me.Label2.TabIndex = 2
        Me.Label2.Text = "Database Name"
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Location = New System.Drawing.Point(12, 174)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(60, 13)
        Me.Label3.TabIndex = 3
        Me.Label3.Text = "User Name"
        '
        'Label4
        '
        Me.Label4.AutoSize = True
        Me.Label4.Location = New System.Drawing.Point(12, 206)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(53, 13)
        Me.Label4.TabIndex = 4
        Me.Label4.Text = "Password"
        '
        'txtDatabaseIp
        '
        Me.txtDatabaseIp.Font = New System.Drawing.Font("Microsoft Sans Serif", 12.0!)
        Me.txtDatabaseIp.Location = New System.Drawing.Point(104, 19)
        Me.txtDatabaseIp.Name = "txtDatabaseIp"
        Me.txtDatabaseIp.Size = New System.Drawing.Size(306, 26)
        Me.txtDatabaseIp.TabIndex = 2
        '
        'txtdatabasename
        '
        Me.txtdatabasename.Font = New System.Drawing.Font("Microsoft Sans Serif", 12.0!)
        Me.txtdatabasename.Location = New System.Drawing.Point(104, 78)
        Me.txtdatabasename.Name = "txtdatabasename"
        Me.txtdatabasename.Size = New System.Drawing.Size(306, 26)
        Me.txtdatabasename.TabIndex = 4
        '
        'txtusername
        '
        Me.txtusername.Font = New System.Drawing.Font("Microsoft Sans Serif", 12.0!)
        Me.txtusername.Location = New System.Drawing.Point(104, 167)
        Me.txtusername.Name = "txtusername"
        Me.txtusername.Size = New System.Drawing.Size(306, 26)
        Me.txtusername.TabIndex = 6
        '
        'txtpassword
        '
        Me.txtpassword.Font = New System.Drawing.Font("Microsoft Sans Serif", 12.0!)
        Me.txtpassword.Location = New System.Drawing.Point(104, 199)
        Me.txtpassword.Name = "txtpassword"
        Me.txtpassword.Size = New System.Drawing.Size(306, 26)
        Me.txtpassword.TabIndex = 7
        '
        'btnClear
        '
        Me.btnClear.Location = New System.Drawing.Point(276, 429)
        Me.btnClear.Name = "btnClear"
        Me.btnClear.Size = New System.Drawing.Size(75, 37)
        Me.btnClear.TabIndex = 4
        Me.btnClear.Text = "Clear"
        Me.btnClear.UseVisualStyleBackColor = True
        '
        'grpDatabaseinfo
        '
        Me.grpDatabaseinfo.Controls.Add(Me.txtDisplayName)
        Me.grpDatabaseinfo.Controls.Add(Me.Label10)
        Me.grpDatabaseinfo.Controls.Add(Me.chkRoutine1SSeries)
        Me.grpDatabaseinfo.Controls.Add(Me.chkUseWindowsAuth)
        Me.grpDatabaseinfo.Controls.Add(Me.txtGmt)
        Me.grpDatabaseinfo.Controls.Add(Me.Label9)
        Me.grpDatabaseinfo.Controls.Add(Me.Label8)
        Me.grpDatabaseinfo.Controls.Add(Me.cboQuerySpeed)
        Me.grpDatabaseinfo.Controls.Add(Me.txttablename)
        Me.grpDatabaseinfo.Controls.Add(Me.Label6)
        Me.grpDatabaseinfo.Controls.Add(Me.txtportnumber)
        Me.grpDatabaseinfo.Controls.Add(Me.Label7)
        Me.grpDatabaseinfo.Controls.Add(Me.Label1)
        Me.grpDatabaseinfo.Controls.Add(Me.Label2)
        Me.grpDatabaseinfo.Controls.Add(Me.txtpassword)
        Me.grpDatabaseinfo.Controls.Add(Me.Label3)
        Me.grpDatabaseinfo.Controls.Add(Me.txtusername)
        Me.grpDatabaseinfo.Controls.Add(Me.Label4)
        Me.grpDatabaseinfo.Controls.Add(Me.txtdatabasename)
        Me.grpDatabaseinfo.Controls.Add(Me.txtDatabaseIp)
        Me.grpDatabaseinfo.Location = New System.Drawing.Point(15, 48)
        Me.grpDatabaseinfo.Name = "grpDatabaseinfo"
        Me.grpDatabaseinfo.Size = New System.Drawing.Size(424, 358)
        Me.grpDatabaseinfo.TabIndex = 2
        Me.grpDatabaseinfo.TabStop = False
        Me.grpDatabaseinfo.Text = "Database Info"
        '
        'txtDisplayName
        '
        Me.txtDisplayName.Font = New System.Drawing.Font("Microsoft Sans Serif", 12.0!)
        Me.txtDisplayName.Location = New System.Drawing.Point(104, 319)
        Me.txtDisplayName.Name = "txtDisplayName"
        Me.txtDisplayName.Size = New System.Drawing.Size(306, 26)
        Me.txtDisplayName.TabIndex = 17
        '
        'Label10
        '
        Me.Label10.AutoSize = True
        Me.Label10.Location = New System.Drawing.Point(12, 326)
        Me.Label10.Name = "Label10"
        Me.Label10.Size = New System.Drawing.Size(72, 13)
        Me.Label10.TabIndex = 18
        Me.Label10.Text = "Display Name"
        '
        'chkRoutine1SSeries
        '
        Me.chkRoutine1SSeries.AutoSize = True
        Me.chkRoutine1SSeries.Location = New System.Drawing.Point(104, 296)
        Me.chkRoutine1SSeries.Name = "chkRoutine1SSeries"
        Me.chkRoutine1SSeries.Size = New System.Drawing.Size(149, 17)
        Me.chkRoutine1SSeries.TabIndex = 16
        Me.chkRoutine1SSeries.Text = "Must Use S Series Names"
        Me.chkRoutine1SSeries.UseVisualStyleBackColor = True
        '
        'chkUseWindowsAuth
        '
        Me.chkUseWindowsAuth.AutoSize = True
        Me.chkUseWindowsAuth.Location = New System.Drawing.Point(104, 144)
        Me.chkUseWindowsAuth.Name = "chkUseWindowsAuth"
        Me.chkUseWindowsAuth.Size = New System.Drawing.Size(163, 17)
        Me.chkUseWindowsAuth.TabIndex = 15
        Me.chkUseWindowsAuth.Text = "Use Windows Authentication"
        Me.chkUseWindowsAuth.UseVisualStyleBackColor = True
        '
        'txtGmt
        '
        Me.txtGmt.Font = New System.Drawing.Font("Microsoft Sans Serif", 12.0!)
        Me.txtGmt.Location = New System.Drawing.Point(104, 262)
        Me.txtGmt.Name = "txtGmt"
        Me.txtGmt.Size = New System.Drawing.Size(306, 26)
        Me.txtGmt.TabIndex = 13
        '
        'Label9
        '
        Me.Label9.AutoSize = True
        Me.Label9.Location = New System.Drawing.Point(12, 269)
        Me.Label9.Name = "Label9"
        Me.Label9.Size = New System.Drawing.Size(82, 13)
        Me.Label9.TabIndex = 14
        Me.Label9.Text = "GMT Correction"
        '
        'Label8
        '
        Me.Label8.AutoSize = True
        Me.Label8.Location = New System.Drawing.Point(12, 238)
        Me.Label8.Name = "Label8"
        Me.Label8.Size = New System.Drawing.Size(69, 13)
        Me.Label8.TabIndex = 12
        Me.Label8.Text = "Query Speed"
        '
        'cboQuerySpeed
        '
        Me.cboQuerySpeed.AutoCompleteSource = System.Windows.Forms.AutoCompleteSource.ListItems
        Me.cboQuerySpeed.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboQuerySpeed.FormattingEnabled = True
        Me.cboQuerySpeed.Location = New System.Drawing.Point(104, 235)
        Me.cboQuerySpeed.Name = "cboQuerySpeed"
        Me.cboQuerySpeed.Size = New System.Drawing.Size(306, 21)
        Me.cboQuerySpeed.TabIndex = 11
        '
        'txttablename
        '
        Me.txttablename.Font = New System.Drawing.Font("Microsoft Sans Serif", 12.0!)
        Me.txttablename.Location = New System.Drawing.Point(104, 108)
        Me.txttablename.Name = "txttablename"
        Me.txttablename.Size = New System.Drawing.Size(306, 26)
        Me.txttablename.TabIndex = 5
        '
        'Label6
        '
        Me.Label6.AutoSize = True
        Me.Label6.Location = New System.Drawing.Point(12, 56)
        Me.Label6.Name = "Label6"
        Me.Label6.Size = New System.Drawing.Size(66, 13)
        Me.Label6.TabIndex = 9
        Me.Label6.Text = "Port Number"
        '
        'txtportnumber
        '
        Me.txtportnumber.Font = New System.Drawing.Font("Microsoft Sans Serif", 12.0!)
        Me.txtportnumber.Location = New System.Drawing.Point(104, 49)
        Me.txtportnumber.Name = "txtportnumber"
        Me.txtportnumber.Size = New System.Drawing.Size(306, 26)
        Me.txtportnumber.TabIndex = 3
        '
        'Label7
        '
        Me.Label7.AutoSize = True
        Me.Label7.Location = New System.Drawing.Point(12, 115)
        Me.Label7.Name = "Label7"
        Me.Label7.Size = New System.Drawing.Size(65, 13)
        Me.Label7.TabIndex = 10
        Me.Label7.Text = "Table Name"
        '
        'cboRoutineNumber
        '
        Me.cboRoutineNumber.AutoCompleteSource = System.Windows.Forms.AutoCompleteSource.ListItems
        Me.cboRoutineNumber.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboRoutineNumber.Font = New System.Drawing.Font("Microsoft Sans Serif", 12.0!)
        Me.cboRoutineNumber.FormattingEnabled = True
        Me.cboRoutineNumber.Items.AddRange(New Object() {"None", "MyPbx", "Asterisk Generic", "WebCall", "Microsoft Lync / Skype For Business", "BVS - Freeswitch", "VOIP Now - Firstnet", "XpandIT", "MyPbx Routine 2", "Viki Dial", "Postgress DB - Fusion PBX", "Call Cabinet", "Yaestar PSeries", "Yaestar PSeries Multitable"})
        Me.cboRoutineNumber.Location = New System.Drawing.Point(119, 14)
        Me.cboRoutineNumber.Name = "cboRoutineNumber"
        Me.cboRoutineNumber.Size = New System.Drawing.Size(306, 28)
        Me.cboRoutineNumber.TabIndex = 1
        '
        'Label5
        '
        Me.Label5.AutoSize = True
        Me.Label5.Location = New System.Drawing.Point(12, 22)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(93, 13)
        Me.Label5.TabIndex = 12
        Me.Label5.Text = "Which Database?"
        '
        'frmSettings
        '
        Me.AcceptButton = Me.btnSave
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(467, 475)
        Me.Controls.Add(Me.Label5)
        Me.Controls.Add(Me.cboRoutineNumber)
        Me.Controls.Add(Me.grpDatabaseinfo)
        Me.Controls.Add(Me.btnClear)
        Me.Controls.Add(Me.btnSave)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Name = "frmSettings"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Dranolia DB To File - Settings"
        Me.grpDatabaseinfo.ResumeLayout(False)
        Me.grpDatabaseinfo.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents btnSave As System.Windows.Forms.Button
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents Label4 As System.Windows.Forms.Label
    Friend WithEvents txtDatabaseIp As System.Windows.Forms.TextBox
    Friend WithEvents txtdatabasename As System.Windows.Forms.TextBox
    Friend WithEvents txtusername As System.Windows.Forms.TextBox
    Friend WithEvents txtpassword As System.Windows.Forms.TextBox
    Friend WithEvents btnClear As System.Windows.Forms.Button
    Friend WithEvents grpDatabaseinfo As System.Windows.Forms.GroupBox
    Friend WithEvents cboRoutineNumber As System.Windows.Forms.ComboBox
    Friend WithEvents Label5 As System.Windows.Forms.Label
    Friend WithEvents txttablename As System.Windows.Forms.TextBox
    Friend WithEvents Label6 As System.Windows.Forms.Label
    Friend WithEvents txtportnumber As System.Windows.Forms.TextBox
    Friend WithEvents Label7 As System.Windows.Forms.Label
    Friend WithEvents Label8 As System.Windows.Forms.Label
    Friend WithEvents cboQuerySpeed As System.Windows.Forms.ComboBox
    Friend WithEvents txtGmt As System.Windows.Forms.TextBox
    Friend WithEvents Label9 As System.Windows.Forms.Label
    Friend WithEvents chkUseWindowsAuth As System.Windows.Forms.CheckBox
    Friend WithEvents chkRoutine1SSeries As System.Windows.Forms.CheckBox
    Friend WithEvents txtDisplayName As System.Windows.Forms.TextBox
    Friend WithEvents Label10 As System.Windows.Forms.Label

End Class
