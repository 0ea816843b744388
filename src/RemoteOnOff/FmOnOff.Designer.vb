Namespace RemoteOnOff
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class FmOnOff
    Inherits System.Windows.Forms.Form

    'フォームがコンポーネントの一覧をクリーンアップするために dispose をオーバーライドします。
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

    'Windows フォーム デザイナーで必要です。
    Private components As System.ComponentModel.IContainer

    'メモ: 以下のプロシージャは Windows フォーム デザイナーで必要です。
    'Windows フォーム デザイナーを使用して変更できます。  
    'コード エディターを使って変更しないでください。
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(FmOnOff))
        Me.TbWs = New System.Windows.Forms.TextBox
        Me.TbUser = New System.Windows.Forms.TextBox
        Me.TbPw = New System.Windows.Forms.TextBox
        Me.LbWs = New System.Windows.Forms.Label
        Me.LbUser = New System.Windows.Forms.Label
        Me.LbPw = New System.Windows.Forms.Label
        Me.BtOff = New System.Windows.Forms.Button
        Me.TbMac = New System.Windows.Forms.TextBox
        Me.LbMac = New System.Windows.Forms.Label
        Me.BtOn = New System.Windows.Forms.Button
        Me.TbIP = New System.Windows.Forms.TextBox
        Me.LbPing = New System.Windows.Forms.Label
        Me.BtPing = New System.Windows.Forms.Button
        Me.TbRes = New System.Windows.Forms.TextBox
        Me.GbShutDown = New System.Windows.Forms.GroupBox
        Me.RbFPowerOff = New System.Windows.Forms.RadioButton
        Me.RbFReboot = New System.Windows.Forms.RadioButton
        Me.RbFShutDown = New System.Windows.Forms.RadioButton
        Me.RbFLogOff = New System.Windows.Forms.RadioButton
        Me.RbPowerOff = New System.Windows.Forms.RadioButton
        Me.RbReboot = New System.Windows.Forms.RadioButton
        Me.RbShutDown = New System.Windows.Forms.RadioButton
        Me.RbLogOff = New System.Windows.Forms.RadioButton
        Me.BtConect = New System.Windows.Forms.Button
        Me.CbPW = New System.Windows.Forms.CheckBox
        Me.GbWOL = New System.Windows.Forms.GroupBox
        Me.GbPing = New System.Windows.Forms.GroupBox
        Me.BtDGV = New System.Windows.Forms.Button
        Me.GbShutDown.SuspendLayout()
        Me.GbWOL.SuspendLayout()
        Me.GbPing.SuspendLayout()
        Me.SuspendLayout()
        '
        'TbWs
        '
        Me.TbWs.Location = New System.Drawing.Point(137, 36)
        Me.TbWs.Name = "TbWs"
        Me.TbWs.Size = New System.Drawing.Size(100, 23)
        Me.TbWs.TabIndex = 0
        '
        'TbUser
        '
        Me.TbUser.Location = New System.Drawing.Point(137, 81)
        Me.TbUser.Name = "TbUser"
        Me.TbUser.Size = New System.Drawing.Size(100, 23)
        Me.TbUser.TabIndex = 1
        '
        'TbPw
        '
        Me.TbPw.Location = New System.Drawing.Point(137, 110)
        Me.TbPw.Name = "TbPw"
        Me.TbPw.Size = New System.Drawing.Size(100, 23)
        Me.TbPw.TabIndex = 2
        '
        'LbWs
        '
        Me.LbWs.AutoSize = True
        Me.LbWs.Font = New System.Drawing.Font("MS UI Gothic", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(128, Byte))
        Me.LbWs.ForeColor = System.Drawing.Color.Black
        Me.LbWs.Location = New System.Drawing.Point(16, 36)
        Me.LbWs.Name = "LbWs"
        Me.LbWs.Size = New System.Drawing.Size(103, 39)
        Me.LbWs.TabIndex = 3
        Me.LbWs.Text = "パソコン名またはIP" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "例)\\WS71" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "例)\\10.5.153.71"
        '
        'LbUser
        '
        Me.LbUser.AutoSize = True
        Me.LbUser.Font = New System.Drawing.Font("MS UI Gothic", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(128, Byte))
        Me.LbUser.ForeColor = System.Drawing.Color.Black
        Me.LbUser.Location = New System.Drawing.Point(16, 91)
        Me.LbUser.Name = "LbUser"
        Me.LbUser.Size = New System.Drawing.Size(64, 13)
        Me.LbUser.TabIndex = 4
        Me.LbUser.Text = "ユーザー名"
        '
        'LbPw
        '
        Me.LbPw.AutoSize = True
        Me.LbPw.Font = New System.Drawing.Font("MS UI Gothic", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(128, Byte))
        Me.LbPw.ForeColor = System.Drawing.Color.Black
        Me.LbPw.Location = New System.Drawing.Point(16, 120)
        Me.LbPw.Name = "LbPw"
        Me.LbPw.Size = New System.Drawing.Size(58, 13)
        Me.LbPw.TabIndex = 5
        Me.LbPw.Text = "パスワード"
        '
        'BtOff
        '
        Me.BtOff.Font = New System.Drawing.Font("MS UI Gothic", 11.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(128, Byte))
        Me.BtOff.Location = New System.Drawing.Point(162, 266)
        Me.BtOff.Name = "BtOff"
        Me.BtOff.Size = New System.Drawing.Size(75, 23)
        Me.BtOff.TabIndex = 6
        Me.BtOff.Text = "Off"
        Me.BtOff.UseVisualStyleBackColor = True
        '
        'TbMac
        '
        Me.TbMac.Font = New System.Drawing.Font("MS UI Gothic", 9.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(128, Byte))
        Me.TbMac.Location = New System.Drawing.Point(137, 29)
        Me.TbMac.Name = "TbMac"
        Me.TbMac.Size = New System.Drawing.Size(100, 20)
        Me.TbMac.TabIndex = 7
        Me.TbMac.Tag = ""
        '
        'LbMac
        '
        Me.LbMac.AutoSize = True
        Me.LbMac.Font = New System.Drawing.Font("MS UI Gothic", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(128, Byte))
        Me.LbMac.ForeColor = System.Drawing.Color.Black
        Me.LbMac.Location = New System.Drawing.Point(6, 23)
        Me.LbMac.Name = "LbMac"
        Me.LbMac.Size = New System.Drawing.Size(105, 26)
        Me.LbMac.TabIndex = 8
        Me.LbMac.Text = "MACアドレス" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "例)002264a48dd1"
        '
        'BtOn
        '
        Me.BtOn.Font = New System.Drawing.Font("MS UI Gothic", 11.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(128, Byte))
        Me.BtOn.Location = New System.Drawing.Point(162, 55)
        Me.BtOn.Name = "BtOn"
        Me.BtOn.Size = New System.Drawing.Size(75, 23)
        Me.BtOn.TabIndex = 9
        Me.BtOn.Text = "On"
        Me.BtOn.UseVisualStyleBackColor = True
        '
        'TbIP
        '
        Me.TbIP.Location = New System.Drawing.Point(137, 28)
        Me.TbIP.Name = "TbIP"
        Me.TbIP.Size = New System.Drawing.Size(100, 23)
        Me.TbIP.TabIndex = 10
        '
        'LbPing
        '
        Me.LbPing.AutoSize = True
        Me.LbPing.Font = New System.Drawing.Font("MS UI Gothic", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(128, Byte))
        Me.LbPing.ForeColor = System.Drawing.Color.Black
        Me.LbPing.Location = New System.Drawing.Point(6, 28)
        Me.LbPing.Name = "LbPing"
        Me.LbPing.Size = New System.Drawing.Size(57, 13)
        Me.LbPing.TabIndex = 11
        Me.LbPing.Text = "IPアドレス"
        '
        'BtPing
        '
        Me.BtPing.Font = New System.Drawing.Font("MS UI Gothic", 11.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(128, Byte))
        Me.BtPing.Location = New System.Drawing.Point(162, 57)
        Me.BtPing.Name = "BtPing"
        Me.BtPing.Size = New System.Drawing.Size(75, 23)
        Me.BtPing.TabIndex = 12
        Me.BtPing.Text = "Ping"
        Me.BtPing.UseVisualStyleBackColor = True
        '
        'TbRes
        '
        Me.TbRes.AllowDrop = True
        Me.TbRes.BackColor = System.Drawing.SystemColors.ControlLight
        Me.TbRes.Font = New System.Drawing.Font("MS UI Gothic", 11.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(128, Byte))
        Me.TbRes.Location = New System.Drawing.Point(286, 23)
        Me.TbRes.Multiline = True
        Me.TbRes.Name = "TbRes"
        Me.TbRes.ReadOnly = True
        Me.TbRes.Size = New System.Drawing.Size(270, 521)
        Me.TbRes.TabIndex = 16
        '
        'GbShutDown
        '
        Me.GbShutDown.Controls.Add(Me.RbFPowerOff)
        Me.GbShutDown.Controls.Add(Me.RbFReboot)
        Me.GbShutDown.Controls.Add(Me.RbFShutDown)
        Me.GbShutDown.Controls.Add(Me.RbFLogOff)
        Me.GbShutDown.Controls.Add(Me.RbPowerOff)
        Me.GbShutDown.Controls.Add(Me.RbReboot)
        Me.GbShutDown.Controls.Add(Me.RbShutDown)
        Me.GbShutDown.Controls.Add(Me.RbLogOff)
        Me.GbShutDown.Controls.Add(Me.BtConect)
        Me.GbShutDown.Controls.Add(Me.CbPW)
        Me.GbShutDown.Controls.Add(Me.TbPw)
        Me.GbShutDown.Controls.Add(Me.TbWs)
        Me.GbShutDown.Controls.Add(Me.TbUser)
        Me.GbShutDown.Controls.Add(Me.LbWs)
        Me.GbShutDown.Controls.Add(Me.LbUser)
        Me.GbShutDown.Controls.Add(Me.LbPw)
        Me.GbShutDown.Controls.Add(Me.BtOff)
        Me.GbShutDown.Font = New System.Drawing.Font("MS UI Gothic", 12.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(128, Byte))
        Me.GbShutDown.ForeColor = System.Drawing.Color.Navy
        Me.GbShutDown.Location = New System.Drawing.Point(12, 206)
        Me.GbShutDown.Name = "GbShutDown"
        Me.GbShutDown.Size = New System.Drawing.Size(255, 297)
        Me.GbShutDown.TabIndex = 17
        Me.GbShutDown.TabStop = False
        Me.GbShutDown.Text = "Shut Down"
        '
        'RbFPowerOff
        '
        Me.RbFPowerOff.AutoSize = True
        Me.RbFPowerOff.Font = New System.Drawing.Font("MS UI Gothic", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(128, Byte))
        Me.RbFPowerOff.ForeColor = System.Drawing.Color.Black
        Me.RbFPowerOff.Location = New System.Drawing.Point(118, 241)
        Me.RbFPowerOff.Name = "RbFPowerOff"
        Me.RbFPowerOff.Size = New System.Drawing.Size(116, 17)
        Me.RbFPowerOff.TabIndex = 16
        Me.RbFPowerOff.TabStop = True
        Me.RbFPowerOff.Text = "ForcedPowerOff"
        Me.RbFPowerOff.UseVisualStyleBackColor = True
        '
        'RbFReboot
        '
        Me.RbFReboot.AutoSize = True
        Me.RbFReboot.Font = New System.Drawing.Font("MS UI Gothic", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(128, Byte))
        Me.RbFReboot.ForeColor = System.Drawing.Color.Black
        Me.RbFReboot.Location = New System.Drawing.Point(118, 218)
        Me.RbFReboot.Name = "RbFReboot"
        Me.RbFReboot.Size = New System.Drawing.Size(104, 17)
        Me.RbFReboot.TabIndex = 15
        Me.RbFReboot.TabStop = True
        Me.RbFReboot.Text = "ForcedReboot"
        Me.RbFReboot.UseVisualStyleBackColor = True
        '
        'RbFShutDown
        '
        Me.RbFShutDown.AutoSize = True
        Me.RbFShutDown.Font = New System.Drawing.Font("MS UI Gothic", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(128, Byte))
        Me.RbFShutDown.ForeColor = System.Drawing.Color.Black
        Me.RbFShutDown.Location = New System.Drawing.Point(118, 195)
        Me.RbFShutDown.Name = "RbFShutDown"
        Me.RbFShutDown.Size = New System.Drawing.Size(121, 17)
        Me.RbFShutDown.TabIndex = 14
        Me.RbFShutDown.TabStop = True
        Me.RbFShutDown.Text = "ForcedShutDown"
        Me.RbFShutDown.UseVisualStyleBackColor = True
        '
        'RbFLogOff
        '
        Me.RbFLogOff.AutoSize = True
        Me.RbFLogOff.Font = New System.Drawing.Font("MS UI Gothic", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(128, Byte))
        Me.RbFLogOff.ForeColor = System.Drawing.Color.Black
        Me.RbFLogOff.Location = New System.Drawing.Point(118, 172)
        Me.RbFLogOff.Name = "RbFLogOff"
        Me.RbFLogOff.Size = New System.Drawing.Size(101, 17)
        Me.RbFLogOff.TabIndex = 13
        Me.RbFLogOff.TabStop = True
        Me.RbFLogOff.Text = "ForcedLogOff"
        Me.RbFLogOff.UseVisualStyleBackColor = True
        '
        'RbPowerOff
        '
        Me.RbPowerOff.AutoSize = True
        Me.RbPowerOff.Font = New System.Drawing.Font("MS UI Gothic", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(128, Byte))
        Me.RbPowerOff.ForeColor = System.Drawing.Color.Black
        Me.RbPowerOff.Location = New System.Drawing.Point(19, 241)
        Me.RbPowerOff.Name = "RbPowerOff"
        Me.RbPowerOff.Size = New System.Drawing.Size(77, 17)
        Me.RbPowerOff.TabIndex = 12
        Me.RbPowerOff.TabStop = True
        Me.RbPowerOff.Text = "PowerOff"
        Me.RbPowerOff.UseVisualStyleBackColor = True
        '
        'RbReboot
        '
        Me.RbReboot.AutoSize = True
        Me.RbReboot.Font = New System.Drawing.Font("MS UI Gothic", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(128, Byte))
        Me.RbReboot.ForeColor = System.Drawing.Color.Black
        Me.RbReboot.Location = New System.Drawing.Point(19, 218)
        Me.RbReboot.Name = "RbReboot"
        Me.RbReboot.Size = New System.Drawing.Size(65, 17)
        Me.RbReboot.TabIndex = 11
        Me.RbReboot.TabStop = True
        Me.RbReboot.Text = "Reboot"
        Me.RbReboot.UseVisualStyleBackColor = True
        '
        'RbShutDown
        '
        Me.RbShutDown.AutoSize = True
        Me.RbShutDown.Font = New System.Drawing.Font("MS UI Gothic", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(128, Byte))
        Me.RbShutDown.ForeColor = System.Drawing.Color.Black
        Me.RbShutDown.Location = New System.Drawing.Point(19, 195)
        Me.RbShutDown.Name = "RbShutDown"
        Me.RbShutDown.Size = New System.Drawing.Size(82, 17)
        Me.RbShutDown.TabIndex = 10
        Me.RbShutDown.TabStop = True
        Me.RbShutDown.Text = "ShutDown"
        Me.RbShutDown.UseVisualStyleBackColor = True
        '
        'RbLogOff
        '
        Me.RbLogOff.AutoSize = True
        Me.RbLogOff.Font = New System.Drawing.Font("MS UI Gothic", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(128, Byte))
        Me.RbLogOff.ForeColor = System.Drawing.Color.Black
        Me.RbLogOff.Location = New System.Drawing.Point(19, 172)
        Me.RbLogOff.Name = "RbLogOff"
        Me.RbLogOff.Size = New System.Drawing.Size(62, 17)
        Me.RbLogOff.TabIndex = 9
        Me.RbLogOff.TabStop = True
        Me.RbLogOff.Text = "LogOff"
        Me.RbLogOff.UseVisualStyleBackColor = True
        '
        'BtConect
        '
        Me.BtConect.Font = New System.Drawing.Font("MS UI Gothic", 9.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(128, Byte))
        Me.BtConect.Location = New System.Drawing.Point(162, 139)
        Me.BtConect.Name = "BtConect"
        Me.BtConect.Size = New System.Drawing.Size(75, 23)
        Me.BtConect.TabIndex = 8
        Me.BtConect.Text = "接続テスト"
        Me.BtConect.UseVisualStyleBackColor = True
        '
        'CbPW
        '
        Me.CbPW.AutoSize = True
        Me.CbPW.CheckAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.CbPW.Font = New System.Drawing.Font("MS UI Gothic", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(128, Byte))
        Me.CbPW.ForeColor = System.Drawing.Color.Black
        Me.CbPW.Location = New System.Drawing.Point(19, 136)
        Me.CbPW.Name = "CbPW"
        Me.CbPW.Size = New System.Drawing.Size(107, 17)
        Me.CbPW.TabIndex = 7
        Me.CbPW.Text = "password Char"
        Me.CbPW.UseVisualStyleBackColor = True
        '
        'GbWOL
        '
        Me.GbWOL.Controls.Add(Me.TbMac)
        Me.GbWOL.Controls.Add(Me.LbMac)
        Me.GbWOL.Controls.Add(Me.BtOn)
        Me.GbWOL.Font = New System.Drawing.Font("MS UI Gothic", 12.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(128, Byte))
        Me.GbWOL.ForeColor = System.Drawing.Color.Navy
        Me.GbWOL.Location = New System.Drawing.Point(12, 108)
        Me.GbWOL.Name = "GbWOL"
        Me.GbWOL.Size = New System.Drawing.Size(255, 92)
        Me.GbWOL.TabIndex = 18
        Me.GbWOL.TabStop = False
        Me.GbWOL.Text = "Wake On Lan"
        '
        'GbPing
        '
        Me.GbPing.Controls.Add(Me.BtPing)
        Me.GbPing.Controls.Add(Me.TbIP)
        Me.GbPing.Controls.Add(Me.LbPing)
        Me.GbPing.Font = New System.Drawing.Font("MS UI Gothic", 12.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(128, Byte))
        Me.GbPing.ForeColor = System.Drawing.Color.Navy
        Me.GbPing.Location = New System.Drawing.Point(12, 12)
        Me.GbPing.Name = "GbPing"
        Me.GbPing.Size = New System.Drawing.Size(255, 90)
        Me.GbPing.TabIndex = 19
        Me.GbPing.TabStop = False
        Me.GbPing.Text = "Ping"
        '
        'BtDGV
        '
        Me.BtDGV.Font = New System.Drawing.Font("MS UI Gothic", 11.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(128, Byte))
        Me.BtDGV.ForeColor = System.Drawing.Color.Navy
        Me.BtDGV.Location = New System.Drawing.Point(174, 517)
        Me.BtDGV.Name = "BtDGV"
        Me.BtDGV.Size = New System.Drawing.Size(75, 23)
        Me.BtDGV.TabIndex = 20
        Me.BtDGV.Text = "表"
        Me.BtDGV.UseVisualStyleBackColor = True
        '
        'FmOnOff
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 12.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(568, 552)
        Me.Controls.Add(Me.BtDGV)
        Me.Controls.Add(Me.GbPing)
        Me.Controls.Add(Me.GbWOL)
        Me.Controls.Add(Me.GbShutDown)
        Me.Controls.Add(Me.TbRes)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Name = "FmOnOff"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "RemoteOnOff"
        Me.GbShutDown.ResumeLayout(False)
        Me.GbShutDown.PerformLayout()
        Me.GbWOL.ResumeLayout(False)
        Me.GbWOL.PerformLayout()
        Me.GbPing.ResumeLayout(False)
        Me.GbPing.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents TbWs As System.Windows.Forms.TextBox
    Friend WithEvents TbUser As System.Windows.Forms.TextBox
    Friend WithEvents TbPw As System.Windows.Forms.TextBox
    Friend WithEvents LbWs As System.Windows.Forms.Label
    Friend WithEvents LbUser As System.Windows.Forms.Label
    Friend WithEvents LbPw As System.Windows.Forms.Label
    Friend WithEvents BtOff As System.Windows.Forms.Button
    Friend WithEvents TbMac As System.Windows.Forms.TextBox
    Friend WithEvents LbMac As System.Windows.Forms.Label
    Friend WithEvents BtOn As System.Windows.Forms.Button
    Friend WithEvents TbIP As System.Windows.Forms.TextBox
    Friend WithEvents LbPing As System.Windows.Forms.Label
    Friend WithEvents BtPing As System.Windows.Forms.Button
    Friend WithEvents LbPingRes As System.Windows.Forms.Label
    Friend WithEvents TbRes As System.Windows.Forms.TextBox
    Friend WithEvents GbShutDown As System.Windows.Forms.GroupBox
    Friend WithEvents GbWOL As System.Windows.Forms.GroupBox
    Friend WithEvents GbPing As System.Windows.Forms.GroupBox
    Friend WithEvents CbPW As System.Windows.Forms.CheckBox
    Friend WithEvents BtDGV As System.Windows.Forms.Button
    Friend WithEvents RbFShutDown As System.Windows.Forms.RadioButton
    Friend WithEvents RbFLogOff As System.Windows.Forms.RadioButton
    Friend WithEvents RbPowerOff As System.Windows.Forms.RadioButton
    Friend WithEvents RbReboot As System.Windows.Forms.RadioButton
    Friend WithEvents RbShutDown As System.Windows.Forms.RadioButton
    Friend WithEvents RbLogOff As System.Windows.Forms.RadioButton
    Friend WithEvents BtConect As System.Windows.Forms.Button
    Friend WithEvents RbFPowerOff As System.Windows.Forms.RadioButton
    Friend WithEvents RbFReboot As System.Windows.Forms.RadioButton

End Class
End Namespace
