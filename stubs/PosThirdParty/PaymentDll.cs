// Stand-in for PaymentDll.dll (the mobile-pay service's client, not served): a plain stand-in for
// the payment service that takes a payment by a customer's pay code (WeChat: 18 digits from 10-15,
// Alipay: 16-24 digits from 25-30; each code pays once) and a refund of a valid amount, fills the
// reply as the service would and leaves a trace line.
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.Globalization;
using System.Linq;

namespace PaymentDll
{
    /// <summary>The service's reply to the last request; amounts are in cents.</summary>
    public class PayRep
    {
        public string userLoginId = "";
        public string actualAmount = "0";
        public string otherDiscountAmount = "0";
        public string storeDiscountAmount = "0";
        public string reqDescribe = "";
        public string payPlatformType = "";
        public string qrCodeContent = "";
        public string qrCodeimgUrl = "";
        public string qrCodeSmallImgUrl = "";
        public string orderStatus = "";
        public string sysTransactionId = "";
    }

    public class paymentDll
    {
        public PayRep myPayRep = new PayRep();
        private static readonly HashSet<string> usedCodes = new HashSet<string>();

        /// <summary>Takes amount (yuan) from the customer's pay code for the order; the answer holds
        /// 000000PAYSUCCESS when it is paid, else the reason is in myPayRep.reqDescribe.</summary>
        public string pay(string amount, string payCode, string orderId, string paymentId)
        {
            Trace.WriteLine($"PaymentDll pay {amount} by code {payCode}, order {orderId}, payment {paymentId}");
            myPayRep = new PayRep();
            int prefix = payCode.Length >= 16 && payCode.All(char.IsDigit) ? int.Parse(payCode.Substring(0, 2)) : 0;
            string platform = payCode.Length == 18 && prefix >= 10 && prefix <= 15 ? "1" : payCode.Length <= 24 && prefix >= 25 && prefix <= 30 ? "2" : null;
            myPayRep.orderStatus = "PAYFAIL";
            if (!decimal.TryParse(amount, NumberStyles.Number, CultureInfo.InvariantCulture, out decimal yuan) || yuan <= 0)
                myPayRep.reqDescribe = "支付金额无效";
            else if (platform == null)
                myPayRep.reqDescribe = "付款码无效";
            else if (!usedCodes.Add(payCode))
                myPayRep.reqDescribe = "付款码已使用";
            else
            {
                myPayRep.orderStatus = "PAYSUCCESS";
                myPayRep.reqDescribe = "支付成功";
                myPayRep.payPlatformType = platform;
                myPayRep.userLoginId = "U" + payCode.Substring(payCode.Length - 6);
                myPayRep.actualAmount = ((long)(yuan * 100)).ToString(CultureInfo.InvariantCulture);
                myPayRep.sysTransactionId = Guid.NewGuid().ToString("N");
                return "000000" + myPayRep.orderStatus;
            }
            return "999999" + myPayRep.orderStatus;
        }

        /// <summary>Refunds refundAmount (yuan) of the payment paymentId of order orderId under the
        /// refund number refundId; the answer holds 000000REFUNDSUCCESS when the refund is taken.</summary>
        public string refund(string refundAmount, string paymentId, string orderId, string refundId, string remark, string payType)
        {
            Trace.WriteLine($"PaymentDll refund {refundAmount} of payment {paymentId}, order {orderId}, refund {refundId}, type {payType}");
            myPayRep = new PayRep();
            if (!decimal.TryParse(refundAmount, NumberStyles.Number, CultureInfo.InvariantCulture, out decimal amount) || amount <= 0)
            {
                myPayRep.orderStatus = "REFUNDFAIL";
                myPayRep.reqDescribe = "退款金额无效";
                return "999999" + myPayRep.orderStatus;
            }
            myPayRep.actualAmount = ((long)(amount * 100)).ToString(CultureInfo.InvariantCulture);
            myPayRep.orderStatus = "REFUNDSUCCESS";
            myPayRep.reqDescribe = "退款成功";
            myPayRep.sysTransactionId = Guid.NewGuid().ToString("N");
            return "000000" + myPayRep.orderStatus;
        }
    }
}
