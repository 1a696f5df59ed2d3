// Stand-in for PaymentDll.dll (the mobile-pay service's client, not served): a plain stand-in for
// the payment service that takes a payment by a customer's pay code (WeChat: 18 digits from 10-15,
// Alipay: 16-24 digits from 25-30; a Miya coupon of its own list pays up to its value; each code pays once) and a refund of no more than the payment has left, fills the
// reply as the service would and writes its log DLLS/log.txt (GB2312) as the client does: "MM-dd|HH:mm:ss|call|233|TAG[12]"
// lines for what was sent and taken, "|228|TAG[3C]" lines with "STR_IN : reason" for what the service refused.
using System;
using System.Collections.Generic;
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

        private static string LogPath => System.IO.Path.Combine(Environment.CurrentDirectory, "DLLS", "log.txt");
        private static readonly System.Text.Encoding Gb2312 = System.Text.Encoding.GetEncoding("GB2312");

        /// <summary>Appends a line to the client's log: what was taken (233) or refused (228, with the reason after STR_IN).</summary>
        private static void Log(string call, bool taken, string text)
        {
            System.IO.Directory.CreateDirectory(System.IO.Path.GetDirectoryName(LogPath));
            System.IO.File.AppendAllText(LogPath, DateTime.Now.ToString("MM-dd|HH:mm:ss", CultureInfo.InvariantCulture) + "|" + call
                + (taken ? "|233|TAG[12] " : "|228|TAG[3C] ") + "STR_IN : " + text + Environment.NewLine, Gb2312);
        }

        /// <summary>The sum the log holds for the payment under status (PAYSUCCESS, REFUNDSUCCESS).</summary>
        private static decimal Taken(string status, string paymentId)
        {
            if (!System.IO.File.Exists(LogPath)) return 0;
            string key = status + " payment=" + paymentId + " amount=";
            return System.IO.File.ReadAllLines(LogPath, Gb2312).Where(l => l.Contains(key))
                .Sum(l => decimal.Parse(l.Substring(l.IndexOf(key) + key.Length).Split(' ')[0], CultureInfo.InvariantCulture));
        }
        private static readonly HashSet<string> usedCodes = new HashSet<string>();
        /// <summary>The Miya coupons the service holds: code and value (yuan); platform type 3.</summary>
        private static readonly Dictionary<string, decimal> coupons = new Dictionary<string, decimal> { { "MYQ0000000000001", 15m }, { "MYQ0000000000002", 40m } };

        /// <summary>Takes amount (yuan) from the customer's pay code for the order; the answer holds
        /// 000000PAYSUCCESS when it is paid, else the reason is in myPayRep.reqDescribe.</summary>
        public string pay(string amount, string payCode, string orderId, string paymentId)
        {
            myPayRep = new PayRep();
            int prefix = payCode.Length >= 16 && payCode.All(char.IsDigit) ? int.Parse(payCode.Substring(0, 2)) : 0;
            string platform = coupons.ContainsKey(payCode) ? "3" : payCode.Length == 18 && prefix >= 10 && prefix <= 15 ? "1" : payCode.Length <= 24 && prefix >= 25 && prefix <= 30 ? "2" : null;
            myPayRep.orderStatus = "PAYFAIL";
            if (!decimal.TryParse(amount, NumberStyles.Number, CultureInfo.InvariantCulture, out decimal yuan) || yuan <= 0)
                myPayRep.reqDescribe = "支付金额无效";
            else if (platform == null)
                myPayRep.reqDescribe = "付款码无效";
            else if (!usedCodes.Add(payCode))
                myPayRep.reqDescribe = "付款码已使用";
            else
            {
                if (platform == "3") yuan = Math.Min(yuan, coupons[payCode]);
                myPayRep.orderStatus = "PAYSUCCESS";
                myPayRep.reqDescribe = "支付成功";
                myPayRep.payPlatformType = platform;
                myPayRep.userLoginId = "U" + payCode.Substring(payCode.Length - 6);
                myPayRep.actualAmount = ((long)(yuan * 100)).ToString(CultureInfo.InvariantCulture);
                myPayRep.sysTransactionId = Guid.NewGuid().ToString("N");
                Log("pay", true, $"PAYSUCCESS payment={paymentId} amount={yuan.ToString(CultureInfo.InvariantCulture)} order={orderId}");
                return "000000" + myPayRep.orderStatus;
            }
            Log("pay", false, myPayRep.reqDescribe + " order=" + orderId);
            return "999999" + myPayRep.orderStatus;
        }

        /// <summary>Refunds refundAmount (yuan) of the payment paymentId of order orderId under the
        /// refund number refundId; the answer holds 000000REFUNDSUCCESS when the refund is taken.</summary>
        public string refund(string refundAmount, string paymentId, string orderId, string refundId, string remark, string payType)
        {
            myPayRep = new PayRep();
            if (!decimal.TryParse(refundAmount, NumberStyles.Number, CultureInfo.InvariantCulture, out decimal amount) || amount <= 0
                || amount > Taken("PAYSUCCESS", paymentId) - Taken("REFUNDSUCCESS", paymentId))
            {
                myPayRep.orderStatus = "REFUNDFAIL";
                myPayRep.reqDescribe = amount > 0 ? "退款金额超过支付单可退金额" : "退款金额无效";
                Log("refund", false, myPayRep.reqDescribe + " payment=" + paymentId + " amount=" + refundAmount + " order=" + orderId);
                return "999999" + myPayRep.orderStatus;
            }
            Log("refund", true, $"REFUNDSUCCESS payment={paymentId} amount={amount.ToString(CultureInfo.InvariantCulture)} order={orderId} refund={refundId}");
            myPayRep.actualAmount = ((long)(amount * 100)).ToString(CultureInfo.InvariantCulture);
            myPayRep.orderStatus = "REFUNDSUCCESS";
            myPayRep.reqDescribe = "退款成功";
            myPayRep.sysTransactionId = Guid.NewGuid().ToString("N");
            return "000000" + myPayRep.orderStatus;
        }
    }
}
