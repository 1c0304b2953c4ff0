<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class FM_One
    Inherits System.Windows.Forms.Form

    'Form 重写 Dispose，以清理组件列表。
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

    'Windows 窗体设计器所必需的
    Private components As System.ComponentModel.IContainer

    '注意: 以下过程是 Windows 窗体设计器所必需的
    '可以使用 Windows 窗体设计器修改它。
    '不要使用代码编辑器修改它。
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(FM_One))
        Me.SP_COM = New System.IO.Ports.SerialPort(Me.components)
        Me.OFD_OPENFILE = New System.Windows.Forms.OpenFileDialog()
        Me.BT_OPENFILE = New System.Windows.Forms.Button()
        Me.BT_LoadAPP = New System.Windows.Forms.Button()
        Me.Timer1 = New System.Windows.Forms.Timer(Me.components)
        Me.Btn_SeekDevice = New System.Windows.Forms.Button()
        Me.PictureBox1 = New System.Windows.Forms.PictureBox()
        Me.CBox_SerialPort = New System.Windows.Forms.ComboBox()
        Me.PB_Download = New System.Windows.Forms.ProgressBar()
        CType(Me.PictureBox1, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'SP_COM
        '
        Me.SP_COM.BaudRate = 115200
        Me.SP_COM.WriteBufferSize = 1
        Me.SP_COM.WriteTimeout = 100
        '
        'BT_OPENFILE
        '
        Me.BT_OPENFILE.Location = New System.Drawing.Point(125, 30)
        Me.BT_OPENFILE.Margin = New System.Windows.Forms.Padding(2)
        Me.BT_OPENFILE.Name = "BT_OPENFILE"
        Me.BT_OPENFILE.Size = New System.Drawing.Size(85, 32)
        Me.BT_OPENFILE.TabIndex = 0
        Me.BT_OPENFILE.Text = "打开文件"
        Me.BT_OPENFILE.UseVisualStyleBackColor = True
        '
        'BT_LoadAPP
        '
        Me.BT_LoadAPP.Location = New System.Drawing.Point(229, 30)
        Me.BT_LoadAPP.Margin = New System.Windows.Forms.Padding(2)
        Me.BT_LoadAPP.Name = "BT_LoadAPP"
        Me.BT_LoadAPP.Size = New System.Drawing.Size(86, 32)
        Me.BT_LoadAPP.TabIndex = 5
        Me.BT_LoadAPP.Text = "下载"
        Me.BT_LoadAPP.UseVisualStyleBackColor = True
        '
        'Timer1
        '
        Me.Timer1.Enabled = True
        '
        'Btn_SeekDevice
        '
        Me.Btn_SeekDevice.Location = New System.Drawing.Point(24, 11)
        Me.Btn_SeekDevice.Margin = New System.Windows.Forms.Padding(2)
        Me.Btn_SeekDevice.Name = "Btn_SeekDevice"
        Me.Btn_SeekDevice.Size = New System.Drawing.Size(84, 32)
        Me.Btn_SeekDevice.TabIndex = 12
        Me.Btn_SeekDevice.Text = "查找设备"
        Me.Btn_SeekDevice.UseVisualStyleBackColor = True
        '
        'PictureBox1
        '
        Me.PictureBox1.BackgroundImage = CType(resources.GetObject("PictureBox1.BackgroundImage"), System.Drawing.Image)
        Me.PictureBox1.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch
        Me.PictureBox1.InitialImage = CType(resources.GetObject("PictureBox1.InitialImage"), System.Drawing.Image)
        Me.PictureBox1.Location = New System.Drawing.Point(24, 107)
        Me.PictureBox1.Name = "PictureBox1"
        Me.PictureBox1.Size = New System.Drawing.Size(287, 291)
        Me.PictureBox1.SizeMode = System.Windows.Forms.PictureBoxSizeMode.StretchImage
        Me.PictureBox1.TabIndex = 13
        Me.PictureBox1.TabStop = False
        '
        'CBox_SerialPort
        '
        Me.CBox_SerialPort.FormattingEnabled = True
        Me.CBox_SerialPort.Location = New System.Drawing.Point(24, 54)
        Me.CBox_SerialPort.Name = "CBox_SerialPort"
        Me.CBox_SerialPort.Size = New System.Drawing.Size(84, 20)
        Me.CBox_SerialPort.TabIndex = 14
        '
        'PB_Download
        '
        Me.PB_Download.Location = New System.Drawing.Point(24, 404)
        Me.PB_Download.Name = "PB_Download"
        Me.PB_Download.Size = New System.Drawing.Size(287, 23)
        Me.PB_Download.TabIndex = 15
        '
        'FM_One
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 12.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(326, 428)
        Me.Controls.Add(Me.PB_Download)
        Me.Controls.Add(Me.CBox_SerialPort)
        Me.Controls.Add(Me.PictureBox1)
        Me.Controls.Add(Me.Btn_SeekDevice)
        Me.Controls.Add(Me.BT_LoadAPP)
        Me.Controls.Add(Me.BT_OPENFILE)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Margin = New System.Windows.Forms.Padding(2)
        Me.Name = "FM_One"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Ralvorio MsCOM"
        CType(Me.PictureBox1, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub
    Public WithEvents SP_COM As System.IO.Ports.SerialPort
    Friend WithEvents OFD_OPENFILE As System.Windows.Forms.OpenFileDialog
    Friend WithEvents BT_OPENFILE As System.Windows.Forms.Button
    Friend WithEvents BT_LoadAPP As System.Windows.Forms.Button
    Friend WithEvents Timer1 As System.Windows.Forms.Timer
    Friend WithEvents Btn_SeekDevice As System.Windows.Forms.Button
    Friend WithEvents PictureBox1 As System.Windows.Forms.PictureBox
    Friend WithEvents CBox_SerialPort As System.Windows.Forms.ComboBox
    Friend WithEvents PB_Download As System.Windows.Forms.ProgressBar

End Class
