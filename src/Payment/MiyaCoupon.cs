/*
 * A scan dialog that redeems a coupon code through PaymentDll for the amount the chosen PayMethod
 * still owes. On success it records a received payment line and a MiyaPaymentModel row on Pay.
 * Confirm runs from 确定 or Enter, and a rejected code clears the box so the next scan can follow.
 */
using System;
using System.Drawing;
using System.Windows.Forms;
using PosCommons.Model.ProductModel;
using PosCommons.Model.UserModel;
using PosCommons.UI;
using PosCommons.UUID;

namespace payment
{
    /// <summary>
    /// 米雅优惠券窗口：扫描券码（textBox_payCode），由 Pay 在销售时为 MIYA_COUPON_PAY 打开。
    /// 确认后券码经米雅支付（PaymentDll）核销仍需支付的金额，按其实付金额记入已付的支付行，米雅支付记录随订单保存；无效或已用的券码被拒绝。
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

        /// <summary>扫码确认：核销券码，成功则记入支付行并关闭窗口。</summary>
        public void Confirm()
        {
            string code = textBox_payCode.Text.Trim();
            // A blank scan sends no request.
            if (code == "") return;
            PayItem item = new PayItem
            {
                paymentId = SetUpUUID.getPaymentUUID(),
                payMethod = payMethod.labelText_payMethod.Text,
                payMethodTypeId = payMethod.payMethodTypeId,
                extPaymentId = code,
                statusId = "PMNT_RECEIVED",
                isSuccess = true
            };
            PaymentDll.paymentDll dll = new PaymentDll.paymentDll();
            // Only a response containing this marker counts as success. Otherwise the reason is
            // shown and the dialog stays open.
            if (!dll.pay(payMethod.stillPay, code, pay.orderId, item.paymentId).Contains("000000PAYSUCCESS"))
            {
                NewMessageDialog.showDialog("提示信息", "米雅券核销失败，" + dll.myPayRep.reqDescribe);
                textBox_payCode.Text = "";
                return;
            }
            // actualAmount 以分计
            item.maxAmount = Convert.ToDecimal(dll.myPayRep.actualAmount) / 100;
            item.sysTransactionId = dll.myPayRep.sysTransactionId;
            item.platformType = dll.myPayRep.payPlatformType;
            item.userLoginId = dll.myPayRep.userLoginId;
            // The record is added before the payment line, and PAYMENT_TIME is cut to whole
            // seconds by the string round trip.
            pay.miyaPayItems.Add(new MiyaPaymentModel
            {
                PAYMENT_ID = item.paymentId,
                USER_LOGIN_ID = item.userLoginId,
                ACTUAL_AMOUNT = item.maxAmount,
                ALIPY_OR_OTHER_DISCOUNT_AMOUNT = Convert.ToDecimal(dll.myPayRep.otherDiscountAmount),
                DESCRIPTION = dll.myPayRep.reqDescribe,
                DISCOUNT_AMOUNT = Convert.ToDecimal(dll.myPayRep.storeDiscountAmount),
                PAYMENT_TIME = Convert.ToDateTime(DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss")),
                PAYTY_ID = "",
                PLATFORM_TYPE = item.platformType,
                QR_CODE_CONTENT = dll.myPayRep.qrCodeContent,
                QR_CODE_IMAGE_URL = dll.myPayRep.qrCodeimgUrl,
                QR_CODE_SIMALL_IMAGE_URL = dll.myPayRep.qrCodeSmallImgUrl,
                STATUS = dll.myPayRep.orderStatus,
                SYS_TRANSACTION_ID = item.sysTransactionId,
                ORIGINAL_AMOUNT = Convert.ToDecimal(payMethod.stillPay),
                PRODUCT_STORE_ID = UserLoginModel.PRODUCT_STORE_ID,
                POSTING_DATE = DateTime.Today
            });
            Payment.AddLine(pay, item);
            DialogResult = DialogResult.OK;
        }

        /// <summary>
        /// AcceptButton lets a scanner's trailing Enter trigger Confirm.
        /// </summary>
        private void InitializeComponent()
        {
            var label = new Label { Text = "请扫描米雅优惠券", Dock = DockStyle.Top, Height = 40, TextAlign = ContentAlignment.MiddleCenter };
            textBox_payCode = new TextBox { Dock = DockStyle.Top };
            var ok = new Button { Text = "确定", Dock = DockStyle.Bottom, Height = 40 };
            ok.Click += (s, e) => Confirm();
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
