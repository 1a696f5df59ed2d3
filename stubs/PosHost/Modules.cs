// Stand-in for the POS host's modules Sale.dll, Return.dll and PosPrintTemplate.dll, which the plug-in
// calls through DllInvoke: they hand the host's sale to the Pay window and take its results back.
// The receipt "printer" writes the receipt text to receipts/<order>.txt.
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Text;
using PosCommons.Model.ProductModel;
using PosCommons.Moudule;

namespace Sale
{
    public class Run
    {
        /// <summary>The sale the host hands to the Pay window: its lines and member.</summary>
        public OutRes SalePanel(object sale)
        {
            PosHost.HostSale s = (PosHost.HostSale)sale;
            return new OutRes
            {
                saleItemsOut = s.items, partyId = s.partyId, partyIntegral = s.partyIntegral, integralConsumePercent = s.integralConsumePercent,
                shouldPay = s.Total, realPay = s.Total, malingAmount = "0", isPeeling = "N"
            };
        }

        /// <summary>Back from the Pay window without paying (showPayment's window hands over no sale).</summary>
        public void returnSale(object sale)
        {
            if (sale is PosHost.HostSale s) s.returned = true;
            Console.WriteLine("[Sale] back to the sale screen");
        }

        /// <summary>The sale is saved: the host prints the receipt and starts a new sale.</summary>
        public void confirm(List<SaleItem> items, string shouldPay, string discount, string paid, string change, string promoAmount,
            string saleAmount, List<PayItem> payList, string orderId, string returnPay, string reservePickCode, string saleStatus,
            string otherPromoShare, Dictionary<string, object> awards, string memberLeftMoney, string takePrint, string quanmin, string serialNo)
        {
            StringBuilder sb = new StringBuilder();
            sb.AppendLine("单号: " + orderId + "  流水: " + serialNo);
            foreach (SaleItem item in items ?? new List<SaleItem>())
                sb.AppendLine(item.productName + " " + item.saleNum + " x " + item.unitPrice.ToString("F2") + " = " + item.shouldPay.ToString("F2"));
            sb.AppendLine("应付: " + shouldPay + "  优惠: " + promoAmount);
            foreach (PayItem pay in payList ?? new List<PayItem>())
                sb.AppendLine(pay.payMethod + ": " + pay.maxAmount.ToString("F2"));
            sb.AppendLine("已付: " + paid + "  找零: " + change);
            if (!string.IsNullOrEmpty(reservePickCode)) sb.AppendLine("提货日期: " + reservePickCode);
            Directory.CreateDirectory("receipts");
            string path = Path.Combine("receipts", orderId + ".txt");
            File.WriteAllText(path, sb.ToString(), Encoding.UTF8);
            PosHost.HostSale.LastOrderId = orderId;
            Console.WriteLine("[Sale] receipt " + path);
        }
    }
}

namespace Return
{
    public class Run
    {
        /// <summary>The return the host hands to the Pay window.</summary>
        public OutResReturn getReturnGoodsParam(object ret)
        {
            return ret as OutResReturn ?? new OutResReturn { home = ret };
        }

        public void payToReturn(object ret)
        {
            if ((ret as OutResReturn)?.home is PosHost.HostReturn r) r.back = true;
            Console.WriteLine("[Return] back to the return screen");
        }

        public void paymentToReturn(object home)
        {
            if (home is PosHost.HostReturn r) r.saved = true;
            Console.WriteLine("[Return] return saved");
        }
    }
}

namespace PosPrintTemplate
{
    public class Run
    {
        /// <summary>Prints the return receipt: its text goes to receipts/.</summary>
        public void ReturnOrderPrint(string body)
        {
            Directory.CreateDirectory("receipts");
            string path = Path.Combine("receipts", "return-" + DateTime.Now.ToString("yyyyMMddHHmmssfff") + ".txt");
            File.WriteAllText(path, body, Encoding.UTF8);
            Console.WriteLine("[PosPrintTemplate] receipt " + path);
        }
    }
}
