using System.Drawing;
using System.Windows.Forms;

namespace payment
{
    /// <summary>
    /// 米雅优惠券窗口：扫描券码（textBox_payCode），由 Pay 在销售时为 MIYA_COUPON_PAY 打开。
    /// </summary>
    public class MiyaCoupon : PosCommons.Moudule.BaseForm
    {
        public TextBox textBox_payCode;
        private readonly Pay pay;
        private readonly PayMethod payMethod;

        public MiyaCoupon(Pay pay, PayMethod payMethod)
        {
            this.pay = pay;
            this.payMethod = payMethod;
            InitializeComponent();
        }

        private void InitializeComponent()
        {
            var label = new Label { Text = "请扫描米雅优惠券", Dock = DockStyle.Top, Height = 40, TextAlign = ContentAlignment.MiddleCenter };
            textBox_payCode = new TextBox { Dock = DockStyle.Top };
            var ok = new Button { Text = "确定", Dock = DockStyle.Bottom, Height = 40, DialogResult = DialogResult.OK };
            var cancel = new Button { Text = "取消", Dock = DockStyle.Bottom, Height = 40, DialogResult = DialogResult.Cancel };
            Controls.AddRange(new Control[] { textBox_payCode, label, ok, cancel });
            AcceptButton = ok;
            CancelButton = cancel;
            ClientSize = new Size(400, 180);
            FormBorderStyle = FormBorderStyle.FixedDialog;
            StartPosition = FormStartPosition.CenterParent;
            Text = "米雅优惠券";
        }
    }
}
