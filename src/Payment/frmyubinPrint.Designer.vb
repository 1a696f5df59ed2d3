Namespace payMent
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmyubinPrint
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
        Me.lblCnt = New System.Windows.Forms.Label
        Me.printView = New System.Windows.Forms.ListView
        Me.colName = New System.Windows.Forms.ColumnHeader
        Me.colZip = New System.Windows.Forms.ColumnHeader
        Me.colAdr = New System.Windows.Forms.ColumnHeader
        Me.colAmount = New System.Windows.Forms.ColumnHeader
        Me.btnPreview = New System.Windows.Forms.Button
        Me.btnPrint = New System.Windows.Forms.Button
        Me.btnEnd = New System.Windows.Forms.Button
        Me.SuspendLayout()
        '
        'lblCnt
        '
        Me.lblCnt.Location = New System.Drawing.Point(12, 10)
        Me.lblCnt.Name = "lblCnt"
        Me.lblCnt.Size = New System.Drawing.Size(400, 20)
        Me.lblCnt.TabIndex = 0
        '
        'printView
        '
        Me.printView.Columns.AddRange(New System.Windows.Forms.ColumnHeader() {Me.colName, Me.colZip, Me.colAdr, Me.colAmount})
        Me.printView.FullRowSelect = True
        Me.printView.Location = New System.Drawing.Point(12, 34)
        Me.printView.Name = "printView"
        Me.printView.Size = New System.Drawing.Size(536, 250)
        Me.printView.TabIndex = 1
        Me.printView.UseCompatibleStateImageBehavior = False
        Me.printView.View = System.Windows.Forms.View.Details
        '
        'colName
        '
        Me.colName.Text = "依頼人名"
        Me.colName.Width = 130
        '
        'colZip
        '
        Me.colZip.Text = "郵便番号"
        Me.colZip.Width = 70
        '
        'colAdr
        '
        Me.colAdr.Text = "住所"
        Me.colAdr.Width = 240
        '
        'colAmount
        '
        Me.colAmount.Text = "金額"
        Me.colAmount.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        Me.colAmount.Width = 80
        '
        'btnPreview
        '
        Me.btnPreview.Location = New System.Drawing.Point(260, 294)
        Me.btnPreview.Name = "btnPreview"
        Me.btnPreview.Size = New System.Drawing.Size(92, 26)
        Me.btnPreview.TabIndex = 2
        Me.btnPreview.Text = "プレビュー(&V)"
        Me.btnPreview.UseVisualStyleBackColor = True
        '
        'btnPrint
        '
        Me.btnPrint.Location = New System.Drawing.Point(358, 294)
        Me.btnPrint.Name = "btnPrint"
        Me.btnPrint.Size = New System.Drawing.Size(92, 26)
        Me.btnPrint.TabIndex = 3
        Me.btnPrint.Text = "印刷(&P)"
        Me.btnPrint.UseVisualStyleBackColor = True
        '
        'btnEnd
        '
        Me.btnEnd.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.btnEnd.Location = New System.Drawing.Point(456, 294)
        Me.btnEnd.Name = "btnEnd"
        Me.btnEnd.Size = New System.Drawing.Size(92, 26)
        Me.btnEnd.TabIndex = 4
        Me.btnEnd.Text = "閉じる(&E)"
        Me.btnEnd.UseVisualStyleBackColor = True
        '
        'frmyubinPrint
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 12.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.CancelButton = Me.btnEnd
        Me.ClientSize = New System.Drawing.Size(560, 330)
        Me.Controls.Add(Me.btnEnd)
        Me.Controls.Add(Me.btnPrint)
        Me.Controls.Add(Me.btnPreview)
        Me.Controls.Add(Me.printView)
        Me.Controls.Add(Me.lblCnt)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.MaximizeBox = False
        Me.Name = "frmyubinPrint"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "払込取扱票印刷"
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents lblCnt As System.Windows.Forms.Label
    Friend WithEvents printView As System.Windows.Forms.ListView
    Friend WithEvents colName As System.Windows.Forms.ColumnHeader
    Friend WithEvents colZip As System.Windows.Forms.ColumnHeader
    Friend WithEvents colAdr As System.Windows.Forms.ColumnHeader
    Friend WithEvents colAmount As System.Windows.Forms.ColumnHeader
    Friend WithEvents btnPreview As System.Windows.Forms.Button
    Friend WithEvents btnPrint As System.Windows.Forms.Button
    Friend WithEvents btnEnd As System.Windows.Forms.Button
End Class
End Namespace
