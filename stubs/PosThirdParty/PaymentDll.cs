// Stand-in for PaymentDll.dll (the mobile-pay service's client, not served): a plain stand-in for
// the payment service that takes a refund of a valid amount, fills the reply as the service would
// and leaves a trace line.
using System;
using System.Diagnostics;
using System.Globalization;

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
