/*
 * Opens a modal payment dialog set up for scanning a member pay code, filling its labels, pay
 * method, party and sale items from the clicked pay method button and this form. It also holds a
 * shared one-slot semaphore, two status/message data classes and an app id.
 */
using DevExpress.XtraEditors;
using Newtonsoft.Json;
using NLog;
using PosCommons;
using PosCommons.Log;
using PosCommons.Model;
using PosCommons.Model.AbcpInvoke;
using PosCommons.Model.Coupon;
using PosCommons.Model.PaymentInfo;
using PosCommons.Moudule;
using PosCommons.Server;
using PosCommons.UI;
using PosCommons.Util;
using System.Threading;
using System.Windows.Forms;

namespace payment
{
    public partial class Pay : BaseForm
    {
        /// <summary>
        /// Starts with one free slot, so only one holder at a time across every Pay instance.
        /// </summary>
        private static SemaphoreSlim semaphore = new SemaphoreSlim(1);

        /// <summary>
        /// Plain holder of status, msg, code, desc and remark strings.
        /// </summary>
        public class CheckMeituanInfo
        {
            public string status { get; set; }
            public string msg { get; set; }
            public string code { get; set; }
            public string desc { get; set; }
            public string remark { get; set; }
        }

        /// <summary>
        /// Plain holder of a status and a message string.
        /// </summary>
        public class IntegralConsumeInfo
        {
            public string status { get; set; }
            public string message { get; set; }
        }

        private static string appId = "YOUR_APP_ID";

        /// <summary>
        /// Blocks until the dialog closes; pmBtn is read but never reassigned.
        /// </summary>
        private void personFunction(ref PayMethodBtn pmBtn)
        {
            Payment payment = new Payment(this);
            // The two branches differ only in label1: the button's mnemonic code if set, otherwise
            // a scan prompt built from the button text.
            if (pmBtn.mnemonicCode == null || pmBtn.mnemonicCode == "")
            {
                payment.label_pay.Text = pmBtn.Text + "<->请扫码";
                payment.label1.Text = "请扫描" + pmBtn.Text;
                payment.payMethodTypeId = pmBtn.paymentMethodTypeId;
                payment.payMethod = pmBtn.Text;
                payment.partyId = this.partyId;
                // Fails with an invalid cast if res is not an OutRes.
                payment.itemList = ((OutRes)this.res).saleItemsOut;
                payment.textBox_payCode.Visible = false;
                payment.textBox_payCode.Enabled = false;
                // Only the member pay code box is shown and enabled; the plain pay code box is
                // hidden and disabled.
                payment.textBox_MemberPayCode.Visible = true;
                payment.textBox_MemberPayCode.Enabled = true;
                payment.textBox_MemberPayCode.Focus();
                payment.Owner = this;
                payment.ShowDialog();
                return;
            }
            payment.label_pay.Text = pmBtn.Text + "<->请扫码";
            payment.label1.Text = pmBtn.mnemonicCode;
            payment.payMethodTypeId = pmBtn.paymentMethodTypeId;
            payment.payMethod = pmBtn.Text;
            payment.partyId = this.partyId;
            payment.itemList = ((OutRes)this.res).saleItemsOut;
            payment.textBox_payCode.Visible = false;
            payment.textBox_payCode.Enabled = false;
            payment.textBox_MemberPayCode.Visible = true;
            payment.textBox_MemberPayCode.Enabled = true;
            payment.textBox_MemberPayCode.Focus();
            payment.Owner = this;
            payment.ShowDialog();
        }
    }
}
