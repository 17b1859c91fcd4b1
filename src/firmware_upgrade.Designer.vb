<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class firmware_upgrade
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(firmware_upgrade))
        Me.GroupBox1 = New System.Windows.Forms.GroupBox()
        Me.Label7 = New System.Windows.Forms.Label()
        Me.FPGAversion = New System.Windows.Forms.Label()
        Me.Label5 = New System.Windows.Forms.Label()
        Me.uCVersion = New System.Windows.Forms.Label()
        Me.Button2 = New System.Windows.Forms.Button()
        Me.ipddr = New System.Windows.Forms.TextBox()
        Me.USBEnum = New System.Windows.Forms.ComboBox()
        Me.stFPGA = New System.Windows.Forms.Label()
        Me.Button1 = New System.Windows.Forms.Button()
        Me.mEth = New System.Windows.Forms.RadioButton()
        Me.mUSB = New System.Windows.Forms.RadioButton()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.stuC = New System.Windows.Forms.Label()
        Me.GroupBox2 = New System.Windows.Forms.GroupBox()
        Me.Button8 = New System.Windows.Forms.Button()
        Me.Button7 = New System.Windows.Forms.Button()
        Me.Button5 = New System.Windows.Forms.Button()
        Me.fileuC = New System.Windows.Forms.TextBox()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.Button4 = New System.Windows.Forms.Button()
        Me.fileFPGA = New System.Windows.Forms.TextBox()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.Button3 = New System.Windows.Forms.Button()
        Me.Label10 = New System.Windows.Forms.Label()
        Me.indicator = New System.Windows.Forms.Label()
        Me.startButton = New System.Windows.Forms.Button()
        Me.ProgressBar1 = New System.Windows.Forms.ProgressBar()
        Me.OpenFileDialog1 = New System.Windows.Forms.OpenFileDialog()
        Me.TabControl1 = New System.Windows.Forms.TabControl()
        Me.TabPage1 = New System.Windows.Forms.TabPage()
        Me.wChIp = New System.Windows.Forms.Label()
        Me.ethGrBox = New System.Windows.Forms.GroupBox()
        Me.txtUDNS2 = New System.Windows.Forms.TextBox()
        Me.btn_Change_User_Settings = New System.Windows.Forms.Button()
        Me.txtUDNS3 = New System.Windows.Forms.TextBox()
        Me.txtUIP4 = New System.Windows.Forms.TextBox()
        Me.txtUDNS1 = New System.Windows.Forms.TextBox()
        Me.txtUIP1 = New System.Windows.Forms.TextBox()
        Me.txtUDNS4 = New System.Windows.Forms.TextBox()
        Me.txtUIP3 = New System.Windows.Forms.TextBox()
        Me.Label12 = New System.Windows.Forms.Label()
        Me.txtUIP2 = New System.Windows.Forms.TextBox()
        Me.txtUGW2 = New System.Windows.Forms.TextBox()
        Me.txtUGW3 = New System.Windows.Forms.TextBox()
        Me.txtUNM4 = New System.Windows.Forms.TextBox()
        Me.txtUGW1 = New System.Windows.Forms.TextBox()
        Me.txtUNM1 = New System.Windows.Forms.TextBox()
        Me.txtUGW4 = New System.Windows.Forms.TextBox()
        Me.txtUNM3 = New System.Windows.Forms.TextBox()
        Me.Label14 = New System.Windows.Forms.Label()
        Me.txtUNM2 = New System.Windows.Forms.TextBox()
        Me.Label15 = New System.Windows.Forms.Label()
        Me.Label17 = New System.Windows.Forms.Label()
        Me.TabPage2 = New System.Windows.Forms.TabPage()
        Me.Label13 = New System.Windows.Forms.Label()
        Me.fileuCver = New System.Windows.Forms.Label()
        Me.Label11 = New System.Windows.Forms.Label()
        Me.Button9 = New System.Windows.Forms.Button()
        Me.fileFPGAver = New System.Windows.Forms.Label()
        Me.NIUfile = New System.Windows.Forms.TextBox()
        Me.Label9 = New System.Windows.Forms.Label()
        Me.GroupBox1.SuspendLayout()
        Me.GroupBox2.SuspendLayout()
        Me.TabControl1.SuspendLayout()
        Me.TabPage1.SuspendLayout()
        Me.ethGrBox.SuspendLayout()
        Me.TabPage2.SuspendLayout()
        Me.SuspendLayout()
        '
        'GroupBox1
        '
        Me.GroupBox1.Controls.Add(Me.Label7)
        Me.GroupBox1.Controls.Add(Me.FPGAversion)
        Me.GroupBox1.Controls.Add(Me.Label5)
        Me.GroupBox1.Controls.Add(Me.uCVersion)
        Me.GroupBox1.Controls.Add(Me.Button2)
        Me.GroupBox1.Controls.Add(Me.ipddr)
        Me.GroupBox1.Controls.Add(Me.USBEnum)
        Me.GroupBox1.Controls.Add(Me.stFPGA)
        Me.GroupBox1.Controls.Add(Me.Button1)
        Me.GroupBox1.Controls.Add(Me.mEth)
        Me.GroupBox1.Controls.Add(Me.mUSB)
        Me.GroupBox1.Controls.Add(Me.Label1)
        Me.GroupBox1.Controls.Add(Me.Label2)
        Me.GroupBox1.Controls.Add(Me.stuC)
        Me.GroupBox1.Location = New System.Drawing.Point(26, 22)
        Me.GroupBox1.Name = "GroupBox1"
        Me.GroupBox1.Size = New System.Drawing.Size(459, 140)
        Me.GroupBox1.TabIndex = 1
        Me.GroupBox1.TabStop = False
        Me.GroupBox1.Text = "Hardware"
        '
        'Label7
        '
        Me.Label7.AutoSize = True
        Me.Label7.Location = New System.Drawing.Point(242, 117)
        Me.Label7.Name = "Label7"
        Me.Label7.Size = New System.Drawing.Size(73, 13)
        Me.Label7.TabIndex = 20
        Me.Label7.Text = "FPGA Version"
        '
        'FPGAversion
        '
        Me.FPGAversion.BackColor = System.Drawing.Color.Green
        Me.FPGAversion.ForeColor = System.Drawing.Color.White
        Me.FPGAversion.Location = New System.Drawing.Point(338, 117)
        Me.FPGAversion.Name = "FPGAversion"
        Me.FPGAversion.Size = New System.Drawing.Size(98, 14)
        Me.FPGAversion.TabIndex = 21
        Me.FPGAversion.Text = "xx"
        '
        'Label5
        '
        Me.Label5.AutoSize = True
        Me.Label5.Location = New System.Drawing.Point(13, 117)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(58, 13)
        Me.Label5.TabIndex = 18
        Me.Label5.Text = "uC Version"
        '
        'uCVersion
        '
        Me.uCVersion.BackColor = System.Drawing.Color.Green
        Me.uCVersion.ForeColor = System.Drawing.Color.White
        Me.uCVersion.Location = New System.Drawing.Point(109, 117)
        Me.uCVersion.Name = "uCVersion"
        Me.uCVersion.Size = New System.Drawing.Size(98, 14)
        Me.uCVersion.TabIndex = 19
        Me.uCVersion.Text = "xx"
        '
        'Button2
        '
        Me.Button2.Location = New System.Drawing.Point(363, 60)
        Me.Button2.Name = "Button2"
        Me.Button2.Size = New System.Drawing.Size(75, 23)
        Me.Button2.TabIndex = 3
        Me.Button2.Text = "Connect"
        Me.Button2.UseVisualStyleBackColor = True
        '
        'ipddr
        '
        Me.ipddr.Location = New System.Drawing.Point(108, 55)
        Me.ipddr.Name = "ipddr"
        Me.ipddr.Size = New System.Drawing.Size(100, 20)
        Me.ipddr.TabIndex = 4
        Me.ipddr.Text = "192.168.0.128"
        '
        'USBEnum
        '
        Me.USBEnum.FormattingEnabled = True
        Me.USBEnum.Location = New System.Drawing.Point(108, 23)
        Me.USBEnum.Name = "USBEnum"
        Me.USBEnum.Size = New System.Drawing.Size(226, 21)
        Me.USBEnum.TabIndex = 3
        '
        'stFPGA
        '
        Me.stFPGA.BackColor = System.Drawing.Color.Green
        Me.stFPGA.ForeColor = System.Drawing.Color.White
        Me.stFPGA.Location = New System.Drawing.Point(338, 92)
        Me.stFPGA.Name = "stFPGA"
        Me.stFPGA.Size = New System.Drawing.Size(98, 14)
        Me.stFPGA.TabIndex = 17
        Me.stFPGA.Text = "xx"
        '
        'Button1
        '
        Me.Button1.Location = New System.Drawing.Point(363, 21)
        Me.Button1.Name = "Button1"
        Me.Button1.Size = New System.Drawing.Size(75, 23)
        Me.Button1.TabIndex = 2
        Me.Button1.Text = "Rescan"
        Me.Button1.UseVisualStyleBackColor = True
        '
        'mEth
        '
        Me.mEth.AutoSize = True
        Me.mEth.Location = New System.Drawing.Point(13, 56)
        Me.mEth.Name = "mEth"
        Me.mEth.Size = New System.Drawing.Size(65, 17)
        Me.mEth.TabIndex = 1
        Me.mEth.TabStop = True
        Me.mEth.Text = "Ethernet"
        Me.mEth.UseVisualStyleBackColor = True
        '
        'mUSB
        '
        Me.mUSB.AutoSize = True
        Me.mUSB.Location = New System.Drawing.Point(13, 24)
        Me.mUSB.Name = "mUSB"
        Me.mUSB.Size = New System.Drawing.Size(47, 17)
        Me.mUSB.TabIndex = 0
        Me.mUSB.TabStop = True
        Me.mUSB.Text = "USB"
        Me.mUSB.UseVisualStyleBackColor = True
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(13, 92)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(53, 13)
        Me.Label1.TabIndex = 5
        Me.Label1.Text = "uC Status"
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(244, 92)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(68, 13)
        Me.Label2.TabIndex = 6
        Me.Label2.Text = "FPGA Status"
        '
        'stuC
        '
        Me.stuC.BackColor = System.Drawing.Color.Green
        Me.stuC.ForeColor = System.Drawing.Color.White
        Me.stuC.Location = New System.Drawing.Point(109, 92)
        Me.stuC.Name = "stuC"
        Me.stuC.Size = New System.Drawing.Size(98, 14)
        Me.stuC.TabIndex = 7
        Me.stuC.Text = "xx"
        '
        'GroupBox2
        '
        Me.GroupBox2.Controls.Add(Me.Button8)
        Me.GroupBox2.Controls.Add(Me.Button7)
        Me.GroupBox2.Controls.Add(Me.Button5)
        Me.GroupBox2.Controls.Add(Me.fileuC)
        Me.GroupBox2.Controls.Add(Me.Label4)
        Me.GroupBox2.Controls.Add(Me.Button4)
        Me.GroupBox2.Controls.Add(Me.fileFPGA)
        Me.GroupBox2.Controls.Add(Me.Label3)
        Me.GroupBox2.Controls.Add(Me.Button3)
        Me.GroupBox2.Enabled = False
        Me.GroupBox2.Location = New System.Drawing.Point(39, 436)
        Me.GroupBox2.Name = "GroupBox2"
        Me.GroupBox2.Size = New System.Drawing.Size(459, 235)
        Me.GroupBox2.TabIndex = 2
        Me.GroupBox2.TabStop = False
        Me.GroupBox2.Text = "Firmware upgrade"
        '
        'Button8
        '
        Me.Button8.Location = New System.Drawing.Point(167, 67)
        Me.Button8.Name = "Button8"
        Me.Button8.Size = New System.Drawing.Size(75, 23)
        Me.Button8.TabIndex = 20
        Me.Button8.Text = "Button8"
        Me.Button8.UseVisualStyleBackColor = True
        '
        'Button7
        '
        Me.Button7.Location = New System.Drawing.Point(363, 67)
        Me.Button7.Name = "Button7"
        Me.Button7.Size = New System.Drawing.Size(75, 23)
        Me.Button7.TabIndex = 16
        Me.Button7.Text = "Refresh"
        Me.Button7.UseVisualStyleBackColor = True
        '
        'Button5
        '
        Me.Button5.Location = New System.Drawing.Point(367, 139)
        Me.Button5.Name = "Button5"
        Me.Button5.Size = New System.Drawing.Size(75, 23)
        Me.Button5.TabIndex = 11
        Me.Button5.Text = "Browse..."
        Me.Button5.UseVisualStyleBackColor = True
        '
        'fileuC
        '
        Me.fileuC.Location = New System.Drawing.Point(101, 141)
        Me.fileuC.Name = "fileuC"
        Me.fileuC.Size = New System.Drawing.Size(253, 20)
        Me.fileuC.TabIndex = 13
        Me.fileuC.Text = "H:\DROPBOX\Dropbox\Nuclear Shared\DPPETH\HW ver2 - DT5770\pic32_v1.0-Alex\fw\tcp" & _
    "ip\tcpip_web_server_demo_app\DPP_ETHv6.X\dist\Release_ELF_for_bootloader\producti" & _
    "on\DPP_ETHv6.X.production.hex"
        '
        'Label4
        '
        Me.Label4.AutoSize = True
        Me.Label4.Location = New System.Drawing.Point(10, 144)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(57, 13)
        Me.Label4.TabIndex = 12
        Me.Label4.Text = "uC IMAGE"
        '
        'Button4
        '
        Me.Button4.Location = New System.Drawing.Point(367, 110)
        Me.Button4.Name = "Button4"
        Me.Button4.Size = New System.Drawing.Size(75, 23)
        Me.Button4.TabIndex = 5
        Me.Button4.Text = "Browse..."
        Me.Button4.UseVisualStyleBackColor = True
        '
        'fileFPGA
        '
        Me.fileFPGA.Location = New System.Drawing.Point(101, 112)
        Me.fileFPGA.Name = "fileFPGA"
        Me.fileFPGA.Size = New System.Drawing.Size(253, 20)
        Me.fileFPGA.TabIndex = 10
        Me.fileFPGA.Text = "H:\DROPBOX\Dropbox\Nuclear Shared\DPPETH\HW ver2 - DT5770\provasoftware\DPPETH_imp" & _
    "l_2_0_USB-LX45\DT5770_0001_1.BIN"
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Location = New System.Drawing.Point(10, 115)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(72, 13)
        Me.Label3.TabIndex = 9
        Me.Label3.Text = "FPGA IMAGE"
        '
        'Button3
        '
        Me.Button3.Location = New System.Drawing.Point(13, 67)
        Me.Button3.Name = "Button3"
        Me.Button3.Size = New System.Drawing.Size(136, 23)
        Me.Button3.TabIndex = 4
        Me.Button3.Text = "Reboot in bootloader"
        Me.Button3.UseVisualStyleBackColor = True
        '
        'Label10
        '
        Me.Label10.AutoSize = True
        Me.Label10.Location = New System.Drawing.Point(45, 113)
        Me.Label10.Name = "Label10"
        Me.Label10.Size = New System.Drawing.Size(37, 13)
        Me.Label10.TabIndex = 19
        Me.Label10.Text = "Status"
        '
        'indicator
        '
        Me.indicator.BackColor = System.Drawing.Color.FromArgb(CType(CType(0, Byte), Integer), CType(CType(192, Byte), Integer), CType(CType(0, Byte), Integer))
        Me.indicator.Font = New System.Drawing.Font("Microsoft Sans Serif", 11.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.indicator.ForeColor = System.Drawing.Color.White
        Me.indicator.Location = New System.Drawing.Point(96, 111)
        Me.indicator.Name = "indicator"
        Me.indicator.Size = New System.Drawing.Size(343, 19)
        Me.indicator.TabIndex = 18
        '
        'startButton
        '
        Me.startButton.Enabled = False
        Me.startButton.Location = New System.Drawing.Point(364, 143)
        Me.startButton.Name = "startButton"
        Me.startButton.Size = New System.Drawing.Size(75, 35)
        Me.startButton.TabIndex = 15
        Me.startButton.Text = "Start"
        Me.startButton.UseVisualStyleBackColor = True
        '
        'ProgressBar1
        '
        Me.ProgressBar1.Location = New System.Drawing.Point(12, 143)
        Me.ProgressBar1.Name = "ProgressBar1"
        Me.ProgressBar1.Size = New System.Drawing.Size(341, 35)
        Me.ProgressBar1.TabIndex = 14
        '
        'OpenFileDialog1
        '
        Me.OpenFileDialog1.FileName = "OpenFileDialog1"
        '
        'TabControl1
        '
        Me.TabControl1.Controls.Add(Me.TabPage1)
        Me.TabControl1.Controls.Add(Me.TabPage2)
        Me.TabControl1.Location = New System.Drawing.Point(26, 186)
        Me.TabControl1.Name = "TabControl1"
        Me.TabControl1.SelectedIndex = 0
        Me.TabControl1.Size = New System.Drawing.Size(462, 221)
        Me.TabControl1.TabIndex = 3
        '
        'TabPage1
        '
        Me.TabPage1.Controls.Add(Me.wChIp)
        Me.TabPage1.Controls.Add(Me.ethGrBox)
        Me.TabPage1.Location = New System.Drawing.Point(4, 22)
        Me.TabPage1.Name = "TabPage1"
        Me.TabPage1.Padding = New System.Windows.Forms.Padding(3)
        Me.TabPage1.Size = New System.Drawing.Size(454, 195)
        Me.TabPage1.TabIndex = 0
        Me.TabPage1.Text = "IP Config"
        Me.TabPage1.UseVisualStyleBackColor = True
        '
        'wChIp
        '
        Me.wChIp.AutoSize = True
        Me.wChIp.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.wChIp.ForeColor = System.Drawing.Color.FromArgb(CType(CType(192, Byte), Integer), CType(CType(0, Byte), Integer), CType(CType(0, Byte), Integer))
        Me.wChIp.Location = New System.Drawing.Point(105, 171)
        Me.wChIp.Name = "wChIp"
        Me.wChIp.Size = New System.Drawing.Size(249, 13)
        Me.wChIp.TabIndex = 69
        Me.wChIp.Text = "CONNECT BY ETHERNET TO CHANGE IP"
        '
        'ethGrBox
        '
        Me.ethGrBox.Controls.Add(Me.txtUDNS2)
        Me.ethGrBox.Controls.Add(Me.btn_Change_User_Settings)
        Me.ethGrBox.Controls.Add(Me.txtUDNS3)
        Me.ethGrBox.Controls.Add(Me.txtUIP4)
        Me.ethGrBox.Controls.Add(Me.txtUDNS1)
        Me.ethGrBox.Controls.Add(Me.txtUIP1)
        Me.ethGrBox.Controls.Add(Me.txtUDNS4)
        Me.ethGrBox.Controls.Add(Me.txtUIP3)
        Me.ethGrBox.Controls.Add(Me.Label12)
        Me.ethGrBox.Controls.Add(Me.txtUIP2)
        Me.ethGrBox.Controls.Add(Me.txtUGW2)
        Me.ethGrBox.Controls.Add(Me.txtUGW3)
        Me.ethGrBox.Controls.Add(Me.txtUNM4)
        Me.ethGrBox.Controls.Add(Me.txtUGW1)
        Me.ethGrBox.Controls.Add(Me.txtUNM1)
        Me.ethGrBox.Controls.Add(Me.txtUGW4)
        Me.ethGrBox.Controls.Add(Me.txtUNM3)
        Me.ethGrBox.Controls.Add(Me.Label14)
        Me.ethGrBox.Controls.Add(Me.txtUNM2)
        Me.ethGrBox.Controls.Add(Me.Label15)
        Me.ethGrBox.Controls.Add(Me.Label17)
        Me.ethGrBox.Enabled = False
        Me.ethGrBox.Location = New System.Drawing.Point(22, 16)
        Me.ethGrBox.Name = "ethGrBox"
        Me.ethGrBox.Size = New System.Drawing.Size(410, 146)
        Me.ethGrBox.TabIndex = 0
        Me.ethGrBox.TabStop = False
        Me.ethGrBox.Text = "New Parameters"
        '
        'txtUDNS2
        '
        Me.txtUDNS2.Location = New System.Drawing.Point(121, 110)
        Me.txtUDNS2.Name = "txtUDNS2"
        Me.txtUDNS2.Size = New System.Drawing.Size(36, 20)
        Me.txtUDNS2.TabIndex = 66
        Me.txtUDNS2.Text = "168"
        '
        'btn_Change_User_Settings
        '
        Me.btn_Change_User_Settings.Location = New System.Drawing.Point(268, 104)
        Me.btn_Change_User_Settings.Name = "btn_Change_User_Settings"
        Me.btn_Change_User_Settings.Size = New System.Drawing.Size(126, 31)
        Me.btn_Change_User_Settings.TabIndex = 54
        Me.btn_Change_User_Settings.Text = "Change User Settings"
        Me.btn_Change_User_Settings.UseVisualStyleBackColor = True
        '
        'txtUDNS3
        '
        Me.txtUDNS3.Location = New System.Drawing.Point(163, 110)
        Me.txtUDNS3.Name = "txtUDNS3"
        Me.txtUDNS3.Size = New System.Drawing.Size(36, 20)
        Me.txtUDNS3.TabIndex = 67
        Me.txtUDNS3.Text = "0"
        '
        'txtUIP4
        '
        Me.txtUIP4.Location = New System.Drawing.Point(205, 34)
        Me.txtUIP4.Name = "txtUIP4"
        Me.txtUIP4.Size = New System.Drawing.Size(36, 20)
        Me.txtUIP4.TabIndex = 52
        Me.txtUIP4.Text = "129"
        '
        'txtUDNS1
        '
        Me.txtUDNS1.Location = New System.Drawing.Point(79, 110)
        Me.txtUDNS1.Name = "txtUDNS1"
        Me.txtUDNS1.Size = New System.Drawing.Size(36, 20)
        Me.txtUDNS1.TabIndex = 65
        Me.txtUDNS1.Text = "192"
        '
        'txtUIP1
        '
        Me.txtUIP1.Location = New System.Drawing.Point(79, 34)
        Me.txtUIP1.Name = "txtUIP1"
        Me.txtUIP1.Size = New System.Drawing.Size(36, 20)
        Me.txtUIP1.TabIndex = 49
        Me.txtUIP1.Text = "192"
        '
        'txtUDNS4
        '
        Me.txtUDNS4.Location = New System.Drawing.Point(205, 110)
        Me.txtUDNS4.Name = "txtUDNS4"
        Me.txtUDNS4.Size = New System.Drawing.Size(36, 20)
        Me.txtUDNS4.TabIndex = 68
        Me.txtUDNS4.Text = "254"
        '
        'txtUIP3
        '
        Me.txtUIP3.Location = New System.Drawing.Point(163, 34)
        Me.txtUIP3.Name = "txtUIP3"
        Me.txtUIP3.Size = New System.Drawing.Size(36, 20)
        Me.txtUIP3.TabIndex = 51
        Me.txtUIP3.Text = "0"
        '
        'Label12
        '
        Me.Label12.AutoSize = True
        Me.Label12.Location = New System.Drawing.Point(37, 113)
        Me.Label12.Name = "Label12"
        Me.Label12.Size = New System.Drawing.Size(171, 13)
        Me.Label12.TabIndex = 64
        Me.Label12.Text = "DNS :                .             .             ."
        '
        'txtUIP2
        '
        Me.txtUIP2.Location = New System.Drawing.Point(121, 34)
        Me.txtUIP2.Name = "txtUIP2"
        Me.txtUIP2.Size = New System.Drawing.Size(36, 20)
        Me.txtUIP2.TabIndex = 50
        Me.txtUIP2.Text = "168"
        '
        'txtUGW2
        '
        Me.txtUGW2.Location = New System.Drawing.Point(121, 85)
        Me.txtUGW2.Name = "txtUGW2"
        Me.txtUGW2.Size = New System.Drawing.Size(36, 20)
        Me.txtUGW2.TabIndex = 61
        Me.txtUGW2.Text = "168"
        '
        'txtUGW3
        '
        Me.txtUGW3.Location = New System.Drawing.Point(163, 85)
        Me.txtUGW3.Name = "txtUGW3"
        Me.txtUGW3.Size = New System.Drawing.Size(36, 20)
        Me.txtUGW3.TabIndex = 62
        Me.txtUGW3.Text = "0"
        '
        'txtUNM4
        '
        Me.txtUNM4.Location = New System.Drawing.Point(205, 60)
        Me.txtUNM4.Name = "txtUNM4"
        Me.txtUNM4.Size = New System.Drawing.Size(36, 20)
        Me.txtUNM4.TabIndex = 58
        Me.txtUNM4.Text = "0"
        '
        'txtUGW1
        '
        Me.txtUGW1.Location = New System.Drawing.Point(79, 85)
        Me.txtUGW1.Name = "txtUGW1"
        Me.txtUGW1.Size = New System.Drawing.Size(36, 20)
        Me.txtUGW1.TabIndex = 60
        Me.txtUGW1.Text = "192"
        '
        'txtUNM1
        '
        Me.txtUNM1.Location = New System.Drawing.Point(79, 60)
        Me.txtUNM1.Name = "txtUNM1"
        Me.txtUNM1.Size = New System.Drawing.Size(36, 20)
        Me.txtUNM1.TabIndex = 55
        Me.txtUNM1.Text = "255"
        '
        'txtUGW4
        '
        Me.txtUGW4.Location = New System.Drawing.Point(205, 85)
        Me.txtUGW4.Name = "txtUGW4"
        Me.txtUGW4.Size = New System.Drawing.Size(36, 20)
        Me.txtUGW4.TabIndex = 63
        Me.txtUGW4.Text = "254"
        '
        'txtUNM3
        '
        Me.txtUNM3.Location = New System.Drawing.Point(163, 60)
        Me.txtUNM3.Name = "txtUNM3"
        Me.txtUNM3.Size = New System.Drawing.Size(36, 20)
        Me.txtUNM3.TabIndex = 57
        Me.txtUNM3.Text = "255"
        '
        'Label14
        '
        Me.Label14.AutoSize = True
        Me.Label14.Location = New System.Drawing.Point(17, 88)
        Me.Label14.Name = "Label14"
        Me.Label14.Size = New System.Drawing.Size(190, 13)
        Me.Label14.TabIndex = 59
        Me.Label14.Text = "Gateway :                .             .             ."
        '
        'txtUNM2
        '
        Me.txtUNM2.Location = New System.Drawing.Point(121, 60)
        Me.txtUNM2.Name = "txtUNM2"
        Me.txtUNM2.Size = New System.Drawing.Size(36, 20)
        Me.txtUNM2.TabIndex = 56
        Me.txtUNM2.Text = "255"
        '
        'Label15
        '
        Me.Label15.AutoSize = True
        Me.Label15.Location = New System.Drawing.Point(17, 63)
        Me.Label15.Name = "Label15"
        Me.Label15.Size = New System.Drawing.Size(190, 13)
        Me.Label15.TabIndex = 53
        Me.Label15.Text = "Netmask :                .             .             ."
        '
        'Label17
        '
        Me.Label17.AutoSize = True
        Me.Label17.Location = New System.Drawing.Point(9, 37)
        Me.Label17.Name = "Label17"
        Me.Label17.Size = New System.Drawing.Size(199, 13)
        Me.Label17.TabIndex = 48
        Me.Label17.Text = "IP Address :                .             .             ."
        '
        'TabPage2
        '
        Me.TabPage2.Controls.Add(Me.Label13)
        Me.TabPage2.Controls.Add(Me.Label10)
        Me.TabPage2.Controls.Add(Me.startButton)
        Me.TabPage2.Controls.Add(Me.fileuCver)
        Me.TabPage2.Controls.Add(Me.ProgressBar1)
        Me.TabPage2.Controls.Add(Me.indicator)
        Me.TabPage2.Controls.Add(Me.Label11)
        Me.TabPage2.Controls.Add(Me.Button9)
        Me.TabPage2.Controls.Add(Me.fileFPGAver)
        Me.TabPage2.Controls.Add(Me.NIUfile)
        Me.TabPage2.Controls.Add(Me.Label9)
        Me.TabPage2.Location = New System.Drawing.Point(4, 22)
        Me.TabPage2.Name = "TabPage2"
        Me.TabPage2.Padding = New System.Windows.Forms.Padding(3)
        Me.TabPage2.Size = New System.Drawing.Size(454, 195)
        Me.TabPage2.TabIndex = 1
        Me.TabPage2.Text = "Firmware Upgrade"
        Me.TabPage2.UseVisualStyleBackColor = True
        '
        'Label13
        '
        Me.Label13.AutoSize = True
        Me.Label13.Location = New System.Drawing.Point(247, 74)
        Me.Label13.Name = "Label13"
        Me.Label13.Size = New System.Drawing.Size(62, 13)
        Me.Label13.TabIndex = 24
        Me.Label13.Text = "uC firmware"
        '
        'fileuCver
        '
        Me.fileuCver.BackColor = System.Drawing.Color.Green
        Me.fileuCver.ForeColor = System.Drawing.Color.White
        Me.fileuCver.Location = New System.Drawing.Point(334, 74)
        Me.fileuCver.Name = "fileuCver"
        Me.fileuCver.Size = New System.Drawing.Size(98, 14)
        Me.fileuCver.TabIndex = 25
        Me.fileuCver.Text = "xx"
        '
        'Label11
        '
        Me.Label11.AutoSize = True
        Me.Label11.Location = New System.Drawing.Point(14, 74)
        Me.Label11.Name = "Label11"
        Me.Label11.Size = New System.Drawing.Size(77, 13)
        Me.Label11.TabIndex = 22
        Me.Label11.Text = "FPGA firmware"
        '
        'Button9
        '
        Me.Button9.Location = New System.Drawing.Point(364, 30)
        Me.Button9.Name = "Button9"
        Me.Button9.Size = New System.Drawing.Size(75, 23)
        Me.Button9.TabIndex = 12
        Me.Button9.Text = "Browse..."
        Me.Button9.UseVisualStyleBackColor = True
        '
        'fileFPGAver
        '
        Me.fileFPGAver.BackColor = System.Drawing.Color.Green
        Me.fileFPGAver.ForeColor = System.Drawing.Color.White
        Me.fileFPGAver.Location = New System.Drawing.Point(101, 74)
        Me.fileFPGAver.Name = "fileFPGAver"
        Me.fileFPGAver.Size = New System.Drawing.Size(98, 14)
        Me.fileFPGAver.TabIndex = 23
        Me.fileFPGAver.Text = "xx"
        '
        'NIUfile
        '
        Me.NIUfile.Location = New System.Drawing.Point(99, 32)
        Me.NIUfile.Name = "NIUfile"
        Me.NIUfile.ReadOnly = True
        Me.NIUfile.Size = New System.Drawing.Size(253, 20)
        Me.NIUfile.TabIndex = 11
        '
        'Label9
        '
        Me.Label9.AutoSize = True
        Me.Label9.Location = New System.Drawing.Point(13, 35)
        Me.Label9.Name = "Label9"
        Me.Label9.Size = New System.Drawing.Size(76, 13)
        Me.Label9.TabIndex = 10
        Me.Label9.Text = "UPDATE FILE"
        '
        'firmware_upgrade
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(514, 421)
        Me.Controls.Add(Me.TabControl1)
        Me.Controls.Add(Me.GroupBox2)
        Me.Controls.Add(Me.GroupBox1)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.Name = "firmware_upgrade"
        Me.Text = "DT5770 Firmware upgrader (V1.2)"
        Me.GroupBox1.ResumeLayout(False)
        Me.GroupBox1.PerformLayout()
        Me.GroupBox2.ResumeLayout(False)
        Me.GroupBox2.PerformLayout()
        Me.TabControl1.ResumeLayout(False)
        Me.TabPage1.ResumeLayout(False)
        Me.TabPage1.PerformLayout()
        Me.ethGrBox.ResumeLayout(False)
        Me.ethGrBox.PerformLayout()
        Me.TabPage2.ResumeLayout(False)
        Me.TabPage2.PerformLayout()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents GroupBox1 As System.Windows.Forms.GroupBox
    Friend WithEvents ipddr As System.Windows.Forms.TextBox
    Friend WithEvents USBEnum As System.Windows.Forms.ComboBox
    Friend WithEvents Button1 As System.Windows.Forms.Button
    Friend WithEvents mEth As System.Windows.Forms.RadioButton
    Friend WithEvents mUSB As System.Windows.Forms.RadioButton
    Friend WithEvents Button2 As System.Windows.Forms.Button
    Friend WithEvents GroupBox2 As System.Windows.Forms.GroupBox
    Friend WithEvents startButton As System.Windows.Forms.Button
    Friend WithEvents ProgressBar1 As System.Windows.Forms.ProgressBar
    Friend WithEvents Button5 As System.Windows.Forms.Button
    Friend WithEvents fileuC As System.Windows.Forms.TextBox
    Friend WithEvents Label4 As System.Windows.Forms.Label
    Friend WithEvents Button4 As System.Windows.Forms.Button
    Friend WithEvents fileFPGA As System.Windows.Forms.TextBox
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents stuC As System.Windows.Forms.Label
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents Button3 As System.Windows.Forms.Button
    Friend WithEvents Button7 As System.Windows.Forms.Button
    Friend WithEvents stFPGA As System.Windows.Forms.Label
    Friend WithEvents Label10 As System.Windows.Forms.Label
    Friend WithEvents indicator As System.Windows.Forms.Label
    Friend WithEvents Button8 As System.Windows.Forms.Button
    Friend WithEvents OpenFileDialog1 As System.Windows.Forms.OpenFileDialog
    Friend WithEvents Label7 As System.Windows.Forms.Label
    Friend WithEvents FPGAversion As System.Windows.Forms.Label
    Friend WithEvents Label5 As System.Windows.Forms.Label
    Friend WithEvents uCVersion As System.Windows.Forms.Label
    Friend WithEvents TabControl1 As System.Windows.Forms.TabControl
    Friend WithEvents TabPage1 As System.Windows.Forms.TabPage
    Friend WithEvents TabPage2 As System.Windows.Forms.TabPage
    Friend WithEvents Label13 As System.Windows.Forms.Label
    Friend WithEvents fileuCver As System.Windows.Forms.Label
    Friend WithEvents Label11 As System.Windows.Forms.Label
    Friend WithEvents Button9 As System.Windows.Forms.Button
    Friend WithEvents fileFPGAver As System.Windows.Forms.Label
    Friend WithEvents NIUfile As System.Windows.Forms.TextBox
    Friend WithEvents Label9 As System.Windows.Forms.Label
    Friend WithEvents ethGrBox As System.Windows.Forms.GroupBox
    Friend WithEvents txtUDNS2 As System.Windows.Forms.TextBox
    Friend WithEvents btn_Change_User_Settings As System.Windows.Forms.Button
    Friend WithEvents txtUDNS3 As System.Windows.Forms.TextBox
    Friend WithEvents txtUIP4 As System.Windows.Forms.TextBox
    Friend WithEvents txtUDNS1 As System.Windows.Forms.TextBox
    Friend WithEvents txtUIP1 As System.Windows.Forms.TextBox
    Friend WithEvents txtUDNS4 As System.Windows.Forms.TextBox
    Friend WithEvents txtUIP3 As System.Windows.Forms.TextBox
    Friend WithEvents Label12 As System.Windows.Forms.Label
    Friend WithEvents txtUIP2 As System.Windows.Forms.TextBox
    Friend WithEvents txtUGW2 As System.Windows.Forms.TextBox
    Friend WithEvents txtUGW3 As System.Windows.Forms.TextBox
    Friend WithEvents txtUNM4 As System.Windows.Forms.TextBox
    Friend WithEvents txtUGW1 As System.Windows.Forms.TextBox
    Friend WithEvents txtUNM1 As System.Windows.Forms.TextBox
    Friend WithEvents txtUGW4 As System.Windows.Forms.TextBox
    Friend WithEvents txtUNM3 As System.Windows.Forms.TextBox
    Friend WithEvents Label14 As System.Windows.Forms.Label
    Friend WithEvents txtUNM2 As System.Windows.Forms.TextBox
    Friend WithEvents Label15 As System.Windows.Forms.Label
    Friend WithEvents Label17 As System.Windows.Forms.Label
    Friend WithEvents wChIp As System.Windows.Forms.Label

End Class
