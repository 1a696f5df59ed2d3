/*
 * Turns one scanned code into a payment line on the owning Pay form. Confirm reads the remaining
 * amount from Pay and builds a PayItem that starts unpaid. It then branches on payMethodTypeId:
 * mobile payments are charged through PaymentDll, member stored-value keeps the code, member
 * coupons are looked up in Pay's coupon list, and partner coupons are verified and then redeemed
 * with two CRM calls. Only a branch that completes reaches AddLine, which appends to Pay's shared
 * payList and recalculates before the dialog closes with OK. PayTakeOut reuses AddLine.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Linq;
using System.Windows.Forms;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using PosCommons.CommonMethod;
using PosCommons.Model.ProductModel;
using PosCommons.Model.UserModel;
using PosCommons.NetWork;
using PosCommons.UI;
using PosCommons.UUID;

namespace payment
{
    /// <summary>
    /// 扫码支付窗口：收银员扫描顾客的付款码（textBox_payCode）或会员码（textBox_MemberPayCode）。
    /// Pay 与 PayMethod 打开它，设置支付方式、金额与商品后以模态显示。
    /// 确认后：移动支付经 PaymentDll 收款并记为已付；会员储值付记下会员码，确认订单时扣余额；
    /// 会员电子券（CRMQUAN_PAY）须是会员可用券（Pay.couponList），按券面额（不超过仍需支付）记入，确认订单时核销；
    /// 异业券（CRMQUAN_PAY_YY）验券后随即核销。
    /// </summary>
    public class Payment : PosCommons.Moudule.BaseForm
    {
        public Label label_pay;
        public Label label1;
        public TextBox textBox_payCode;
        public TextBox textBox_MemberPayCode;
        /// <summary>
        /// Parsed with Convert.ToDecimal for maxAmount and passed as text to the mobile charge, so
        /// it must hold a decimal string or Confirm throws.
        /// </summary>
        public string amountStr = "0";
        public string payMethodTypeId;
        public string payMethod;
        public string partyId;
        public List<SaleItem> itemList = new List<SaleItem>();
        /// <summary>
        /// Null when the parameterless constructor is used; Confirm then falls back to Owner.
        /// </summary>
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
            // Trimming means a code of only spaces counts as empty, so the OK and Enter handlers
            // skip Confirm.
            get { return textBox_payCode.Visible ? textBox_payCode.Text.Trim() : textBox_MemberPayCode.Text.Trim(); }
        }

        /// <summary>扫码确认：按支付方式收款或记入支付行，成功则关闭窗口。</summary>
        public void Confirm()
        {
            // The Pay passed to the constructor wins; otherwise Owner must be a Pay or the cast
            // throws.
            Pay owner = pay ?? (Pay)Owner;
            decimal still = Convert.ToDecimal(owner.label_stillPay.Text);
            // Only the mobile and partner-coupon branches switch this to received.
            PayItem item = new PayItem
            {
                paymentId = SetUpUUID.getPaymentUUID(),
                payMethod = payMethod,
                payMethodTypeId = payMethodTypeId,
                maxAmount = Convert.ToDecimal(amountStr),
                statusId = "PMNT_NOT_PAID"
            };
            if (payMethodTypeId == "MOBILEPAYMENTS")
            {
                PaymentDll.paymentDll dll = new PaymentDll.paymentDll();
                // The new paymentId doubles as the charge's reference. Unless the reply contains
                // the success marker, nothing is added and the dialog stays open.
                if (!dll.pay(amountStr, PayCode, owner.orderId, item.paymentId).Contains("000000PAYSUCCESS"))
                {
                    NewMessageDialog.showDialog("提示信息", "移动支付失败，" + dll.myPayRep.reqDescribe);
                    return;
                }
                item.statusId = "PMNT_RECEIVED";
                item.isSuccess = true;
                item.sysTransactionId = dll.myPayRep.sysTransactionId;
                item.platformType = dll.myPayRep.payPlatformType;
                item.userLoginId = dll.myPayRep.userLoginId;
            }
            else if (payMethodTypeId == "CRMMEMBERPAYMENTS")
            {
                // There is no balance check here, and maxAmount stays at amountStr.
                item.memberCard = PayCode;
            }
            else if (payMethodTypeId == "CRMQUAN_PAY")
            {
                // Requires an exact code match; if codes repeat, the first one wins.
                CouponModel coupon = owner.couponList.FirstOrDefault(c => c.couponCode == PayCode);
                if (coupon == null)
                {
                    NewMessageDialog.showDialog("提示信息", "券码无效或已使用!");
                    return;
                }
                item.extPaymentId = coupon.couponCode;
                item.remarks = "COUPON_CODE";
                // Example: a 50 coupon with 30 still due gives a 30 line, and a 20 coupon gives
                // 20.
                item.maxAmount = Math.Min(coupon.couponInterests, still);
            }
            else if (payMethodTypeId == "CRMQUAN_PAY_YY")
            {
                // 异业券：验券得面额，随即核销
                string url = SystemCommon.getStringSystemParam("ZTCRMPAY_URL");
                // JsonConvert.ToString quotes and escapes the scanned code so it forms a valid
                // JSON string value.
                JObject check = JObject.Parse(RestClient.postForCrm(url + "coupontoziyan/verifyCoupon", "{\"couponCode\":" + JsonConvert.ToString(PayCode) + "}"));
                JToken found = check["result"];
                // Rejects the code when code is not "200", when result is missing or null, or when
                // it lacks couponInterests. The message shows result.status if present, otherwise
                // msg.
                if ((string)check["code"] != "200" || found == null || found.Type == JTokenType.Null || found["couponInterests"] == null)
                {
                    NewMessageDialog.showDialog("提示信息", "异业券不可用，" + (found != null && found["status"] != null ? (string)found["status"] : (string)check["msg"]));
                    return;
                }
                // The capped value is also the fee sent for redemption. Example: face value 100
                // with 60 still due redeems 60.
                item.maxAmount = Math.Min(Convert.ToDecimal((string)found["couponInterests"]), still);
                JObject used = JObject.Parse(RestClient.postForCrm(url + "coupontoziyan/useCoupon", "{\"cardCode\":" + JsonConvert.ToString(PayCode)
                    + ",\"fee\":\"" + item.maxAmount + "\",\"orderNum\":\"" + owner.orderId + "\",\"type\":\"2\",\"storeId\":\"" + UserLoginModel.PRODUCT_STORE_ID + "\"}"));
                // Redemption signals success with status "0", which is a different field from
                // verification's code. On failure nothing is added, even though verification
                // passed.
                if ((string)used["status"] != "0")
                {
                    NewMessageDialog.showDialog("提示信息", "异业券核销失败，" + (string)used["msg"]);
                    return;
                }
                item.extPaymentId = PayCode;
                item.statusId = "PMNT_RECEIVED";
                item.isSuccess = true;
            }
            else
            {
                NewMessageDialog.showDialog("提示信息", "暂不支持该支付方式!");
                return;
            }
            AddLine(owner, item);
            // Setting DialogResult closes the modal dialog.
            DialogResult = DialogResult.OK;
        }

        /// <summary>把一行支付加入 Pay 的支付列表：已付增加其金额，重算仍需支付与找零。</summary>
        internal static void AddLine(Pay owner, PayItem item)
        {
            // Index is 1-based and taken before the add.
            item.payItemIndex = owner.payList.Count + 1;
            item.shouldAmount = Convert.ToDecimal(owner.label4.Text);
            // The round trip through a string drops sub-second precision.
            item.createdStamp = Convert.ToDateTime(DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss"));
            // Keeps the id Confirm assigned; fills one in for callers such as PayTakeOut that
            // leave it null.
            item.paymentId = item.paymentId ?? SetUpUUID.getPaymentUUID();
            // The paid label is updated before owner.pay so the recalculation sees the new total.
            // Example: 10.00 paid plus 25.5 gives 35.50.
            owner.label_paid.Text = (Convert.ToDecimal(owner.label_paid.Text) + item.maxAmount).ToString("F2");
            owner.pay(Convert.ToDouble(owner.label_paid.Text), Convert.ToDouble(owner.label4.Text));
            owner.payList.Add(item);
            owner.payItemListMethod.Add(item.payMethodTypeId);
            // Rebinding the same list and refreshing makes the grid show the new row.
            owner.gridControl1.DataSource = owner.payList;
            owner.gridControl1.RefreshDataSource();
        }

        /// <summary>
        /// OK and Enter both call Confirm only for a non-empty code. KeyPreview lets the form catch
        /// Enter while a text box has focus.
        /// </summary>
        private void InitializeComponent()
        {
            label_pay = new Label { Dock = DockStyle.Top, Height = 40, Font = new Font("SimSun", 14f, FontStyle.Bold), TextAlign = ContentAlignment.MiddleCenter };
            label1 = new Label { Dock = DockStyle.Top, Height = 30, TextAlign = ContentAlignment.MiddleCenter };
            textBox_payCode = new TextBox { Dock = DockStyle.Top };
            textBox_MemberPayCode = new TextBox { Dock = DockStyle.Top };
            var ok = new Button { Dock = DockStyle.Bottom, Height = 40, Text = "确定" };
            ok.Click += (s, e) => { if (PayCode != "") Confirm(); };
            var cancel = new Button { Dock = DockStyle.Bottom, Height = 40, Text = "取消", DialogResult = DialogResult.Cancel };
            KeyDown += (s, e) => { if (e.KeyCode == Keys.Enter && PayCode != "") Confirm(); };
            KeyPreview = true;
            Controls.AddRange(new Control[] { textBox_MemberPayCode, textBox_payCode, label1, label_pay, ok, cancel });
            CancelButton = cancel;
            ClientSize = new Size(420, 200);
            FormBorderStyle = FormBorderStyle.FixedDialog;
            StartPosition = FormStartPosition.CenterParent;
            Text = "扫码支付";
        }
    }
}
