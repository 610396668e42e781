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
        Dim GroupBox1 As System.Windows.Forms.GroupBox
        Dim GroupBox2 As System.Windows.Forms.GroupBox
        Dim GroupBox3 As System.Windows.Forms.GroupBox
        Dim Label3 As System.Windows.Forms.Label
        Dim Label2 As System.Windows.Forms.Label
        Dim Label1 As System.Windows.Forms.Label
        Me.OUT8 = New System.Windows.Forms.CheckBox()
        Me.OUT7 = New System.Windows.Forms.CheckBox()
        Me.OUT6 = New System.Windows.Forms.CheckBox()
        Me.OUT5 = New System.Windows.Forms.CheckBox()
        Me.OUT4 = New System.Windows.Forms.CheckBox()
        Me.OUT3 = New System.Windows.Forms.CheckBox()
        Me.OUT2 = New System.Windows.Forms.CheckBox()
        Me.OUT1 = New System.Windows.Forms.CheckBox()
        Me.chkAutoSend = New System.Windows.Forms.CheckBox()
        Me.inpPort = New System.Windows.Forms.TextBox()
        Me.inpKey = New System.Windows.Forms.TextBox()
        Me.inpBroadCastAddress = New System.Windows.Forms.TextBox()
        Me.cmdSendToSlaves = New System.Windows.Forms.Button()
        Me.chkIamMaster = New System.Windows.Forms.CheckBox()
        Me.lstLog = New System.Windows.Forms.ListBox()
        Me.StatusStrip1 = New System.Windows.Forms.StatusStrip()
        Me.ErrorProvider1 = New System.Windows.Forms.ErrorProvider(Me.components)
        Me.Button1 = New System.Windows.Forms.Button()
        GroupBox1 = New System.Windows.Forms.GroupBox()
        GroupBox2 = New System.Windows.Forms.GroupBox()
        Label3 = New System.Windows.Forms.Label()
        Label2 = New System.Windows.Forms.Label()
        Label1 = New System.Windows.Forms.Label()
        GroupBox3 = New System.Windows.Forms.GroupBox()
        GroupBox1.SuspendLayout()
        GroupBox2.SuspendLayout()
        GroupBox3.SuspendLayout()
        CType(Me.ErrorProvider1, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'GroupBox1
        '
        GroupBox1.Controls.Add(Me.OUT8)
        GroupBox1.Controls.Add(Me.OUT7)
        GroupBox1.Controls.Add(Me.OUT6)
        GroupBox1.Controls.Add(Me.OUT5)
        GroupBox1.Controls.Add(Me.OUT4)
        GroupBox1.Controls.Add(Me.OUT3)
        GroupBox1.Controls.Add(Me.OUT2)
        GroupBox1.Controls.Add(Me.OUT1)
        GroupBox1.Location = New System.Drawing.Point(12, 12)
        GroupBox1.Name = "GroupBox1"
        GroupBox1.Size = New System.Drawing.Size(247, 71)
        GroupBox1.TabIndex = 1
        GroupBox1.TabStop = False
        GroupBox1.Text = "OUTPUT CHANNELS"
        '
        'OUT8
        '
        Me.OUT8.AutoSize = True
        Me.OUT8.Location = New System.Drawing.Point(185, 40)
        Me.OUT8.Name = "OUT8"
        Me.OUT8.Size = New System.Drawing.Size(15, 14)
        Me.OUT8.TabIndex = 7
        Me.OUT8.UseVisualStyleBackColor = True
        '
        'OUT7
        '
        Me.OUT7.AutoSize = True
        Me.OUT7.Location = New System.Drawing.Point(164, 40)
        Me.OUT7.Name = "OUT7"
        Me.OUT7.Size = New System.Drawing.Size(15, 14)
        Me.OUT7.TabIndex = 6
        Me.OUT7.UseVisualStyleBackColor = True
        '
        'OUT6
        '
        Me.OUT6.AutoSize = True
        Me.OUT6.Location = New System.Drawing.Point(143, 40)
        Me.OUT6.Name = "OUT6"
        Me.OUT6.Size = New System.Drawing.Size(15, 14)
        Me.OUT6.TabIndex = 5
        Me.OUT6.UseVisualStyleBackColor = True
        '
        'OUT5
        '
        Me.OUT5.AutoSize = True
        Me.OUT5.Location = New System.Drawing.Point(122, 40)
        Me.OUT5.Name = "OUT5"
        Me.OUT5.Size = New System.Drawing.Size(15, 14)
        Me.OUT5.TabIndex = 4
        Me.OUT5.UseVisualStyleBackColor = True
        '
        'OUT4
        '
        Me.OUT4.AutoSize = True
        Me.OUT4.Location = New System.Drawing.Point(101, 40)
        Me.OUT4.Name = "OUT4"
        Me.OUT4.Size = New System.Drawing.Size(15, 14)
        Me.OUT4.TabIndex = 3
        Me.OUT4.UseVisualStyleBackColor = True
        '
        'OUT3
        '
        Me.OUT3.AutoSize = True
        Me.OUT3.Location = New System.Drawing.Point(80, 40)
        Me.OUT3.Name = "OUT3"
        Me.OUT3.Size = New System.Drawing.Size(15, 14)
        Me.OUT3.TabIndex = 2
        Me.OUT3.UseVisualStyleBackColor = True
        '
        'OUT2
        '
        Me.OUT2.AutoSize = True
        Me.OUT2.Location = New System.Drawing.Point(59, 40)
        Me.OUT2.Name = "OUT2"
        Me.OUT2.Size = New System.Drawing.Size(15, 14)
        Me.OUT2.TabIndex = 1
        Me.OUT2.UseVisualStyleBackColor = True
        '
        'OUT1
        '
        Me.OUT1.AutoSize = True
        Me.OUT1.Location = New System.Drawing.Point(38, 40)
        Me.OUT1.Name = "OUT1"
        Me.OUT1.Size = New System.Drawing.Size(15, 14)
        Me.OUT1.TabIndex = 0
        Me.OUT1.UseVisualStyleBackColor = True
        '
        'GroupBox2
        '
        GroupBox2.Controls.Add(Me.Button1)
        GroupBox2.Controls.Add(Me.chkAutoSend)
        GroupBox2.Controls.Add(Me.inpPort)
        GroupBox2.Controls.Add(Label3)
        GroupBox2.Controls.Add(Label2)
        GroupBox2.Controls.Add(Me.inpKey)
        GroupBox2.Controls.Add(Me.inpBroadCastAddress)
        GroupBox2.Controls.Add(Label1)
        GroupBox2.Controls.Add(Me.cmdSendToSlaves)
        GroupBox2.Controls.Add(Me.chkIamMaster)
        GroupBox2.Location = New System.Drawing.Point(12, 89)
        GroupBox2.Name = "GroupBox2"
        GroupBox2.Size = New System.Drawing.Size(247, 304)
        GroupBox2.TabIndex = 3
        GroupBox2.TabStop = False
        GroupBox2.Text = "OPTIONS"
        '
        'chkAutoSend
        '
        Me.chkAutoSend.AutoSize = True
        Me.chkAutoSend.Location = New System.Drawing.Point(38, 42)
        Me.chkAutoSend.Name = "chkAutoSend"
        Me.chkAutoSend.Size = New System.Drawing.Size(186, 17)
        Me.chkAutoSend.TabIndex = 10
        Me.chkAutoSend.Text = "AUTO Send on OUTPUT change" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10)
        Me.chkAutoSend.UseVisualStyleBackColor = True
        '
        'inpPort
        '
        Me.inpPort.Location = New System.Drawing.Point(38, 152)
        Me.inpPort.Name = "inpPort"
        Me.inpPort.Size = New System.Drawing.Size(155, 20)
        Me.inpPort.TabIndex = 9
        Me.inpPort.Text = "1000"
        '
        'Label3
        '
        Label3.AutoSize = True
        Label3.Location = New System.Drawing.Point(37, 136)
        Label3.Name = "Label3"
        Label3.Size = New System.Drawing.Size(103, 13)
        Label3.TabIndex = 8
        Label3.Text = "UDP Receiving Port"
        '
        'Label2
        '
        Label2.AutoSize = True
        Label2.Location = New System.Drawing.Point(36, 188)
        Label2.Name = "Label2"
        Label2.Size = New System.Drawing.Size(104, 13)
        Label2.TabIndex = 7
        Label2.Text = "Data Encryption Key"
        '
        'inpKey
        '
        Me.inpKey.Location = New System.Drawing.Point(38, 204)
        Me.inpKey.MaxLength = 8
        Me.inpKey.Name = "inpKey"
        Me.inpKey.PasswordChar = Global.Microsoft.VisualBasic.ChrW(42)
        Me.inpKey.Size = New System.Drawing.Size(155, 20)
        Me.inpKey.TabIndex = 6
        Me.inpKey.Text = "PASSWORD"
        '
        'inpBroadCastAddress
        '
        Me.inpBroadCastAddress.Location = New System.Drawing.Point(38, 99)
        Me.inpBroadCastAddress.Name = "inpBroadCastAddress"
        Me.inpBroadCastAddress.Size = New System.Drawing.Size(155, 20)
        Me.inpBroadCastAddress.TabIndex = 5
        Me.inpBroadCastAddress.Text = "192.168.2.255"
        '
        'Label1
        '
        Label1.AutoSize = True
        Label1.Location = New System.Drawing.Point(36, 83)
        Label1.Name = "Label1"
        Label1.Size = New System.Drawing.Size(122, 13)
        Label1.TabIndex = 4
        Label1.Text = "UDP Broadcast Address"
        '
        'cmdSendToSlaves
        '
        Me.cmdSendToSlaves.Location = New System.Drawing.Point(40, 253)
        Me.cmdSendToSlaves.Name = "cmdSendToSlaves"
        Me.cmdSendToSlaves.Size = New System.Drawing.Size(162, 35)
        Me.cmdSendToSlaves.TabIndex = 3
        Me.cmdSendToSlaves.Text = "Send to slaves"
        Me.cmdSendToSlaves.UseVisualStyleBackColor = True
        '
        'chkIamMaster
        '
        Me.chkIamMaster.AutoSize = True
        Me.chkIamMaster.Location = New System.Drawing.Point(38, 19)
        Me.chkIamMaster.Name = "chkIamMaster"
        Me.chkIamMaster.Size = New System.Drawing.Size(149, 17)
        Me.chkIamMaster.TabIndex = 0
        Me.chkIamMaster.Text = "This program is the master"
        Me.chkIamMaster.UseVisualStyleBackColor = True
        '
        'GroupBox3
        '
        GroupBox3.Controls.Add(Me.lstLog)
        GroupBox3.Location = New System.Drawing.Point(275, 12)
        GroupBox3.Name = "GroupBox3"
        GroupBox3.Size = New System.Drawing.Size(365, 381)
        GroupBox3.TabIndex = 4
        GroupBox3.TabStop = False
        GroupBox3.Text = "Logger"
        '
        'lstLog
        '
        Me.lstLog.FormattingEnabled = True
        Me.lstLog.Location = New System.Drawing.Point(15, 36)
        Me.lstLog.Name = "lstLog"
        Me.lstLog.Size = New System.Drawing.Size(334, 329)
        Me.lstLog.TabIndex = 0
        '
        'StatusStrip1
        '
        Me.StatusStrip1.Location = New System.Drawing.Point(0, 405)
        Me.StatusStrip1.Name = "StatusStrip1"
        Me.StatusStrip1.Size = New System.Drawing.Size(651, 22)
        Me.StatusStrip1.TabIndex = 5
        Me.StatusStrip1.Text = "StatusStrip1"
        '
        'ErrorProvider1
        '
        Me.ErrorProvider1.ContainerControl = Me
        '
        'Button1
        '
        Me.Button1.Location = New System.Drawing.Point(201, 140)
        Me.Button1.Name = "Button1"
        Me.Button1.Size = New System.Drawing.Size(36, 31)
        Me.Button1.TabIndex = 11
        Me.Button1.Text = "Button1"
        Me.Button1.UseVisualStyleBackColor = True
        '
        'frmMain
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(651, 427)
        Me.Controls.Add(Me.StatusStrip1)
        Me.Controls.Add(GroupBox3)
        Me.Controls.Add(GroupBox2)
        Me.Controls.Add(GroupBox1)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.MaximizeBox = False
        Me.Name = "frmMain"
        Me.Text = "K8055 BroadCaster"
        GroupBox1.ResumeLayout(False)
        GroupBox1.PerformLayout()
        GroupBox2.ResumeLayout(False)
        GroupBox2.PerformLayout()
        GroupBox3.ResumeLayout(False)
        CType(Me.ErrorProvider1, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents OUT8 As System.Windows.Forms.CheckBox
    Friend WithEvents OUT7 As System.Windows.Forms.CheckBox
    Friend WithEvents OUT6 As System.Windows.Forms.CheckBox
    Friend WithEvents OUT5 As System.Windows.Forms.CheckBox
    Friend WithEvents OUT4 As System.Windows.Forms.CheckBox
    Friend WithEvents OUT3 As System.Windows.Forms.CheckBox
    Friend WithEvents OUT2 As System.Windows.Forms.CheckBox
    Friend WithEvents OUT1 As System.Windows.Forms.CheckBox
    Friend WithEvents inpBroadCastAddress As System.Windows.Forms.TextBox
    Friend WithEvents cmdSendToSlaves As System.Windows.Forms.Button
    Friend WithEvents chkIamMaster As System.Windows.Forms.CheckBox
    Friend WithEvents lstLog As System.Windows.Forms.ListBox
    Friend WithEvents StatusStrip1 As System.Windows.Forms.StatusStrip
    Friend WithEvents inpKey As System.Windows.Forms.TextBox
    Friend WithEvents ErrorProvider1 As System.Windows.Forms.ErrorProvider
    Friend WithEvents inpPort As System.Windows.Forms.TextBox
    Friend WithEvents chkAutoSend As System.Windows.Forms.CheckBox
    Friend WithEvents Button1 As System.Windows.Forms.Button

End Class
