/*
 * A modal member dialog that turns one of three member sources into a pending payment on the Pay
 * form: a coupon picked from a list filled from pay.couponList, the member balance, or a points
 * redemption handed off to PartyIntegral. Coupon and balance lines are capped at the amount Pay
 * shows as still due, parsed from label_stillPay, and are added through Payment.AddLine before the
 * dialog returns OK. The form reads Pay's fields directly, so Pay must have its coupons, balance
 * text, points and tier list loaded before this window is built.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Linq;
using System.Windows.Forms;
using DevExpress.XtraEditors;
using PosCommons.Model.CouponModel;
using PosCommons.Model.ProductModel;
using PosCommons.Model.Temp;

namespace payment
{
    /// <summary>
    /// 会员优惠券选择窗口：上方为手机号 phoneNum、券号 CounponNum、积分 jfButton，
    /// panel2 为会员余额，panel4 为积分抵现，listView1 分页（prevPage / nextPage）列出可用优惠券。
    /// 打开时列出 Pay 查到的会员可用券（Pay.couponList）；选中一张按确定即记为会员电子券（CRMQUAN_PAY）一行，
    /// 金额为券面额且不超过仍需支付，确认订单时核销。积分（jfButton）打开 PartyIntegral 以积分抵现（CRMJIFEN_PAY），
    /// 可抵金额取积分抵现兑换表（Pay.zYPosIntegralsList）会员积分够兑的最高一档。
    /// 余额页（panel2 显示）按手机号（phoneNum）把会员余额记为会员储值付（CRMMEMBERPAYMENTS）一行，
    /// 金额不超过余额与仍需支付，确认订单时扣余额；按“不使用余额”不付款离开。
    /// 积分页（panel4 显示）显示会员积分，按“不使用积分”不付款离开。
    /// </summary>
    public class CRMCouponWin : PosCommons.Moudule.BaseForm
    {
        public Panel panel2;
        public Panel panel4;
        public ListView listView1;
        public SimpleButton phoneNum;
        public SimpleButton CounponNum;
        public SimpleButton jfButton;
        public SimpleButton prevPage;
        public SimpleButton nextPage;
        public SimpleButton simpleButton1;
        public SimpleButton simpleButtonBtn;
        private readonly Pay pay;

        /// <summary>会员余额（Pay.memberLeftMoney），无则为 0。</summary>
        private decimal LeftMoney => decimal.TryParse(pay.memberLeftMoney, out decimal left) ? left : 0;

        public CRMCouponWin(Pay pay, List<SaleItem> saleItems, string wholeOrderPrice)
        {
            // pay must be set before InitializeComponent, because building panel2 and panel4 reads
            // LeftMoney and pay.partyIntegral.
            this.pay = pay;
            InitializeComponent();
            foreach (CouponModel coupon in pay.couponList)
                listView1.Items.Add(new ListViewItem(new[] { coupon.couponName, coupon.couponInterests.ToString("F2") }) { Tag = coupon });
            // Preselecting the first row lets 确定 work without a click.
            if (listView1.Items.Count > 0) listView1.Items[0].Selected = true;
        }

        /// <summary>确定：选中的券记入支付列表。</summary>
        public void ChooseCoupon()
        {
            CouponModel coupon = listView1.SelectedItems.Count > 0 ? (CouponModel)listView1.SelectedItems[0].Tag : null;
            // With no selection nothing is added and the dialog stays open.
            if (coupon == null) return;
            // Example: a 20.00 coupon with 15.50 still due records 15.50. The conversion throws if
            // label_stillPay is not a number.
            Payment.AddLine(pay, new PayItem { payMethod = "会员电子券", payMethodTypeId = "CRMQUAN_PAY", extPaymentId = coupon.couponCode,
                maxAmount = Math.Min(coupon.couponInterests, Convert.ToDecimal(pay.label_stillPay.Text)), statusId = "PMNT_NOT_PAID" });
            DialogResult = DialogResult.OK;
        }

        /// <summary>手机号：余额页上把会员余额记入支付列表。</summary>
        public void PayByBalance()
        {
            // Acts only while panel2 is visible and the balance is positive.
            if (!panel2.Visible || LeftMoney <= 0) return;
            Payment.AddLine(pay, new PayItem { payMethod = "会员储值付", payMethodTypeId = "CRMMEMBERPAYMENTS",
                maxAmount = Math.Min(LeftMoney, Convert.ToDecimal(pay.label_stillPay.Text)), statusId = "PMNT_NOT_PAID" });
            DialogResult = DialogResult.OK;
        }

        /// <summary>翻页：选中上一页或下一页同一位置的券。</summary>
        private void Page(int step)
        {
            if (listView1.Items.Count == 0) return;
            // Rows per page are the client height divided by one row's height, minus one, and
            // never less than 1. Example: 300 / 20 - 1 = 14.
            int rows = Math.Max(1, listView1.ClientSize.Height / listView1.GetItemRect(0).Height - 1);
            int at = listView1.SelectedIndices.Count > 0 ? listView1.SelectedIndices[0] : 0;
            // The target index is clamped to the list. Example: row 10 with 14 rows per page and
            // step -1 gives -4, so row 0 is chosen.
            ListViewItem item = listView1.Items[Math.Max(0, Math.Min(listView1.Items.Count - 1, at + step * rows))];
            item.Selected = true;
            item.EnsureVisible();
        }

        /// <summary>积分：以积分抵现的金额窗口。</summary>
        public void PayByPoints()
        {
            // Only the first tier in zYPosIntegralsList is used, and an empty list makes the
            // points button do nothing.
            ZYPosIntegral tier = pay.zYPosIntegralsList.FirstOrDefault();
            if (tier == null) return;
            PartyIntegral points = new PartyIntegral { payMethodTypeId = "CRMJIFEN_PAY", payMethod = "积分抵现", integralConsumePercent = pay.integralConsumePercent };
            points.textEdit1_totalIntegral.Text = pay.partyIntegral;
            points.textEdit1_integralAmount.Text = tier.AMOUNT;
            points.textEdit1_stillAmount.Text = pay.label_stillPay.Text;
            // The pay amount is the tier amount capped at the amount still due. Example: tier 10,
            // still due 6.50, gives 6.50.
            points.textEdit1_payAmount.Text = Math.Min(Convert.ToDecimal(tier.AMOUNT), Convert.ToDecimal(pay.label_stillPay.Text)).ToString();
            points.ShowDialog(pay);
            // This window closes after PartyIntegral returns, whatever its result.
            Close();
        }

        /// <summary>余额页、积分页：显示会员的余额或积分，按钮不付款离开。</summary>
        private static Panel MemberPanel(string shown, string leave)
        {
            // The Cancel result on the leave button closes the modal dialog without adding any
            // payment.
            var panel = new Panel { Dock = DockStyle.Top, Height = 60 };
            panel.Controls.AddRange(new Control[] {
                new Label { Text = shown, Dock = DockStyle.Fill, TextAlign = ContentAlignment.MiddleLeft, Font = new Font("SimSun", 14f) },
                new SimpleButton { Text = leave, Dock = DockStyle.Right, Width = 130, DialogResult = DialogResult.Cancel } });
            return panel;
        }

        /// <summary>
        /// Docking is laid out from the last added control to the first, so tabs sit at the top,
        /// then panel2 and panel4, the pager goes to the bottom, and listView1 fills the rest.
        /// </summary>
        private void InitializeComponent()
        {
            var tabs = new Panel { Dock = DockStyle.Top, Height = 60 };
            phoneNum = new SimpleButton { Text = "手机号", Dock = DockStyle.Left, Width = 130 };
            CounponNum = new SimpleButton { Text = "券号", Dock = DockStyle.Left, Width = 130 };
            jfButton = new SimpleButton { Text = "积分", Dock = DockStyle.Left, Width = 130 };
            jfButton.Click += (s, e) => PayByPoints();
            phoneNum.Click += (s, e) => PayByBalance();
            tabs.Controls.AddRange(new Control[] { jfButton, CounponNum, phoneNum });
            panel2 = MemberPanel("会员余额：" + LeftMoney.ToString("F2"), "不使用余额");
            panel4 = MemberPanel("会员积分：" + pay.partyIntegral, "不使用积分");
            listView1 = new ListView { Dock = DockStyle.Fill, View = View.Details, FullRowSelect = true, MultiSelect = false, HideSelection = false };
            listView1.Columns.Add("优惠券", 260);
            listView1.Columns.Add("金额", 100);
            var pager = new Panel { Dock = DockStyle.Bottom, Height = 50 };
            prevPage = new SimpleButton { Text = "上一页", Dock = DockStyle.Left, Width = 100 };
            nextPage = new SimpleButton { Text = "下一页", Dock = DockStyle.Left, Width = 100 };
            prevPage.Click += (s, e) => Page(-1);
            nextPage.Click += (s, e) => Page(1);
            simpleButton1 = new SimpleButton { Text = "确定", Dock = DockStyle.Right, Width = 100 };
            simpleButton1.Click += (s, e) => ChooseCoupon();
            simpleButtonBtn = new SimpleButton { Text = "取消", Dock = DockStyle.Right, Width = 100, DialogResult = DialogResult.Cancel };
            pager.Controls.AddRange(new Control[] { nextPage, prevPage, simpleButtonBtn, simpleButton1 });
            Controls.AddRange(new Control[] { listView1, pager, panel4, panel2, tabs });
            ClientSize = new Size(520, 420);
            FormBorderStyle = FormBorderStyle.FixedDialog;
            StartPosition = FormStartPosition.CenterParent;
            Text = "会员优惠券";
        }
    }
}
