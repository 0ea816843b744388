Namespace RemoteOnOff
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class FmGrid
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
        Me.components = New System.ComponentModel.Container()
        Dim DataGridViewCellStyle1 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(FmGrid))
        Me.DGV1 = New System.Windows.Forms.DataGridView()
        Me.colTx = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.colWS = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.colIP = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.colMAC = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.colUSER = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.colPW = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.del = New System.Windows.Forms.DataGridViewButtonColumn()
        Me.Dt1BindingSource = New System.Windows.Forms.BindingSource(Me.components)
        Me.Ds1 = New RemoteOnOff.Ds1()
        Me.SplitContainer1 = New System.Windows.Forms.SplitContainer()
        Me.CbPW = New System.Windows.Forms.CheckBox()
        Me.BtEdit = New System.Windows.Forms.Button()
        CType(Me.DGV1, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.Dt1BindingSource, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.Ds1, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SplitContainer1.Panel1.SuspendLayout()
        Me.SplitContainer1.Panel2.SuspendLayout()
        Me.SplitContainer1.SuspendLayout()
        Me.SuspendLayout()
        '
        'DGV1
        '
        Me.DGV1.AllowUserToOrderColumns = True
        Me.DGV1.AutoGenerateColumns = False
        Me.DGV1.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.DGV1.Columns.AddRange(New System.Windows.Forms.DataGridViewColumn() {Me.colTx, Me.colWS, Me.colIP, Me.colMAC, Me.colUSER, Me.colPW, Me.del})
        Me.DGV1.DataSource = Me.Dt1BindingSource
        Me.DGV1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.DGV1.Location = New System.Drawing.Point(0, 0)
        Me.DGV1.Name = "DGV1"
        Me.DGV1.RowTemplate.Height = 21
        Me.DGV1.Size = New System.Drawing.Size(694, 441)
        Me.DGV1.TabIndex = 0
        '
        'colTx
        '
        Me.colTx.DataPropertyName = "Tx"
        Me.colTx.Frozen = True
        Me.colTx.HeaderText = "メモ"
        Me.colTx.Name = "colTx"
        '
        'colWS
        '
        Me.colWS.DataPropertyName = "WS"
        Me.colWS.Frozen = True
        Me.colWS.HeaderText = "パソコン名"
        Me.colWS.Name = "colWS"
        '
        'colIP
        '
        Me.colIP.DataPropertyName = "IP"
        Me.colIP.Frozen = True
        Me.colIP.HeaderText = "IPアドレス"
        Me.colIP.Name = "colIP"
        '
        'colMAC
        '
        Me.colMAC.DataPropertyName = "MAC"
        Me.colMAC.Frozen = True
        Me.colMAC.HeaderText = "MACアドレス"
        Me.colMAC.Name = "colMAC"
        '
        'colUSER
        '
        Me.colUSER.DataPropertyName = "USER"
        Me.colUSER.Frozen = True
        Me.colUSER.HeaderText = "ユーザー名"
        Me.colUSER.Name = "colUSER"
        '
        'colPW
        '
        Me.colPW.DataPropertyName = "PW"
        Me.colPW.Frozen = True
        Me.colPW.HeaderText = "パスワード"
        Me.colPW.Name = "colPW"
        '
        'del
        '
        DataGridViewCellStyle1.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleCenter
        DataGridViewCellStyle1.BackColor = System.Drawing.Color.FromArgb(CType(CType(224, Byte), Integer), CType(CType(224, Byte), Integer), CType(CType(224, Byte), Integer))
        DataGridViewCellStyle1.Font = New System.Drawing.Font("ＭＳ Ｐゴシック", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(128, Byte))
        DataGridViewCellStyle1.ForeColor = System.Drawing.Color.OliveDrab
        DataGridViewCellStyle1.SelectionForeColor = System.Drawing.Color.DodgerBlue
        Me.del.DefaultCellStyle = DataGridViewCellStyle1
        Me.del.FlatStyle = System.Windows.Forms.FlatStyle.Popup
        Me.del.Frozen = True
        Me.del.HeaderText = ""
        Me.del.Name = "del"
        Me.del.Text = "削除"
        Me.del.UseColumnTextForButtonValue = True
        Me.del.Width = 50
        '
        'Dt1BindingSource
        '
        Me.Dt1BindingSource.DataMember = "Dt1"
        Me.Dt1BindingSource.DataSource = Me.Ds1
        '
        'Ds1
        '
        Me.Ds1.DataSetName = "Ds1"
        Me.Ds1.SchemaSerializationMode = System.Data.SchemaSerializationMode.IncludeSchema
        '
        'SplitContainer1
        '
        Me.SplitContainer1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.SplitContainer1.Location = New System.Drawing.Point(0, 0)
        Me.SplitContainer1.Name = "SplitContainer1"
        Me.SplitContainer1.Orientation = System.Windows.Forms.Orientation.Horizontal
        '
        'SplitContainer1.Panel1
        '
        Me.SplitContainer1.Panel1.Controls.Add(Me.CbPW)
        Me.SplitContainer1.Panel1.Controls.Add(Me.BtEdit)
        '
        'SplitContainer1.Panel2
        '
        Me.SplitContainer1.Panel2.Controls.Add(Me.DGV1)
        Me.SplitContainer1.Size = New System.Drawing.Size(694, 488)
        Me.SplitContainer1.SplitterDistance = 43
        Me.SplitContainer1.TabIndex = 1
        '
        'CbPW
        '
        Me.CbPW.AutoSize = True
        Me.CbPW.CheckAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.CbPW.Font = New System.Drawing.Font("MS UI Gothic", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(128, Byte))
        Me.CbPW.ForeColor = System.Drawing.Color.Black
        Me.CbPW.Location = New System.Drawing.Point(449, 15)
        Me.CbPW.Name = "CbPW"
        Me.CbPW.Size = New System.Drawing.Size(76, 17)
        Me.CbPW.TabIndex = 8
        Me.CbPW.Text = "password"
        Me.CbPW.UseVisualStyleBackColor = True
        '
        'BtEdit
        '
        Me.BtEdit.Location = New System.Drawing.Point(28, 12)
        Me.BtEdit.Name = "BtEdit"
        Me.BtEdit.Size = New System.Drawing.Size(75, 23)
        Me.BtEdit.TabIndex = 0
        Me.BtEdit.Text = "Button1"
        Me.BtEdit.UseVisualStyleBackColor = True
        '
        'FmGrid
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 12.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(694, 488)
        Me.Controls.Add(Me.SplitContainer1)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Name = "FmGrid"
        Me.Text = "FmGrid"
        CType(Me.DGV1, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.Dt1BindingSource, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.Ds1, System.ComponentModel.ISupportInitialize).EndInit()
        Me.SplitContainer1.Panel1.ResumeLayout(False)
        Me.SplitContainer1.Panel1.PerformLayout()
        Me.SplitContainer1.Panel2.ResumeLayout(False)
        Me.SplitContainer1.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents Ds1 As RemoteOnOff.Ds1
    Friend WithEvents Dt1BindingSource As System.Windows.Forms.BindingSource
    Friend WithEvents DGV1 As System.Windows.Forms.DataGridView
    Friend WithEvents SplitContainer1 As System.Windows.Forms.SplitContainer
    Friend WithEvents BtEdit As System.Windows.Forms.Button
    Friend WithEvents CbPW As System.Windows.Forms.CheckBox
    Friend WithEvents colTx As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents colWS As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents colIP As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents colMAC As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents colUSER As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents colPW As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents del As System.Windows.Forms.DataGridViewButtonColumn
End Class
End Namespace
