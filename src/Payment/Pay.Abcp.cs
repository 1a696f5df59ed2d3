/*
 * Reports a payment that used member balance (items whose payMethodTypeId is "CRMMEMBERPAYMENTS")
 * to a remote trade service, then opens result pages through AbcpInvoke. ABCPPayResultUpload
 * builds an order upload with all amounts in cents and, when the service answers code "200", calls
 * ABCPShowPage and then ABCPNFCShowPage. ABCPNFCPayResult instead posts a face-to-face trade-pay
 * request that offers the balance as a preset pay tool. All three read shared form state: payList,
 * orderId, the total in label4, the discount in label8, ftoken, NFCBarCode and appId. The page
 * methods stop their matching services through ABCPStop when the page callback returns empty or
 * null data.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows.Forms;
using System.Management;
using PosCommons.Define;
using PosCommons.LibraryWrapper;
using System.Xml;
using PosCommons.Model;
using PosCommons.Model.ResultEntity;
using PosCommons.Model.Entity;
using PosCommons.Model.ProductModel;
using PosCommons.NetWork;
using PosCommons.CommonMethod;
using PosCommons.UI;
using DevExpress.Utils;
using System.Windows.Forms.VisualStyles;
using Newtonsoft.Json;
using System.Drawing.Drawing2D;
using PosCommons.Define.ModbusTCP;
using Newtonsoft.Json.Linq;
namespace payment
{
    public partial class Pay : PosCommons.Moudule.BaseForm
    {
        /// <summary>
        /// Does work only when payList holds at least one member-balance item. Posts the trade and
        /// only logs a failure, returning nothing to the caller.
        /// </summary>
        public void ABCPNFCPayResult()
        {
            string reqSerial = "";
            List<PayItem> memberBalanceItems = payList.Where(w => w.payMethodTypeId == "CRMMEMBERPAYMENTS").ToList();
            if (memberBalanceItems != null)
            {
                if (memberBalanceItems.Count > 0)
                {
                    // Only the first member-balance item counts; any further ones are ignored.
                    decimal bal = memberBalanceItems[0].maxAmount;

                    //构造请求数据
                    JArray amtarray = new JArray();

                    JObject amtDetailAccountSubs = new JObject();
                    // The amount is sent as the decimal's text in yuan, for example 12.50m gives
                    // "12.50", not as cents.
                    amtDetailAccountSubs.Add("amount", bal.ToString());
                    amtDetailAccountSubs.Add("templateId", "YOUR_TEMPLATE_ID");
                    amtDetailAccountSubs.Add("forceUse", "Y");
                    amtarray.Add(amtDetailAccountSubs);

                    JObject preset_pay_tool_sub = new JObject();
                    preset_pay_tool_sub.Add("MERCHANTCARD_ZKT", amtarray);
                    JObject preset_pay_tool = new JObject();
                    // The value is the inner object already serialized to text, so extend_params
                    // carries an object whose one field is a JSON string, not a nested object.
                    preset_pay_tool.Add("preset_pay_tool", preset_pay_tool_sub.ToString());

                    JObject invoceReqSub = new JObject();
                    invoceReqSub.Add("out_trade_no", orderId);
                    // Takes the total parsed from label4's text in its own units. It is not
                    // multiplied by 100 as in ABCPPayResultUpload.
                    invoceReqSub.Add("total_amount", Convert.ToDecimal(this.label4.Text));
                    invoceReqSub.Add("subject", "当面付");
                    invoceReqSub.Add("scene", "bar_code");
                    // NFCBarCode must already hold the code read from the customer's device before
                    // this call.
                    invoceReqSub.Add("auth_code", this.NFCBarCode);
                    invoceReqSub.Add("product_code", "FACE_TO_FACE_PAYMENT");
                    invoceReqSub.Add("extend_params", preset_pay_tool);

                    reqSerial = invoceReqSub.ToString();
                    string url = SystemCommon.getStringSystemParam("MTCOUPON_URL") + "mark/alipay/alipayTradePay";

                    string strAntPointsInfo = RestClient.TradePostRequest(url, reqSerial);

                    JObject rspInfo = (JObject)JsonConvert.DeserializeObject(strAntPointsInfo);
                    if (rspInfo != null)
                    {
                        if (rspInfo["code"] != null)
                        {
                            // Any code other than "200", or a missing code, is logged. The success
                            // path does nothing further here.
                            if (rspInfo["code"].ToString() != "200")
                            {
                                logger.Error("ABCPPayResult订单上报失败：" + rspInfo);
                            }
                        }
                        else
                        {
                            logger.Error("ABCPPayResult订单上报失败：" + rspInfo);
                        }
                    }
                }
            }
        }
        /// <summary>
        /// Uploads the finished order only when a member-balance item exists, then shows the result
        /// pages on success. Payment amounts, the total and the discount are all converted to
        /// integer cents before sending.
        /// </summary>
        public void ABCPPayResultUpload()
        {
            string reqSerial = "";
            List<PayItem> memberBalanceItems = payList.Where(w => w.payMethodTypeId == "CRMMEMBERPAYMENTS").ToList();
            // Balance in cents from the first member item, e.g. maxAmount 12.34 gives 1234.
            // Convert.ToInt32 rounds half to even, so 12.345 gives 1234.
            int bal = memberBalanceItems.Count > 0 ? Convert.ToInt32(memberBalanceItems[0].maxAmount * 100) : 0;
            // Sums every non-member item, e.g. 5.00 and 3.50 give 850 cents.
            int amt = Convert.ToInt32(payList.Where(w => w.payMethodTypeId != "CRMMEMBERPAYMENTS").Sum(p => p.maxAmount) * 100);
            List<PayItem> mobilePayItems = payList.Where(w => w.payMethodTypeId == "MOBILEPAYMENTS").ToList();

            if (memberBalanceItems != null)
            {
                if (memberBalanceItems.Count > 0)
                {
                    string pay_channel = "others";
                    string pay_channeltitle = "其它支付";

                    if (mobilePayItems != null)
                    {
                        // Two or more mobile items are reported as "others" rather than one
                        // channel.
                        if (mobilePayItems.Count >= 2)
                        {
                            pay_channel = "others";
                            pay_channeltitle = "其它支付";
                        }
                        else
                        {
                            // With exactly one mobile item, platformType "3" means alipay and
                            // anything else wechat. With none, the channel stays "others".
                            for (int i = 0; i < mobilePayItems.Count; i++)
                            {
                                if (mobilePayItems[i].platformType == "3")
                                {
                                    pay_channel = "alipay";
                                    pay_channeltitle = "支付宝支付";
                                }
                                else
                                {
                                    pay_channel = "wechat";
                                    pay_channeltitle = "微信支付";
                                }
                            }
                        }
                    }
                    // A null ftoken gives "others" and a non-empty ftoken gives "face".
                    string pay_source = "others";
                    if (ftoken == null)
                    {
                        pay_source = "others";
                    }
                    else
                    {
                        if (!(ftoken == null || ftoken.ToString() == ""))
                        {
                            pay_source = "face";
                        }
                        else
                        {
                            pay_source = "barcode";
                        }
                    }

                    // The discount from label8 is converted to cents only when positive, e.g. 2.00
                    // gives 200. Otherwise it stays 0 and the discounts entry is left out below.
                    int cs = 0;
                    if (Convert.ToDecimal(this.label8.Text) > 0)
                    {
                        cs =  Convert.ToInt32(Convert.ToDecimal(this.label8.Text) * 100);
                    }
                    //构造请求数据
                    JObject invoceReq = new JObject();
                    invoceReq.Add("result_type", "business_pay");
                    invoceReq.Add("source", "TRADE_UPLOAD_DRAGONFLY");

                    invoceReq.Add("pay_channel", pay_channel);
                    invoceReq.Add("pay_source", pay_source);
                    invoceReq.Add("trade_no", orderId);
                    // The order's original total in cents, e.g. a label4 text of 25.80 gives 2580.
                    invoceReq.Add("origin_amount", Convert.ToInt32(Convert.ToDecimal(this.label4.Text) * 100));
                    // Uses the machine's local clock, formatted as year-month-day and 24-hour
                    // time.
                    invoceReq.Add("actual_pay_time", DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss"));
                    JArray payArray = new JArray();
                    JObject payHY = new JObject();
                    payHY.Add("title", "余额消费");
                    payHY.Add("amount", bal);
                    payArray.Add(payHY);
                    // The other-payments entry is added only when non-member items sum above zero.
                    // The balance entry is always present.
                    if (amt > 0)
                    {
                        JObject payQT = new JObject();
                        payQT.Add("title", "其它支付合计");
                        payQT.Add("amount", amt);
                        payArray.Add(payQT);
                    }

                    JArray payDArray = new JArray();
                    JObject discounts = new JObject();
                    discounts.Add("title", "合计优惠");
                    discounts.Add("amount", cs);
                    payDArray.Add(discounts);

                    JObject business_infos = new JObject();
                    business_infos.Add("payments", payArray);
                    // payDArray is built regardless, but it is attached only for a positive
                    // discount.
                    if (cs > 0)
                    {
                        business_infos.Add("discounts", payDArray);
                    }
                    invoceReq.Add("business_infos", business_infos);

                    // Serialized compactly, unlike the indented request in ABCPNFCPayResult.
                    reqSerial = invoceReq.ToString(Newtonsoft.Json.Formatting.None);

                    string url = SystemCommon.getStringSystemParam("MTCOUPON_URL") + "mark/alipay/alipayMerchantOrderIotUpload";

                    string strAntPointsInfo = RestClient.TradePostRequest(url, reqSerial);

                    JObject rspInfo = (JObject)JsonConvert.DeserializeObject(strAntPointsInfo);
                    if (rspInfo != null)
                    {
                        if (rspInfo["code"] != null)
                        {
                            // Opens the pages in a fixed order: the POS template page first, then
                            // the cashier page.
                            if (rspInfo["code"].ToString() == "200")
                            {
                                ABCPShowPage();
                                ABCPNFCShowPage();
                        }
                            else
                            {
                                logger.Error("ABCPPayResultUpload订单上报失败：" + rspInfo);
                            }
                        }
                        else
                        {
                            logger.Error("ABCPPayResultUpload订单上报失败：" + rspInfo);
                        }
                    }
                }
            }
        }
        /// <summary>
        /// Asks the "BPaaSCashier" service to show the payResult page with payStatus 1 for the
        /// current orderId and ftoken. The first callback is empty. The second checks the returned
        /// string x; if x is empty or deserializes to null, it logs the failure and stops the NFC
        /// SKU and NFC mobile-payment services.
        /// </summary>
        public void ABCPNFCShowPage()
        {
            string ABCPStr = "";
            JObject payTrade = new JObject();
            payTrade.Add("payStatus", 1);
            payTrade.Add("dynamicIdType", "business_pay");
            payTrade.Add("tradeNo", orderId);
            payTrade.Add("ftoken", ftoken);

            JObject tplData = new JObject();
            tplData.Add("payTrade", payTrade);

            JObject openTpl = new JObject();
            openTpl.Add("page", "payResult");
            openTpl.Add("operateType", "show");
            openTpl.Add("bpaasExecutor", "dragonfly");
            // params is tplData serialized to compact text, so the page receives nested JSON as a
            // string field.
            openTpl.Add("params", tplData.ToString(Newtonsoft.Json.Formatting.None));

            ABCPStr = (openTpl.ToString(Newtonsoft.Json.Formatting.None));
            AbcpInvoke.AbcpStartService(appId, "BPaaSCashier", ABCPStr, new AbcpInvoke.CallbackResponse((result, sub_code, sub_msg, x) =>
            {
            }), new AbcpInvoke.CallbackResponse((result, sub_code, sub_msg, x) =>
            {
            // Only an exactly empty string counts as no data here. Any non-empty x is parsed and
            // cast to JObject.
            if (x != "")
                {
                    JObject rspInfo = (JObject)JsonConvert.DeserializeObject(x);
                    if (rspInfo != null)
                    {
                    }
                    else
                    {
                        logger.Error("ABCPNFCShowPage唤起NFC支付结果页失败：" + x);
                        ABCPStop.stopNFCSKU();
                        ABCPStop.stopNFCMobilePayment();
                }
            }
                else
                {
                    logger.Error("ABCPNFCShowPage唤起NFC支付结果页失败：" + x);
                    ABCPStop.stopNFCSKU();
                    ABCPStop.stopNFCMobilePayment();
            }
            }));
        }
        /// <summary>
        /// Same payload as ABCPNFCShowPage, but it targets the "BPaaSTemplatePosV1" service. On
        /// failure it stops the plain SKU and mobile-payment services instead of the NFC ones.
        /// </summary>
        public void ABCPShowPage()
        {
            string ABCPStr = "";
            JObject payTrade = new JObject();
            payTrade.Add("payStatus", 1);
            payTrade.Add("dynamicIdType", "business_pay");
            payTrade.Add("tradeNo", orderId);
            payTrade.Add("ftoken", ftoken);

            JObject tplData = new JObject();
            tplData.Add("payTrade", payTrade);

            JObject openTpl = new JObject();
            openTpl.Add("page", "payResult");
            openTpl.Add("operateType", "show");
            openTpl.Add("bpaasExecutor", "dragonfly");
            openTpl.Add("params", tplData.ToString(Newtonsoft.Json.Formatting.None));

            ABCPStr = (openTpl.ToString(Newtonsoft.Json.Formatting.None));
            AbcpInvoke.AbcpStartService(appId, "BPaaSTemplatePosV1", ABCPStr, new AbcpInvoke.CallbackResponse((result, sub_code, sub_msg, x) =>
            {
            }), new AbcpInvoke.CallbackResponse((result, sub_code, sub_msg, x) =>
            {
            // Empty x and x that deserializes to null take the same log-and-stop path. A parsed
            // object is accepted without further checks.
            if (x != "")
                {
                    JObject rspInfo = (JObject)JsonConvert.DeserializeObject(x);
                    if (rspInfo != null)
                    {
                    }
                    else
                    {
                        logger.Error("ABCPShowPage唤起蜻蜓支付结果页失败：" + x);
                        ABCPStop.stopSKU();
                        ABCPStop.stopMobilePayment();
            }
            }
                else
                {
                    logger.Error("ABCPShowPage唤起蜻蜓支付结果页失败：" + x);
                    ABCPStop.stopSKU();
                    ABCPStop.stopMobilePayment();
        }
            }));
        }

        #region 资源清理

        /// <summary>
        /// 清理所有正在使用的资源。
        /// </summary>
        /// <param name="disposing">如果应释放托管资源，为 true；否则为 false。</param>
        protected override void Dispose(bool disposing)
        {
            // The designer's components container is released only on an explicit dispose. The
            // base form is disposed in both cases.
            if (disposing && (components != null))
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }

        #endregion
    }
}
