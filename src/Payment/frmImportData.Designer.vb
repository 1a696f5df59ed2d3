Namespace payMent
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmImportData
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmImportData))
        Me.GroupBox1 = New System.Windows.Forms.GroupBox
        Me.txtCsv = New System.Windows.Forms.TextBox
        Me.cmdImp = New System.Windows.Forms.Button
        Me.chkSkip = New System.Windows.Forms.CheckBox
        Me.Label1 = New System.Windows.Forms.Label
        Me.Label2 = New System.Windows.Forms.Label
        Me.cmb郵便番号 = New System.Windows.Forms.ComboBox
        Me.Label3 = New System.Windows.Forms.Label
        Me.cmb住所１ = New System.Windows.Forms.ComboBox
        Me.cmb電話番号 = New System.Windows.Forms.ComboBox
        Me.Label4 = New System.Windows.Forms.Label
        Me.cmb金額 = New System.Windows.Forms.ComboBox
        Me.Label5 = New System.Windows.Forms.Label
        Me.cmb住所２ = New System.Windows.Forms.ComboBox
        Me.Label7 = New System.Windows.Forms.Label
        Me.ToolStrip = New System.Windows.Forms.ToolStrip
        Me.tabPage = New System.Windows.Forms.TabControl
        Me.TabPage1 = New System.Windows.Forms.TabPage
        Me.Label6 = New System.Windows.Forms.Label
        Me.cmbフリガナ = New System.Windows.Forms.ComboBox
        Me.cmb依頼人 = New System.Windows.Forms.ComboBox
        Me.TabPage2 = New System.Windows.Forms.TabPage
        Me.dataView = New System.Windows.Forms.ListView
        Me.StatusStrip = New System.Windows.Forms.StatusStrip
        Me.ToolStripStatusLabelInfo = New System.Windows.Forms.ToolStripStatusLabel
        Me.GroupBox1.SuspendLayout()
        Me.tabPage.SuspendLayout()
        Me.TabPage1.SuspendLayout()
        Me.TabPage2.SuspendLayout()
        Me.StatusStrip.SuspendLayout()
        Me.SuspendLayout()
        '
        'GroupBox1
        '
        Me.GroupBox1.Controls.Add(Me.txtCsv)
        Me.GroupBox1.Controls.Add(Me.cmdImp)
        Me.GroupBox1.ForeColor = System.Drawing.Color.Navy
        Me.GroupBox1.Location = New System.Drawing.Point(22, 6)
        Me.GroupBox1.Name = "GroupBox1"
        Me.GroupBox1.Size = New System.Drawing.Size(340, 68)
        Me.GroupBox1.TabIndex = 0
        Me.GroupBox1.TabStop = False
        Me.GroupBox1.Text = "インポートファイル名"
        '
        'txtCsv
        '
        Me.txtCsv.Location = New System.Drawing.Point(106, 18)
        Me.txtCsv.Multiline = True
        Me.txtCsv.Name = "txtCsv"
        Me.txtCsv.Size = New System.Drawing.Size(217, 40)
        Me.txtCsv.TabIndex = 1
        '
        'cmdImp
        '
        Me.cmdImp.ForeColor = System.Drawing.Color.Black
        Me.cmdImp.Image = CType(resources.GetObject("cmdImp.Image"), System.Drawing.Image)
        Me.cmdImp.ImageAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.cmdImp.Location = New System.Drawing.Point(9, 28)
        Me.cmdImp.Name = "cmdImp"
        Me.cmdImp.Size = New System.Drawing.Size(91, 27)
        Me.cmdImp.TabIndex = 0
        Me.cmdImp.Text = "csv指定"
        Me.cmdImp.UseVisualStyleBackColor = True
        '
        'chkSkip
        '
        Me.chkSkip.AutoSize = True
        Me.chkSkip.Location = New System.Drawing.Point(46, 81)
        Me.chkSkip.Name = "chkSkip"
        Me.chkSkip.Size = New System.Drawing.Size(182, 16)
        Me.chkSkip.TabIndex = 1
        Me.chkSkip.Text = "一行目を見出しとしてスキップする"
        Me.chkSkip.UseVisualStyleBackColor = True
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.ForeColor = System.Drawing.Color.Navy
        Me.Label1.Location = New System.Drawing.Point(47, 106)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(53, 12)
        Me.Label1.TabIndex = 2
        Me.Label1.Text = "依頼人名"
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(47, 158)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(53, 12)
        Me.Label2.TabIndex = 4
        Me.Label2.Text = "郵便番号"
        '
        'cmb郵便番号
        '
        Me.cmb郵便番号.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmb郵便番号.FormattingEnabled = True
        Me.cmb郵便番号.Location = New System.Drawing.Point(116, 155)
        Me.cmb郵便番号.Name = "cmb郵便番号"
        Me.cmb郵便番号.Size = New System.Drawing.Size(126, 20)
        Me.cmb郵便番号.TabIndex = 2
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.ForeColor = System.Drawing.Color.Black
        Me.Label3.Location = New System.Drawing.Point(50, 184)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(37, 12)
        Me.Label3.TabIndex = 6
        Me.Label3.Text = "住所１"
        '
        'cmb住所１
        '
        Me.cmb住所１.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmb住所１.FormattingEnabled = True
        Me.cmb住所１.Location = New System.Drawing.Point(116, 181)
        Me.cmb住所１.Name = "cmb住所１"
        Me.cmb住所１.Size = New System.Drawing.Size(243, 20)
        Me.cmb住所１.TabIndex = 3
        '
        'cmb電話番号
        '
        Me.cmb電話番号.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmb電話番号.FormattingEnabled = True
        Me.cmb電話番号.Location = New System.Drawing.Point(116, 233)
        Me.cmb電話番号.Name = "cmb電話番号"
        Me.cmb電話番号.Size = New System.Drawing.Size(243, 20)
        Me.cmb電話番号.TabIndex = 5
        '
        'Label4
        '
        Me.Label4.AutoSize = True
        Me.Label4.Location = New System.Drawing.Point(50, 236)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(53, 12)
        Me.Label4.TabIndex = 9
        Me.Label4.Text = "電話番号"
        '
        'cmb金額
        '
        Me.cmb金額.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmb金額.FormattingEnabled = True
        Me.cmb金額.Location = New System.Drawing.Point(116, 259)
        Me.cmb金額.Name = "cmb金額"
        Me.cmb金額.Size = New System.Drawing.Size(126, 20)
        Me.cmb金額.TabIndex = 6
        '
        'Label5
        '
        Me.Label5.AutoSize = True
        Me.Label5.ForeColor = System.Drawing.Color.FromArgb(CType(CType(0, Byte), Integer), CType(CType(0, Byte), Integer), CType(CType(192, Byte), Integer))
        Me.Label5.Location = New System.Drawing.Point(50, 262)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(29, 12)
        Me.Label5.TabIndex = 11
        Me.Label5.Text = "金額"
        '
        'cmb住所２
        '
        Me.cmb住所２.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmb住所２.FormattingEnabled = True
        Me.cmb住所２.Location = New System.Drawing.Point(116, 207)
        Me.cmb住所２.Name = "cmb住所２"
        Me.cmb住所２.Size = New System.Drawing.Size(243, 20)
        Me.cmb住所２.TabIndex = 4
        '
        'Label7
        '
        Me.Label7.AutoSize = True
        Me.Label7.Location = New System.Drawing.Point(50, 210)
        Me.Label7.Name = "Label7"
        Me.Label7.Size = New System.Drawing.Size(37, 12)
        Me.Label7.TabIndex = 17
        Me.Label7.Text = "住所２"
        '
        'ToolStrip
        '
        Me.ToolStrip.Location = New System.Drawing.Point(0, 0)
        Me.ToolStrip.Name = "ToolStrip"
        Me.ToolStrip.Size = New System.Drawing.Size(511, 25)
        Me.ToolStrip.TabIndex = 23
        Me.ToolStrip.Text = "ToolStrip1"
        '
        'tabPage
        '
        Me.tabPage.Controls.Add(Me.TabPage1)
        Me.tabPage.Controls.Add(Me.TabPage2)
        Me.tabPage.Location = New System.Drawing.Point(4, 28)
        Me.tabPage.Name = "tabPage"
        Me.tabPage.SelectedIndex = 0
        Me.tabPage.Size = New System.Drawing.Size(497, 387)
        Me.tabPage.TabIndex = 24
        '
        'TabPage1
        '
        Me.TabPage1.BackColor = System.Drawing.SystemColors.Control
        Me.TabPage1.Controls.Add(Me.Label6)
        Me.TabPage1.Controls.Add(Me.cmbフリガナ)
        Me.TabPage1.Controls.Add(Me.GroupBox1)
        Me.TabPage1.Controls.Add(Me.chkSkip)
        Me.TabPage1.Controls.Add(Me.cmb依頼人)
        Me.TabPage1.Controls.Add(Me.Label1)
        Me.TabPage1.Controls.Add(Me.cmb郵便番号)
        Me.TabPage1.Controls.Add(Me.Label7)
        Me.TabPage1.Controls.Add(Me.Label2)
        Me.TabPage1.Controls.Add(Me.Label5)
        Me.TabPage1.Controls.Add(Me.cmb住所２)
        Me.TabPage1.Controls.Add(Me.cmb金額)
        Me.TabPage1.Controls.Add(Me.cmb住所１)
        Me.TabPage1.Controls.Add(Me.Label4)
        Me.TabPage1.Controls.Add(Me.Label3)
        Me.TabPage1.Controls.Add(Me.cmb電話番号)
        Me.TabPage1.Location = New System.Drawing.Point(4, 22)
        Me.TabPage1.Name = "TabPage1"
        Me.TabPage1.Padding = New System.Windows.Forms.Padding(3)
        Me.TabPage1.Size = New System.Drawing.Size(489, 361)
        Me.TabPage1.TabIndex = 0
        Me.TabPage1.Text = "インポート"
        '
        'Label6
        '
        Me.Label6.AutoSize = True
        Me.Label6.Location = New System.Drawing.Point(47, 132)
        Me.Label6.Name = "Label6"
        Me.Label6.Size = New System.Drawing.Size(40, 12)
        Me.Label6.TabIndex = 19
        Me.Label6.Text = "フリガナ"
        '
        'cmbフリガナ
        '
        Me.cmbフリガナ.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbフリガナ.FormattingEnabled = True
        Me.cmbフリガナ.Location = New System.Drawing.Point(116, 129)
        Me.cmbフリガナ.Name = "cmbフリガナ"
        Me.cmbフリガナ.Size = New System.Drawing.Size(238, 20)
        Me.cmbフリガナ.TabIndex = 1
        '
        'cmb依頼人
        '
        Me.cmb依頼人.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmb依頼人.FormattingEnabled = True
        Me.cmb依頼人.Location = New System.Drawing.Point(116, 103)
        Me.cmb依頼人.Name = "cmb依頼人"
        Me.cmb依頼人.Size = New System.Drawing.Size(238, 20)
        Me.cmb依頼人.TabIndex = 0
        '
        'TabPage2
        '
        Me.TabPage2.BackColor = System.Drawing.SystemColors.Control
        Me.TabPage2.Controls.Add(Me.dataView)
        Me.TabPage2.Location = New System.Drawing.Point(4, 22)
        Me.TabPage2.Name = "TabPage2"
        Me.TabPage2.Padding = New System.Windows.Forms.Padding(3)
        Me.TabPage2.Size = New System.Drawing.Size(489, 361)
        Me.TabPage2.TabIndex = 1
        Me.TabPage2.Text = "インポートデータ表示"
        '
        'dataView
        '
        Me.dataView.Location = New System.Drawing.Point(6, 6)
        Me.dataView.Name = "dataView"
        Me.dataView.Size = New System.Drawing.Size(267, 348)
        Me.dataView.TabIndex = 2
        Me.dataView.UseCompatibleStateImageBehavior = False
        '
        'StatusStrip
        '
        Me.StatusStrip.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.ToolStripStatusLabelInfo})
        Me.StatusStrip.Location = New System.Drawing.Point(0, 420)
        Me.StatusStrip.Name = "StatusStrip"
        Me.StatusStrip.Size = New System.Drawing.Size(511, 22)
        Me.StatusStrip.TabIndex = 25
        '
        'ToolStripStatusLabelInfo
        '
        Me.ToolStripStatusLabelInfo.Name = "ToolStripStatusLabelInfo"
        Me.ToolStripStatusLabelInfo.Size = New System.Drawing.Size(0, 17)
        '
        'frmImportData
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 12.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(511, 442)
        Me.Controls.Add(Me.StatusStrip)
        Me.Controls.Add(Me.tabPage)
        Me.Controls.Add(Me.ToolStrip)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "frmImportData"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "データインポート"
        Me.GroupBox1.ResumeLayout(False)
        Me.GroupBox1.PerformLayout()
        Me.tabPage.ResumeLayout(False)
        Me.TabPage1.ResumeLayout(False)
        Me.TabPage1.PerformLayout()
        Me.TabPage2.ResumeLayout(False)
        Me.StatusStrip.ResumeLayout(False)
        Me.StatusStrip.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents GroupBox1 As System.Windows.Forms.GroupBox
    Friend WithEvents txtCsv As System.Windows.Forms.TextBox
    Friend WithEvents cmdImp As System.Windows.Forms.Button
    Friend WithEvents chkSkip As System.Windows.Forms.CheckBox
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents cmb郵便番号 As System.Windows.Forms.ComboBox
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents cmb住所１ As System.Windows.Forms.ComboBox
    Friend WithEvents cmb電話番号 As System.Windows.Forms.ComboBox
    Friend WithEvents Label4 As System.Windows.Forms.Label
    Friend WithEvents cmb金額 As System.Windows.Forms.ComboBox
    Friend WithEvents Label5 As System.Windows.Forms.Label
    Friend WithEvents cmb住所２ As System.Windows.Forms.ComboBox
    Friend WithEvents Label7 As System.Windows.Forms.Label
    Friend WithEvents ToolStrip As System.Windows.Forms.ToolStrip
    Friend WithEvents tabPage As System.Windows.Forms.TabControl
    Friend WithEvents TabPage1 As System.Windows.Forms.TabPage
    Friend WithEvents TabPage2 As System.Windows.Forms.TabPage
    Friend WithEvents dataView As System.Windows.Forms.ListView
    Friend WithEvents Label6 As System.Windows.Forms.Label
    Friend WithEvents cmbフリガナ As System.Windows.Forms.ComboBox
    Friend WithEvents cmb依頼人 As System.Windows.Forms.ComboBox
    Friend WithEvents StatusStrip As System.Windows.Forms.StatusStrip
    Friend WithEvents ToolStripStatusLabelInfo As System.Windows.Forms.ToolStripStatusLabel
End Class
End Namespace
