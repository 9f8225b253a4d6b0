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
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmMain))
        Me.ListEP = New System.Windows.Forms.ListView()
        Me.ImageList1 = New System.Windows.Forms.ImageList(Me.components)
        Me.ListMS = New System.Windows.Forms.ListView()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.BtnStart = New System.Windows.Forms.Button()
        Me.ListView3 = New System.Windows.Forms.ListView()
        Me.ProgressBar1 = New System.Windows.Forms.ProgressBar()
        Me.lblTabell = New System.Windows.Forms.Label()
        Me.LblCntSQL = New System.Windows.Forms.Label()
        Me.LblCntExchange = New System.Windows.Forms.Label()
        Me.BtnInfo = New System.Windows.Forms.Button()
        Me.CboUsers = New System.Windows.Forms.ComboBox()
        Me.CboDatabas = New System.Windows.Forms.ComboBox()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.Label5 = New System.Windows.Forms.Label()
        Me.BtnVisa = New System.Windows.Forms.Button()
        Me.BtnCheck = New System.Windows.Forms.Button()
        Me.LblCounter = New System.Windows.Forms.Label()
        Me.BtnClose = New System.Windows.Forms.Button()
        Me.BtnPermissions = New System.Windows.Forms.Button()
        Me.SuspendLayout()
        '
        'ListEP
        '
        Me.ListEP.FullRowSelect = True
        Me.ListEP.HideSelection = False
        Me.ListEP.Location = New System.Drawing.Point(12, 44)
        Me.ListEP.Name = "ListEP"
        Me.ListEP.Size = New System.Drawing.Size(582, 266)
        Me.ListEP.SmallImageList = Me.ImageList1
        Me.ListEP.TabIndex = 0
        Me.ListEP.UseCompatibleStateImageBehavior = False
        Me.ListEP.View = System.Windows.Forms.View.Details
        '
        'ImageList1
        '
        Me.ImageList1.ImageStream = CType(resources.GetObject("ImageList1.ImageStream"), System.Windows.Forms.ImageListStreamer)
        Me.ImageList1.TransparentColor = System.Drawing.Color.Transparent
        Me.ImageList1.Images.SetKeyName(0, "DelTask.png")
        Me.ImageList1.Images.SetKeyName(1, "DelTask.png")
        '
        'ListMS
        '
        Me.ListMS.FullRowSelect = True
        Me.ListMS.HideSelection = False
        Me.ListMS.Location = New System.Drawing.Point(614, 44)
        Me.ListMS.Name = "ListMS"
        Me.ListMS.Size = New System.Drawing.Size(582, 266)
        Me.ListMS.SmallImageList = Me.ImageList1
        Me.ListMS.TabIndex = 1
        Me.ListMS.UseCompatibleStateImageBehavior = False
        Me.ListMS.View = System.Windows.Forms.View.Details
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Font = New System.Drawing.Font("Tahoma", 9.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label1.Location = New System.Drawing.Point(9, 25)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(136, 16)
        Me.Label1.TabIndex = 2
        Me.Label1.Text = "Easy Planning (SQL)"
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Font = New System.Drawing.Font("Tahoma", 9.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label2.Location = New System.Drawing.Point(611, 28)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(134, 16)
        Me.Label2.TabIndex = 3
        Me.Label2.Text = "Outlook (Exchange)"
        '
        'BtnStart
        '
        Me.BtnStart.BackColor = System.Drawing.SystemColors.Control
        Me.BtnStart.Font = New System.Drawing.Font("Tahoma", 8.25!)
        Me.BtnStart.Location = New System.Drawing.Point(544, 399)
        Me.BtnStart.Name = "BtnStart"
        Me.BtnStart.Size = New System.Drawing.Size(119, 30)
        Me.BtnStart.TabIndex = 2
        Me.BtnStart.Text = "START SYNC"
        Me.BtnStart.UseVisualStyleBackColor = True
        '
        'ListView3
        '
        Me.ListView3.HideSelection = False
        Me.ListView3.Location = New System.Drawing.Point(12, 446)
        Me.ListView3.Name = "ListView3"
        Me.ListView3.Size = New System.Drawing.Size(1184, 265)
        Me.ListView3.TabIndex = 3
        Me.ListView3.UseCompatibleStateImageBehavior = False
        Me.ListView3.View = System.Windows.Forms.View.Details
        '
        'ProgressBar1
        '
        Me.ProgressBar1.BackColor = System.Drawing.SystemColors.Control
        Me.ProgressBar1.Location = New System.Drawing.Point(466, 338)
        Me.ProgressBar1.Name = "ProgressBar1"
        Me.ProgressBar1.Size = New System.Drawing.Size(279, 13)
        Me.ProgressBar1.TabIndex = 6
        '
        'lblTabell
        '
        Me.lblTabell.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblTabell.Location = New System.Drawing.Point(466, 363)
        Me.lblTabell.Name = "lblTabell"
        Me.lblTabell.Size = New System.Drawing.Size(279, 16)
        Me.lblTabell.TabIndex = 8
        Me.lblTabell.Text = "Calendar"
        Me.lblTabell.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'LblCntSQL
        '
        Me.LblCntSQL.Location = New System.Drawing.Point(444, 28)
        Me.LblCntSQL.Name = "LblCntSQL"
        Me.LblCntSQL.Size = New System.Drawing.Size(150, 13)
        Me.LblCntSQL.TabIndex = 12
        Me.LblCntSQL.Text = "0"
        Me.LblCntSQL.TextAlign = System.Drawing.ContentAlignment.TopRight
        '
        'LblCntExchange
        '
        Me.LblCntExchange.Location = New System.Drawing.Point(1025, 30)
        Me.LblCntExchange.Name = "LblCntExchange"
        Me.LblCntExchange.Size = New System.Drawing.Size(171, 13)
        Me.LblCntExchange.TabIndex = 13
        Me.LblCntExchange.Text = "0"
        Me.LblCntExchange.TextAlign = System.Drawing.ContentAlignment.TopRight
        '
        'BtnInfo
        '
        Me.BtnInfo.BackColor = System.Drawing.SystemColors.Control
        Me.BtnInfo.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.BtnInfo.Location = New System.Drawing.Point(1017, 728)
        Me.BtnInfo.Name = "BtnInfo"
        Me.BtnInfo.Size = New System.Drawing.Size(82, 31)
        Me.BtnInfo.TabIndex = 8
        Me.BtnInfo.Text = "INFO"
        Me.BtnInfo.UseVisualStyleBackColor = True
        '
        'CboUsers
        '
        Me.CboUsers.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.CboUsers.FormattingEnabled = True
        Me.CboUsers.ItemHeight = 13
        Me.CboUsers.Location = New System.Drawing.Point(700, 734)
        Me.CboUsers.Name = "CboUsers"
        Me.CboUsers.Size = New System.Drawing.Size(187, 21)
        Me.CboUsers.TabIndex = 6
        '
        'CboDatabas
        '
        Me.CboDatabas.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.CboDatabas.FormattingEnabled = True
        Me.CboDatabas.ItemHeight = 13
        Me.CboDatabas.Location = New System.Drawing.Point(385, 734)
        Me.CboDatabas.Name = "CboDatabas"
        Me.CboDatabas.Size = New System.Drawing.Size(187, 21)
        Me.CboDatabas.TabIndex = 5
        '
        'Label4
        '
        Me.Label4.AutoSize = True
        Me.Label4.Location = New System.Drawing.Point(312, 737)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(57, 13)
        Me.Label4.TabIndex = 18
        Me.Label4.Text = "Database:"
        '
        'Label5
        '
        Me.Label5.AutoSize = True
        Me.Label5.Location = New System.Drawing.Point(627, 737)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(59, 13)
        Me.Label5.TabIndex = 19
        Me.Label5.Text = "Username:"
        '
        'BtnVisa
        '
        Me.BtnVisa.BackColor = System.Drawing.SystemColors.Control
        Me.BtnVisa.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.BtnVisa.Location = New System.Drawing.Point(176, 728)
        Me.BtnVisa.Name = "BtnVisa"
        Me.BtnVisa.Size = New System.Drawing.Size(60, 31)
        Me.BtnVisa.TabIndex = 7
        Me.BtnVisa.Text = "READ"
        Me.BtnVisa.UseVisualStyleBackColor = True
        '
        'BtnCheck
        '
        Me.BtnCheck.BackColor = System.Drawing.Color.FromArgb(CType(CType(255, Byte), Integer), CType(CType(255, Byte), Integer), CType(CType(128, Byte), Integer))
        Me.BtnCheck.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.BtnCheck.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.BtnCheck.Location = New System.Drawing.Point(12, 728)
        Me.BtnCheck.Name = "BtnCheck"
        Me.BtnCheck.Size = New System.Drawing.Size(147, 31)
        Me.BtnCheck.TabIndex = 4
        Me.BtnCheck.Text = "TEST CONNECTION"
        Me.BtnCheck.UseVisualStyleBackColor = False
        '
        'LblCounter
        '
        Me.LblCounter.AutoSize = True
        Me.LblCounter.Location = New System.Drawing.Point(751, 338)
        Me.LblCounter.Name = "LblCounter"
        Me.LblCounter.Size = New System.Drawing.Size(30, 13)
        Me.LblCounter.TabIndex = 20
        Me.LblCounter.Text = "0 (0)"
        Me.LblCounter.TextAlign = System.Drawing.ContentAlignment.TopRight
        '
        'BtnClose
        '
        Me.BtnClose.BackColor = System.Drawing.SystemColors.Control
        Me.BtnClose.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.BtnClose.Location = New System.Drawing.Point(1114, 728)
        Me.BtnClose.Name = "BtnClose"
        Me.BtnClose.Size = New System.Drawing.Size(82, 31)
        Me.BtnClose.TabIndex = 21
        Me.BtnClose.Text = "CLOSE"
        Me.BtnClose.UseVisualStyleBackColor = True
        '
        'BtnPermissions
        '
        Me.BtnPermissions.BackColor = System.Drawing.SystemColors.Control
        Me.BtnPermissions.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.BtnPermissions.Location = New System.Drawing.Point(906, 728)
        Me.BtnPermissions.Name = "BtnPermissions"
        Me.BtnPermissions.Size = New System.Drawing.Size(105, 31)
        Me.BtnPermissions.TabIndex = 22
        Me.BtnPermissions.Text = "PERMISSIONS"
        Me.BtnPermissions.UseVisualStyleBackColor = True
        '
        'frmMain
        '
        Me.AcceptButton = Me.BtnStart
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.None
        Me.AutoSize = True
        Me.BackColor = System.Drawing.SystemColors.Control
        Me.ClientSize = New System.Drawing.Size(1209, 774)
        Me.Controls.Add(Me.BtnPermissions)
        Me.Controls.Add(Me.BtnClose)
        Me.Controls.Add(Me.LblCounter)
        Me.Controls.Add(Me.BtnCheck)
        Me.Controls.Add(Me.BtnVisa)
        Me.Controls.Add(Me.Label5)
        Me.Controls.Add(Me.CboUsers)
        Me.Controls.Add(Me.CboDatabas)
        Me.Controls.Add(Me.BtnInfo)
        Me.Controls.Add(Me.Label4)
        Me.Controls.Add(Me.LblCntExchange)
        Me.Controls.Add(Me.LblCntSQL)
        Me.Controls.Add(Me.ListMS)
        Me.Controls.Add(Me.ListEP)
        Me.Controls.Add(Me.lblTabell)
        Me.Controls.Add(Me.ProgressBar1)
        Me.Controls.Add(Me.ListView3)
        Me.Controls.Add(Me.BtnStart)
        Me.Controls.Add(Me.Label2)
        Me.Controls.Add(Me.Label1)
        Me.DoubleBuffered = True
        Me.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "frmMain"
        Me.Text = "Sync Master"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents ListEP As System.Windows.Forms.ListView
    Friend WithEvents ListMS As System.Windows.Forms.ListView
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents BtnStart As System.Windows.Forms.Button
    Friend WithEvents ListView3 As System.Windows.Forms.ListView
    Friend WithEvents ProgressBar1 As System.Windows.Forms.ProgressBar
    Friend WithEvents lblTabell As System.Windows.Forms.Label
    Friend WithEvents ImageList1 As System.Windows.Forms.ImageList
    Friend WithEvents LblCntSQL As System.Windows.Forms.Label
    Friend WithEvents LblCntExchange As System.Windows.Forms.Label
    Friend WithEvents BtnInfo As System.Windows.Forms.Button
    Friend WithEvents CboUsers As ComboBox
    Friend WithEvents CboDatabas As ComboBox
    Friend WithEvents Label4 As Label
    Friend WithEvents Label5 As Label
    Friend WithEvents BtnVisa As Button
    Friend WithEvents BtnCheck As Button
    Friend WithEvents LblCounter As Label
    Friend WithEvents BtnClose As Button
    Friend WithEvents BtnPermissions As Button
End Class
