using System.Drawing;
using System.Windows.Forms;
using DevExpress.XtraEditors;
using DevExpress.XtraGrid.Columns;

namespace payment
{
    partial class ReturnsPay
    {
        /// <summary>
        /// 退款窗口布局：左侧为金额与退款明细（gridControl1，按钮列撤销、修改），右侧为原单可退支付方式（gridControl2，按钮列退款）与操作按钮。
        /// </summary>
        private void InitializeComponent()
        {
            this.panel1 = new Panel();
            this.tableLayoutPanel1 = new TableLayoutPanel();
            this.label1 = new Label();
            this.label1_change = new Label();
            this.label10 = new Label();
            this.label7 = new Label();
            this.label4 = new Label();
            this.label2 = new Label();
            this.label_paid = new Label();
            this.label_stillPay = new Label();
            this.label8 = new Label();
            this.label6 = new Label();
            this.label11 = new Label();
            this.label9 = new Label();
            this.label3 = new Label();
            this.label5 = new Label();
            this.gridControl1 = new DevExpress.XtraGrid.GridControl();
            this.gridView1 = new DevExpress.XtraGrid.Views.Grid.GridView();
            this.gridColumn1 = new GridColumn();
            this.gridColumn2 = new GridColumn();
            this.gridColumn3 = new GridColumn();
            this.gridColumn4 = new GridColumn();
            this.gridControl2 = new DevExpress.XtraGrid.GridControl();
            this.gridView2 = new DevExpress.XtraGrid.Views.Grid.GridView();
            this.gridColumn5 = new GridColumn();
            this.gridColumn6 = new GridColumn();
            this.gridColumn7 = new GridColumn();
            this.gridColumn8 = new GridColumn();
            this.repositoryItemButtonEdit1 = new DevExpress.XtraEditors.Repository.RepositoryItemButtonEdit();
            this.repositoryItemButtonEdit2 = new DevExpress.XtraEditors.Repository.RepositoryItemButtonEdit();
            this.repositoryItemMemoEdit1 = new DevExpress.XtraEditors.Repository.RepositoryItemMemoEdit();
            this.takeUpBtn = new SimpleButton();
            this.channelTabPanel = new Panel();
            this.simpleButton_confirm = new SimpleButton();
            this.simpleButton_return = new SimpleButton();
            this.simpleButton_UP = new SimpleButton();
            this.simpleButton_DOWN = new SimpleButton();
            Font amount = new Font("SimSun", 16f, FontStyle.Bold);

            // 左侧：标题、金额、已退明细
            this.panel1.Dock = DockStyle.Left;
            this.panel1.Width = 420;
            this.label1.Dock = DockStyle.Top;
            this.label1.Height = 40;
            this.label1.Font = amount;
            this.label1.Text = "退 款";
            this.label1.TextAlign = ContentAlignment.MiddleCenter;
            this.tableLayoutPanel1.Dock = DockStyle.Top;
            this.tableLayoutPanel1.Height = 200;
            this.tableLayoutPanel1.ColumnCount = 2;
            this.tableLayoutPanel1.RowCount = 5;
            Pay.AddRow(this.tableLayoutPanel1, 0, this.label2, "应退金额", this.label4, amount);
            Pay.AddRow(this.tableLayoutPanel1, 1, this.label7, "已退金额", this.label_paid, amount);
            Pay.AddRow(this.tableLayoutPanel1, 2, this.label5, "还需退款", this.label_stillPay, amount);
            Pay.AddRow(this.tableLayoutPanel1, 3, this.label10, "找    零", this.label1_change, amount);
            Pay.AddRow(this.tableLayoutPanel1, 4, this.label11, "原单应付", this.label6, amount);
            this.label4.Paint += new PaintEventHandler(this.label4_Paint);
            this.label_paid.Paint += new PaintEventHandler(this.label_paid_Paint);
            this.label_stillPay.Paint += new PaintEventHandler(this.label_stillPay_Paint);
            this.label1_change.Paint += new PaintEventHandler(this.label1_change_Paint);
            this.label6.Paint += new PaintEventHandler(this.label6_Paint);

            SetColumn(this.gridColumn1, "序号", "payItemIndex", 0);
            SetColumn(this.gridColumn2, "退款方式", "payMethod", 1);
            SetColumn(this.gridColumn3, "金额", "maxAmount", 2);
            this.gridColumn3.SummaryItem.SummaryType = DevExpress.Data.SummaryItemType.Sum;
            SetColumn(this.gridColumn4, "操作", "", 3);
            this.repositoryItemButtonEdit1.Buttons.AddRange(new DevExpress.XtraEditors.Controls.EditorButton[] { new DevExpress.XtraEditors.Controls.EditorButton("撤销"), new DevExpress.XtraEditors.Controls.EditorButton("修改") });
            this.repositoryItemButtonEdit1.ButtonClick += new DevExpress.XtraEditors.Controls.ButtonPressedEventHandler(this.repositoryItemButtonEdit1_ButtonClick);
            this.gridColumn4.ColumnEdit = this.repositoryItemButtonEdit1;
            this.gridView1.Columns.AddRange(new GridColumn[] { this.gridColumn1, this.gridColumn2, this.gridColumn3, this.gridColumn4 });
            this.gridControl1.MainView = this.gridView1;
            this.gridControl1.Dock = DockStyle.Fill;
            this.panel1.Controls.AddRange(new Control[] { this.gridControl1, this.tableLayoutPanel1, this.label1 });

            // 右侧：原单可退支付方式（gridView2，按钮列“退款”）
            this.channelTabPanel.Dock = DockStyle.Fill;
            SetColumn(this.gridColumn5, "序号", "payTypeIndex", 0);
            SetColumn(this.gridColumn6, "支付方式", "descriptionExt", 1);
            this.gridColumn6.ColumnEdit = this.repositoryItemMemoEdit1;
            SetColumn(this.gridColumn7, "可退金额", "returnAmount", 2);
            SetColumn(this.gridColumn8, "退款", "", 3);
            this.repositoryItemButtonEdit2.Buttons.AddRange(new DevExpress.XtraEditors.Controls.EditorButton[] { new DevExpress.XtraEditors.Controls.EditorButton("退款") });
            this.repositoryItemButtonEdit2.ButtonClick += new DevExpress.XtraEditors.Controls.ButtonPressedEventHandler(this.repositoryItemButtonEdit2_ButtonClick);
            this.gridColumn8.ColumnEdit = this.repositoryItemButtonEdit2;
            this.gridView2.Columns.AddRange(new GridColumn[] { this.gridColumn5, this.gridColumn6, this.gridColumn7, this.gridColumn8 });
            this.gridControl2.MainView = this.gridView2;
            this.gridControl2.Dock = DockStyle.Fill;
            this.label9.Dock = DockStyle.Top;
            this.label3.Dock = DockStyle.Top;
            this.label8.Dock = DockStyle.Top;
            this.label8.Height = 30;
            Panel actions = new Panel();
            actions.Dock = DockStyle.Bottom;
            actions.Height = 64;
            Pay.SetButton(this.simpleButton_UP, "上一页", this.simpleButton_UP_Click);
            Pay.SetButton(this.simpleButton_DOWN, "下一页", this.simpleButton_DOWN_Click);
            Pay.SetButton(this.simpleButton_return, "返 回", this.simpleButton_return_Click);
            Pay.SetButton(this.simpleButton_confirm, "确 认", this.simpleButton_confirm_Click);
            actions.Controls.AddRange(new Control[] { this.simpleButton_confirm, this.simpleButton_return, this.simpleButton_DOWN, this.simpleButton_UP });
            this.channelTabPanel.Controls.AddRange(new Control[] { this.gridControl2, this.label8, this.label3, this.label9, actions });

            this.ClientSize = new Size(1024, 640);
            this.Controls.Add(this.channelTabPanel);
            this.Controls.Add(this.panel1);
            this.FormBorderStyle = FormBorderStyle.None;
            this.StartPosition = FormStartPosition.CenterScreen;
            this.Text = "退款";
            this.Load += new System.EventHandler(this.Pay_Load);
            this.Resize += new System.EventHandler(this.Pay_Resize);
        }

        private static void SetColumn(GridColumn column, string caption, string fieldName, int index)
        {
            column.Caption = caption;
            column.FieldName = fieldName;
            column.VisibleIndex = index;
        }
    }
}
