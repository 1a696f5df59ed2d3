using System;
using System.Collections.Generic;
using System.Drawing;
using System.Windows.Forms;
using PosCommons.Model.ProductModel;

namespace payment
{
    /// <summary>
    /// 扫码支付窗口：收银员扫描顾客的付款码（textBox_payCode）或会员码（textBox_MemberPayCode）。
    /// Pay 与 PayMethod 打开它，设置支付方式、金额与商品后以模态显示。
    /// </summary>
    public class Payment : PosCommons.Moudule.BaseForm
    {
        public Label label_pay;
        public Label label1;
        public TextBox textBox_payCode;
        public TextBox textBox_MemberPayCode;
        public string amountStr = "0";
        public string payMethodTypeId;
        public string payMethod;
        public string partyId;
        public List<SaleItem> itemList = new List<SaleItem>();
        private Pay pay;

        public Payment()
        {
            InitializeComponent();
        }

        public Payment(Pay pay) : this()
        {
            this.pay = pay;
        }

        /// <summary>扫码枪以回车结束一次输入，回车即确认。</summary>
        public string PayCode
        {
            get { return textBox_payCode.Visible ? textBox_payCode.Text.Trim() : textBox_MemberPayCode.Text.Trim(); }
        }

        private void InitializeComponent()
        {
            label_pay = new Label { Dock = DockStyle.Top, Height = 40, Font = new Font("SimSun", 14f, FontStyle.Bold), TextAlign = ContentAlignment.MiddleCenter };
            label1 = new Label { Dock = DockStyle.Top, Height = 30, TextAlign = ContentAlignment.MiddleCenter };
            textBox_payCode = new TextBox { Dock = DockStyle.Top };
            textBox_MemberPayCode = new TextBox { Dock = DockStyle.Top };
            var cancel = new Button { Dock = DockStyle.Bottom, Height = 40, Text = "取消", DialogResult = DialogResult.Cancel };
            KeyDown += (s, e) => { if (e.KeyCode == Keys.Enter && PayCode != "") DialogResult = DialogResult.OK; };
            KeyPreview = true;
            Controls.AddRange(new Control[] { textBox_MemberPayCode, textBox_payCode, label1, label_pay, cancel });
            CancelButton = cancel;
            ClientSize = new Size(420, 200);
            FormBorderStyle = FormBorderStyle.FixedDialog;
            StartPosition = FormStartPosition.CenterParent;
            Text = "扫码支付";
        }
    }
}
