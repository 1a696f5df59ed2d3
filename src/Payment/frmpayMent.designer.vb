Namespace payMent
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmpayMent
    Inherits System.Windows.Forms.Form

    Private components As System.ComponentModel.IContainer
    Friend WithEvents btnClear As System.Windows.Forms.Button
    Friend WithEvents btnImp As System.Windows.Forms.Button
    Friend WithEvents Button1 As System.Windows.Forms.Button
    Friend WithEvents StatusStrip As System.Windows.Forms.StatusStrip
    Friend WithEvents TabPage1 As System.Windows.Forms.TabPage
    Friend WithEvents TabPage2 As System.Windows.Forms.TabPage
    Friend WithEvents TabPage3 As System.Windows.Forms.TabPage
    Friend WithEvents TabPage4 As System.Windows.Forms.TabPage
    Friend WithEvents TextBox1 As System.Windows.Forms.TextBox
    Friend WithEvents TextBox2 As System.Windows.Forms.TextBox
    Friend WithEvents TextBox3 As System.Windows.Forms.TextBox
    Friend WithEvents TextBox4 As System.Windows.Forms.TextBox
    Friend WithEvents TextBox5 As System.Windows.Forms.TextBox
    Friend WithEvents TextBox6 As System.Windows.Forms.TextBox
    Friend WithEvents TextBox7 As System.Windows.Forms.TextBox
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents Label4 As System.Windows.Forms.Label
    Friend WithEvents Label5 As System.Windows.Forms.Label
    Friend WithEvents Label6 As System.Windows.Forms.Label
    Friend WithEvents Label7 As System.Windows.Forms.Label
    Friend WithEvents Label8 As System.Windows.Forms.Label
    Friend WithEvents Label9 As System.Windows.Forms.Label
    Friend WithEvents Label10 As System.Windows.Forms.Label
    Friend WithEvents Label11 As System.Windows.Forms.Label
    Friend WithEvents Label12 As System.Windows.Forms.Label
    Friend WithEvents Label13 As System.Windows.Forms.Label
    Friend WithEvents Label14 As System.Windows.Forms.Label
    Friend WithEvents Label15 As System.Windows.Forms.Label
    Friend WithEvents Label16 As System.Windows.Forms.Label
    Friend WithEvents Label17 As System.Windows.Forms.Label
    Friend WithEvents Label18 As System.Windows.Forms.Label
    Friend WithEvents Label19 As System.Windows.Forms.Label
    Friend WithEvents Label20 As System.Windows.Forms.Label
    Friend WithEvents Label21 As System.Windows.Forms.Label
    Friend WithEvents Label22 As System.Windows.Forms.Label
    Friend WithEvents Label23 As System.Windows.Forms.Label
    Friend WithEvents Label24 As System.Windows.Forms.Label
    Friend WithEvents Label25 As System.Windows.Forms.Label
    Friend WithEvents Label26 As System.Windows.Forms.Label
    Friend WithEvents Label27 As System.Windows.Forms.Label
    Friend WithEvents Label28 As System.Windows.Forms.Label
    Friend WithEvents Label29 As System.Windows.Forms.Label
    Friend WithEvents Label30 As System.Windows.Forms.Label
    Friend WithEvents Label31 As System.Windows.Forms.Label
    Friend WithEvents Label38 As System.Windows.Forms.Label
    Friend WithEvents Label39 As System.Windows.Forms.Label

    'メモ: 以下のプロシージャは Windows フォーム デザイナーで必要です。
    '変更するには、Windows フォーム デザイナーを使用してください。 
    'コード エディターを使って変更しないでください。
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmpayMent))
        Me.ToolStrip = New System.Windows.Forms.ToolStrip
        Me.yubinTab = New System.Windows.Forms.TabControl
        Me.TabPage1 = New System.Windows.Forms.TabPage
        Me.btnZipSearch = New System.Windows.Forms.Button
        Me.GroupBox1 = New System.Windows.Forms.GroupBox
        Me.Label41 = New System.Windows.Forms.Label
        Me.Label40 = New System.Windows.Forms.Label
        Me.txt通信欄２ = New System.Windows.Forms.TextBox
        Me.txt通信欄１ = New System.Windows.Forms.TextBox
        Me.btnImp = New System.Windows.Forms.Button
        Me.cmb敬称 = New System.Windows.Forms.ComboBox
        Me.Label21 = New System.Windows.Forms.Label
        Me.txtフリガナ = New System.Windows.Forms.TextBox
        Me.btnClear = New System.Windows.Forms.Button
        Me.txt金額 = New System.Windows.Forms.TextBox
        Me.txt電話番号 = New System.Windows.Forms.TextBox
        Me.txt住所２ = New System.Windows.Forms.TextBox
        Me.txt住所１ = New System.Windows.Forms.TextBox
        Me.txt郵便番号 = New System.Windows.Forms.TextBox
        Me.txt依頼人名 = New System.Windows.Forms.TextBox
        Me.Label13 = New System.Windows.Forms.Label
        Me.Label12 = New System.Windows.Forms.Label
        Me.Label11 = New System.Windows.Forms.Label
        Me.Label5 = New System.Windows.Forms.Label
        Me.Label4 = New System.Windows.Forms.Label
        Me.Label3 = New System.Windows.Forms.Label
        Me.TabPage2 = New System.Windows.Forms.TabPage
        Me.Label39 = New System.Windows.Forms.Label
        Me.txtName = New System.Windows.Forms.TextBox
        Me.Label38 = New System.Windows.Forms.Label
        Me.txtAdr2 = New System.Windows.Forms.TextBox
        Me.txtAdr1 = New System.Windows.Forms.TextBox
        Me.Label23 = New System.Windows.Forms.Label
        Me.txtZipNo = New System.Windows.Forms.TextBox
        Me.Label22 = New System.Windows.Forms.Label
        Me.kozakigou = New System.Windows.Forms.TextBox
        Me.Label10 = New System.Windows.Forms.Label
        Me.Label9 = New System.Windows.Forms.Label
        Me.Label8 = New System.Windows.Forms.Label
        Me.namae = New System.Windows.Forms.TextBox
        Me.kozano = New System.Windows.Forms.TextBox
        Me.Label1 = New System.Windows.Forms.Label
        Me.myouji = New System.Windows.Forms.TextBox
        Me.Label6 = New System.Windows.Forms.Label
        Me.TabPage3 = New System.Windows.Forms.TabPage
        Me.yubinView = New System.Windows.Forms.ListView
        Me.TabPage4 = New System.Windows.Forms.TabPage
        Me.kanriView = New System.Windows.Forms.ListView
        Me.TabPage5 = New System.Windows.Forms.TabPage
        Me.rirekiView = New System.Windows.Forms.ListView
        Me.btnSearch = New System.Windows.Forms.Button
        Me.chkKana = New System.Windows.Forms.CheckBox
        Me.cmbKen = New System.Windows.Forms.ComboBox
        Me.Label20 = New System.Windows.Forms.Label
        Me.Label2 = New System.Windows.Forms.Label
        Me.TextBox1 = New System.Windows.Forms.TextBox
        Me.Label7 = New System.Windows.Forms.Label
        Me.TextBox2 = New System.Windows.Forms.TextBox
        Me.Label14 = New System.Windows.Forms.Label
        Me.Label15 = New System.Windows.Forms.Label
        Me.Label16 = New System.Windows.Forms.Label
        Me.Label17 = New System.Windows.Forms.Label
        Me.Label18 = New System.Windows.Forms.Label
        Me.Label19 = New System.Windows.Forms.Label
        Me.StatusStrip = New System.Windows.Forms.StatusStrip
        Me.ToolStripStatusLabelDate = New System.Windows.Forms.ToolStripStatusLabel
        Me.ToolStripStatusLabelOp = New System.Windows.Forms.ToolStripStatusLabel
        Me.ToolStripStatusLimit = New System.Windows.Forms.ToolStripStatusLabel
        Me.ToolStripProgressBar = New System.Windows.Forms.ToolStripProgressBar
        Me.Timer = New System.Windows.Forms.Timer(Me.components)
        Me.cmbkana = New System.Windows.Forms.ComboBox
        Me.Label24 = New System.Windows.Forms.Label
        Me.TextBox3 = New System.Windows.Forms.TextBox
        Me.Label25 = New System.Windows.Forms.Label
        Me.TextBox4 = New System.Windows.Forms.TextBox
        Me.Label26 = New System.Windows.Forms.Label
        Me.Label27 = New System.Windows.Forms.Label
        Me.Label28 = New System.Windows.Forms.Label
        Me.TextBox5 = New System.Windows.Forms.TextBox
        Me.Button1 = New System.Windows.Forms.Button
        Me.TextBox6 = New System.Windows.Forms.TextBox
        Me.Label29 = New System.Windows.Forms.Label
        Me.TextBox7 = New System.Windows.Forms.TextBox
        Me.Label30 = New System.Windows.Forms.Label
        Me.Label31 = New System.Windows.Forms.Label
        Me.TextBox8 = New System.Windows.Forms.TextBox
        Me.Label32 = New System.Windows.Forms.Label
        Me.TextBox9 = New System.Windows.Forms.TextBox
        Me.Label33 = New System.Windows.Forms.Label
        Me.Label34 = New System.Windows.Forms.Label
        Me.Label35 = New System.Windows.Forms.Label
        Me.TextBox10 = New System.Windows.Forms.TextBox
        Me.Button2 = New System.Windows.Forms.Button
        Me.TextBox11 = New System.Windows.Forms.TextBox
        Me.Label36 = New System.Windows.Forms.Label
        Me.TextBox12 = New System.Windows.Forms.TextBox
        Me.Label37 = New System.Windows.Forms.Label
        Me.yubinTab.SuspendLayout()
        Me.TabPage1.SuspendLayout()
        Me.GroupBox1.SuspendLayout()
        Me.TabPage2.SuspendLayout()
        Me.TabPage3.SuspendLayout()
        Me.TabPage4.SuspendLayout()
        Me.TabPage5.SuspendLayout()
        Me.StatusStrip.SuspendLayout()
        Me.SuspendLayout()
        '
        'ToolStrip
        '
        Me.ToolStrip.Location = New System.Drawing.Point(0, 0)
        Me.ToolStrip.Name = "ToolStrip"
        Me.ToolStrip.Size = New System.Drawing.Size(518, 25)
        Me.ToolStrip.TabIndex = 44
        Me.ToolStrip.Text = "ToolStrip1"
        '
        'yubinTab
        '
        Me.yubinTab.Controls.Add(Me.TabPage1)
        Me.yubinTab.Controls.Add(Me.TabPage2)
        Me.yubinTab.Controls.Add(Me.TabPage3)
        Me.yubinTab.Controls.Add(Me.TabPage4)
        Me.yubinTab.Controls.Add(Me.TabPage5)
        Me.yubinTab.Location = New System.Drawing.Point(8, 56)
        Me.yubinTab.Name = "yubinTab"
        Me.yubinTab.SelectedIndex = 0
        Me.yubinTab.Size = New System.Drawing.Size(498, 294)
        Me.yubinTab.TabIndex = 48
        '
        'TabPage1
        '
        Me.TabPage1.BackColor = System.Drawing.SystemColors.Control
        Me.TabPage1.Controls.Add(Me.btnZipSearch)
        Me.TabPage1.Controls.Add(Me.GroupBox1)
        Me.TabPage1.Controls.Add(Me.btnImp)
        Me.TabPage1.Controls.Add(Me.cmb敬称)
        Me.TabPage1.Controls.Add(Me.Label21)
        Me.TabPage1.Controls.Add(Me.txtフリガナ)
        Me.TabPage1.Controls.Add(Me.btnClear)
        Me.TabPage1.Controls.Add(Me.txt金額)
        Me.TabPage1.Controls.Add(Me.txt電話番号)
        Me.TabPage1.Controls.Add(Me.txt住所２)
        Me.TabPage1.Controls.Add(Me.txt住所１)
        Me.TabPage1.Controls.Add(Me.txt郵便番号)
        Me.TabPage1.Controls.Add(Me.txt依頼人名)
        Me.TabPage1.Controls.Add(Me.Label13)
        Me.TabPage1.Controls.Add(Me.Label12)
        Me.TabPage1.Controls.Add(Me.Label11)
        Me.TabPage1.Controls.Add(Me.Label5)
        Me.TabPage1.Controls.Add(Me.Label4)
        Me.TabPage1.Controls.Add(Me.Label3)
        Me.TabPage1.Location = New System.Drawing.Point(4, 22)
        Me.TabPage1.Name = "TabPage1"
        Me.TabPage1.Padding = New System.Windows.Forms.Padding(3)
        Me.TabPage1.Size = New System.Drawing.Size(490, 268)
        Me.TabPage1.TabIndex = 0
        Me.TabPage1.Text = "データ登録"
        '
        'btnZipSearch
        '
        Me.btnZipSearch.Location = New System.Drawing.Point(291, 63)
        Me.btnZipSearch.Name = "btnZipSearch"
        Me.btnZipSearch.Size = New System.Drawing.Size(61, 29)
        Me.btnZipSearch.TabIndex = 28
        Me.btnZipSearch.TabStop = False
        Me.btnZipSearch.Text = "〒検索"
        Me.btnZipSearch.UseVisualStyleBackColor = True
        '
        'GroupBox1
        '
        Me.GroupBox1.Controls.Add(Me.Label41)
        Me.GroupBox1.Controls.Add(Me.Label40)
        Me.GroupBox1.Controls.Add(Me.txt通信欄２)
        Me.GroupBox1.Controls.Add(Me.txt通信欄１)
        Me.GroupBox1.Location = New System.Drawing.Point(12, 193)
        Me.GroupBox1.Name = "GroupBox1"
        Me.GroupBox1.Size = New System.Drawing.Size(273, 64)
        Me.GroupBox1.TabIndex = 27
        Me.GroupBox1.TabStop = False
        Me.GroupBox1.Text = "通信欄"
        '
        'Label41
        '
        Me.Label41.AutoSize = True
        Me.Label41.ForeColor = System.Drawing.Color.Black
        Me.Label41.Location = New System.Drawing.Point(17, 42)
        Me.Label41.Name = "Label41"
        Me.Label41.Size = New System.Drawing.Size(53, 12)
        Me.Label41.TabIndex = 29
        Me.Label41.Text = "通信欄②"
        '
        'Label40
        '
        Me.Label40.AutoSize = True
        Me.Label40.ForeColor = System.Drawing.Color.Black
        Me.Label40.Location = New System.Drawing.Point(17, 18)
        Me.Label40.Name = "Label40"
        Me.Label40.Size = New System.Drawing.Size(53, 12)
        Me.Label40.TabIndex = 28
        Me.Label40.Text = "通信欄①"
        '
        'txt通信欄２
        '
        Me.txt通信欄２.ImeMode = System.Windows.Forms.ImeMode.Hiragana
        Me.txt通信欄２.Location = New System.Drawing.Point(86, 39)
        Me.txt通信欄２.MaxLength = 15
        Me.txt通信欄２.Name = "txt通信欄２"
        Me.txt通信欄２.Size = New System.Drawing.Size(179, 19)
        Me.txt通信欄２.TabIndex = 9
        '
        'txt通信欄１
        '
        Me.txt通信欄１.ImeMode = System.Windows.Forms.ImeMode.Hiragana
        Me.txt通信欄１.Location = New System.Drawing.Point(86, 15)
        Me.txt通信欄１.MaxLength = 15
        Me.txt通信欄１.Name = "txt通信欄１"
        Me.txt通信欄１.Size = New System.Drawing.Size(179, 19)
        Me.txt通信欄１.TabIndex = 8
        '
        'btnImp
        '
        Me.btnImp.Location = New System.Drawing.Point(366, 207)
        Me.btnImp.Name = "btnImp"
        Me.btnImp.Size = New System.Drawing.Size(61, 30)
        Me.btnImp.TabIndex = 24
        Me.btnImp.TabStop = False
        Me.btnImp.Text = "インポート"
        Me.btnImp.UseVisualStyleBackColor = True
        '
        'cmb敬称
        '
        Me.cmb敬称.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmb敬称.FormattingEnabled = True
        Me.cmb敬称.Location = New System.Drawing.Point(291, 18)
        Me.cmb敬称.Name = "cmb敬称"
        Me.cmb敬称.Size = New System.Drawing.Size(61, 20)
        Me.cmb敬称.TabIndex = 1
        '
        'Label21
        '
        Me.Label21.AutoSize = True
        Me.Label21.ForeColor = System.Drawing.Color.Black
        Me.Label21.Location = New System.Drawing.Point(29, 46)
        Me.Label21.Name = "Label21"
        Me.Label21.Size = New System.Drawing.Size(40, 12)
        Me.Label21.TabIndex = 25
        Me.Label21.Text = "フリガナ"
        '
        'txtフリガナ
        '
        Me.txtフリガナ.ImeMode = System.Windows.Forms.ImeMode.Hiragana
        Me.txtフリガナ.Location = New System.Drawing.Point(98, 43)
        Me.txtフリガナ.MaxLength = 15
        Me.txtフリガナ.Name = "txtフリガナ"
        Me.txtフリガナ.Size = New System.Drawing.Size(179, 19)
        Me.txtフリガナ.TabIndex = 2
        '
        'btnClear
        '
        Me.btnClear.Location = New System.Drawing.Point(291, 208)
        Me.btnClear.Name = "btnClear"
        Me.btnClear.Size = New System.Drawing.Size(61, 29)
        Me.btnClear.TabIndex = 22
        Me.btnClear.TabStop = False
        Me.btnClear.Text = "クリア"
        Me.btnClear.UseVisualStyleBackColor = True
        '
        'txt金額
        '
        Me.txt金額.BackColor = System.Drawing.Color.FromArgb(CType(CType(255, Byte), Integer), CType(CType(192, Byte), Integer), CType(CType(255, Byte), Integer))
        Me.txt金額.ImeMode = System.Windows.Forms.ImeMode.NoControl
        Me.txt金額.Location = New System.Drawing.Point(98, 168)
        Me.txt金額.MaxLength = 11
        Me.txt金額.Name = "txt金額"
        Me.txt金額.Size = New System.Drawing.Size(107, 19)
        Me.txt金額.TabIndex = 7
        Me.txt金額.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        '
        'txt電話番号
        '
        Me.txt電話番号.BackColor = System.Drawing.Color.FromArgb(CType(CType(255, Byte), Integer), CType(CType(192, Byte), Integer), CType(CType(255, Byte), Integer))
        Me.txt電話番号.ImeMode = System.Windows.Forms.ImeMode.NoControl
        Me.txt電話番号.Location = New System.Drawing.Point(98, 143)
        Me.txt電話番号.MaxLength = 13
        Me.txt電話番号.Name = "txt電話番号"
        Me.txt電話番号.Size = New System.Drawing.Size(107, 19)
        Me.txt電話番号.TabIndex = 6
        '
        'txt住所２
        '
        Me.txt住所２.ImeMode = System.Windows.Forms.ImeMode.Hiragana
        Me.txt住所２.Location = New System.Drawing.Point(98, 118)
        Me.txt住所２.MaxLength = 15
        Me.txt住所２.Name = "txt住所２"
        Me.txt住所２.Size = New System.Drawing.Size(179, 19)
        Me.txt住所２.TabIndex = 5
        '
        'txt住所１
        '
        Me.txt住所１.BackColor = System.Drawing.Color.FromArgb(CType(CType(255, Byte), Integer), CType(CType(192, Byte), Integer), CType(CType(255, Byte), Integer))
        Me.txt住所１.ImeMode = System.Windows.Forms.ImeMode.Hiragana
        Me.txt住所１.Location = New System.Drawing.Point(98, 93)
        Me.txt住所１.MaxLength = 15
        Me.txt住所１.Name = "txt住所１"
        Me.txt住所１.Size = New System.Drawing.Size(179, 19)
        Me.txt住所１.TabIndex = 4
        '
        'txt郵便番号
        '
        Me.txt郵便番号.BackColor = System.Drawing.Color.FromArgb(CType(CType(255, Byte), Integer), CType(CType(192, Byte), Integer), CType(CType(255, Byte), Integer))
        Me.txt郵便番号.ImeMode = System.Windows.Forms.ImeMode.NoControl
        Me.txt郵便番号.Location = New System.Drawing.Point(98, 68)
        Me.txt郵便番号.MaxLength = 10
        Me.txt郵便番号.Name = "txt郵便番号"
        Me.txt郵便番号.Size = New System.Drawing.Size(107, 19)
        Me.txt郵便番号.TabIndex = 3
        '
        'txt依頼人名
        '
        Me.txt依頼人名.BackColor = System.Drawing.Color.FromArgb(CType(CType(255, Byte), Integer), CType(CType(192, Byte), Integer), CType(CType(255, Byte), Integer))
        Me.txt依頼人名.ImeMode = System.Windows.Forms.ImeMode.Hiragana
        Me.txt依頼人名.Location = New System.Drawing.Point(98, 18)
        Me.txt依頼人名.MaxLength = 15
        Me.txt依頼人名.Name = "txt依頼人名"
        Me.txt依頼人名.Size = New System.Drawing.Size(179, 19)
        Me.txt依頼人名.TabIndex = 0
        '
        'Label13
        '
        Me.Label13.AutoSize = True
        Me.Label13.ForeColor = System.Drawing.Color.Black
        Me.Label13.Location = New System.Drawing.Point(29, 171)
        Me.Label13.Name = "Label13"
        Me.Label13.Size = New System.Drawing.Size(29, 12)
        Me.Label13.TabIndex = 20
        Me.Label13.Text = "金額"
        '
        'Label12
        '
        Me.Label12.AutoSize = True
        Me.Label12.ForeColor = System.Drawing.Color.Black
        Me.Label12.Location = New System.Drawing.Point(29, 146)
        Me.Label12.Name = "Label12"
        Me.Label12.Size = New System.Drawing.Size(53, 12)
        Me.Label12.TabIndex = 19
        Me.Label12.Text = "電話番号"
        '
        'Label11
        '
        Me.Label11.AutoSize = True
        Me.Label11.ForeColor = System.Drawing.Color.Black
        Me.Label11.Location = New System.Drawing.Point(29, 121)
        Me.Label11.Name = "Label11"
        Me.Label11.Size = New System.Drawing.Size(41, 12)
        Me.Label11.TabIndex = 18
        Me.Label11.Text = "住所②"
        '
        'Label5
        '
        Me.Label5.AutoSize = True
        Me.Label5.ForeColor = System.Drawing.Color.Black
        Me.Label5.Location = New System.Drawing.Point(29, 96)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(41, 12)
        Me.Label5.TabIndex = 17
        Me.Label5.Text = "住所①"
        '
        'Label4
        '
        Me.Label4.AutoSize = True
        Me.Label4.ForeColor = System.Drawing.Color.Black
        Me.Label4.Location = New System.Drawing.Point(29, 71)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(53, 12)
        Me.Label4.TabIndex = 16
        Me.Label4.Text = "郵便番号"
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.ForeColor = System.Drawing.Color.Black
        Me.Label3.Location = New System.Drawing.Point(29, 21)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(53, 12)
        Me.Label3.TabIndex = 15
        Me.Label3.Text = "依頼人名"
        '
        'TabPage2
        '
        Me.TabPage2.BackColor = System.Drawing.SystemColors.Control
        Me.TabPage2.Controls.Add(Me.Label39)
        Me.TabPage2.Controls.Add(Me.txtName)
        Me.TabPage2.Controls.Add(Me.Label38)
        Me.TabPage2.Controls.Add(Me.txtAdr2)
        Me.TabPage2.Controls.Add(Me.txtAdr1)
        Me.TabPage2.Controls.Add(Me.Label23)
        Me.TabPage2.Controls.Add(Me.txtZipNo)
        Me.TabPage2.Controls.Add(Me.Label22)
        Me.TabPage2.Controls.Add(Me.kozakigou)
        Me.TabPage2.Controls.Add(Me.Label10)
        Me.TabPage2.Controls.Add(Me.Label9)
        Me.TabPage2.Controls.Add(Me.Label8)
        Me.TabPage2.Controls.Add(Me.namae)
        Me.TabPage2.Controls.Add(Me.kozano)
        Me.TabPage2.Controls.Add(Me.Label1)
        Me.TabPage2.Controls.Add(Me.myouji)
        Me.TabPage2.Controls.Add(Me.Label6)
        Me.TabPage2.Location = New System.Drawing.Point(4, 22)
        Me.TabPage2.Name = "TabPage2"
        Me.TabPage2.Padding = New System.Windows.Forms.Padding(3)
        Me.TabPage2.Size = New System.Drawing.Size(490, 268)
        Me.TabPage2.TabIndex = 1
        Me.TabPage2.Text = "加入者情報"
        '
        'Label39
        '
        Me.Label39.AutoSize = True
        Me.Label39.ForeColor = System.Drawing.Color.Black
        Me.Label39.Location = New System.Drawing.Point(27, 189)
        Me.Label39.Name = "Label39"
        Me.Label39.Size = New System.Drawing.Size(53, 12)
        Me.Label39.TabIndex = 30
        Me.Label39.Text = "差出人名"
        '
        'txtName
        '
        Me.txtName.ImeMode = System.Windows.Forms.ImeMode.Hiragana
        Me.txtName.Location = New System.Drawing.Point(98, 186)
        Me.txtName.MaxLength = 15
        Me.txtName.Name = "txtName"
        Me.txtName.Size = New System.Drawing.Size(191, 19)
        Me.txtName.TabIndex = 7
        '
        'Label38
        '
        Me.Label38.AutoSize = True
        Me.Label38.ForeColor = System.Drawing.Color.Black
        Me.Label38.Location = New System.Drawing.Point(27, 164)
        Me.Label38.Name = "Label38"
        Me.Label38.Size = New System.Drawing.Size(41, 12)
        Me.Label38.TabIndex = 28
        Me.Label38.Text = "住所②"
        '
        'txtAdr2
        '
        Me.txtAdr2.ImeMode = System.Windows.Forms.ImeMode.Hiragana
        Me.txtAdr2.Location = New System.Drawing.Point(98, 161)
        Me.txtAdr2.MaxLength = 15
        Me.txtAdr2.Name = "txtAdr2"
        Me.txtAdr2.Size = New System.Drawing.Size(191, 19)
        Me.txtAdr2.TabIndex = 6
        '
        'txtAdr1
        '
        Me.txtAdr1.ImeMode = System.Windows.Forms.ImeMode.Hiragana
        Me.txtAdr1.Location = New System.Drawing.Point(98, 136)
        Me.txtAdr1.MaxLength = 15
        Me.txtAdr1.Name = "txtAdr1"
        Me.txtAdr1.Size = New System.Drawing.Size(191, 19)
        Me.txtAdr1.TabIndex = 5
        '
        'Label23
        '
        Me.Label23.AutoSize = True
        Me.Label23.ForeColor = System.Drawing.Color.Black
        Me.Label23.Location = New System.Drawing.Point(27, 139)
        Me.Label23.Name = "Label23"
        Me.Label23.Size = New System.Drawing.Size(41, 12)
        Me.Label23.TabIndex = 25
        Me.Label23.Text = "住所①"
        '
        'txtZipNo
        '
        Me.txtZipNo.ImeMode = System.Windows.Forms.ImeMode.NoControl
        Me.txtZipNo.Location = New System.Drawing.Point(98, 111)
        Me.txtZipNo.MaxLength = 10
        Me.txtZipNo.Name = "txtZipNo"
        Me.txtZipNo.Size = New System.Drawing.Size(84, 19)
        Me.txtZipNo.TabIndex = 4
        '
        'Label22
        '
        Me.Label22.AutoSize = True
        Me.Label22.ForeColor = System.Drawing.Color.Black
        Me.Label22.Location = New System.Drawing.Point(29, 114)
        Me.Label22.Name = "Label22"
        Me.Label22.Size = New System.Drawing.Size(53, 12)
        Me.Label22.TabIndex = 23
        Me.Label22.Text = "郵便番号"
        '
        'kozakigou
        '
        Me.kozakigou.ImeMode = System.Windows.Forms.ImeMode.NoControl
        Me.kozakigou.Location = New System.Drawing.Point(98, 61)
        Me.kozakigou.MaxLength = 6
        Me.kozakigou.Name = "kozakigou"
        Me.kozakigou.Size = New System.Drawing.Size(84, 19)
        Me.kozakigou.TabIndex = 2
        '
        'Label10
        '
        Me.Label10.AutoSize = True
        Me.Label10.ForeColor = System.Drawing.Color.Black
        Me.Label10.Location = New System.Drawing.Point(29, 64)
        Me.Label10.Name = "Label10"
        Me.Label10.Size = New System.Drawing.Size(53, 12)
        Me.Label10.TabIndex = 22
        Me.Label10.Text = "口座記号"
        '
        'Label9
        '
        Me.Label9.AutoSize = True
        Me.Label9.ForeColor = System.Drawing.Color.Black
        Me.Label9.Location = New System.Drawing.Point(257, 40)
        Me.Label9.Name = "Label9"
        Me.Label9.Size = New System.Drawing.Size(41, 12)
        Me.Label9.TabIndex = 21
        Me.Label9.Text = "【下段】"
        '
        'Label8
        '
        Me.Label8.AutoSize = True
        Me.Label8.ForeColor = System.Drawing.Color.Black
        Me.Label8.Location = New System.Drawing.Point(257, 21)
        Me.Label8.Name = "Label8"
        Me.Label8.Size = New System.Drawing.Size(41, 12)
        Me.Label8.TabIndex = 20
        Me.Label8.Text = "【上段】"
        '
        'namae
        '
        Me.namae.ImeMode = System.Windows.Forms.ImeMode.Hiragana
        Me.namae.Location = New System.Drawing.Point(98, 37)
        Me.namae.MaxLength = 10
        Me.namae.Name = "namae"
        Me.namae.Size = New System.Drawing.Size(144, 19)
        Me.namae.TabIndex = 1
        '
        'kozano
        '
        Me.kozano.ImeMode = System.Windows.Forms.ImeMode.NoControl
        Me.kozano.Location = New System.Drawing.Point(98, 86)
        Me.kozano.MaxLength = 7
        Me.kozano.Name = "kozano"
        Me.kozano.Size = New System.Drawing.Size(144, 19)
        Me.kozano.TabIndex = 3
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.ForeColor = System.Drawing.Color.Black
        Me.Label1.Location = New System.Drawing.Point(29, 89)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(53, 12)
        Me.Label1.TabIndex = 16
        Me.Label1.Text = "口座番号"
        '
        'myouji
        '
        Me.myouji.ImeMode = System.Windows.Forms.ImeMode.Hiragana
        Me.myouji.Location = New System.Drawing.Point(98, 18)
        Me.myouji.MaxLength = 10
        Me.myouji.Name = "myouji"
        Me.myouji.Size = New System.Drawing.Size(144, 19)
        Me.myouji.TabIndex = 0
        '
        'Label6
        '
        Me.Label6.AutoSize = True
        Me.Label6.ForeColor = System.Drawing.Color.Black
        Me.Label6.Location = New System.Drawing.Point(29, 21)
        Me.Label6.Name = "Label6"
        Me.Label6.Size = New System.Drawing.Size(53, 12)
        Me.Label6.TabIndex = 14
        Me.Label6.Text = "加入者名"
        '
        'TabPage3
        '
        Me.TabPage3.BackColor = System.Drawing.SystemColors.Control
        Me.TabPage3.Controls.Add(Me.yubinView)
        Me.TabPage3.Location = New System.Drawing.Point(4, 22)
        Me.TabPage3.Name = "TabPage3"
        Me.TabPage3.Padding = New System.Windows.Forms.Padding(3)
        Me.TabPage3.Size = New System.Drawing.Size(490, 268)
        Me.TabPage3.TabIndex = 2
        Me.TabPage3.Text = "払込データ"
        '
        'yubinView
        '
        Me.yubinView.Location = New System.Drawing.Point(6, 6)
        Me.yubinView.Name = "yubinView"
        Me.yubinView.Size = New System.Drawing.Size(273, 251)
        Me.yubinView.TabIndex = 48
        Me.yubinView.UseCompatibleStateImageBehavior = False
        '
        'TabPage4
        '
        Me.TabPage4.BackColor = System.Drawing.SystemColors.Control
        Me.TabPage4.Controls.Add(Me.kanriView)
        Me.TabPage4.Location = New System.Drawing.Point(4, 22)
        Me.TabPage4.Name = "TabPage4"
        Me.TabPage4.Padding = New System.Windows.Forms.Padding(3)
        Me.TabPage4.Size = New System.Drawing.Size(490, 268)
        Me.TabPage4.TabIndex = 3
        Me.TabPage4.Text = "宛名データ"
        '
        'kanriView
        '
        Me.kanriView.Location = New System.Drawing.Point(6, 6)
        Me.kanriView.Name = "kanriView"
        Me.kanriView.Size = New System.Drawing.Size(269, 252)
        Me.kanriView.TabIndex = 49
        Me.kanriView.UseCompatibleStateImageBehavior = False
        '
        'TabPage5
        '
        Me.TabPage5.BackColor = System.Drawing.SystemColors.Control
        Me.TabPage5.Controls.Add(Me.rirekiView)
        Me.TabPage5.Location = New System.Drawing.Point(4, 22)
        Me.TabPage5.Name = "TabPage5"
        Me.TabPage5.Padding = New System.Windows.Forms.Padding(3)
        Me.TabPage5.Size = New System.Drawing.Size(490, 268)
        Me.TabPage5.TabIndex = 4
        Me.TabPage5.Text = "払込送付履歴"
        '
        'rirekiView
        '
        Me.rirekiView.Location = New System.Drawing.Point(6, 6)
        Me.rirekiView.Name = "rirekiView"
        Me.rirekiView.Size = New System.Drawing.Size(269, 252)
        Me.rirekiView.TabIndex = 50
        Me.rirekiView.UseCompatibleStateImageBehavior = False
        '
        'btnSearch
        '
        Me.btnSearch.Location = New System.Drawing.Point(420, 22)
        Me.btnSearch.Name = "btnSearch"
        Me.btnSearch.Size = New System.Drawing.Size(61, 31)
        Me.btnSearch.TabIndex = 21
        Me.btnSearch.TabStop = False
        Me.btnSearch.Text = "住所検索"
        Me.btnSearch.UseVisualStyleBackColor = True
        '
        'chkKana
        '
        Me.chkKana.AutoSize = True
        Me.chkKana.Location = New System.Drawing.Point(177, 29)
        Me.chkKana.Name = "chkKana"
        Me.chkKana.Size = New System.Drawing.Size(124, 16)
        Me.chkKana.TabIndex = 52
        Me.chkKana.Text = "フリガナ順で並び替え"
        Me.chkKana.UseVisualStyleBackColor = True
        '
        'cmbKen
        '
        Me.cmbKen.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbKen.FormattingEnabled = True
        Me.cmbKen.Location = New System.Drawing.Point(71, 25)
        Me.cmbKen.Name = "cmbKen"
        Me.cmbKen.Size = New System.Drawing.Size(87, 20)
        Me.cmbKen.TabIndex = 51
        '
        'Label20
        '
        Me.Label20.AutoSize = True
        Me.Label20.ForeColor = System.Drawing.Color.Black
        Me.Label20.Location = New System.Drawing.Point(12, 31)
        Me.Label20.Name = "Label20"
        Me.Label20.Size = New System.Drawing.Size(53, 12)
        Me.Label20.TabIndex = 50
        Me.Label20.Text = "都道府県"
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.ForeColor = System.Drawing.Color.Black
        Me.Label2.Location = New System.Drawing.Point(14, 56)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(53, 12)
        Me.Label2.TabIndex = 16
        Me.Label2.Text = "口座番号"
        '
        'TextBox1
        '
        Me.TextBox1.ImeMode = System.Windows.Forms.ImeMode.Hiragana
        Me.TextBox1.Location = New System.Drawing.Point(84, 18)
        Me.TextBox1.MaxLength = 15
        Me.TextBox1.Name = "TextBox1"
        Me.TextBox1.Size = New System.Drawing.Size(144, 19)
        Me.TextBox1.TabIndex = 15
        '
        'Label7
        '
        Me.Label7.AutoSize = True
        Me.Label7.ForeColor = System.Drawing.Color.Black
        Me.Label7.Location = New System.Drawing.Point(14, 21)
        Me.Label7.Name = "Label7"
        Me.Label7.Size = New System.Drawing.Size(53, 12)
        Me.Label7.TabIndex = 14
        Me.Label7.Text = "加入者名"
        '
        'TextBox2
        '
        Me.TextBox2.ImeMode = System.Windows.Forms.ImeMode.Hiragana
        Me.TextBox2.Location = New System.Drawing.Point(95, 18)
        Me.TextBox2.MaxLength = 15
        Me.TextBox2.Name = "TextBox2"
        Me.TextBox2.Size = New System.Drawing.Size(170, 19)
        Me.TextBox2.TabIndex = 21
        '
        'Label14
        '
        Me.Label14.AutoSize = True
        Me.Label14.ForeColor = System.Drawing.Color.Black
        Me.Label14.Location = New System.Drawing.Point(22, 164)
        Me.Label14.Name = "Label14"
        Me.Label14.Size = New System.Drawing.Size(29, 12)
        Me.Label14.TabIndex = 20
        Me.Label14.Text = "金額"
        '
        'Label15
        '
        Me.Label15.AutoSize = True
        Me.Label15.ForeColor = System.Drawing.Color.Black
        Me.Label15.Location = New System.Drawing.Point(22, 134)
        Me.Label15.Name = "Label15"
        Me.Label15.Size = New System.Drawing.Size(53, 12)
        Me.Label15.TabIndex = 19
        Me.Label15.Text = "電話番号"
        '
        'Label16
        '
        Me.Label16.AutoSize = True
        Me.Label16.ForeColor = System.Drawing.Color.Black
        Me.Label16.Location = New System.Drawing.Point(22, 105)
        Me.Label16.Name = "Label16"
        Me.Label16.Size = New System.Drawing.Size(41, 12)
        Me.Label16.TabIndex = 18
        Me.Label16.Text = "住所②"
        '
        'Label17
        '
        Me.Label17.AutoSize = True
        Me.Label17.ForeColor = System.Drawing.Color.Black
        Me.Label17.Location = New System.Drawing.Point(22, 76)
        Me.Label17.Name = "Label17"
        Me.Label17.Size = New System.Drawing.Size(41, 12)
        Me.Label17.TabIndex = 17
        Me.Label17.Text = "住所①"
        '
        'Label18
        '
        Me.Label18.AutoSize = True
        Me.Label18.ForeColor = System.Drawing.Color.Black
        Me.Label18.Location = New System.Drawing.Point(22, 46)
        Me.Label18.Name = "Label18"
        Me.Label18.Size = New System.Drawing.Size(53, 12)
        Me.Label18.TabIndex = 16
        Me.Label18.Text = "郵便番号"
        '
        'Label19
        '
        Me.Label19.AutoSize = True
        Me.Label19.ForeColor = System.Drawing.Color.Black
        Me.Label19.Location = New System.Drawing.Point(22, 21)
        Me.Label19.Name = "Label19"
        Me.Label19.Size = New System.Drawing.Size(53, 12)
        Me.Label19.TabIndex = 15
        Me.Label19.Text = "依頼人名"
        '
        'StatusStrip
        '
        Me.StatusStrip.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.ToolStripStatusLabelDate, Me.ToolStripStatusLabelOp, Me.ToolStripStatusLimit, Me.ToolStripProgressBar})
        Me.StatusStrip.Location = New System.Drawing.Point(0, 357)
        Me.StatusStrip.Name = "StatusStrip"
        Me.StatusStrip.Size = New System.Drawing.Size(518, 23)
        Me.StatusStrip.TabIndex = 49
        Me.StatusStrip.Text = "StatusStrip1"
        '
        'ToolStripStatusLabelDate
        '
        Me.ToolStripStatusLabelDate.BorderSides = System.Windows.Forms.ToolStripStatusLabelBorderSides.Right
        Me.ToolStripStatusLabelDate.Name = "ToolStripStatusLabelDate"
        Me.ToolStripStatusLabelDate.Size = New System.Drawing.Size(4, 18)
        '
        'ToolStripStatusLabelOp
        '
        Me.ToolStripStatusLabelOp.Name = "ToolStripStatusLabelOp"
        Me.ToolStripStatusLabelOp.Size = New System.Drawing.Size(0, 18)
        '
        'ToolStripStatusLimit
        '
        Me.ToolStripStatusLimit.Name = "ToolStripStatusLimit"
        Me.ToolStripStatusLimit.Size = New System.Drawing.Size(136, 18)
        Me.ToolStripStatusLimit.Text = "ToolStripStatusLabel1"
        '
        'ToolStripProgressBar
        '
        Me.ToolStripProgressBar.Name = "ToolStripProgressBar"
        Me.ToolStripProgressBar.Size = New System.Drawing.Size(100, 17)
        Me.ToolStripProgressBar.Visible = False
        '
        'cmbkana
        '
        Me.cmbkana.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbkana.FormattingEnabled = True
        Me.cmbkana.Location = New System.Drawing.Point(307, 25)
        Me.cmbkana.Name = "cmbkana"
        Me.cmbkana.Size = New System.Drawing.Size(87, 20)
        Me.cmbkana.TabIndex = 53
        '
        'Label24
        '
        Me.Label24.AutoSize = True
        Me.Label24.ForeColor = System.Drawing.Color.Black
        Me.Label24.Location = New System.Drawing.Point(14, 158)
        Me.Label24.Name = "Label24"
        Me.Label24.Size = New System.Drawing.Size(41, 12)
        Me.Label24.TabIndex = 25
        Me.Label24.Text = "住所①"
        '
        'TextBox3
        '
        Me.TextBox3.ImeMode = System.Windows.Forms.ImeMode.NoControl
        Me.TextBox3.Location = New System.Drawing.Point(84, 126)
        Me.TextBox3.MaxLength = 6
        Me.TextBox3.Name = "TextBox3"
        Me.TextBox3.Size = New System.Drawing.Size(84, 19)
        Me.TextBox3.TabIndex = 24
        '
        'Label25
        '
        Me.Label25.AutoSize = True
        Me.Label25.ForeColor = System.Drawing.Color.Black
        Me.Label25.Location = New System.Drawing.Point(14, 129)
        Me.Label25.Name = "Label25"
        Me.Label25.Size = New System.Drawing.Size(53, 12)
        Me.Label25.TabIndex = 23
        Me.Label25.Text = "郵便番号"
        '
        'TextBox4
        '
        Me.TextBox4.ImeMode = System.Windows.Forms.ImeMode.NoControl
        Me.TextBox4.Location = New System.Drawing.Point(84, 65)
        Me.TextBox4.MaxLength = 6
        Me.TextBox4.Name = "TextBox4"
        Me.TextBox4.Size = New System.Drawing.Size(84, 19)
        Me.TextBox4.TabIndex = 2
        '
        'Label26
        '
        Me.Label26.AutoSize = True
        Me.Label26.ForeColor = System.Drawing.Color.Black
        Me.Label26.Location = New System.Drawing.Point(14, 68)
        Me.Label26.Name = "Label26"
        Me.Label26.Size = New System.Drawing.Size(53, 12)
        Me.Label26.TabIndex = 22
        Me.Label26.Text = "口座記号"
        '
        'Label27
        '
        Me.Label27.AutoSize = True
        Me.Label27.ForeColor = System.Drawing.Color.Black
        Me.Label27.Location = New System.Drawing.Point(234, 40)
        Me.Label27.Name = "Label27"
        Me.Label27.Size = New System.Drawing.Size(41, 12)
        Me.Label27.TabIndex = 21
        Me.Label27.Text = "【下段】"
        '
        'Label28
        '
        Me.Label28.AutoSize = True
        Me.Label28.ForeColor = System.Drawing.Color.Black
        Me.Label28.Location = New System.Drawing.Point(234, 21)
        Me.Label28.Name = "Label28"
        Me.Label28.Size = New System.Drawing.Size(41, 12)
        Me.Label28.TabIndex = 20
        Me.Label28.Text = "【上段】"
        '
        'TextBox5
        '
        Me.TextBox5.ImeMode = System.Windows.Forms.ImeMode.Hiragana
        Me.TextBox5.Location = New System.Drawing.Point(84, 37)
        Me.TextBox5.MaxLength = 10
        Me.TextBox5.Name = "TextBox5"
        Me.TextBox5.Size = New System.Drawing.Size(144, 19)
        Me.TextBox5.TabIndex = 1
        '
        'Button1
        '
        Me.Button1.Location = New System.Drawing.Point(16, 229)
        Me.Button1.Name = "Button1"
        Me.Button1.Size = New System.Drawing.Size(104, 33)
        Me.Button1.TabIndex = 4
        Me.Button1.Text = "保存"
        Me.Button1.UseVisualStyleBackColor = True
        '
        'TextBox6
        '
        Me.TextBox6.ImeMode = System.Windows.Forms.ImeMode.NoControl
        Me.TextBox6.Location = New System.Drawing.Point(84, 90)
        Me.TextBox6.MaxLength = 7
        Me.TextBox6.Name = "TextBox6"
        Me.TextBox6.Size = New System.Drawing.Size(144, 19)
        Me.TextBox6.TabIndex = 3
        '
        'Label29
        '
        Me.Label29.AutoSize = True
        Me.Label29.ForeColor = System.Drawing.Color.Black
        Me.Label29.Location = New System.Drawing.Point(14, 93)
        Me.Label29.Name = "Label29"
        Me.Label29.Size = New System.Drawing.Size(53, 12)
        Me.Label29.TabIndex = 16
        Me.Label29.Text = "口座番号"
        '
        'TextBox7
        '
        Me.TextBox7.ImeMode = System.Windows.Forms.ImeMode.Hiragana
        Me.TextBox7.Location = New System.Drawing.Point(84, 18)
        Me.TextBox7.MaxLength = 10
        Me.TextBox7.Name = "TextBox7"
        Me.TextBox7.Size = New System.Drawing.Size(144, 19)
        Me.TextBox7.TabIndex = 0
        '
        'Label30
        '
        Me.Label30.AutoSize = True
        Me.Label30.ForeColor = System.Drawing.Color.Black
        Me.Label30.Location = New System.Drawing.Point(14, 21)
        Me.Label30.Name = "Label30"
        Me.Label30.Size = New System.Drawing.Size(53, 12)
        Me.Label30.TabIndex = 14
        Me.Label30.Text = "加入者名"
        '
        'Label31
        '
        Me.Label31.AutoSize = True
        Me.Label31.ForeColor = System.Drawing.Color.Black
        Me.Label31.Location = New System.Drawing.Point(14, 158)
        Me.Label31.Name = "Label31"
        Me.Label31.Size = New System.Drawing.Size(41, 12)
        Me.Label31.TabIndex = 25
        Me.Label31.Text = "住所①"
        '
        'TextBox8
        '
        Me.TextBox8.ImeMode = System.Windows.Forms.ImeMode.NoControl
        Me.TextBox8.Location = New System.Drawing.Point(84, 126)
        Me.TextBox8.MaxLength = 6
        Me.TextBox8.Name = "TextBox8"
        Me.TextBox8.Size = New System.Drawing.Size(84, 19)
        Me.TextBox8.TabIndex = 24
        '
        'Label32
        '
        Me.Label32.AutoSize = True
        Me.Label32.ForeColor = System.Drawing.Color.Black
        Me.Label32.Location = New System.Drawing.Point(14, 129)
        Me.Label32.Name = "Label32"
        Me.Label32.Size = New System.Drawing.Size(53, 12)
        Me.Label32.TabIndex = 23
        Me.Label32.Text = "郵便番号"
        '
        'TextBox9
        '
        Me.TextBox9.ImeMode = System.Windows.Forms.ImeMode.NoControl
        Me.TextBox9.Location = New System.Drawing.Point(84, 65)
        Me.TextBox9.MaxLength = 6
        Me.TextBox9.Name = "TextBox9"
        Me.TextBox9.Size = New System.Drawing.Size(84, 19)
        Me.TextBox9.TabIndex = 2
        '
        'Label33
        '
        Me.Label33.AutoSize = True
        Me.Label33.ForeColor = System.Drawing.Color.Black
        Me.Label33.Location = New System.Drawing.Point(14, 68)
        Me.Label33.Name = "Label33"
        Me.Label33.Size = New System.Drawing.Size(53, 12)
        Me.Label33.TabIndex = 22
        Me.Label33.Text = "口座記号"
        '
        'Label34
        '
        Me.Label34.AutoSize = True
        Me.Label34.ForeColor = System.Drawing.Color.Black
        Me.Label34.Location = New System.Drawing.Point(234, 40)
        Me.Label34.Name = "Label34"
        Me.Label34.Size = New System.Drawing.Size(41, 12)
        Me.Label34.TabIndex = 21
        Me.Label34.Text = "【下段】"
        '
        'Label35
        '
        Me.Label35.AutoSize = True
        Me.Label35.ForeColor = System.Drawing.Color.Black
        Me.Label35.Location = New System.Drawing.Point(234, 21)
        Me.Label35.Name = "Label35"
        Me.Label35.Size = New System.Drawing.Size(41, 12)
        Me.Label35.TabIndex = 20
        Me.Label35.Text = "【上段】"
        '
        'TextBox10
        '
        Me.TextBox10.ImeMode = System.Windows.Forms.ImeMode.Hiragana
        Me.TextBox10.Location = New System.Drawing.Point(84, 37)
        Me.TextBox10.MaxLength = 10
        Me.TextBox10.Name = "TextBox10"
        Me.TextBox10.Size = New System.Drawing.Size(144, 19)
        Me.TextBox10.TabIndex = 1
        '
        'Button2
        '
        Me.Button2.Location = New System.Drawing.Point(16, 229)
        Me.Button2.Name = "Button2"
        Me.Button2.Size = New System.Drawing.Size(104, 33)
        Me.Button2.TabIndex = 4
        Me.Button2.Text = "保存"
        Me.Button2.UseVisualStyleBackColor = True
        '
        'TextBox11
        '
        Me.TextBox11.ImeMode = System.Windows.Forms.ImeMode.NoControl
        Me.TextBox11.Location = New System.Drawing.Point(84, 90)
        Me.TextBox11.MaxLength = 7
        Me.TextBox11.Name = "TextBox11"
        Me.TextBox11.Size = New System.Drawing.Size(144, 19)
        Me.TextBox11.TabIndex = 3
        '
        'Label36
        '
        Me.Label36.AutoSize = True
        Me.Label36.ForeColor = System.Drawing.Color.Black
        Me.Label36.Location = New System.Drawing.Point(14, 93)
        Me.Label36.Name = "Label36"
        Me.Label36.Size = New System.Drawing.Size(53, 12)
        Me.Label36.TabIndex = 16
        Me.Label36.Text = "口座番号"
        '
        'TextBox12
        '
        Me.TextBox12.ImeMode = System.Windows.Forms.ImeMode.Hiragana
        Me.TextBox12.Location = New System.Drawing.Point(84, 18)
        Me.TextBox12.MaxLength = 10
        Me.TextBox12.Name = "TextBox12"
        Me.TextBox12.Size = New System.Drawing.Size(144, 19)
        Me.TextBox12.TabIndex = 0
        '
        'Label37
        '
        Me.Label37.AutoSize = True
        Me.Label37.ForeColor = System.Drawing.Color.Black
        Me.Label37.Location = New System.Drawing.Point(14, 21)
        Me.Label37.Name = "Label37"
        Me.Label37.Size = New System.Drawing.Size(53, 12)
        Me.Label37.TabIndex = 14
        Me.Label37.Text = "加入者名"
        '
        'frmpayMent
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 12.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(518, 380)
        Me.Controls.Add(Me.cmbkana)
        Me.Controls.Add(Me.chkKana)
        Me.Controls.Add(Me.StatusStrip)
        Me.Controls.Add(Me.cmbKen)
        Me.Controls.Add(Me.btnSearch)
        Me.Controls.Add(Me.yubinTab)
        Me.Controls.Add(Me.Label20)
        Me.Controls.Add(Me.ToolStrip)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "frmpayMent"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.yubinTab.ResumeLayout(False)
        Me.TabPage1.ResumeLayout(False)
        Me.TabPage1.PerformLayout()
        Me.GroupBox1.ResumeLayout(False)
        Me.GroupBox1.PerformLayout()
        Me.TabPage2.ResumeLayout(False)
        Me.TabPage2.PerformLayout()
        Me.TabPage3.ResumeLayout(False)
        Me.TabPage4.ResumeLayout(False)
        Me.TabPage5.ResumeLayout(False)
        Me.StatusStrip.ResumeLayout(False)
        Me.StatusStrip.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
End Class
End Namespace
