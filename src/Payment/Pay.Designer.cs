using System.Drawing;
using System.Windows.Forms;
using DevExpress.XtraEditors;
using DevExpress.XtraGrid.Columns;
using PosCommons.UI;

namespace payment
{
    partial class Pay
    {
        /// <summary>
        /// 支付窗口布局：左侧为金额与已付明细（gridControl1），右侧为支付类别页签、支付方式按钮与操作按钮。
        /// </summary>
        private void InitializeComponent()
        {
            this.panel1 = new Panel();
            this.tableLayoutPanel1 = new TableLayoutPanel();
            this.label1 = new Label();
            this.panel2 = new Panel();
            this.label1_change = new Label();
            this.label13 = new Label();
            this.label10 = new Label();
            this.label7 = new Label();
            this.label4 = new Label();
            this.label2 = new Label();
            this.label_paid = new Label();
            this.label8 = new Label();
            this.label_stillPay = new Label();
            this.label9 = new Label();
            this.label3 = new Label();
            this.gridControl1 = new DevExpress.XtraGrid.GridControl();
            this.gridView1 = new DevExpress.XtraGrid.Views.Grid.GridView();
            this.gridColumn1 = new GridColumn();
            this.gridColumn2 = new GridColumn();
            this.gridColumn3 = new GridColumn();
            this.gridColumn4 = new GridColumn();
            this.tableLayoutPanel2 = new TableLayoutPanel();
            this.panel3_promoInfo = new Panel();
            this.listBox_promoInfo = new ListBox();
            this.label5 = new Label();
            this.label6 = new Label();
            this.button1 = new Button();
            this.button2 = new Button();
            this.takeUpBtn = new SimpleButton();
            this.storeChannelPanel = new Panel();
            this.simpleButton_confirm = new SimpleButton();
            this.proBtnPan1 = new ProBtnPan();
            this.simpleButton_return = new SimpleButton();
            this.simpleButton_allClear = new SimpleButton();
            this.simpleButton_oneClear = new SimpleButton();
            this.upDownButton2 = new UpDownButton();
            this.tableLayoutPanel3 = new TableLayoutPanel();
            this.channelTabPanel = new Panel();
            this.categoryBtn1 = new SoundButton();
            this.categoryBtn2 = new SoundButton();
            this.categoryBtn3 = new SoundButton();
            this.categoryBtn4 = new SoundButton();
            Font amount = new Font("SimSun", 16f, FontStyle.Bold);

            // 左侧：标题、金额、已付明细、促销信息
            this.panel1.Dock = DockStyle.Left;
            this.panel1.Width = 420;
            this.label1.Dock = DockStyle.Top;
            this.label1.Height = 40;
            this.label1.Font = amount;
            this.label1.Text = "支 付";
            this.label1.TextAlign = ContentAlignment.MiddleCenter;
            this.tableLayoutPanel1.Dock = DockStyle.Top;
            this.tableLayoutPanel1.Height = 160;
            this.tableLayoutPanel1.ColumnCount = 2;
            this.tableLayoutPanel1.RowCount = 4;
            AddRow(this.tableLayoutPanel1, 0, this.label2, "应付金额", this.label4, amount);
            AddRow(this.tableLayoutPanel1, 1, this.label7, "已付金额", this.label_paid, amount);
            AddRow(this.tableLayoutPanel1, 2, this.label3, "还需支付", this.label_stillPay, amount);
            AddRow(this.tableLayoutPanel1, 3, this.label10, "找    零", this.label1_change, amount);
            this.label4.Paint += new PaintEventHandler(this.label4_Paint);
            this.label_paid.Paint += new PaintEventHandler(this.label_paid_Paint);
            this.label_stillPay.Paint += new PaintEventHandler(this.label_stillPay_Paint);
            this.label1_change.Paint += new PaintEventHandler(this.label1_change_Paint);

            this.gridColumn1.Caption = "序号";
            this.gridColumn1.FieldName = "payItemIndex";
            this.gridColumn1.VisibleIndex = 0;
            this.gridColumn2.Caption = "支付方式";
            this.gridColumn2.FieldName = "payMethod";
            this.gridColumn2.VisibleIndex = 1;
            this.gridColumn3.Caption = "金额";
            this.gridColumn3.FieldName = "maxAmount";
            this.gridColumn3.VisibleIndex = 2;
            this.gridColumn3.SummaryItem.SummaryType = DevExpress.Data.SummaryItemType.Sum;
            this.gridColumn4.Caption = "备注";
            this.gridColumn4.FieldName = "payNote";
            this.gridColumn4.VisibleIndex = 3;
            this.gridView1.Columns.AddRange(new GridColumn[] { this.gridColumn1, this.gridColumn2, this.gridColumn3, this.gridColumn4 });
            this.gridControl1.MainView = this.gridView1;
            this.gridControl1.Dock = DockStyle.Fill;

            this.panel2.Dock = DockStyle.Bottom;
            this.panel2.Height = 150;
            this.label13.Dock = DockStyle.Top;
            this.label13.Text = "促销信息";
            this.panel3_promoInfo.Dock = DockStyle.Fill;
            this.listBox_promoInfo.Dock = DockStyle.Fill;
            this.panel3_promoInfo.Controls.Add(this.listBox_promoInfo);
            this.label5.Dock = DockStyle.Bottom;
            this.label6.Dock = DockStyle.Bottom;
            this.label8.Dock = DockStyle.Bottom;
            this.label8.Text = "0.00";
            this.button1.Text = "上一页";
            this.button1.Dock = DockStyle.Left;
            this.button1.Click += new System.EventHandler(this.button1_Click);
            this.button2.Text = "下一页";
            this.button2.Dock = DockStyle.Right;
            this.button2.Click += new System.EventHandler(this.button2_Click);
            this.tableLayoutPanel2.Dock = DockStyle.Bottom;
            this.tableLayoutPanel2.Height = 36;
            this.tableLayoutPanel2.ColumnCount = 2;
            this.tableLayoutPanel2.Controls.Add(this.button1);
            this.tableLayoutPanel2.Controls.Add(this.button2);
            this.panel2.Controls.AddRange(new Control[] { this.panel3_promoInfo, this.label13, this.label8, this.label5, this.label6, this.tableLayoutPanel2 });
            this.panel1.Controls.AddRange(new Control[] { this.gridControl1, this.panel2, this.tableLayoutPanel1, this.label1 });

            // 右侧：类别页签、支付方式按钮、操作按钮
            this.storeChannelPanel.Dock = DockStyle.Fill;
            this.channelTabPanel.Dock = DockStyle.Top;
            this.channelTabPanel.Height = 56;
            this.tableLayoutPanel3.Dock = DockStyle.Fill;
            this.tableLayoutPanel3.ColumnCount = 5;
            this.tableLayoutPanel3.Controls.AddRange(new Control[] { this.categoryBtn1, this.categoryBtn2, this.categoryBtn3, this.categoryBtn4, this.upDownButton2 });
            this.tableLayoutPanel3.RowStyles.Add(new RowStyle(SizeType.Percent, 100f));
            foreach (Control c in this.tableLayoutPanel3.Controls)
            {
                c.Dock = DockStyle.Fill;
                this.tableLayoutPanel3.ColumnStyles.Add(new ColumnStyle(SizeType.Percent, 20f));
            }
            this.upDownButton2.Load += new System.EventHandler(this.upDownButton2_Load);
            this.channelTabPanel.Controls.Add(this.tableLayoutPanel3);
            this.proBtnPan1.Dock = DockStyle.Fill;
            this.label9.Dock = DockStyle.Top;
            Panel actions = new Panel();
            actions.Dock = DockStyle.Bottom;
            actions.Height = 64;
            SetButton(this.simpleButton_oneClear, "清除单行", this.simpleButton_oneClear_Click);
            SetButton(this.simpleButton_allClear, "全部清除", this.simpleButton_allClear_Click);
            SetButton(this.simpleButton_return, "返 回", this.simpleButton_return_Click);
            SetButton(this.simpleButton_confirm, "确 认", this.simpleButton_confirm_Click);
            actions.Controls.AddRange(new Control[] { this.simpleButton_confirm, this.simpleButton_return, this.simpleButton_allClear, this.simpleButton_oneClear });
            this.storeChannelPanel.Controls.AddRange(new Control[] { this.proBtnPan1, this.label9, this.channelTabPanel, actions });

            this.ClientSize = new Size(1024, 640);
            this.Controls.Add(this.storeChannelPanel);
            this.Controls.Add(this.panel1);
            this.FormBorderStyle = FormBorderStyle.None;
            this.StartPosition = FormStartPosition.CenterScreen;
            this.Text = "支付";
            this.Load += new System.EventHandler(this.Pay_Load);
            this.Resize += new System.EventHandler(this.Pay_Resize);
        }

        internal static void AddRow(TableLayoutPanel table, int row, Label caption, string text, Label value, Font font)
        {
            caption.Text = text;
            caption.Font = font;
            caption.Dock = value.Dock = DockStyle.Fill;
            value.Font = font;
            value.Text = "0.00";
            value.TextAlign = ContentAlignment.MiddleRight;
            table.RowStyles.Add(new RowStyle(SizeType.Percent, 100f / table.RowCount));
            table.Controls.Add(caption, 0, row);
            table.Controls.Add(value, 1, row);
        }

        internal static void SetButton(SimpleButton button, string text, System.EventHandler click)
        {
            button.Text = text;
            button.Dock = DockStyle.Right;
            button.Width = 110;
            if (click != null) button.Click += click;
        }
    }
}
