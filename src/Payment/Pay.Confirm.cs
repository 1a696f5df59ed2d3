/*
 * Handles the confirm button of the payment form, and payType decides which of two paths it takes.
 * The sale path settles each unpaid payment entry against its remote service in a fixed order and
 * then deducts the member card. Once nothing is left to pay, it builds the order header, lines
 * with apportioned prices, discount rows, delivery, stock movements and payments, saves them in
 * one call, then prints and starts the device steps. The return path reverses the original
 * payments, expands combination products into components, builds return, receive, refund and stock
 * records from the stored sale, saves them in one call and prints the slip. Both paths share the
 * posting date read first, one timestamp, and form state such as payList, orderId, storeId and the
 * amount labels.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Drawing;
using System.IO.Ports;
using System.Linq;
using System.Management;
using System.Text;
using System.Threading;
using System.Windows.Forms;
using DevExpress.XtraGrid.Columns;
using DevExpress.XtraGrid.Views.Grid.ViewInfo;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using NLog;
using PaymentDll;
using PosCommons.Card;
using PosCommons.CommonMethod;
using PosCommons.CustomerScreen;
using PosCommons.Database;
using PosCommons.Database.BLL;
using PosCommons.Model;
using PosCommons.Moudule;
using PosCommons.Moudule.DLL;
using PosCommons.Model.Coupons;
using PosCommons.Model.ProductModel;
using PosCommons.Model.QrcodeModel;
using PosCommons.Model.ReceiveModel;
using PosCommons.Model.ReturnModel;
using PosCommons.Model.Temp;
using PosCommons.Model.UserModel;
using PosCommons.NetWork;
using PosCommons.Print;
using PosCommons.UI;
using PosCommons.UUID;
using ThoughtWorks.QRCode.Codec;

namespace payment
{
    public partial class Pay : BaseForm
    {
        /// <summary>
        /// 确定收款
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void confirmBtn_Click(object sender, EventArgs e)
        {
            // The outer try catches anything thrown outside the two path handlers, mainly the
            // posting date read, and answers with a tip dialog instead of a modal one.
            try
            {
                #region 业务校验
                // These headers and lists are filled by one path each and handed to that path's
                // single save call. The sale path uses the order, delivery and discount ones, the
                // return path uses the return, receive and refund ones, and invItems serves both.
                OrderHeaderModel o = new OrderHeaderModel();
                // resHeader stays null unless the sale is a reservation, and the save call
                // receives it either way.
                ReserveOrderHeaderModel resHeader = null;
                List<OrderItemModel> orderItem = new List<OrderItemModel>();
                DeliveryHeaderModel deHeader = new DeliveryHeaderModel();
                List<DeliveryItemModel> deOrders = new List<DeliveryItemModel>();
                List<InventoryTransferModel> invItems = new List<InventoryTransferModel>();
                ReturnOrderHeadModel orderHeader = new ReturnOrderHeadModel();
                List<ReturnOrderItemModel> returnItems = new List<ReturnOrderItemModel>();
                List<RefundOrderModel> refundOrders = new List<RefundOrderModel>();
                ReceiveHeaderModel inveH = new ReceiveHeaderModel();
                List<ReceiveItemModel> receiveItems = new List<ReceiveItemModel>();
                List<OrderDiscout> orderDis = new List<OrderDiscout>();
                List<ReturnOrderDiscout> returnOrderDiscouts = new List<ReturnOrderDiscout>();
                // The string round trip drops the milliseconds, so 10:15:30.789 becomes 10:15:30.
                // Every record written by this click shares this stamp.
                DateTime currentTime = Convert.ToDateTime(DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss"));
                // userId is written as creator and updater on the sale and return records.
                string userId = UserLoginModel.PARTY_ID;
                // dtlList collects the card refund entries of the return path, which are sent
                // together in one request after the refund loop.
                List<DTL> dtlList = new List<DTL>();

                // postingDate is filled through the ref argument and is stamped on headers, lines,
                // discount rows, payments and refunds of both paths.
                DateTime postingDate = new DateTime();
                // The posting date is read before anything else. A failure here stops the click
                // before any remote settlement or refund is sent.
                ReturnBaseModel dateflag = BLL.DbBLL.getPostingData(storeId, ref postingDate);
                if (dateflag == null || dateflag.flag == "F")
                {
                    NewMessageDialog.showDialog("提示信息", NewMessageDialog.MessageDialogStyle.Affirm, "获取门店过账日期失败！");
                    return;
                }
                #endregion

                #region 数据记录

                // Only a null payType takes the sale path. Any other value, an empty string
                // included, takes the return path.
                if (payType == null && payType != "")
                {
                    // The sale path has its own catch, which logs the message and shows a generic
                    // failure dialog. Settlements finished before the exception keep their success
                    // mark.
                    try
                    {
                        #region 暂停商品
                        // ABCPStop.stopSKU runs first, before any payment is settled.
                        ABCPStop.stopSKU();
                        #endregion

                        #region 数据接收
                        // res is cast to OutRes here and again later, so a res of another type
                        // throws into the sale catch.
                        itemList = ((OutRes)res).saleItemsOut;
                        // itemsLis is filled during recording with the same line objects and is
                        // what the receipt call receives.
                        List<SaleItem> itemsLis = new List<SaleItem>();
                        // This loop reorders payList in place. Taking the item at i out and
                        // inserting it at 0 shifts the earlier items up by one, so i + 1 still
                        // reaches an unseen item and each entry is visited once. The listed
                        // methods end up at the front in reverse of their first order:
                        // [CASH, CRMQUAN_PAY, INTEGRAL_PAY] becomes
                        // [INTEGRAL_PAY, CRMQUAN_PAY, CASH].
                        for (int i = 0; i < payList.Count; i++)
                        {
                            // Each test is an exact match on payMethodTypeId, so a method whose id
                            // only contains one of these texts keeps its place.
                            if (payList[i].payMethodTypeId == "CRMQUAN_PAY" || payList[i].payMethodTypeId == "CRMQUAN_PAY_YY" ||
                                payList[i].payMethodTypeId == "MOBILEPAYMENTS" || payList[i].payMethodTypeId == "MEITUAN_PAY" ||
                                payList[i].payMethodTypeId == "ALIPAY_PAY" || payList[i].payMethodTypeId == "DYLK_PAY" ||
                                payList[i].payMethodTypeId == "INTEGRAL_PAY" || payList[i].payMethodTypeId == "CRM_PAYCODE" ||
                                payList[i].payMethodTypeId == "CRM_SMALL_CARD" || payList[i].payMethodTypeId == "CRMMEMBERPAYMENTS" ||
                                payList[i].payMethodTypeId == "CRMYYQ")
                            {
                                PayItem item = payList[i];
                                payList.Remove(item);
                                payList.Insert(0, item);
                            }
                        }

                        // This is the same in-place move for MOBILEPAYMENTS alone, so a mobile
                        // payment ends up first. The order matters twice below. The settlement
                        // loop works front to back and stops at the first failure, and the order
                        // flag is read from the first successful entry.
                        for (int i = 0; i < payList.Count; i++)
                        {
                            if (payList[i].payMethodTypeId == "MOBILEPAYMENTS")
                            {
                                PayItem item = payList[i];
                                payList.Remove(item);
                                payList.Insert(0, item);
                            }
                        }

                        // The refresh makes the grid show the new order.
                        gridControl1.RefreshDataSource();

                        // Only entries not yet marked successful are settled. Each failure below
                        // returns while earlier entries keep their success mark. Pressing confirm
                        // again therefore resumes at the failed entry and does not charge the
                        // earlier ones a second time.
                        foreach (PayItem mpi in payList.Where(w => !w.isSuccess))
                        {
                            // Each branch settles one kind of payment. On success it sets statusId
                            // PMNT_RECEIVED and isSuccess. A failure shows a dialog and returns
                            // from the whole click, so the entries after it are not settled.
                            if (mpi.payMethodTypeId == "INTEGRAL_PAY")
                            {

                                // The endpoint is the RESTFUL_URL system parameter with the points
                                // deduction path appended.
                                string uri = SystemCommon.getStringSystemParam("RESTFUL_URL") + "consumer/integralsubtract";
                                // The points deducted are maxAmount × integralConsumePercent, e.g.
                                // 12.50 × 100 gives 1250.00. A reply status of "0" means success.
                                string postData = "partyId=" + partyId + "&integralNumber=" + (mpi.maxAmount * Convert.ToDecimal(integralConsumePercent))
                                                  + "&orderId=" + orderId + "&productStoreId=" + UserLoginModel.PRODUCT_STORE_ID;
                                // The body is a key=value text joined with &, unlike the JSON
                                // bodies of the other branches, and the reply text is parsed
                                // below.
                                string data = RestClient.post(uri, postData);

                                // Parsing inside the try means an unreadable reply lands in the
                                // catch with the balance or network message.
                                IntegralConsumeInfo integralConsumeInfo = new IntegralConsumeInfo();
                                try
                                {
                                    integralConsumeInfo = JsonTools.DeserializeObject<IntegralConsumeInfo>(data);
                                    if (integralConsumeInfo.status == "0")
                                    {
                                        // PMNT_RECEIVED is later stored as the payment's
                                        // STATUS_ID.
                                        mpi.statusId = "PMNT_RECEIVED";
                                        mpi.isSuccess = true;
                                    }
                                    else
                                    {
                                        // Whichever button the cashier picks, the click ends here.
                                        // The entry stays unpaid, and the grid shows it unpaid.
                                        if (NewMessageDialog.showDialog("提示消息", NewMessageDialog.MessageDialogStyle.AffirmCancel, "INTEGRAL_PAY 支付失败，" + integralConsumeInfo.message) == DialogResult.OK)
                                        {
                                            mpi.isSuccess = false;
                                        }
                                        gridControl1.RefreshDataSource();
                                        return;
                                    }
                                }
                                catch (Exception)
                                {
                                    // The catch covers both a failed request and a reply that
                                    // cannot be read as IntegralConsumeInfo.
                                    if (NewMessageDialog.showDialog("提示消息", NewMessageDialog.MessageDialogStyle.AffirmCancel, "INTEGRAL_PAY 支付失败，请检查余额是否充足或核查网络状态！") == DialogResult.OK)
                                    {
                                        mpi.isSuccess = false;
                                    }
                                    gridControl1.RefreshDataSource();
                                    return;
                                }
                            }
                            else if (mpi.payMethodTypeId == "CRM_PAYCODE")
                            {
                                try
                                {
                                    // StringUtil.Sign turns these fields into the sign value. Both
                                    // the signed field and the sent text use the default string
                                    // form of maxAmount, so they carry the same amount text.
                                    Dictionary<string, string> signFields = new Dictionary<string, string>();
                                    signFields.Add("memberCard", mpi.memberCard);
                                    signFields.Add("payMent", mpi.maxAmount.ToString());
                                    signFields.Add("shopCode", UserLoginModel.PRODUCT_STORE_ID);
                                    signFields.Add("tradeId", "");
                                    // The sign covers the same four fields that are sent in the
                                    // body, tradeId included even though it is empty.
                                    string writeOffData = "memberCard=" + mpi.memberCard + "&payMent=" + mpi.maxAmount + "&shopCode=" + UserLoginModel.PRODUCT_STORE_ID + "&tradeId=" + "&sign=" + StringUtil.Sign(signFields);

                                    // Request and reply are both logged, so a write-off can be
                                    // traced in the log whatever its outcome.
                                    logger.Info("支付码核销  请求数据：" + writeOffData);
                                    string crmUrl = SystemCommon.getStringSystemParam("CRM_PAYCODE_HX_RESTFUL_URL");
                                    string writeOffReply = RestClient.post(crmUrl + "svvs/dalmedexApi/writeOffByEleCodeForDalmeDex", writeOffData);
                                    logger.Info("支付码核销  返回数据：" + writeOffReply);

                                    // A reply that is not a JSON object makes this parse or cast
                                    // throw, and the catch below shows the network message.
                                    JObject writeOffJson = (JObject)JsonConvert.DeserializeObject(writeOffReply);

                                    // A status of "1" means failure. Success needs code 200 and a
                                    // tradeId in result, which is stored as extPaymentId.
                                    if (writeOffJson["status"] != null && "1".Equals(writeOffJson["status"].ToString()))
                                    {
                                        if (NewMessageDialog.showDialog("提示消息", NewMessageDialog.MessageDialogStyle.AffirmCancel, "会员支付码 支付失败，请检查余额是否充足或核查网络状态！") == DialogResult.OK)
                                        {
                                            mpi.isSuccess = false;
                                        }
                                        gridControl1.RefreshDataSource();
                                        return;
                                    }
                                    else if (writeOffJson["code"] != null && "200".Equals(writeOffJson["code"].ToString()))
                                    {
                                        mpi.statusId = "PMNT_RECEIVED";
                                        // result is parsed again as its own JSON object, and
                                        // tradeId is read from it.
                                        JObject writeOffResult = (JObject)JsonConvert.DeserializeObject(writeOffJson["result"].ToString());
                                        mpi.extPaymentId = writeOffResult["tradeId"].ToString();
                                        mpi.isSuccess = true;
                                    }
                                    else
                                    {
                                        // Any reply with neither status 1 nor code 200 lands here,
                                        // and its msg is logged and shown to the cashier.
                                        logger.Info("支付码核销  restful exception:" + writeOffJson["msg"].ToString());
                                        if (NewMessageDialog.showDialog("提示消息", NewMessageDialog.MessageDialogStyle.AffirmCancel, "会员支付码 支付失败，" + writeOffJson["msg"].ToString()) == DialogResult.OK)
                                        {
                                            mpi.isSuccess = false;
                                        }
                                        gridControl1.RefreshDataSource();
                                        return;
                                    }
                                }
                                catch (Exception ex)
                                {
                                    // On an exception the entry stays unpaid, and no retry choice
                                    // is offered.
                                    logger.Error("支付码核销 exception:" + ex.Message);
                                    NewMessageDialog.showDialog("提示消息", "网络异常!");
                                    return;
                                }
                            }
                            else if (mpi.payMethodTypeId == "CRMMEMBERPAYMENTS")
                            {
                                try
                                {
                                    Random randomNum = new Random();
                                    // The nonce is a multiple of 1000 between 1000 and 998000.
                                    int number = randomNum.Next(1, 999) * 1000;
                                    string nonceNum = number.ToString();
                                    // The timestamp and nonce are signed below and sent again in
                                    // the body, so both must be the values used for the token.
                                    string timestamp = StringUtil.CreateTimeStamp();

                                    // bizId is orderId alone, multiMark and deviceSn both carry
                                    // the product store id, operatorId is partId, and amount is
                                    // the plain decimal maxAmount.
                                    string prams = "{\"bizId\":\"" + orderId +
                                                     "\",\"customerId\":\"" + customerId +
                                                     "\",\"multiMark\":\"" + UserLoginModel.PRODUCT_STORE_ID +
                                                     "\",\"deviceSn\":\"" + UserLoginModel.PRODUCT_STORE_ID +
                                                     "\",\"amount\":\"" + mpi.maxAmount + "\",\"operatorId\":\"" + partId + "\"}";
                                    // Endpoint, credentials and the action name all come from
                                    // system parameters, and the coupon and points branches read
                                    // the same OpenId, GrantCode and key.
                                    string qmurl = SystemCommon.getStringSystemParam("QM_BALANCE_DEDUCTION_URL");
                                    string openId = SystemCommon.getStringSystemParam("QM_OPEN_ID");
                                    string grantrcode = SystemCommon.getStringSystemParam("QM_GRANTRCODE");
                                    string open_key = SystemCommon.getStringSystemParam("QM_OPEN_KEY");
                                    string balanceDeduction = SystemCommon.getStringSystemParam("QM_BALANCE_DEDUCTION");

                                    // The token signs only OpenId, GrantCode, Timestamp and Nonce.
                                    // The Params payload is not part of the signature.
                                    Dictionary<string, string> bodyDataSign = new Dictionary<string, string>();

                                    bodyDataSign.Add("OpenId", openId);
                                    bodyDataSign.Add("GrantCode", grantrcode);
                                    bodyDataSign.Add("Timestamp", timestamp);
                                    bodyDataSign.Add("Nonce", nonceNum);

                                    string signParams = StringUtil.SortStr(bodyDataSign);//拼接字符串

                                    string encrySignParam = StringUtil.HMACSHA1Text(signParams, open_key);//加密 并转化16进制大写

                                    string token = StringUtil.HttpUrlEncode(encrySignParam);//utf-8转码


                                    //拼接报文

                                    string body = "{\"OpenId\":\"" + openId + "\",\"GrantCode\":\"" + grantrcode + "\",\"Timestamp\":\"" + timestamp + "\",\"Nonce\":\"" + nonceNum + "\",\"Token\":\"" + token + "\",\"Action\": \"" + balanceDeduction + "\",\"Params\":" + prams + "}";

                                    // The body carries the signed fields, Token, the Action read
                                    // from QM_BALANCE_DEDUCTION and prams as a nested object, not
                                    // as a string.
                                    logger.Info("企迈会员余额核销  请求数据：" + body);
                                    //post会员余额核销接口
                                    string res = RestClient.postForCrm(qmurl, body);
                                    logger.Info("企迈会员余额核销  返回数据：" + res);

                                    // The cast, and the bool cast of status below, throw on an
                                    // unexpected reply, and the catch then offers the retry
                                    // prompt.
                                    JObject json_OBJ = (JObject)JsonConvert.DeserializeObject(res);


                                    bool status = (bool)json_OBJ["status"];



                                    // Success needs status true and the text 请求成功 somewhere in the
                                    // raw reply. On failure the reason is read from msg when
                                    // status is true and from message when it is false.
                                    if (status && res.Contains("请求成功"))
                                    {
                                        // data is parsed again as its own object so that bizId can
                                        // be read from it.
                                        JObject json = (JObject)JsonConvert.DeserializeObject(json_OBJ["data"].ToString());

                                        mpi.statusId = "PMNT_RECEIVED";
                                        mpi.isSuccess = true;
                                        // This bizId, kept in sysTransactionId, is what the return
                                        // path sends to reverse the balance deduction.
                                        mpi.sysTransactionId = json["bizId"].ToString();
                                        //刷卡购小料
                                        if (barCode != "")
                                        {
                                            // With a non-empty barCode, ABCPPayResult and
                                            // ABCPPayResultUpload run right after the balance
                                            // deduction, before later entries are settled.
                                            ABCPPayResult();
                                            ABCPPayResultUpload();
                                        }
                                    }
                                    else
                                    {
                                        if (status)
                                        {
                                            logger.Error("企迈会员余额核销失败 失败消息 " + json_OBJ["msg"].ToString());
                                            NewMessageDialog.showDialog("失败消息", json_OBJ["msg"].ToString());
                                        }
                                        else
                                        {
                                            NewMessageDialog.showDialog("失败消息", json_OBJ["message"].ToString());
                                            logger.Error("企迈会员余额核销失败 失败消息 " + json_OBJ["message"].ToString());
                                        }
                                        if (NewMessageDialog.showDialog("提示消息", NewMessageDialog.MessageDialogStyle.AffirmCancel, "会员余额 支付失败，请检查余额是否充足或核查网络状态！") == DialogResult.OK)
                                        {
                                            mpi.isSuccess = false;
                                        }
                                        gridControl1.RefreshDataSource();
                                        return;
                                    }
                                }
                                catch (Exception ex)
                                {
                                    // An exception after the remote call, such as a reply without
                                    // data or bizId, also lands here with the retry prompt.
                                    logger.Error("CRM会员核销 exception:" + ex.Message);
                                    if (NewMessageDialog.showDialog("提示消息", NewMessageDialog.MessageDialogStyle.AffirmCancel, "CRM会员余额 支付失败，请检查余额是否充足或核查网络状态！") == DialogResult.OK)
                                    {
                                        mpi.isSuccess = false;
                                    }
                                    gridControl1.RefreshDataSource();
                                    return;
                                }
                            }
                            else if (mpi.payMethodTypeId == "CRMQUAN_PAY")
                            {
                                try
                                {
                                    Random randomNum = new Random();
                                    int number = randomNum.Next(1, 999) * 1000;
                                    string nonceNum = number.ToString();
                                    // couponCode is the coupon number held in extPaymentId before
                                    // settlement, and it is written back unchanged on success.
                                    string couponCode = mpi.extPaymentId;
                                    string timestamp = StringUtil.CreateTimeStamp();
                                    string prams = null;

                                    // Amounts go out in cents. Convert.ToInt32 on a decimal rounds
                                    // halves to even, so 23.45 gives 2345 and 12.345 gives 1234.
                                    decimal d = 100;

                                    if (mpi.remarks == "COUPON_CODE")
                                    {
                                        // The bizId is orderId plus "Q", which keeps it apart from
                                        // the member balance bizId that uses orderId alone. A
                                        // COUPON_CODE entry also sends type 1.
                                        prams = "{\"bizId\":\"" + orderId + "Q" +
                                         "\",\"customerId\":\"" + customerId +
                                         "\",\"couponsCardList\":[\"" + couponCode +
                                          "\"],\"type\":\"1\",\"multiMark\":\"" + storeId +
                                          "\",\"orderAmount\":\"" + Convert.ToInt32(Convert.ToDecimal(label4.Text) * d) +

                                          "\",\"orderNo\":\"" + orderId +
                                           "\",\"amount\":\"" + Convert.ToInt32(mpi.maxAmount * d) + "\"}";
                                    }
                                    else
                                    {
                                        // orderAmount is the collected total from label4 in cents,
                                        // and amount is this entry's own amount in cents. A label4
                                        // that is not numeric throws into the catch.
                                        prams = "{\"bizId\":\"" + orderId + "Q" +
                                         "\",\"customerId\":\"" + customerId +
                                         "\",\"couponsCardList\":[\"" + couponCode +
                                          "\"],\"multiMark\":\"" + storeId +
                                          "\",\"orderAmount\":\"" + Convert.ToInt32(Convert.ToDecimal(label4.Text) * d) +

                                          "\",\"orderNo\":\"" + orderId +
                                           "\",\"amount\":\"" + Convert.ToInt32(mpi.maxAmount * d) + "\"}";
                                    }


                                    // The coupon endpoint and action come from
                                    // QM_COUPON_VERIFICATION parameters, and signing uses the same
                                    // four fields as the balance branch.
                                    string qmurl = SystemCommon.getStringSystemParam("QM_COUPON_VERIFICATION_URL");
                                    string openId = SystemCommon.getStringSystemParam("QM_OPEN_ID");
                                    string grantrcode = SystemCommon.getStringSystemParam("QM_GRANTRCODE");
                                    string open_key = SystemCommon.getStringSystemParam("QM_OPEN_KEY");
                                    string couponVerification = SystemCommon.getStringSystemParam("QM_COUPON_VERIFICATION");

                                    Dictionary<string, string> bodyDataSign = new Dictionary<string, string>();

                                    bodyDataSign.Add("OpenId", openId);
                                    bodyDataSign.Add("GrantCode", grantrcode);
                                    bodyDataSign.Add("Timestamp", timestamp);
                                    bodyDataSign.Add("Nonce", nonceNum);

                                    string signParams = StringUtil.SortStr(bodyDataSign);//拼接字符串

                                    string encrySignParam = StringUtil.HMACSHA1Text(signParams, open_key);//加密 并转化16进制大写

                                    string token = StringUtil.HttpUrlEncode(encrySignParam);//utf-8转码


                                    //拼接报文
                                    string body = "{\"OpenId\":\"" + openId +
                                                    "\",\"GrantCode\":\"" + grantrcode +
                                                    "\",\"Timestamp\":\"" + timestamp +
                                                    "\",\"Nonce\":\"" + nonceNum +
                                                    "\",\"Token\":\"" + token +
                                                    "\",\"Action\": \"" + couponVerification +
                                                    "\",\"Params\":" + prams + "}";


                                    logger.Info("企迈会员优惠券核销  请求数据：" + body);
                                    //post优惠券核销接口
                                    string res = RestClient.postForCrm(qmurl, body);
                                    logger.Info("企迈会员优惠券核销  返回数据：" + res);

                                    // status must be present and boolean, otherwise the cast
                                    // throws into the catch, which offers no retry.
                                    JObject json_OBJ = (JObject)JsonConvert.DeserializeObject(res);
                                    bool status = (bool)json_OBJ["status"];



                                    if (status && res.Contains("请求成功"))
                                    {
                                        JObject json = (JObject)JsonConvert.DeserializeObject(json_OBJ["data"].ToString());

                                        mpi.statusId = "PMNT_RECEIVED";
                                        mpi.isSuccess = true;
                                        // extPaymentId keeps the coupon code, and sysTransactionId
                                        // keeps the bizId that the return path sends to reverse
                                        // the coupon.
                                        mpi.extPaymentId = couponCode;


                                        mpi.sysTransactionId = json["bizId"].ToString();
                                    }
                                    else
                                    {
                                        if (status)
                                        {
                                            logger.Error("企迈会员优惠券 失败消息 " + json_OBJ["msg"].ToString());
                                            NewMessageDialog.showDialog("失败消息", json_OBJ["msg"].ToString());
                                        }
                                        else
                                        {
                                            NewMessageDialog.showDialog("失败消息", json_OBJ["message"].ToString());
                                            logger.Error("企迈会员优惠券 失败消息 " + json_OBJ["message"].ToString());
                                        }
                                        if (NewMessageDialog.showDialog("提示消息", NewMessageDialog.MessageDialogStyle.AffirmCancel, "会员优惠券 支付失败，请检查余额是否充足或核查网络状态！") == DialogResult.OK)
                                        {
                                            mpi.isSuccess = false;
                                        }
                                        gridControl1.RefreshDataSource();
                                        return;
                                    }
                                }
                                catch (Exception ex)
                                {
                                    logger.Error("CRM会员核销 exception:" + ex.Message);
                                    NewMessageDialog.showDialog("提示消息", "网络异常!");
                                    return;
                                }
                            }
                            else if (mpi.payMethodTypeId == "CRMJIFEN_PAY")
                            {
                                try
                                {
                                    // prams is left without its closing brace. The trailing "}}"
                                    // of body closes both objects, so the two strings have to
                                    // change together.
                                    string prams = "{\"balance\":\"" + Convert.ToInt32(mpi.maxAmount * 100) +
                                                   "\",\"bizId\":\"" + orderId +
                                                   "\",\"customerId\":\"" + customerId +
                                                   "\",\"multi_mark\":\"" + UserLoginModel.PRODUCT_STORE_ID + "\"";

                                    // balance is maxAmount in cents, e.g. 8.50 gives 850. The
                                    // endpoint is QM_POINTS_URL plus reducePoints, and the return
                                    // path calls reversePoints on the same base.
                                    string url = SystemCommon.getStringSystemParam("QM_POINTS_URL") + "reducePoints";
                                    string openId = SystemCommon.getStringSystemParam("QM_OPEN_ID");
                                    string grantrcode = SystemCommon.getStringSystemParam("QM_GRANTRCODE");
                                    string open_key = SystemCommon.getStringSystemParam("QM_OPEN_KEY");
                                    string timeStamp = StringUtil.CreateTimeStamp();
                                    Random randomNum = new Random();
                                    int number = randomNum.Next(1, 999) * 1000;
                                    string nonceNum = number.ToString();

                                    Dictionary<string, string> bodyDataSign = new Dictionary<string, string>();

                                    bodyDataSign.Add("OpenId", openId);
                                    bodyDataSign.Add("GrantCode", grantrcode);
                                    bodyDataSign.Add("Timestamp", timeStamp);
                                    bodyDataSign.Add("Nonce", nonceNum);

                                    string signParams = StringUtil.SortStr(bodyDataSign);//拼接字符串

                                    string encrySignParam = StringUtil.HMACSHA1Text(signParams, open_key);//加密 并转化16进制大写

                                    string token = StringUtil.HttpUrlEncode(encrySignParam);//utf-8转码


                                    //拼接报文
                                    string body = "{\"OpenId\":\"" + openId + "\",\"GrantCode\":\"" + grantrcode + "\",\"Timestamp\":\"" + timeStamp + "\",\"Nonce\":\"" + nonceNum + "\",\"Token\":\"" + token + "\",\"params\":" + prams + "}}";

                                    // Unlike the balance and coupon bodies, this one has no Action
                                    // field and names its payload params in lower case.
                                    string res = RestClient.postForCrm(url, body);
                                    logger.Info("企迈积分兑换请求数据：" + body + "，返回数据" + res);

                                    JObject json_OBJ = (JObject)JsonConvert.DeserializeObject(res);

                                    // A reply missing code or status goes to the else below, which
                                    // also marks the entry unpaid.
                                    if (json_OBJ["code"] != null && json_OBJ["status"] != null)
                                    {
                                        string code = json_OBJ["code"].ToString();
                                        bool status = (bool)json_OBJ["status"];


                                        // Success needs code 0, status true and the success text
                                        // in the raw reply. sysTransactionId is set to orderId,
                                        // and the return path sends that value to reversePoints.
                                        if (code.ToString() == "0" && status && res.Contains("请求成功"))
                                        {
                                            mpi.statusId = "PMNT_RECEIVED";
                                            mpi.isSuccess = true;

                                            mpi.sysTransactionId = orderId;
                                        }
                                        else
                                        {
                                            // A failed exchange always marks the entry unpaid. The
                                            // message falls back to fixed text when the reply has
                                            // none.
                                            if (json_OBJ["message"] == null || json_OBJ["message"].ToString() == "")
                                            {
                                                mpi.isSuccess = false;
                                                NewMessageDialog.showDialog("提示消息", "积分兑换失败，请核查网络状态！");
                                            }
                                            else
                                            {
                                                mpi.isSuccess = false;
                                                string msg = json_OBJ["message"].ToString();
                                                NewMessageDialog.showDialog("提示消息", msg);
                                            }
                                            gridControl1.RefreshDataSource();

                                            return;
                                        }

                                    }
                                    else
                                    {
                                        // The reply lacked code or status. Its message is shown
                                        // when present, and a fixed retry text otherwise.
                                        if (json_OBJ["message"] == null || json_OBJ["message"].ToString() == "")
                                        {
                                            mpi.isSuccess = false;
                                            NewMessageDialog.showDialog("提示消息", "积分兑换失败，请稍后再试！");
                                        }
                                        else
                                        {
                                            string msg = json_OBJ["message"].ToString();
                                            NewMessageDialog.showDialog("提示消息", msg);
                                            mpi.isSuccess = false;
                                        }

                                        gridControl1.RefreshDataSource();
                                        return;
                                    }
                                }
                                catch (Exception ex)
                                {
                                    // An exception here ends the click without a retry prompt and
                                    // leaves isSuccess as it was.
                                    logger.Error("CRM积分抵现 exception:" + ex.Message);
                                    NewMessageDialog.showDialog("提示消息", "网络异常!");
                                    return;
                                }
                            }
                            else if (mpi.payMethodTypeId == "CRMYYQ")
                            {
                                try
                                {

                                    // The card code sent as cardCode is the value held in
                                    // extPaymentId.
                                    string bizId = mpi.extPaymentId;

                                    string timestamp = StringUtil.CreateTimeStamp();
                                    // This branch uses its own CRMPAY_ credentials and URL instead
                                    // of the shared QM_ parameters.
                                    string openId = SystemCommon.getStringSystemParam("CRMPAY_APPID");

                                    string openKey = SystemCommon.getStringSystemParam("CRMPAY_APPSECERET");

                                    // The signature is SHA-1 over appId, secret and timestamp
                                    // joined after an ASCII sort. It travels in the query string,
                                    // not in the body.
                                    string[] strings = StringUtil.OrderAscii(new string[] { openId, openKey, timestamp });
                                    string signature = StringUtil.Sha1(strings[0] + strings[1] + strings[2], Encoding.UTF8);

                                    // fee is sent as a plain decimal amount, not in cents as in
                                    // the coupon request.
                                    var prams = "{\"cardCode\":\"" + bizId + "\",\"fee\":\"" + mpi.maxAmount + @""",""orderNum"":""" + orderId + @""",""type"":""2"",""storeId"":""" + storeId + @"""}";

                                    logger.Info("异业券核销  请求数据：" + prams);

                                    string url = SystemCommon.getStringSystemParam("CRMPAY_URL");

                                    // appId, timestamp and signature go in the query string and
                                    // prams is the body. type is fixed at 2 and orderNum is
                                    // orderId.
                                    string res = RestClient.postForCrm(url + "eis/v1/api/coupon/code/consume?appId=" + openId + "&timestamp=" + timestamp + "&signature=" + signature, prams);
                                    logger.Info("异业券核销  返回数据：" + res);

                                    JObject json_OBJ = (JObject)JsonConvert.DeserializeObject(res);

                                    // A status of "1" means failure and an httpcode of 200 means
                                    // success. Any other reply counts as failure.
                                    if (json_OBJ["status"] != null && "1".Equals(json_OBJ["status"].ToString()))
                                    {
                                        if (NewMessageDialog.showDialog("提示消息", NewMessageDialog.MessageDialogStyle.AffirmCancel, "异业券 支付失败，请检查余额是否充足或核查网络状态！") == DialogResult.OK)
                                        {
                                            mpi.isSuccess = false;
                                        }
                                        gridControl1.RefreshDataSource();
                                        return;
                                    }
                                    else if (json_OBJ["httpcode"] != null && "200".Equals(json_OBJ["httpcode"].ToString()))
                                    {
                                        // Success stores no transaction id. The return loop has no
                                        // reversal branch for this method, so on return it only
                                        // gets a refund row.
                                        mpi.statusId = "PMNT_RECEIVED";
                                        mpi.isSuccess = true;
                                    }
                                    else
                                    {
                                        if (NewMessageDialog.showDialog("提示消息", NewMessageDialog.MessageDialogStyle.AffirmCancel, "异业券 支付失败，请检查余额是否充足或核查网络状态！") == DialogResult.OK)
                                        {
                                            mpi.isSuccess = false;
                                        }
                                        gridControl1.RefreshDataSource();
                                        return;
                                    }
                                }
                                catch (Exception ex)
                                {
                                    logger.Error("CRM会员核销 exception:" + ex.Message);
                                    NewMessageDialog.showDialog("提示消息", "网络异常!");
                                    return;
                                }
                            }
                            else
                            {
                                // A method without a branch here is taken as already settled, except
                                // member card entries, which the card deduction below settles. No
                                // remote call is made for it, and it counts as paid from now on.
                                if (mpi.isChange == "V" || mpi.payMethodTypeId.Contains("VIP"))
                                {
                                    continue;
                                }
                                mpi.isSuccess = true;
                                continue;
                            }


                        }
                        #endregion

                        #region 调用cashier dll获取数据
                        // cardItem takes unpaid entries marked isChange V or whose method id
                        // contains VIP. vipCashPayMent is the unpaid VIP_MEMBER entry whose amount
                        // goes out as cashAmount.
                        List<PayItem> cardItem = payList.Where(p => p.isChange == "V" || p.payMethodTypeId.Contains("VIP")).Where(p => !p.isSuccess).ToList();
                        PayItem vipCashPayMent = payList.Where(p => p.payMethodTypeId.Equals("VIP_MEMBER") && !p.isSuccess).FirstOrDefault();
                        // The member card call needs memberData and memberDiscountData, and each
                        // key read below must be present.
                        if (cardItem != null && cardItem.Count > 0 && memberData != null && memberData.Count > 0)
                        {
                            // The map is the argument set of useMemberPayMethod. memberId is
                            // trimmed, and the other values are sent as read.
                            Dictionary<string, string> map = new Dictionary<string, string>();
                            map.Add("memberId", memberData["memberId"].ToString().Trim());
                            map.Add("orderId", orderId);
                            map.Add("valueCardId", memberData["valueCardId"].ToString());
                            map.Add("storeId", storeId);
                            if (vipCashPayMent != null)
                            {
                                // cashAmount carries the VIP_MEMBER amount, or 0 when there is no
                                // such entry.
                                map.Add("cashAmount", vipCashPayMent.maxAmount.ToString());
                            }
                            else
                                map.Add("cashAmount", "0");
                            // The benefit fields all come from memberDiscountData, and cType S
                            // marks a sale where the return path sends R.
                            map.Add("rebateAmount", memberDiscountData["totalDiscountAmount"].ToString());
                            map.Add("cType", "S");
                            map.Add("cardId", memberDiscountData["cardId"].ToString());
                            map.Add("cardType", memberDiscountData["cardType"].ToString());
                            map.Add("equityId", memberDiscountData["equityId"].ToString());
                            map.Add("equityType", memberDiscountData["equityType"].ToString());
                            map.Add("score", memberDiscountData["score"].ToString());
                            // flag is 1 when score is above zero, e.g. score 5 gives "1" and score
                            // 0 gives "0".
                            map.Add("flag", Convert.ToDecimal(map["score"].ToString()) > 0 ? "1" : "0");


                            Dictionary<string, object> data = new Dictionary<string, object>();

                            // A failure stops the click with the returned message. The card
                            // entries are still unpaid, so a later confirm sends the member call
                            // again.
                            ReturnBaseModel rs = BLL.DbBLL.useMemberPayMethod(map, ref data);
                            if (rs.flag == "F")
                            {
                                NewMessageDialog.showDialog("提示信息", NewMessageDialog.MessageDialogStyle.Affirm, rs.msg);
                                return;
                            }
                        }
                        // Every selected card entry is marked paid after the call, and also when
                        // the call was skipped for lack of member data.
                        foreach (PayItem ci in cardItem)
                        {
                            ci.isSuccess = true;
                        }
                        #endregion

                        // Both customer screens hide the item grid and show only the total and the
                        // change.
                        EnglishCustomerScreen.getInstance().gridControl1.Visible = false;
                        EnglishCustomerScreen.getInstance().label3.Visible = false;
                        EnglishCustomerScreen.getInstance().label_totalAmount.Visible = false;
                        EnglishCustomerScreen.getInstance().label7.Text = "Total:" + label4.Text;
                        EnglishCustomerScreen.getInstance().label9.Text = "Change:" + label1_change.Text;
                        EnglishCustomerScreen.getInstance().label7.Visible = true;
                        EnglishCustomerScreen.getInstance().label9.Visible = true;


                        CustomerScreen.getInstance().gridControl1.Visible = false;
                        CustomerScreen.getInstance().label3.Visible = false;
                        CustomerScreen.getInstance().label_totalAmount.Visible = false;
                        CustomerScreen.getInstance().label7.Text = "合计:" + label4.Text;
                        CustomerScreen.getInstance().label9.Text = "找零:" + label1_change.Text;
                        CustomerScreen.getInstance().label7.Visible = true;
                        CustomerScreen.getInstance().label9.Visible = true;

                        // totalIntegral sums itemPromoIntegral over the lines and feeds
                        // ORDER_INTEGRAL.
                        decimal totalIntegral = 0M;
                        changeList();
                        #region 插入数据库
                        // Nothing is recorded unless the still-to-pay label is exactly zero.
                        // Otherwise the click ends after the settlements above with no message.
                        if (Convert.ToDouble(label_stillPay.Text) == 0)
                        {
                            // The rounding-off amount is the amount due minus the amount charged,
                            // e.g. 23.47 − 23.40 = 0.07. It is added to the malingAmount already
                            // on the sale.
                            decimal mingAmount = Convert.ToDecimal(shouldPayAmount) - Convert.ToDecimal(label4.Text);//抹零金额

                            #region OrderHeader赋值
                            // ORDER_ID is the form's orderId. ATTR_NAME5 keeps saleOrderId, which
                            // also goes to the save call and to deleteTakeOrder after saving.
                            o.ORDER_ID = orderId;
                            o.ATTR_NAME5 = saleOrderId;
                            // SERIAL_NO gets a new take number. It goes to the receipt, and its
                            // last three characters go to the scale work item.
                            o.SERIAL_NO = SetUpUUID.getTakeNoUUID();
                            o.POS_NO = scaleId;
                            o.EXTERNAL_ID = takeOutId;
                            o.TAKEAWAY_DATE = takeawayDate;
                            o.PRINT_NUM = "1";
                            o.PRODUCT_STORE_ID = storeId;
                            o.CREATED_BY = userId;
                            o.IS_PEELING = ((OutRes)res).isPeeling;
                            o.STATUS_ID = "ORDER_COMPLETED";
                            o.SALES_CHANNEL_ENUM_ID = "POS_SALES_CHANNEL";
                            // GRAND_TOTAL is the collected amount from label4 and DISPLAY_PRICE
                            // the amount due. The receipt later gets DISPLAY_PRICE minus
                            // MALING_AMOUNT.
                            o.GRAND_TOTAL = Convert.ToDecimal(label4.Text);
                            o.DISPLAY_PRICE = Convert.ToDecimal(((OutRes)res).shouldPay);
                            o.MALING_AMOUNT = Convert.ToDecimal(((OutRes)res).malingAmount) + mingAmount;
                            // PARTY_ID stays unset when payList is empty.
                            if (payList != null && payList.Count > 0)
                            {
                                // A platform payment clears PARTY_ID. Other payments keep the
                                // member partyId.
                                List<PayItem> payItems = payList.Where(w => w.payMethodTypeId.Contains("_PLATFORM")).ToList();
                                if (payItems != null && payItems.Count > 0)
                                {
                                    o.PARTY_ID = "";
                                }
                                else
                                {
                                    o.PARTY_ID = partyId;
                                }
                            }

                            o.ATTR_NAME6 = promoRebateStr;
                            // ATTR_NAME9 records the value returned by getLocalMacAddr for this
                            // machine.
                            o.ATTR_NAME9 = NetworkAdapterHelper.getLocalMacAddr();
                            if (!String.IsNullOrEmpty(pasueInDate))
                            {
                                o.PAUSE_IN_DATE = pasueInDate;
                            }

                            // pingJiaStatua is reset for every sale and later decides whether the
                            // device step runs.
                            pingJiaStatua = "";
                            // The first successful entry in settlement order sets the order flag,
                            // so moving payments around above changes this result. When no entry
                            // is successful, indexing [0] throws and the outer catch reports the
                            // error.
                            if (payList.Where(w => w.isSuccess).ToList()[0].payMethodTypeId.Contains("PLATFORM"))
                            {
                                o.ATTR_NAME1 = "1";
                                pingJiaStatua = "1";
                            }
                            else
                            {
                                if (preOrderDic != null && preOrderDic.Count > 0)
                                {
                                    // A reservation is flagged 3, and ATTR_NAME2 "0" becomes its
                                    // YD_TYPE. pingJiaStatua stays empty, so the device step after
                                    // printing is skipped.
                                    o.ATTR_NAME1 = "3";
                                    o.ATTR_NAME2 = "0";
                                }
                                else
                                {
                                    o.ATTR_NAME1 = "0";
                                    pingJiaStatua = "0";
                                }
                            }
                            // ORDER_INTEGRAL starts empty and is replaced once the lines have been
                            // summed.
                            o.ORDER_INTEGRAL = "";
                            o.RETURN_STATUS = "2";
                            o.WAREHOUSE_STATUS = "2";
                            o.RETURN_APPLY_STATUS = "0";
                            o.PRODUCT_PROMO_ID = orderPromoId;
                            o.MOVEMENT_TYPE_ID = "SZ";
                            o.SALE_AMOUNT = Convert.ToDecimal(promoAmount);
                            o.CREATED_STAMP = currentTime;
                            o.LAST_UPDATED_STAMP = o.CREATED_STAMP;

                            o.POSTING_DATE = postingDate;
                            // ATTR_NAME7 is derived from the posting date text by getNumber.
                            o.ATTR_NAME7 = getNumber(postingDate.ToString());
                            #endregion

                            #region ReserveOrderHeader数据赋值
                            if (preOrderDic != null && preOrderDic.Count > 0)
                            {
                                // preOrderDic must hold qhr, lxdh and qhrq. PICKUP_CODE is a new
                                // random id for each order.
                                resHeader = new ReserveOrderHeaderModel()
                                {
                                    DOC_ID = o.ORDER_ID,
                                    YD_TYPE = o.ATTR_NAME2,
                                    STORE_ID = o.PRODUCT_STORE_ID,
                                    POSTING_DATE = o.POSTING_DATE,
                                    DOC_DATE = o.CREATED_STAMP,
                                    PICKUP_NAME = preOrderDic["qhr"].ToString(),
                                    PICKUP_PHONE = preOrderDic["lxdh"].ToString(),
                                    PICKUP_CODE = PosCommons.UUID.SetUpUUID.getRandomUUID(),
                                    PLAN_PICKUP_DATE = Convert.ToDateTime(preOrderDic["qhrq"]),
                                    DOC_STATUS = 1,
                                    STATUS = 0,
                                    IS_SYNC = 0
                                };
                            }
                            #endregion

                            #region DeliveryHeader数据赋值
                            // The delivery header gets its own id, which every delivery line and
                            // sale stock movement below carries.
                            deHeader.DOC_ID = SetUpUUID.getSaleDeliveryUUID();
                            // AMOUNT is the realPay of the sale result, not the collected
                            // GRAND_TOTAL.
                            deHeader.AMOUNT = Convert.ToDecimal(((OutRes)res).realPay);
                            deHeader.BASE_ENTRY = orderId;
                            deHeader.MOVEMENT_TYPE_ID = "SZ";
                            deHeader.DOC_STATUS = "1";
                            deHeader.STATUS = "0";
                            deHeader.PARTY_ID = "";
                            deHeader.PARTY_ID_TO = "";
                            deHeader.PRODUCT_STORE_ID = storeId;
                            deHeader.PRODUCT_STORE_ID_TO = "";
                            deHeader.SCALE_ID = UserLoginModel.SCALE_ID;
                            deHeader.UPDATE_USER_ID = userId;
                            deHeader.USER_ID = userId;
                            deHeader.CREATED_STAMP = currentTime;
                            deHeader.UPDATED_STAMP = deHeader.CREATED_STAMP;
                            #endregion

                            #region 订单数据赋值

                            decimal withPromoAmt = Convert.ToDecimal(discountAmount);//促销优惠金额
                            // orderProductAmount and productCntMoreZero are computed once, before
                            // any line is priced, and drive every discount split below.
                            decimal orderProductAmount = itemList.Sum(p => p.realPay);//订单实际应支付金额
                            int productCntMoreZero = itemList.Count(p => p.realPay > 0);
                            // index numbers the discount rows and ordIdx counts positive lines in
                            // the plain split. pIndex counts shared lines while pricing and pFIdx
                            // counts them while recording shares. All start at 1.
                            int index = 1, ordIdx = 1, pIndex = 1, pFIdx = 1;

                            //促销分摊后总券优惠金额
                            decimal orderPromoAmount = 0m;

                            bool pFlag = false;
                            // orderProductAmount is the sum of realPay over all lines. When
                            // GRAND_TOTAL is lower, the gap is a whole-order discount. It is
                            // spread over the lines below so that their UNIT_PRICE values add up
                            // to GRAND_TOTAL. Example: lines of 30 and 20 with GRAND_TOTAL 45 give
                            // orderPromoAmount 5 and set pFlag.
                            if (o.GRAND_TOTAL < orderProductAmount)
                            {
                                //实付金额小于商品金额 需要分摊优惠
                                orderPromoAmount = orderProductAmount - o.GRAND_TOTAL;
                                pFlag = true;
                            }

                            //订单商品信息赋值
                            if (itemList != null && itemList.Count > 0)
                            {
                                // Each pass prices one line, records its discount share, adds its
                                // discount rows, then its delivery and stock rows. Later passes
                                // read UNIT_PRICE and ATTR_NAME1 of lines already in orderItem, so
                                // this order matters.
                                for (int i = 0, j = itemList.Count; i < j; i++)
                                {
                                    itemsLis.Add(itemList[i]);
                                    // itemsLis holds the same SaleItem objects as itemList. So the
                                    // attrName1 values written below reach the receipt call.
                                    totalIntegral += Convert.ToDecimal(itemList[i].itemPromoIntegral);
                                    //主订单商品信息
                                    OrderItemModel item = new OrderItemModel();


                                    item.ORDER_ID = orderId;
                                    // ORDER_ITEM_SEQ_ID is the sale line index, and the return
                                    // path matches stored lines on it as orderLineNo.
                                    item.ORDER_ITEM_SEQ_ID = itemList[i].saleItemIndex;
                                    item.PRODUCT_ID = itemList[i].productId;
                                    item.PRODUCT_NAME = itemList[i].productName;
                                    item.DISPLAY_PRICE = itemList[i].shouldPay;
                                    // BASE_PRICE holds the line's malingAmount, and the return
                                    // path sums it into the return header's MALING_AMOUNT.
                                    item.BASE_PRICE = itemList[i].malingAmount;
                                    // singlePay keeps realPay from before apportioning, so a
                                    // recorded share is realPay minus the final UNIT_PRICE.
                                    decimal? singlePay = itemList[i].realPay;
                                    item.PRODUCT_STORE_ID = storeId;
                                    item.POSTING_DATE = postingDate;

                                    //修改促销商品的优惠分摊
                                    if (listPromoMoney != null)
                                    {
                                        // Pricing has three outer cases: a non-empty promotion
                                        // money list, an empty list, and no list at all. Only the
                                        // last rounds with Math.Round, and the others cut to two
                                        // decimals.
                                        if (listPromoMoney.Count > 0)
                                        {
                                            // Within a non-empty list, YHCD lines are priced here
                                            // only while promoLineCount is above zero. Every other
                                            // line takes the gift and sharing tests in the else
                                            // branch.
                                            if (itemList[i].singerRemarks != null && itemList[i].singerRemarks.Contains("YHCD") && promoLineCount > 0)
                                            {
                                                if (itemList[i].promoSharing != null && itemList[i].promoSharing.Contains("Y"))
                                                {
                                                    // listSize holds every line marked Y for sharing,
                                                    // and its realPay sum is the base for each
                                                    // proportional share.
                                                    List<SaleItem> listSize = itemList.Where(p => p.promoSharing != null && p.promoSharing.Contains("Y")).ToList();
                                                    int sharingCount = 0;
                                                    if (listSize != null && listSize.Count() > 0)
                                                    {
                                                        sharingCount = listSize.Count();
                                                    }
                                                    if (itemList[i].promoSharing != null && itemList[i].promoSharing.Contains("Y") && sharingCount > 0)
                                                    {
                                                        // num is the number of shared lines. A single shared
                                                        // line takes its proportional share directly, with
                                                        // no remainder to place.
                                                        int num = sharingCount;
                                                        if (num == 1)
                                                        {
                                                            // A line marked for sharing takes a share of the
                                                            // order discount in proportion to its realPay among
                                                            // all shared lines: realPay − orderPromoAmount ×
                                                            // realPay / (sum of realPay over shared lines).
                                                            // Example: shared lines 30 and 20 with a discount of
                                                            // 5 give the first line 30 − 5 × 30 / 50 = 27.
                                                            item.UNIT_PRICE = itemList[i].realPay - (orderPromoAmount * itemList[i].realPay) / listSize.Sum(w => w.realPay);
                                                            decimal? unitPrice = item.UNIT_PRICE;
                                                            // The next steps reduce the price to exactly two
                                                            // decimals by string handling. A whole number gets
                                                            // ".00" and a single decimal gets a trailing 0.
                                                            // Longer decimals are cut, not rounded: 27 gives
                                                            // 27.00, 27.5 gives 27.50 and 26.6667 gives 26.66.
                                                            // This relies on the current culture writing '.' as
                                                            // the decimal separator. Otherwise Split('.')
                                                            // returns one part and the [1] index throws.
                                                            if (!unitPrice.ToString().Contains("."))
                                                            {
                                                                item.UNIT_PRICE = Convert.ToDecimal(unitPrice.ToString() + ".00");
                                                            }
                                                            string wholePart = "";
                                                            string fractionPart = "";
                                                            unitPrice = item.UNIT_PRICE;
                                                            wholePart = unitPrice.ToString().Split('.')[0];
                                                            unitPrice = item.UNIT_PRICE;
                                                            fractionPart = unitPrice.ToString().Split('.')[1];
                                                            if (fractionPart.Length < 2)
                                                            {
                                                                fractionPart = fractionPart + "0";
                                                                item.UNIT_PRICE = decimal.Parse(wholePart + "." + fractionPart);
                                                            }
                                                            else
                                                            {
                                                                item.UNIT_PRICE = decimal.Parse(wholePart + "." + fractionPart.Substring(0, 2));
                                                            }
                                                        }
                                                        else if (num > 1 && (num - pIndex > 0))
                                                        {
                                                            item.UNIT_PRICE = itemList[i].realPay - (orderPromoAmount * itemList[i].realPay) / listSize.Sum(w => w.realPay);
                                                            decimal? unitPrice = item.UNIT_PRICE;
                                                            if (!unitPrice.ToString().Contains("."))
                                                            {
                                                                item.UNIT_PRICE = Convert.ToDecimal(unitPrice.ToString() + ".00");
                                                            }
                                                            string wholePart = "";
                                                            string fractionPart = "";
                                                            unitPrice = item.UNIT_PRICE;
                                                            wholePart = unitPrice.ToString().Split('.')[0];
                                                            unitPrice = item.UNIT_PRICE;
                                                            fractionPart = unitPrice.ToString().Split('.')[1];
                                                            if (fractionPart.Length < 2)
                                                            {
                                                                fractionPart = fractionPart + "0";
                                                                item.UNIT_PRICE = decimal.Parse(wholePart + "." + fractionPart);
                                                            }
                                                            else
                                                            {
                                                                item.UNIT_PRICE = decimal.Parse(wholePart + "." + fractionPart.Substring(0, 2));
                                                            }
                                                        }
                                                        else if (num > 1 && (num - pIndex == 0))
                                                        {
                                                            // The last shared line takes what is left, so the
                                                            // cents cut from the earlier shares land on it. If
                                                            // it is also the last line of the order, it gets
                                                            // GRAND_TOTAL minus every UNIT_PRICE already set.
                                                            // Continuing the example, 45 − 27 = 18, and the two
                                                            // lines again add up to 45.
                                                            if (i == itemList.Count - 1)
                                                            {
                                                                item.UNIT_PRICE = o.GRAND_TOTAL - orderItem.Sum(p => p.UNIT_PRICE);
                                                            }
                                                            else
                                                            {
                                                                // When the last shared line is not the last line of
                                                                // the order, the remainder starts from GRAND_TOTAL
                                                                // less the realPay of lines marked N or empty. It
                                                                // then drops the prices of earlier lines that
                                                                // already carry a discount share.
                                                                decimal sp = (o.GRAND_TOTAL - (itemList.Where(s => s.promoSharing == "N" || s.promoSharing == "").Sum(s => s.realPay)));//总金额减去没有进行促销分摊的
                                                                item.UNIT_PRICE = sp - (orderItem.Where(p => p.ATTR_NAME1 > 0).Sum(p => p.UNIT_PRICE));//正价商品的总金额要减去以前算过的优惠券金额
                                                            }
                                                            decimal? unitPrice = item.UNIT_PRICE;
                                                            if (!unitPrice.ToString().Contains("."))
                                                            {
                                                                item.UNIT_PRICE = Convert.ToDecimal(unitPrice.ToString() + ".00");
                                                            }
                                                            string wholePart = "";
                                                            string fractionPart = "";
                                                            unitPrice = item.UNIT_PRICE;
                                                            wholePart = unitPrice.ToString().Split('.')[0];
                                                            unitPrice = item.UNIT_PRICE;
                                                            fractionPart = unitPrice.ToString().Split('.')[1];
                                                            if (fractionPart.Length < 2)
                                                            {
                                                                fractionPart = fractionPart + "0";
                                                                item.UNIT_PRICE = decimal.Parse(wholePart + "." + fractionPart);
                                                            }
                                                            else
                                                            {
                                                                item.UNIT_PRICE = decimal.Parse(wholePart + "." + fractionPart.Substring(0, 2));
                                                            }
                                                        }
                                                        // pIndex is shared by the three copies of this
                                                        // split. Only one copy runs for a given line, so
                                                        // each shared line is counted once.
                                                        pIndex++;
                                                    }
                                                    else
                                                    {
                                                        item.UNIT_PRICE = itemList[i].realPay;
                                                    }
                                                }
                                                else
                                                {
                                                    // A YHCD line not marked for sharing keeps its
                                                    // realPay.
                                                    item.UNIT_PRICE = itemList[i].realPay;
                                                }
                                            }
                                            else
                                            {
                                                // Outside YHCD lines, gift lines keep realPay and
                                                // take no share of the order discount.
                                                if ((itemList[i].isGift != null && itemList[i].isGift.ToString() != "") && itemList[i].isGift.ToString().Contains("Y"))
                                                {
                                                    item.UNIT_PRICE = itemList[i].realPay;
                                                }
                                                else if ((itemList[i].promoSharing != null && itemList[i].promoSharing.Contains("Y")) && (itemList[i].isGift != null && !itemList[i].isGift.ToString().Contains("Y")))
                                                {
                                                    List<SaleItem> listSize = itemList.Where(p => p.promoSharing != null && p.promoSharing.Contains("Y")).ToList();
                                                    int sharingCount = 0;
                                                    if (listSize != null && listSize.Count() > 0)
                                                    {
                                                        sharingCount = listSize.Count();
                                                    }
                                                    if (itemList[i].promoSharing != null && itemList[i].promoSharing.Contains("Y") && sharingCount > 0)
                                                    {
                                                        int num = sharingCount;
                                                        if (num == 1)
                                                        {
                                                            item.UNIT_PRICE = itemList[i].realPay - (orderPromoAmount * itemList[i].realPay) / listSize.Sum(w => w.realPay);
                                                            decimal? unitPrice = item.UNIT_PRICE;
                                                            if (!unitPrice.ToString().Contains("."))
                                                            {
                                                                item.UNIT_PRICE = Convert.ToDecimal(unitPrice.ToString() + ".00");
                                                            }
                                                            string wholePart = "";
                                                            string fractionPart = "";
                                                            unitPrice = item.UNIT_PRICE;
                                                            wholePart = unitPrice.ToString().Split('.')[0];
                                                            unitPrice = item.UNIT_PRICE;
                                                            fractionPart = unitPrice.ToString().Split('.')[1];
                                                            if (fractionPart.Length < 2)
                                                            {
                                                                fractionPart = fractionPart + "0";
                                                                item.UNIT_PRICE = decimal.Parse(wholePart + "." + fractionPart);
                                                            }
                                                            else
                                                            {
                                                                item.UNIT_PRICE = decimal.Parse(wholePart + "." + fractionPart.Substring(0, 2));
                                                            }
                                                        }
                                                        else if (num > 1 && (num - pIndex > 0))
                                                        {
                                                            item.UNIT_PRICE = itemList[i].realPay - (orderPromoAmount * itemList[i].realPay) / listSize.Sum(w => w.realPay);
                                                            decimal? unitPrice = item.UNIT_PRICE;
                                                            if (!unitPrice.ToString().Contains("."))
                                                            {
                                                                item.UNIT_PRICE = Convert.ToDecimal(unitPrice.ToString() + ".00");
                                                            }
                                                            string wholePart = "";
                                                            string fractionPart = "";
                                                            unitPrice = item.UNIT_PRICE;
                                                            wholePart = unitPrice.ToString().Split('.')[0];
                                                            unitPrice = item.UNIT_PRICE;
                                                            fractionPart = unitPrice.ToString().Split('.')[1];
                                                            if (fractionPart.Length < 2)
                                                            {
                                                                fractionPart = fractionPart + "0";
                                                                item.UNIT_PRICE = decimal.Parse(wholePart + "." + fractionPart);
                                                            }
                                                            else
                                                            {
                                                                item.UNIT_PRICE = decimal.Parse(wholePart + "." + fractionPart.Substring(0, 2));
                                                            }
                                                        }
                                                        else if (num > 1 && (num - pIndex == 0))
                                                        {
                                                            if (i == itemList.Count - 1)
                                                            {
                                                                item.UNIT_PRICE = o.GRAND_TOTAL - orderItem.Sum(p => p.UNIT_PRICE);
                                                            }
                                                            else
                                                            {
                                                                decimal sp = (o.GRAND_TOTAL - (itemList.Where(s => s.promoSharing == "N" || s.promoSharing == "").Sum(s => s.realPay)));//总金额减去没有进行促销分摊的
                                                                item.UNIT_PRICE = sp - (orderItem.Where(p => p.ATTR_NAME1 > 0).Sum(p => p.UNIT_PRICE));//正价商品的总金额要减去以前算过的优惠券金额
                                                            }
                                                            decimal? unitPrice = item.UNIT_PRICE;
                                                            if (!unitPrice.ToString().Contains("."))
                                                            {
                                                                item.UNIT_PRICE = Convert.ToDecimal(unitPrice.ToString() + ".00");
                                                            }
                                                            string wholePart = "";
                                                            string fractionPart = "";
                                                            unitPrice = item.UNIT_PRICE;
                                                            wholePart = unitPrice.ToString().Split('.')[0];
                                                            unitPrice = item.UNIT_PRICE;
                                                            fractionPart = unitPrice.ToString().Split('.')[1];
                                                            if (fractionPart.Length < 2)
                                                            {
                                                                fractionPart = fractionPart + "0";
                                                                item.UNIT_PRICE = decimal.Parse(wholePart + "." + fractionPart);
                                                            }
                                                            else
                                                            {
                                                                item.UNIT_PRICE = decimal.Parse(wholePart + "." + fractionPart.Substring(0, 2));
                                                            }
                                                        }
                                                        pIndex++;
                                                    }
                                                    else
                                                    {
                                                        item.UNIT_PRICE = itemList[i].realPay;
                                                    }
                                                }
                                                else
                                                {
                                                    item.UNIT_PRICE = itemList[i].realPay;
                                                }
                                            }
                                        }
                                        else
                                        {
                                            // An empty promotion money list reaches this chain.
                                            // Gifts and unshared lines keep realPay, shared lines
                                            // take a proportional share, and lines matching no
                                            // test use the plain split when the order has a
                                            // discount.
                                            if ((itemList[i].isGift != null && itemList[i].isGift.ToString() != "") && itemList[i].isGift.ToString().Contains("Y"))
                                            {
                                                item.UNIT_PRICE = itemList[i].realPay;
                                            }
                                            else if ((itemList[i].promoSharing != null && itemList[i].promoSharing.Contains("Y")) && (itemList[i].isGift != null && !itemList[i].isGift.ToString().Contains("Y")))
                                            {
                                                List<SaleItem> listSize = itemList.Where(p => p.promoSharing != null && p.promoSharing.Contains("Y")).ToList();
                                                int sharingCount = 0;
                                                if (listSize != null && listSize.Count() > 0)
                                                {
                                                    sharingCount = listSize.Count();
                                                }
                                                if (itemList[i].promoSharing != null && itemList[i].promoSharing.Contains("Y") && sharingCount > 0)
                                                {
                                                    int num = sharingCount;
                                                    if (num == 1)
                                                    {
                                                        item.UNIT_PRICE = itemList[i].realPay - (orderPromoAmount * itemList[i].realPay) / listSize.Sum(w => w.realPay);
                                                        decimal? unitPrice = item.UNIT_PRICE;
                                                        if (!unitPrice.ToString().Contains("."))
                                                        {
                                                            item.UNIT_PRICE = Convert.ToDecimal(unitPrice.ToString() + ".00");
                                                        }
                                                        string wholePart = "";
                                                        string fractionPart = "";
                                                        unitPrice = item.UNIT_PRICE;
                                                        wholePart = unitPrice.ToString().Split('.')[0];
                                                        unitPrice = item.UNIT_PRICE;
                                                        fractionPart = unitPrice.ToString().Split('.')[1];
                                                        if (fractionPart.Length < 2)
                                                        {
                                                            fractionPart = fractionPart + "0";
                                                            item.UNIT_PRICE = decimal.Parse(wholePart + "." + fractionPart);
                                                        }
                                                        else
                                                        {
                                                            item.UNIT_PRICE = decimal.Parse(wholePart + "." + fractionPart.Substring(0, 2));
                                                        }
                                                    }
                                                    else if (num > 1 && (num - pIndex > 0))
                                                    {
                                                        item.UNIT_PRICE = itemList[i].realPay - (orderPromoAmount * itemList[i].realPay) / listSize.Sum(w => w.realPay);
                                                        decimal? unitPrice = item.UNIT_PRICE;
                                                        if (!unitPrice.ToString().Contains("."))
                                                        {
                                                            item.UNIT_PRICE = Convert.ToDecimal(unitPrice.ToString() + ".00");
                                                        }
                                                        string wholePart = "";
                                                        string fractionPart = "";
                                                        unitPrice = item.UNIT_PRICE;
                                                        wholePart = unitPrice.ToString().Split('.')[0];
                                                        unitPrice = item.UNIT_PRICE;
                                                        fractionPart = unitPrice.ToString().Split('.')[1];
                                                        if (fractionPart.Length < 2)
                                                        {
                                                            fractionPart = fractionPart + "0";
                                                            item.UNIT_PRICE = decimal.Parse(wholePart + "." + fractionPart);
                                                        }
                                                        else
                                                        {
                                                            item.UNIT_PRICE = decimal.Parse(wholePart + "." + fractionPart.Substring(0, 2));
                                                        }
                                                    }
                                                    else if (num > 1 && (num - pIndex == 0))
                                                    {
                                                        if (i == itemList.Count - 1)
                                                        {
                                                            item.UNIT_PRICE = o.GRAND_TOTAL - orderItem.Sum(p => p.UNIT_PRICE);
                                                        }
                                                        else
                                                        {
                                                            decimal sp = (o.GRAND_TOTAL - (itemList.Where(s => s.promoSharing == "N" || s.promoSharing == "").Sum(s => s.realPay)));//总金额减去没有进行促销分摊的
                                                            item.UNIT_PRICE = sp - (orderItem.Where(p => p.ATTR_NAME1 > 0).Sum(p => p.UNIT_PRICE));//正价商品的总金额要减去以前算过的优惠券金额
                                                        }
                                                        decimal? unitPrice = item.UNIT_PRICE;
                                                        if (!unitPrice.ToString().Contains("."))
                                                        {
                                                            item.UNIT_PRICE = Convert.ToDecimal(unitPrice.ToString() + ".00");
                                                        }
                                                        string wholePart = "";
                                                        string fractionPart = "";
                                                        unitPrice = item.UNIT_PRICE;
                                                        wholePart = unitPrice.ToString().Split('.')[0];
                                                        unitPrice = item.UNIT_PRICE;
                                                        fractionPart = unitPrice.ToString().Split('.')[1];
                                                        if (fractionPart.Length < 2)
                                                        {
                                                            fractionPart = fractionPart + "0";
                                                            item.UNIT_PRICE = decimal.Parse(wholePart + "." + fractionPart);
                                                        }
                                                        else
                                                        {
                                                            item.UNIT_PRICE = decimal.Parse(wholePart + "." + fractionPart.Substring(0, 2));
                                                        }
                                                    }
                                                    pIndex++;
                                                }
                                                else
                                                {
                                                    item.UNIT_PRICE = itemList[i].realPay;
                                                }
                                            }
                                            else if ((itemList[i].promoPlanId != null && itemList[i].promoSharing != null && itemList[i].promoSharing.Contains("N")) && (itemList[i].isGift != null && !itemList[i].isGift.ToString().Contains("Y")))
                                            {
                                                // A promotion line marked N for sharing keeps
                                                // realPay, whether isGift is set or null.
                                                item.UNIT_PRICE = itemList[i].realPay;
                                            }
                                            else if ((itemList[i].promoPlanId != null && itemList[i].promoSharing != null && itemList[i].promoSharing.Contains("N")) && itemList[i].isGift == null)
                                            {
                                                item.UNIT_PRICE = itemList[i].realPay;
                                            }
                                            else if (itemList[i].isGift == null)
                                            {
                                                // A line with isGift null and no sharing mark keeps
                                                // realPay.
                                                item.UNIT_PRICE = itemList[i].realPay;
                                            }
                                            else
                                            {
                                                //如果储存的那个大于0的正价商品 就最大值减去钱 小于0赋值原价
                                                if (pFlag)
                                                {
                                                    // A line with zero or negative realPay gets no
                                                    // UNIT_PRICE in this step and does not advance
                                                    // ordIdx.
                                                    if (itemList[i].realPay > 0)
                                                    {
                                                        // This path is for lines not marked for sharing
                                                        // while a whole-order discount exists. Only lines
                                                        // with a positive realPay take part, and ordIdx
                                                        // counts them against productCntMoreZero. A single
                                                        // positive line absorbs the whole discount: one line
                                                        // of 50 collected as 45 is priced 45.
                                                        if (productCntMoreZero == 1)
                                                        {
                                                            item.UNIT_PRICE = itemList[i].realPay - orderPromoAmount;//一行商品
                                                        }
                                                        else if (productCntMoreZero > 1 && (productCntMoreZero - ordIdx) > 0) //多行正价商品
                                                        {
                                                            // The share is orderPromoAmount × realPay /
                                                            // orderProductAmount, then the same two-decimal cut
                                                            // as above. Example: lines 30, 20 and 20 with a
                                                            // discount of 7 give 30 − 3 = 27 and 20 − 2 = 18.
                                                            // The last line takes 63 − 45 = 18.
                                                            item.UNIT_PRICE = itemList[i].realPay - ((orderPromoAmount * itemList[i].realPay) / orderProductAmount);

                                                            decimal? unitPrice = item.UNIT_PRICE;
                                                            if (!unitPrice.ToString().Contains("."))
                                                            {
                                                                item.UNIT_PRICE = Convert.ToDecimal(unitPrice.ToString() + ".00");
                                                            }
                                                            string wholePart = "";
                                                            string fractionPart = "";
                                                            unitPrice = item.UNIT_PRICE;
                                                            wholePart = unitPrice.ToString().Split('.')[0];
                                                            unitPrice = item.UNIT_PRICE;
                                                            fractionPart = unitPrice.ToString().Split('.')[1];
                                                            if (fractionPart.Length < 2)
                                                            {
                                                                fractionPart = fractionPart + "0";
                                                                item.UNIT_PRICE = decimal.Parse(wholePart + "." + fractionPart);
                                                            }
                                                            else
                                                            {
                                                                item.UNIT_PRICE = decimal.Parse(wholePart + "." + fractionPart.Substring(0, 2));
                                                            }
                                                        }
                                                        else if (productCntMoreZero > 1 && (productCntMoreZero - ordIdx) == 0)
                                                        {
                                                            //最后一行商品要减去前面已经分摊的
                                                            item.UNIT_PRICE = o.GRAND_TOTAL - orderItem.Sum(p => p.UNIT_PRICE);
                                                            decimal? unitPrice = item.UNIT_PRICE;
                                                            if (!unitPrice.ToString().Contains("."))
                                                            {
                                                                item.UNIT_PRICE = Convert.ToDecimal(unitPrice.ToString() + ".00");
                                                            }
                                                            string wholePart = "";
                                                            string fractionPart = "";
                                                            unitPrice = item.UNIT_PRICE;
                                                            wholePart = unitPrice.ToString().Split('.')[0];
                                                            unitPrice = item.UNIT_PRICE;
                                                            fractionPart = unitPrice.ToString().Split('.')[1];
                                                            if (fractionPart.Length < 2)
                                                            {
                                                                fractionPart = fractionPart + "0";
                                                                item.UNIT_PRICE = decimal.Parse(wholePart + "." + fractionPart);
                                                            }
                                                            else
                                                            {
                                                                item.UNIT_PRICE = decimal.Parse(wholePart + "." + fractionPart.Substring(0, 2));
                                                            }
                                                        }

                                                        // ordIdx advances once per positive line in a
                                                        // discounted order. The share-recording step further
                                                        // down compares it with productCntMoreZero to find
                                                        // the last such line.
                                                        ordIdx++;
                                                    }
                                                }
                                                else
                                                {
                                                    // Without a whole-order discount the line keeps
                                                    // realPay.
                                                    item.UNIT_PRICE = itemList[i].realPay;
                                                }
                                            }
                                        }
                                    }
                                    else
                                    {
                                        // Without a promotion money list only the plain split
                                        // runs. Positive lines share orderPromoAmount in
                                        // proportion to realPay over orderProductAmount, and the
                                        // last one takes the remainder.
                                        if (pFlag)
                                        {
                                            if (itemList[i].realPay > 0)
                                            {
                                                if (productCntMoreZero == 1)
                                                {
                                                    item.UNIT_PRICE = itemList[i].realPay - orderPromoAmount;//一行商品
                                                }
                                                else if (productCntMoreZero > 1 && (productCntMoreZero - ordIdx) > 0) //多行正价商品
                                                {
                                                    // Without a promotion money list the share is
                                                    // rounded with Math.Round to two places instead of
                                                    // being cut. Decimal rounding here sends halves to
                                                    // the even digit, so 2.145 gives 2.14. Example:
                                                    // lines 30 and 40 with GRAND_TOTAL 65 give the first
                                                    // line 30 − round(2.142857) = 27.86 and the last
                                                    // line 65 − 27.86 = 37.14.
                                                    item.UNIT_PRICE = itemList[i].realPay - Math.Round(((orderPromoAmount * itemList[i].realPay) / orderProductAmount), 2);
                                                }
                                                else if (productCntMoreZero > 1 && (productCntMoreZero - ordIdx) == 0)
                                                {
                                                    //最后一行商品要减去前面已经分摊的
                                                    item.UNIT_PRICE = o.GRAND_TOTAL - orderItem.Sum(p => p.UNIT_PRICE);
                                                }
                                                ordIdx++;

                                            }
                                        }
                                        else
                                        {
                                            // Without a whole-order discount the line is priced at
                                            // realPay.
                                            item.UNIT_PRICE = itemList[i].realPay;
                                        }
                                    }
                                    item.EXTERNAL_ID = "";
                                    // ITEM_INTEGRAL is the same per-line points value that was
                                    // summed into totalIntegral.
                                    item.ITEM_INTEGRAL = itemList[i].itemPromoIntegral;
                                    // Quantities are stored here as text, while the delivery lines
                                    // keep them as numbers.
                                    item.QUANTITY = itemList[i].saleNum.ToString();
                                    item.MINOR_QUANTITY = itemList[i].proTare.ToString();
                                    // FACILITY_ID is the store facility from queryFacilityId, the
                                    // same one used for the sale stock movements.
                                    item.FACILITY_ID = DbBLL.queryFacilityId(storeId);
                                    item.BATCH_ID = "";
                                    item.IS_GIFT = itemList[i].isGift;
                                    item.IS_MAIN = itemList[i].isMain;

                                    // A plan id containing noPromo is stored as an empty PROMO_ID.
                                    if (itemList[i].promoPlanId.Contains("noPromo"))
                                    {
                                        item.PROMO_ID = "";
                                    }
                                    else
                                    {
                                        item.PROMO_ID = itemList[i].promoPlanId;
                                    }
                                    // PRODUCT_UNIT_PRICE and SALE_AMOUNT copy the line values, and
                                    // SALE_AMOUNT also becomes DISCOUNT_AMOUNT for non-gift lines
                                    // below.
                                    item.PRODUCT_UNIT_PRICE = itemList[i].unitPrice;
                                    item.SALE_AMOUNT = itemList[i].saleAmount;
                                    // ORIGINAL_AMOUNT converts actualAmount, so that value has to
                                    // be numeric.
                                    item.ORIGINAL_AMOUNT = Convert.ToDecimal(itemList[i].actualAmount);

                                    //赠送商品促销金额为定制商品的小票价格
                                    if (item.IS_GIFT == "Y")
                                    {
                                        // Gift lines carry no share of the order discount.
                                        // attrName1 mirrors ATTR_NAME1 because the receipt
                                        // receives these SaleItem objects.
                                        item.ATTR_NAME1 = 0.00M;
                                        itemList[i].attrName1 = "0.00";
                                    }
                                    else
                                    {
                                        // Share recording follows the pricing cases. With a
                                        // non-empty list, YHCD and other lines take the same
                                        // steps, and only lines marked for sharing record a share.
                                        if (listPromoMoney != null)
                                        {
                                            if (listPromoMoney.Count() > 0)
                                            {
                                                if (itemList[i].singerRemarks != null && itemList[i].singerRemarks.Contains("YHCD"))
                                                {
                                                    if (itemList[i].promoSharing != null && itemList[i].promoSharing.Contains("Y"))
                                                    {
                                                        // ordIdx has moved past every positive line in the
                                                        // price step. So productCntMoreZero == ordIdx − 1
                                                        // holds from the last positive line onward. That
                                                        // line records orderPromoAmount minus the shares
                                                        // already recorded, so the recorded shares add up to
                                                        // the whole discount. Without a whole-order discount
                                                        // ordIdx stays at 1, and the test holds only when no
                                                        // line has a positive realPay.
                                                        if (productCntMoreZero == ordIdx - 1)
                                                        {
                                                            item.ATTR_NAME1 = orderPromoAmount - orderItem.Sum(s => s.ATTR_NAME1);//double促销优惠金额
                                                            itemList[i].attrName1 = item.ATTR_NAME1.ToString();
                                                        }
                                                        else
                                                        {
                                                            // Away from the last positive line, the recorded
                                                            // share is realPay before apportioning minus the
                                                            // apportioned price, e.g. 30 − 27 = 3. The last
                                                            // shared line, found through pFIdx, takes the
                                                            // remainder of the discount instead.
                                                            List<SaleItem> listSize = itemList.Where(p => p.promoSharing != null && p.promoSharing.Contains("Y")).ToList();
                                                            int sharingCount = 0;
                                                            if (listSize != null && listSize.Count() > 0)
                                                            {
                                                                sharingCount = listSize.Count();
                                                            }
                                                            if (itemList[i].promoSharing != null && itemList[i].promoSharing.Contains("Y") && sharingCount > 0)
                                                            {
                                                                int num = sharingCount;
                                                                if (num == 1)
                                                                {
                                                                    //unitprice 为促销后的价格 实收金额  如果有单券需要处理
                                                                    item.ATTR_NAME1 = singlePay - item.UNIT_PRICE;//分摊的优惠金额 实收金额-促销后的金额
                                                                    itemList[i].attrName1 = item.ATTR_NAME1.ToString();
                                                                }
                                                                else if (num > 1 && (num - pFIdx > 0))
                                                                {
                                                                    item.ATTR_NAME1 = singlePay - item.UNIT_PRICE;//促销分摊后的支付金额 实收金额-促销后的金额
                                                                    itemList[i].attrName1 = item.ATTR_NAME1.ToString();
                                                                }
                                                                else if (num > 1 && (num - pFIdx == 0))
                                                                {
                                                                    item.ATTR_NAME1 = orderPromoAmount - orderItem.Sum(s => s.ATTR_NAME1);//最后一行要用最后一行的优惠金额减去前面已经记录的值
                                                                    itemList[i].attrName1 = item.ATTR_NAME1.ToString();
                                                                }
                                                                // pIndex already moved past this line in the price
                                                                // step, so a second counter, pFIdx, tracks shared
                                                                // lines in the recording step.
                                                                pFIdx++;
                                                            }
                                                            else
                                                            {
                                                                item.ATTR_NAME1 = singlePay - item.UNIT_PRICE;//分摊的优惠金额 实收金额-促销后的金额
                                                                itemList[i].attrName1 = item.ATTR_NAME1.ToString();
                                                            }
                                                        }
                                                    }
                                                    else
                                                    {
                                                        // A YHCD line not marked for sharing records no
                                                        // share.
                                                        item.ATTR_NAME1 = 0.00M;
                                                        itemList[i].attrName1 = "0.00";
                                                    }
                                                }
                                                else
                                                {
                                                    if (itemList[i].promoSharing != null && itemList[i].promoSharing.Contains("Y"))
                                                    {
                                                        if (productCntMoreZero == ordIdx - 1)
                                                        {
                                                            item.ATTR_NAME1 = orderPromoAmount - orderItem.Sum(s => s.ATTR_NAME1);//double促销优惠金额
                                                            itemList[i].attrName1 = item.ATTR_NAME1.ToString();
                                                        }
                                                        else
                                                        {
                                                            List<SaleItem> listSize = itemList.Where(p => p.promoSharing != null && p.promoSharing.Contains("Y")).ToList();
                                                            int sharingCount = 0;
                                                            if (listSize != null && listSize.Count() > 0)
                                                            {
                                                                sharingCount = listSize.Count();
                                                            }
                                                            if (itemList[i].promoSharing != null && itemList[i].promoSharing.Contains("Y") && sharingCount > 0)
                                                            {
                                                                int num = sharingCount;
                                                                if (num == 1)
                                                                {
                                                                    item.ATTR_NAME1 = singlePay - item.UNIT_PRICE;//分摊的优惠金额 实收金额-促销后的金额
                                                                    itemList[i].attrName1 = item.ATTR_NAME1.ToString();
                                                                }
                                                                else if (num > 1 && (num - pFIdx > 0))
                                                                {
                                                                    item.ATTR_NAME1 = singlePay - item.UNIT_PRICE;//促销分摊后的支付金额 实收金额-促销后的金额
                                                                    itemList[i].attrName1 = item.ATTR_NAME1.ToString();
                                                                }
                                                                else if (num > 1 && (num - pFIdx == 0))
                                                                {
                                                                    item.ATTR_NAME1 = orderPromoAmount - orderItem.Sum(s => s.ATTR_NAME1);//最后一行要用最后一行的优惠金额减去前面已经记录的值
                                                                    itemList[i].attrName1 = item.ATTR_NAME1.ToString();
                                                                }
                                                                pFIdx++;
                                                            }
                                                            else
                                                            {
                                                                item.ATTR_NAME1 = singlePay - item.UNIT_PRICE;//分摊的优惠金额 实收金额-促销后的金额
                                                                itemList[i].attrName1 = item.ATTR_NAME1.ToString();
                                                            }
                                                        }
                                                    }
                                                    else
                                                    {
                                                        item.ATTR_NAME1 = 0.00M;
                                                        itemList[i].attrName1 = "0.00";
                                                    }
                                                }

                                            }
                                            else if (!string.IsNullOrEmpty(o.PRODUCT_PROMO_ID) && o.PRODUCT_PROMO_ID == "CX202199990000000001")
                                            {
                                                // This branch is reached when the promotion money
                                                // list exists but is empty. For this order promotion
                                                // id every line records a share, whether or not it
                                                // is marked for sharing.
                                                if (productCntMoreZero == ordIdx - 1)
                                                {
                                                    item.ATTR_NAME1 = orderPromoAmount - orderItem.Sum(s => s.ATTR_NAME1);//double促销优惠金额
                                                    itemList[i].attrName1 = item.ATTR_NAME1.ToString();
                                                }
                                                else
                                                {
                                                    item.ATTR_NAME1 = singlePay - item.UNIT_PRICE;//促销分摊后的支付金额 实收金额-促销后的金额
                                                    itemList[i].attrName1 = item.ATTR_NAME1.ToString();
                                                }
                                            }
                                            else if (itemList[i].promoSharing != null && itemList[i].promoSharing.Contains("Y"))
                                            {
                                                // Lines marked for sharing record their share here
                                                // as in the list case above, with the last positive
                                                // or last shared line taking the remainder.
                                                if (productCntMoreZero == ordIdx - 1)
                                                {
                                                    item.ATTR_NAME1 = orderPromoAmount - orderItem.Sum(s => s.ATTR_NAME1);//double促销优惠金额
                                                    itemList[i].attrName1 = item.ATTR_NAME1.ToString();
                                                }
                                                else
                                                {
                                                    List<SaleItem> listSize = itemList.Where(p => p.promoSharing != null && p.promoSharing.Contains("Y")).ToList();
                                                    int sharingCount = 0;
                                                    if (listSize != null && listSize.Count() > 0)
                                                    {
                                                        sharingCount = listSize.Count();
                                                    }
                                                    if (itemList[i].promoSharing != null && itemList[i].promoSharing.Contains("Y") && sharingCount > 0)
                                                    {
                                                        int num = sharingCount;
                                                        if (num == 1)
                                                        {
                                                            item.ATTR_NAME1 = singlePay - item.UNIT_PRICE;//分摊的优惠金额 实收金额-促销后的金额
                                                            itemList[i].attrName1 = item.ATTR_NAME1.ToString();
                                                        }
                                                        else if (num > 1 && (num - pFIdx > 0))
                                                        {
                                                            item.ATTR_NAME1 = singlePay - item.UNIT_PRICE;//促销分摊后的支付金额 实收金额-促销后的金额
                                                            itemList[i].attrName1 = item.ATTR_NAME1.ToString();
                                                        }
                                                        else if (num > 1 && (num - pFIdx == 0))
                                                        {
                                                            item.ATTR_NAME1 = orderPromoAmount - orderItem.Sum(s => s.ATTR_NAME1);//最后一行要用最后一行的优惠金额减去前面已经记录的值
                                                            itemList[i].attrName1 = item.ATTR_NAME1.ToString();
                                                        }
                                                        pFIdx++;
                                                    }
                                                    else
                                                    {
                                                        item.ATTR_NAME1 = singlePay - item.UNIT_PRICE;//分摊的优惠金额 实收金额-促销后的金额
                                                        itemList[i].attrName1 = item.ATTR_NAME1.ToString();
                                                    }
                                                }
                                            }
                                            else
                                            {
                                                // With an order promotion id set, a non-gift line
                                                // records a share even when it is not marked for
                                                // sharing. Every other line records zero.
                                                if (!string.IsNullOrEmpty(o.PRODUCT_PROMO_ID) && item.IS_GIFT != "Y")
                                                {
                                                    if (productCntMoreZero == ordIdx - 1)
                                                    {
                                                        item.ATTR_NAME1 = orderPromoAmount - orderItem.Sum(s => s.ATTR_NAME1);//double促销优惠金额
                                                        itemList[i].attrName1 = item.ATTR_NAME1.ToString();
                                                    }
                                                    else
                                                    {
                                                        item.ATTR_NAME1 = singlePay - item.UNIT_PRICE;//促销分摊后的支付金额 实收金额-促销后的金额
                                                        itemList[i].attrName1 = item.ATTR_NAME1.ToString();
                                                    }
                                                }
                                                else
                                                {
                                                    item.ATTR_NAME1 = 0.00M;
                                                    itemList[i].attrName1 = "0.00";
                                                }
                                            }
                                        }
                                        else
                                        {
                                            // Without a promotion money list no line records a
                                            // share. ATTR_NAME1 is zero, and the share discount
                                            // row below is skipped.
                                            item.ATTR_NAME1 = 0.00M;
                                            itemList[i].attrName1 = "0.00";
                                        }
                                    }

                                    // ATTR_NAME2 to ATTR_NAME7 are copied unchanged from the sale
                                    // line.
                                    item.ATTR_NAME2 = itemList[i].attrName2;
                                    item.ATTR_NAME3 = itemList[i].attrName3;
                                    item.ATTR_NAME4 = itemList[i].attrName4;
                                    item.ATTR_NAME5 = (itemList[i].attrName5);

                                    item.ATTR_NAME6 = itemList[i].attrName6;
                                    item.ATTR_NAME7 = itemList[i].attrName7;

                                    //赠送商品促销金额为定制商品的小票价格
                                    if (item.IS_GIFT == "Y")
                                    {
                                        // Gift lines record shouldPay as their discount amount and
                                        // other lines record saleAmount. The discount rows below
                                        // test this value.
                                        item.DISCOUNT_AMOUNT = Convert.ToDecimal(itemList[i].shouldPay);
                                    }
                                    else
                                    {
                                        item.DISCOUNT_AMOUNT = Convert.ToDecimal(itemList[i].saleAmount);
                                    }
                                    // The line joins orderItem before its discount rows are built,
                                    // and later lines read its UNIT_PRICE and ATTR_NAME1 through
                                    // orderItem.
                                    orderItem.Add(item);

                                    #region OrderDiscount数据赋值

                                    // A non-zero recorded share adds a row whose PROMO_AMOUNT is
                                    // that share, booked under the order promotion.
                                    if (item.ATTR_NAME1 != Convert.ToDecimal(0))
                                    {
                                        // index numbers discount rows across the whole order, not
                                        // per line, so LINE_NO runs 1, 2, 3 and so on. One sale
                                        // line can add up to three rows here.
                                        int lineNo = index++;
                                        OrderDiscout orderDiscout = new OrderDiscout();
                                        // Without an order promotion id the row is added to
                                        // orderDis with none of these fields set.
                                        if (!string.IsNullOrEmpty(o.PRODUCT_PROMO_ID))
                                        {
                                            orderDiscout.DOC_ID = orderId;
                                            orderDiscout.STORE_ID = storeId;
                                            orderDiscout.PRODUCT_ID = itemList[i].productId;
                                            orderDiscout.PRODUCT_NAME = itemList[i].productName;
                                            orderDiscout.IS_SYNC = "0";
                                            orderDiscout.LAST_UPDATED_STAMP = o.CREATED_STAMP;

                                            orderDiscout.LAST_UPDATED_TX_STAMP = o.CREATED_STAMP;
                                            orderDiscout.CREATED_STAMP = currentTime;
                                            orderDiscout.CREATED_TX_STAMP = currentTime;
                                            orderDiscout.LINE_NO = lineNo.ToString();
                                            orderDiscout.PROMO_TYPE = "02";
                                            orderDiscout.PROMO_AMOUNT = item.ATTR_NAME1;//促销后金额折扣后金额-抹零金额
                                            orderDiscout.PRODUCT_PROMO_ID = orderPromoId;
                                            orderDiscout.UDP1 = ("S");
                                            orderDiscout.UDP2 = orderPromoName;
                                            orderDiscout.POSTING_DATE = postingDate;
                                        }
                                        orderDis.Add(orderDiscout);
                                    }
                                    //赠送商品
                                    if (item.IS_GIFT == "Y")
                                    {
                                        // A gift line adds its own row under the order promotion
                                        // with PROMO_TYPE 02, like the share row above.
                                        int lineNo = index++;
                                        OrderDiscout orderDiscout = new OrderDiscout();
                                        if (!string.IsNullOrEmpty(o.PRODUCT_PROMO_ID))
                                        {
                                            orderDiscout.DOC_ID = orderId;
                                            orderDiscout.STORE_ID = storeId;
                                            orderDiscout.PRODUCT_ID = itemList[i].productId;
                                            orderDiscout.PRODUCT_NAME = itemList[i].productName;
                                            orderDiscout.IS_SYNC = "0";
                                            orderDiscout.LAST_UPDATED_STAMP = o.CREATED_STAMP;

                                            orderDiscout.LAST_UPDATED_TX_STAMP = o.CREATED_STAMP;
                                            orderDiscout.CREATED_STAMP = currentTime;
                                            orderDiscout.CREATED_TX_STAMP = currentTime;
                                            orderDiscout.LINE_NO = lineNo.ToString();
                                            orderDiscout.PROMO_TYPE = "02";
                                            // Every gift line records the same form-level
                                            // giftAmout.
                                            orderDiscout.PROMO_AMOUNT = giftAmout;
                                            orderDiscout.PRODUCT_PROMO_ID = orderPromoId;
                                            orderDiscout.UDP1 = ("S");
                                            orderDiscout.UDP2 = orderPromoName;
                                            orderDiscout.POSTING_DATE = postingDate;
                                        }
                                        orderDis.Add(orderDiscout);
                                    }
                                    if (!item.PROMO_ID.Contains("noPromo"))
                                    {
                                        // The line's own discount row uses DISCOUNT_AMOUNT, which
                                        // here is saleAmount because gift lines are left out.
                                        if (item.DISCOUNT_AMOUNT != Convert.ToDecimal(0) && item.IS_GIFT != "Y")
                                        {
                                            int lineNo = index++;
                                            OrderDiscout orderDiscout = new OrderDiscout();
                                            // A line without its own promotion id is booked under
                                            // the order promotion. Otherwise it is booked under
                                            // the line's own plan id and name.
                                            if (string.IsNullOrEmpty(item.PROMO_ID))
                                            {
                                                orderDiscout.DOC_ID = orderId;
                                                orderDiscout.STORE_ID = storeId;
                                                orderDiscout.PRODUCT_ID = itemList[i].productId;
                                                orderDiscout.PRODUCT_NAME = itemList[i].productName;
                                                orderDiscout.IS_SYNC = "0";
                                                orderDiscout.LAST_UPDATED_STAMP = o.CREATED_STAMP;
                                                orderDiscout.LAST_UPDATED_TX_STAMP = o.CREATED_STAMP;
                                                orderDiscout.CREATED_STAMP = currentTime;
                                                orderDiscout.CREATED_TX_STAMP = currentTime;
                                                orderDiscout.LINE_NO = lineNo.ToString();
                                                orderDiscout.PROMO_TYPE = "02";
                                                orderDiscout.PROMO_AMOUNT = itemList[i].saleAmount;//促销后金额折扣后金额-抹零金额
                                                orderDiscout.PRODUCT_PROMO_ID = o.PRODUCT_PROMO_ID;
                                                orderDiscout.UDP1 = ("S");

                                                //商品送量送金额则显示送量时的名称  shouldPay是已省下金额 送金额该字段存的送出来的金额
                                                //送量该字段存的是送的促销优惠名称
                                                if (item.IS_GIFT == "Y")
                                                {
                                                    orderDiscout.UDP2 = orderPromoName;
                                                }
                                                else
                                                {
                                                    orderDiscout.UDP2 = itemList[i].promoPlan;
                                                }
                                                orderDiscout.POSTING_DATE = postingDate;
                                            }
                                            else
                                            {
                                                orderDiscout.DOC_ID = orderId;
                                                orderDiscout.STORE_ID = storeId;
                                                orderDiscout.PRODUCT_ID = itemList[i].productId;
                                                orderDiscout.PRODUCT_NAME = itemList[i].productName;
                                                orderDiscout.IS_SYNC = "0";
                                                orderDiscout.LAST_UPDATED_STAMP = o.CREATED_STAMP;
                                                orderDiscout.LAST_UPDATED_TX_STAMP = o.CREATED_STAMP;
                                                orderDiscout.CREATED_STAMP = currentTime;
                                                orderDiscout.CREATED_TX_STAMP = currentTime;
                                                orderDiscout.LINE_NO = lineNo.ToString();
                                                orderDiscout.PROMO_TYPE = "02";
                                                orderDiscout.PROMO_AMOUNT = itemList[i].saleAmount;//促销后金额折扣后金额-抹零金额
                                                orderDiscout.PRODUCT_PROMO_ID = itemList[i].promoPlanId;
                                                orderDiscout.UDP1 = ("S");
                                                orderDiscout.UDP2 = itemList[i].promoPlan;
                                                orderDiscout.POSTING_DATE = postingDate;
                                            }
                                            orderDis.Add(orderDiscout);
                                        }
                                    }
                                    #endregion

                                    #region 将组合商品拆分为明细,同时处理发货相关数据

                                    // Only FINISHED_GOOD lines are checked for components. Any
                                    // other product type is delivered and taken from stock as
                                    // itself.
                                    if (itemList[i].productTypeId == "FINISHED_GOOD")
                                    {
                                        //判断是否组合商品
                                        DataBase db = new DataBase();
                                        Dictionary<string, object> parameter = new Dictionary<string, object>();
                                        parameter.Add("productId", itemList[i].productId);
                                        // A finished good with PRODUCT_COMPONENT rows is delivered
                                        // and taken out of stock as its components, not as itself.
                                        string bomSql = "SELECT PRODUCT_ID_TO,QUANTITY FROM PRODUCT_ASSOC WHERE PRODUCT_ID = @productId AND PRODUCT_ASSOC_TYPE_ID = 'PRODUCT_COMPONENT';";
                                        DataTable bomTable = db.GetDataTable(bomSql, parameter);
                                        if (bomTable != null && bomTable.Rows.Count > 0)
                                        {

                                            for (int t = 0; t < bomTable.Rows.Count; t++)
                                            {
                                                DeliveryItemModel deItem = new DeliveryItemModel();
                                                deItem.DOC_ID = deHeader.DOC_ID;
                                                deItem.BASE_ENTRY = orderId;
                                                // BASE_LINE_NO converts saleItemIndex to int, so the
                                                // index must hold a whole number.
                                                deItem.BASE_LINE_NO = Convert.ToInt32(itemList[i].saleItemIndex);
                                                // LINE_NO follows deOrders across all lines, so the
                                                // numbering continues through components.
                                                // BASE_LINE_NO points back to the sale line.
                                                deItem.LINE_NO = deOrders.Count + 1;
                                                deItem.PRODUCT_ID = bomTable.Rows[t]["PRODUCT_ID_TO"].ToString();
                                                decimal quantity = Convert.ToDecimal(bomTable.Rows[t]["QUANTITY"]);
                                                //取主商品和次商品单价
                                                string spec = "SELECT SALE_PRICE,SALE_UNIT FROM PRODUCT WHERE PRODUCT_ID = @productId;";
                                                // The same dictionary is reused for the price
                                                // lookup. It is cleared first because Add throws
                                                // when the productId key is already present.
                                                parameter.Clear();
                                                parameter.Add("productId", deItem.PRODUCT_ID);
                                                // specRow supplies the component's SALE_UNIT for
                                                // PRIMARY_UNIT.
                                                DataRow specRow = db.GetDataRow(spec, parameter);
                                                decimal price = itemList[i].unitPrice;
                                                // The component quantity is sold quantity × quantity
                                                // per set, and stock goes down by the same amount: 2
                                                // sets of 3 give QUANTITY 6 and ONHAND −6. PRICE
                                                // keeps the unit price of the set.
                                                decimal qua = Convert.ToDecimal(itemList[i].saleNum) * quantity;

                                                deItem.MINOR_QUANTITY = 0M;
                                                deItem.MINOR_UNIT = "";
                                                deItem.PRICE = price;
                                                deItem.PRIMARY_UNIT = specRow["SALE_UNIT"].ToString();
                                                deItem.QUANTITY = qua;
                                                deItem.RETURN_QUANTITY = 0M;
                                                deItem.RETURN_STATUS_ID = "";
                                                deItem.CREATED_STAMP = currentTime;
                                                deItem.UPDATED_STAMP = deItem.CREATED_STAMP;
                                                deOrders.Add(deItem);
                                                InventoryTransferModel invItemFin = new InventoryTransferModel();
                                                // Each movement gets a fresh transfer id and points
                                                // at the delivery document through BASE_ENTRY.
                                                invItemFin.INVENTORY_TRANSFER_ID = SetUpUUID.getTransferUUID();
                                                invItemFin.BASE_ENTRY = deItem.DOC_ID;
                                                invItemFin.BATCH_ID = "";
                                                invItemFin.CORPORATION_ID = "";
                                                invItemFin.INVENTORY_TRANSFER_TYPE_ID = "";
                                                invItemFin.MOVEMENT_TYPE_ID = "SZ";
                                                // Sales move stock out with a negative ONHAND. The
                                                // return path books positive quantities.
                                                invItemFin.ONHAND = -qua;
                                                invItemFin.PRODUCT_ID = deItem.PRODUCT_ID;
                                                invItemFin.PRODUCT_STORE_ID = storeId;
                                                invItemFin.PROMISE = 0M;
                                                invItemFin.UPDATE_USER_ID = userId;
                                                invItemFin.FACILITY_ID = DbBLL.queryFacilityId(storeId);
                                                invItemFin.CREATED_STAMP = currentTime;
                                                invItemFin.UPDATED_STAMP = invItemFin.CREATED_STAMP;
                                                invItems.Add(invItemFin);
                                            }
                                        }
                                        else
                                        {
                                            // A finished good without component rows is delivered
                                            // and taken out of stock as itself.
                                            DeliveryItemModel deItem = new DeliveryItemModel();
                                            deItem.DOC_ID = deHeader.DOC_ID;
                                            deItem.BASE_ENTRY = orderId;
                                            deItem.BASE_LINE_NO = Convert.ToInt32(itemList[i].saleItemIndex);
                                            deItem.LINE_NO = deOrders.Count + 1;
                                            deItem.PRODUCT_ID = itemList[i].productId;

                                            deItem.MINOR_QUANTITY = 0M;
                                            deItem.MINOR_UNIT = "";
                                            deItem.PRICE = itemList[i].unitPrice;
                                            deItem.PRIMARY_UNIT = itemList[i].saleUnit;
                                            deItem.QUANTITY = itemList[i].saleNum;
                                            deItem.RETURN_QUANTITY = 0M;
                                            deItem.RETURN_STATUS_ID = "";
                                            deItem.CREATED_STAMP = currentTime;
                                            deItem.UPDATED_STAMP = deItem.CREATED_STAMP;
                                            deOrders.Add(deItem);

                                            InventoryTransferModel invItem = new InventoryTransferModel();
                                            invItem.INVENTORY_TRANSFER_ID = SetUpUUID.getTransferUUID();
                                            invItem.BASE_ENTRY = deItem.DOC_ID;
                                            invItem.BATCH_ID = "";
                                            invItem.CORPORATION_ID = "";
                                            invItem.INVENTORY_TRANSFER_TYPE_ID = "";
                                            invItem.MOVEMENT_TYPE_ID = "SZ";
                                            invItem.ONHAND = -itemList[i].saleNum;
                                            invItem.PRODUCT_ID = deItem.PRODUCT_ID;
                                            invItem.PRODUCT_STORE_ID = storeId;
                                            invItem.PROMISE = 0M;
                                            invItem.UPDATE_USER_ID = userId;
                                            invItem.FACILITY_ID = DbBLL.queryFacilityId(storeId);
                                            invItem.CREATED_STAMP = currentTime;
                                            invItem.UPDATED_STAMP = invItem.CREATED_STAMP;
                                            invItems.Add(invItem);
                                        }
                                    }
                                    else
                                    {
                                        // Other product types get one delivery line and one stock
                                        // movement of −saleNum, e.g. a sale of 2.5 gives ONHAND
                                        // −2.5.
                                        DeliveryItemModel deItem = new DeliveryItemModel();
                                        deItem.DOC_ID = deHeader.DOC_ID;
                                        deItem.BASE_ENTRY = orderId;
                                        deItem.BASE_LINE_NO = Convert.ToInt32(itemList[i].saleItemIndex);
                                        deItem.LINE_NO = deOrders.Count + 1;
                                        deItem.PRODUCT_ID = itemList[i].productId;
                                        deItem.MINOR_QUANTITY = 0M;
                                        deItem.MINOR_UNIT = "";
                                        deItem.PRICE = itemList[i].unitPrice;
                                        deItem.PRIMARY_UNIT = itemList[i].saleUnit;
                                        deItem.QUANTITY = itemList[i].saleNum;
                                        deItem.RETURN_QUANTITY = 0M;
                                        deItem.RETURN_STATUS_ID = "";
                                        deItem.CREATED_STAMP = currentTime;
                                        deItem.UPDATED_STAMP = deItem.CREATED_STAMP;
                                        deOrders.Add(deItem);

                                        InventoryTransferModel invItem = new InventoryTransferModel();
                                        invItem.INVENTORY_TRANSFER_ID = SetUpUUID.getTransferUUID();
                                        invItem.BASE_ENTRY = deItem.DOC_ID;
                                        invItem.BATCH_ID = "";
                                        invItem.CORPORATION_ID = "";
                                        invItem.INVENTORY_TRANSFER_TYPE_ID = "";
                                        invItem.MOVEMENT_TYPE_ID = "SZ";
                                        invItem.ONHAND = -itemList[i].saleNum;
                                        invItem.PRODUCT_ID = deItem.PRODUCT_ID;
                                        invItem.PRODUCT_STORE_ID = storeId;
                                        invItem.PROMISE = 0M;
                                        invItem.UPDATE_USER_ID = userId;
                                        invItem.FACILITY_ID = DbBLL.queryFacilityId(storeId);
                                        invItem.CREATED_STAMP = currentTime;
                                        invItem.UPDATED_STAMP = invItem.CREATED_STAMP;
                                        invItems.Add(invItem);
                                    }
                                    #endregion
                                }
                            }
                            #endregion

                            #region 支付数据赋值
                            if (payList != null && payList.Count > 0)
                            {
                                // maxPayAmout holds the amount of the entry being recorded, and it
                                // is compared with that entry's shouldAmount to find change.
                                decimal maxPayAmout = 0;
                                // Recording goes back to payItemIndex order, undoing the
                                // settlement order. Entries that never succeeded are left out of
                                // the stored payments.
                                payList = payList.OrderBy(payItmIndex => payItmIndex.payItemIndex).ToList();
                                foreach (PayItem p in payList)
                                {
                                    if (!p.isSuccess)
                                    {
                                        continue;
                                    }
                                    maxPayAmout = p.maxAmount;
                                    PaymentModel pay = new PaymentModel();
                                    // Each successful entry becomes one PaymentModel carrying its
                                    // ids, amounts and status.
                                    pay.PAYMENT_ID = p.paymentId;
                                    pay.EXT_PAYMENT_ID = p.extPaymentId;
                                    pay.MAX_AMOUNT = p.maxAmount;
                                    pay.ORDER_ID = orderId;
                                    pay.PAY_NOTE = "";
                                    pay.PAYMENT_METHOD_TYPE_ID = p.payMethodTypeId;
                                    pay.SHOULD_AMOUNT = p.shouldAmount;
                                    pay.SYS_TRANSACTION_ID = p.sysTransactionId;
                                    pay.PLATFORM_TYPE = p.platform_type;

                                    if (pay.PAYMENT_METHOD_TYPE_ID == "CASH")
                                    {
                                        // The cash line takes the change shown on screen and also
                                        // writes it back to the PayItem. The receipt, built from
                                        // the same items, then shows the same change.
                                        pay.CHANGE_AMOUNT = (p.changeAmount = Convert.ToDecimal(label1_change.Text));
                                    }
                                    else
                                    {
                                        // A non-cash entry keeps any change it already has.
                                        // Otherwise its change is maxAmount minus shouldAmount
                                        // when that is positive, e.g. 50 against 46.50 gives 3.50,
                                        // and CHANGE_AMOUNT stays unset when it is not.
                                        if (p.changeAmount > 0)
                                        {
                                            pay.CHANGE_AMOUNT = p.changeAmount;
                                        }
                                        else if (maxPayAmout > p.shouldAmount)
                                        {
                                            pay.CHANGE_AMOUNT = (p.changeAmount = maxPayAmout - p.shouldAmount);
                                        }
                                    }

                                    // Coupon amount and count are kept only for isChange A entries
                                    // and COUPONS_PAY. Every other entry stores zeros.
                                    if (p.isChange == "A" || p.payMethodTypeId == "COUPONS_PAY")
                                    {
                                        pay.COUPON_AMOUNT = Convert.ToDecimal(p.couponAmount);
                                        pay.COUPON_NUM = Convert.ToDecimal(p.couponNum);
                                    }
                                    else
                                    {
                                        pay.COUPON_AMOUNT = 0;
                                        pay.COUPON_NUM = 0;
                                    }
                                    pay.STATUS_ID = p.statusId;
                                    pay.PAY_NOTE = p.payNote;
                                    // CREATED_STAMP keeps the entry's own creation time, while
                                    // LAST_UPDATED_STAMP takes this click's stamp.
                                    pay.CREATED_STAMP = p.createdStamp;
                                    pay.LAST_UPDATED_STAMP = currentTime;
                                    pay.PRODUCT_STORE_ID = storeId;
                                    pay.POSTING_DATE = postingDate;
                                    // Mobile payments also store userLoginId, platformType and
                                    // sysTransactionId from the entry.
                                    if (p.payMethodTypeId == "MOBILEPAYMENTS")
                                    {
                                        if (p.platformType == "3")
                                        {
                                            pay.USER_LOGIN_ID = p.userLoginId;
                                        }
                                        else
                                        {
                                            pay.USER_LOGIN_ID = p.userLoginId;
                                        }
                                        pay.PLATFORM_TYPE = p.platformType;
                                        pay.SYS_TRANSACTION_ID = p.sysTransactionId;
                                    }
                                    // ALIPAY_PAY entries also store userLoginId and
                                    // sysTransactionId.
                                    if (p.payMethodTypeId == "ALIPAY_PAY")
                                    {
                                        pay.USER_LOGIN_ID = p.userLoginId;
                                        pay.SYS_TRANSACTION_ID = p.sysTransactionId;
                                    }
                                    // Certificate fields are copied for every successful entry.
                                    pay.CERTIFICATE_ID = p.certificateId;
                                    pay.CER_ORDER_ID = p.cerOrderId;
                                    // payItems here is the form-level list passed to
                                    // SaleDataInsert2, not the local of the same name used for the
                                    // platform test above.
                                    payItems.Add(pay);
                                }
                            }
                            #endregion

                            //支付完成的支付方式
                            List<PayItem> payList1 = payList.Where(w => w.isSuccess).ToList();

                            // payList1, the successful entries in payItemIndex order, is what the
                            // receipt shows. With isAllowIntegral Y the points are not reduced for
                            // a points payment.
                            if (isAllowIntegral == "Y")
                            {
                                // Points are totalIntegral × orderPromoIntegral, with Math.Round
                                // sending halves to even, so 32.5 becomes 32.
                                o.ORDER_INTEGRAL = Math.Round(totalIntegral * Convert.ToDecimal(orderPromoIntegral)).ToString();
                            }
                            else
                            {
                                // saleStatusWin still holds the value from before this sale. It is
                                // set to "1" only after saving.
                                if (saleStatusWin == "2")
                                {
                                    o.ORDER_INTEGRAL = "0";
                                }
                                else
                                {
                                    // Points are reduced by the part of the total paid with
                                    // points. Example: 40 points, factor 1, and 10 of a 50 total
                                    // paid with points give 40 × 0.8 = 32. A GRAND_TOTAL of zero
                                    // makes the decimal division throw, and the click ends in the
                                    // catch.
                                    o.ORDER_INTEGRAL = Math.Round(totalIntegral * Convert.ToDecimal(orderPromoIntegral) * (1 - Convert.ToDecimal(integralPayAmount) / o.GRAND_TOTAL)).ToString();
                                }
                            }

                            // SummaryText is the footer summary of gridColumn3 as displayed. It is
                            // parsed as a decimal and must equal label_paid exactly.
                            string maxPayAmount = gridColumn3.SummaryText;

                            // The grid total must match the paid label before anything is saved.
                            // Remote settlements made above stay done and stay marked successful,
                            // so a second press goes straight to recording.
                            if (Convert.ToDecimal(maxPayAmount) != Convert.ToDecimal(label_paid.Text))
                            {
                                NewMessageDialog.showDialog("提示消息", NewMessageDialog.MessageDialogStyle.Affirm, "金额不相等，请联系管理员！");
                                logger.Error("maxPayAmount：" + maxPayAmount + "      label_paid" + label_paid.Text);
                                return;
                            }

                            // All sale records go to this one call, and only flag S counts as
                            // saved.
                            ReturnBaseModel flag = DbBLL.SaleDataInsert2(o, resHeader, orderItem
                                , orderDis
                                , deHeader
                                , deOrders
                                , payItems, miyaPayItems, invItems, saleOrderId);

                            #endregion

                            #region 打印并返回销售页
                            if (flag != null && flag.flag == "S")
                            {
                                // After saving, each sold line with a QR code has that code
                                // updated. The result is only logged, and a failure does not undo
                                // the sale.
                                foreach (SaleItem saleTtem in itemList)
                                {
                                    if (saleTtem.qrcodeCode != null && !"".Equals(saleTtem.qrcodeCode))
                                    {
                                        QrcodeInfo qrcodeInfo = new QrcodeInfo();
                                        // Sold QR codes get status 2, and the return path sets
                                        // them back to 1.
                                        qrcodeInfo.status = "2";
                                        qrcodeInfo.qrcodeCode = saleTtem.qrcodeCode;
                                        ReturnBaseModel qcFlag = BLL.DbBLL.updateQrcodeInfo(qrcodeInfo);
                                        logger.Info("收银成功，修改商品二维码信息状态，修改的结果为：" + qcFlag.flag);
                                    }
                                }
                                object obj;
                                // The customer screen timers start only after a successful save.
                                EnglishCustomerScreen.getInstance().timer1.Enabled = true;
                                CustomerScreen.getInstance().timer1.Enabled = true;
                                //是否推送评价信息
                                if (getPosIsOrderEvaluate().Contains("Y"))
                                {
                                    #region 创建二维码
                                    EnglishCustomerScreen.getInstance().timer1.Enabled = true;
                                    CustomerScreen.getInstance().timer1.Enabled = true;
                                    // The evaluation QR image is encoded in byte mode with scale
                                    // 4, version 0 and error correction M, and the same bitmap
                                    // goes to both customer screens.
                                    QRCodeEncoder encoder = new QRCodeEncoder();
                                    encoder.QRCodeEncodeMode = QRCodeEncoder.ENCODE_MODE.BYTE;
                                    encoder.QRCodeScale = 4;
                                    encoder.QRCodeVersion = 0;
                                    string url = "";
                                    try
                                    {
                                        encoder.QRCodeErrorCorrect = QRCodeEncoder.ERROR_CORRECTION.M;
                                        string qrCodeUrl = SystemCommon.getStringSystemParam("EVALUATE");
                                        if (qrCodeUrl != null && qrCodeUrl != "")
                                        {
                                            // storeName is URL-encoded as UTF-8, and the whole URL
                                            // text is then encoded as GB2312 for the image.
                                            url = qrCodeUrl + "?storeId=" + UserLoginModel.PRODUCT_STORE_ID + "&storeName=" + System.Web.HttpUtility.UrlEncode(UserLoginModel.STORE_NAME, System.Text.Encoding.GetEncoding("UTF-8")) + "&orderNum=" + orderId;
                                            System.Drawing.Bitmap img = encoder.Encode(url.ToString(), System.Text.Encoding.GetEncoding("GB2312"));
                                            EnglishCustomerScreen.getInstance().pictureBox1.Image = img;
                                            CustomerScreen.getInstance().pictureBox1.Image = img;
                                        }
                                    }
                                    catch
                                    {
                                        // A failed encode only logs the URL and shows a message.
                                        // The sale stays saved and the click goes on.
                                        logger.Error("url:" + url);
                                        MessageBox.Show("生成失败，请稍后再试！");
                                    }
                                    #endregion
                                }
                                List<PayItem> cashPayItem = payList.Where(w => w.payMethodTypeId == "CASH").ToList();
                                // The drawer opens only when a cash payment exists.
                                if (cashPayItem != null && cashPayItem.Count > 0)
                                {
                                    OpenCashDrawerEx();
                                }
                                string returnPay = string.Empty;
                                string reservePickCode = string.Empty;
                                // saleOrderId reaches deleteTakeOrder only after a successful
                                // save.
                                deleteTakeOrder(saleOrderId);
                                Dictionary<string, object> dicts = new Dictionary<string, object>();
                                List<SweepstakesAwardsNameDto> swArr = null;
                                // The draw runs only when wmbs is empty. Any failure is only
                                // logged, so the receipt is printed with an empty dicts and no
                                // award.
                                if (wmbs == "")
                                {
                                    // getSWEEPSTAKES is asked with the collected total and fills
                                    // swArr. flag is reused from the save result, and its new
                                    // value decides whether the draw request is sent.
                                    flag = BLL.DbBLL.getSWEEPSTAKES(Convert.ToDecimal(label4.Text.Trim()), ref swArr);
                                    //请求促销接口给我返回中奖信息
                                    try
                                    {
                                        if (flag != null && flag.flag == "S")
                                        {
                                            // postingDate in this request is the order's creation
                                            // day at midnight.
                                            string postDatas = "{\"storeId\":\"" + UserLoginModel.PRODUCT_STORE_ID + "\",\"orderNo\":\"" + o.ORDER_ID + "\",\"postingDate\":\"" + o.CREATED_STAMP.ToString("yyyy-MM-dd") + " 00:00:00\"}";
                                            logger.Info("调用小票抽奖接口  请求数据：" + postDatas);
                                            string dataUrls = SystemCommon.getStringSystemParam("ZTCRMPAY_URL");
                                            string datas = RestClient.postForPromo(dataUrls + @"sweepstakesApi/sweepstakes", postDatas);
                                            logger.Info("调用小票抽奖接口:" + dataUrls + "         返回数据：" + datas);
                                            if (datas.Contains("网络异常"))
                                            {
                                                logger.Error("小票抽奖失败--网络异常");
                                            }
                                            else
                                            {
                                                JObject json_OBJ = (JObject)JsonConvert.DeserializeObject(datas);
                                                if (json_OBJ["code"] != null && "200".Equals(json_OBJ["code"].ToString()))
                                                {
                                                    JObject result = (JObject)JsonConvert.DeserializeObject(json_OBJ["result"].ToString());
                                                    // awardsName and exchangeDeadline from result go
                                                    // into dicts, which the receipt receives.
                                                    dicts.Add("awardsName", result["awardsName"]);
                                                    dicts.Add("exchangeDeadline", result["exchangeDeadline"]);
                                                }
                                                else
                                                {
                                                    logger.Error("小票抽奖失败--"+json_OBJ["msg"].ToString());
                                                }
                                            }
                                        }
                                    }
                                    catch (Exception ex)
                                    {
                                        logger.Error("小票抽奖错误--" + ex.Message);
                                    }

                                }
                                //如果为预定订单
                                if (preOrderDic != null && preOrderDic.Count > 0)
                                {
                                    // For a reservation the receipt gets returnPay yes and the
                                    // qhrq value from preOrderDic.
                                    returnPay = "yes";
                                    reservePickCode = preOrderDic["qhrq"];
                                }
                                //改当前收银界面标志存本地 用来上下料
                                saleStatusWin = "1";
                                //否则就是正常的标志不上料
                                otherPromoShareWin = "";

                                //操作图片库
                                operationProduct(itemList, orderId);
                                #region 调用上下料
                                //订单数据成功入库 进入判断是否本地存储的传送带机是否存在
                                if (ipAddress.ToString() != "" && port.ToString() != "")
                                {
                                    //取出存在配方的集合 如果存在push 不存在则不推送上下料
                                    List<SaleItem> listSizes = itemList.Where(s => s.formulaType != null).ToList();

                                    // Only lines with a non-empty formulaType go to insertBlank,
                                    // and only when both ipAddress and port are set.
                                    if (listSizes != null && listSizes.Count > 0)
                                    {
                                        List<SaleItem> items = listSizes.Where(s => s.formulaType.ToString() != "").ToList();
                                        if (items != null && items.Count > 0)
                                        {
                                            logger.Debug("支付界面含有档位的条数：" + items.Count() + "支付界面订单：" + orderId);

                                            insertBlank(items, orderId);
                                        }
                                        else
                                        {
                                            logger.Debug("FastPayChoose:" + UserLoginModel.PRODUCT_STORE_ID + "配料字段为空字符串，无法进行下料推送！");
                                        }
                                    }
                                    else
                                    {
                                        logger.Debug("Pay:" + UserLoginModel.PRODUCT_STORE_ID + "配料字段为空字符串，无法进行下料推送！");
                                    }

                                }
                                #endregion

                                // quanmin is 1 when any entry's method id contains _PLATFORM, the
                                // same test that cleared PARTY_ID on the header.
                                string quanmin = "";
                                List<PayItem> quanMinPayItem = payList.Where(w => w.payMethodTypeId.Contains("_PLATFORM")).ToList();
                                if (quanMinPayItem != null && quanMinPayItem.Count > 0)
                                {
                                    quanmin = "1";
                                }
                                else
                                {
                                    quanmin = "";
                                }

                                // The receipt call below passes itemsLis, the amount labels,
                                // payList1, reservation values, status flags, dicts,
                                // memberLeftMoney and SERIAL_NO to Sale.Run in Sale.dll through
                                // DllInvoke, so the argument order must match what Sale.Run
                                // expects.
                                List<PayItem> mMemberMoney = payList.Where(w => w.payMethodTypeId == "CRMMEMBERPAYMENTS").ToList();
                                if (mMemberMoney != null && mMemberMoney.Count > 0)
                                {
                                    // For the receipt, memberLeftMoney is lowered by the first
                                    // member balance entry, e.g. 100 − 23.50 = 76.50.
                                    memberLeftMoney = (Convert.ToDecimal(memberLeftMoney) - mMemberMoney[0].maxAmount).ToString();
                                }

                                //小票打印
                                DllInvoke.Invoke("Sale.dll", "Sale.Run", "confirm", new object[] { itemsLis
                                    , label4.Text, "0.00", label_paid.Text, label1_change.Text,promoAmount,(o.DISPLAY_PRICE - o.MALING_AMOUNT).ToString(),payList1,orderId
                                    ,returnPay,reservePickCode,saleStatusWin,otherPromoShareWin,dicts,memberLeftMoney, label9.Text
                                ,quanmin,o.SERIAL_NO }, out obj);

                                // The device step runs only when pingJiaStatua is "0", which is
                                // set for a sale neither paid through a platform nor reserved.
                                if (pingJiaStatua != "0")
                                {

                                }
                                else
                                {
                                    ManagementObjectSearcher searcher = new ManagementObjectSearcher("select * from Win32_PnPEntity");
                                    ManagementObjectCollection collection = searcher.Get();
                                    foreach (ManagementBaseObject device in collection)
                                    {
                                        // WMI lists every Plug and Play device. Only names
                                        // containing "(COM" are treated as serial ports here.
                                        if (device.Properties["Name"].Value != null && device.Properties["Name"].Value.ToString().Contains("(COM"))
                                        {
                                            string name = device.Properties["Name"].Value.ToString();
                                            // A device name with the first adapter text queues
                                            // getEvaluator with orderId, and only when
                                            // strEvaluatorIP is set.
                                            if (name.ToString().Contains("USB-SERIAL CH340"))
                                            {
                                                if (strEvaluatorIP != "")
                                                {
                                                    // QueueUserWorkItem runs getEvaluator on a
                                                    // thread-pool thread, so the form goes on and closes
                                                    // without waiting for it.
                                                    System.Threading.ThreadPool.QueueUserWorkItem(new WaitCallback(getEvaluator), orderId);
                                                }
                                            }

                                            if (name.ToString().Contains("Prolific PL2303"))
                                            {
                                                logger.Debug("设备：" + name);
                                                string comIndex = "";
                                                // The port is the text after the first "(" with ")"
                                                // removed, so "Prolific USB-to-Serial Comm Port
                                                // (COM3)" gives "COM3". The work item then gets the
                                                // last three characters of SERIAL_NO and the port,
                                                // e.g. 123-COM3. A SERIAL_NO shorter than three
                                                // characters makes Substring throw.
                                                string[] textArr = name.Split(new string[] { "(" }, StringSplitOptions.RemoveEmptyEntries);
                                                foreach (string s in textArr)
                                                {
                                                    comIndex = textArr[1].Replace(")", "");
                                                }
                                                //中心内部小秤
                                                System.Threading.ThreadPool.QueueUserWorkItem(new WaitCallback(getComBaiHu), o.SERIAL_NO.ToString().Substring(o.SERIAL_NO.Length - 3) + "-" + comIndex);
                                            }
                                        }
                                    }
                                }



                                // The form ends itself only after a successful save. A failed save
                                // leaves it open for another confirm.
                                this.Dispose();
                                this.Close();
                                FlushMemory();
                            }
                            else
                            {
                                logger.Error("Pay confirmBtn_Click exception:" + flag.msg);
                                // When saving fails, settled entries keep their success mark, and
                                // a later confirm skips them in the settlement loop.
                                NewMessageDialog.showDialog("提示消息", NewMessageDialog.MessageDialogStyle.Affirm, "数据库存储失败！");
                            }
                            #endregion
                        }
                    }
                    catch (Exception ex)
                    {
                        logger.Error("Pay confirmBtn_Click exception:" + ex.Message);
                        NewMessageDialog.showDialog("提示信息", NewMessageDialog.MessageDialogStyle.Affirm, "系统异常,请稍后再试!");
                    }

                }
                else
                {
                    // The return path has its own catch, which shows the full exception text in a
                    // message box.
                    try
                    {
                        #region 业务处理
                        List<ReturnItem> returnItemList = new List<ReturnItem>();
                        List<ReturnItem> returnItemListBack = new List<ReturnItem>();
                        // reRes is cast to OutResReturn, and the returned items and the return
                        // reason come from it.
                        List<ReturnItem> returnItemsOut = ((OutResReturn)reRes).returnItemsOut;
                        string returnReason = ((OutResReturn)reRes).returnReason;



                        DataBase db = new DataBase();
                        Dictionary<string, object> orderParameter = new Dictionary<string, object>();
                        // orderParameter binds serialNum, the original order id, and is reused by
                        // the lookups below.
                        orderParameter.Add("orderId", serialNum);
                        foreach (var res in returnItemsOut)
                        {
                            // returnItemList keeps the items as returned, combinations included.
                            // Only returnItemsOut is replaced by components below. Return order
                            // lines and the slip use returnItemList, while receive lines and stock
                            // movements use returnItemsOut.
                            returnItemList.Add(res);
                        }

                        foreach (var build in returnItemList)
                        {
                            List<ProductComponent> listAssoc = new List<ProductComponent>();
                            List<ProductComponent> listAssocs = new List<ProductComponent>();

                            // A returned product with PRODUCT_COMPONENT rows is a combination, and
                            // only then is the full component table loaded.
                            string sql = "SELECT * FROM PRODUCT_ASSOC WHERE PRODUCT_ID = @productId AND PRODUCT_ASSOC_TYPE_ID ='PRODUCT_COMPONENT'";
                            Dictionary<string, object> assocParameter = new Dictionary<string, object>();
                            assocParameter.Add("productId", build.productId);
                            listAssocs = db.getModelList<ProductComponent>(sql, assocParameter);
                            if (listAssocs.Count > 0 && listAssocs != null)
                            {
                                // listAssoc holds the component rows of every product, and the
                                // loop below keeps those of the current product.
                                string sqlProId = "SELECT * FROM PRODUCT_ASSOC WHERE PRODUCT_ASSOC_TYPE_ID ='PRODUCT_COMPONENT'";
                                listAssoc = db.getModelList<ProductComponent>(sqlProId);
                                if (listAssoc.Count < 1 || listAssoc == null)
                                {
                                    NewMessageDialog.showDialog("提示消息", NewMessageDialog.MessageDialogStyle.Affirm, "未获取到组合商品数据！");
                                    return;
                                }
                                // returnItemListBack is cleared for each combination, so only that
                                // combination's components are appended.
                                returnItemListBack.Clear();
                                foreach (var prod in listAssoc)
                                {
                                    if (build.productId == prod.productId)
                                    {
                                        // Components keep the returned line's name, reason, line
                                        // number, price and other fields. Only productId, saleNum
                                        // and realPay change.
                                        ReturnItem item = new ReturnItem();
                                        item.productId = prod.productIdTo;
                                        item.productName = build.productName;
                                        item.returnReason = build.returnReason;
                                        item.orderLineNo = build.orderLineNo;
                                        item.ID = build.ID;
                                        item.proTare = build.proTare;
                                        item.unit = build.unit;
                                        item.typeId = build.typeId;
                                        item.price = build.price;
                                        // Component quantity and amount scale by the quantity per
                                        // set and are kept as text with three and two decimals.
                                        // Example: 2 sets of 3 give "6.000", and realPay 10 × 3
                                        // gives "30.00".
                                        item.saleNum = (Convert.ToDouble(build.saleNum) * Convert.ToDouble(prod.QUANTITY)).ToString("F3");
                                        item.realPay = (Convert.ToDouble(build.realPay) * Convert.ToDouble(prod.QUANTITY)).ToString("F2");
                                        returnItemListBack.Add(item);
                                    }
                                }
                                // DeleteList is applied to returnItemsOut with the component rows
                                // before the new components are appended.
                                returnItemsOut = DeleteList(returnItemsOut, listAssoc);
                                foreach (var q in returnItemListBack)
                                {
                                    returnItemsOut.Add(q);
                                }
                            }
                        }
                        #endregion

                        #region 退货小计赋值
                        // The customer screens show the return total and change the same way as
                        // after a sale.
                        EnglishCustomerScreen.getInstance().gridControl1.Visible = false;
                        EnglishCustomerScreen.getInstance().label3.Visible = false;
                        EnglishCustomerScreen.getInstance().label_totalAmount.Visible = false;
                        EnglishCustomerScreen.getInstance().label7.Text = "Total:" + label4.Text;
                        EnglishCustomerScreen.getInstance().label9.Text = "Change:" + label1_change.Text;
                        EnglishCustomerScreen.getInstance().label7.Visible = true;
                        EnglishCustomerScreen.getInstance().label9.Visible = true;


                        CustomerScreen.getInstance().gridControl1.Visible = false;
                        CustomerScreen.getInstance().label3.Visible = false;
                        CustomerScreen.getInstance().label_totalAmount.Visible = false;
                        CustomerScreen.getInstance().label7.Text = "合计:" + label4.Text;
                        CustomerScreen.getInstance().label9.Text = "找零:" + label1_change.Text;
                        CustomerScreen.getInstance().label7.Visible = true;
                        CustomerScreen.getInstance().label9.Visible = true;
                        #endregion

                        #region 调用cashier dll获取数据

                        // The return and receive codes are drawn before any refund is sent, and
                        // the return code is also passed as the refund reference.
                        SetUpUUID uuid = new SetUpUUID();
                        //退货单号
                        string salereturnCode = uuid.getSaleReturnCode();
                        //收款单号
                        string saleReceiveCode = uuid.getSaleReceiveCode();

                        // capture is queued on a thread-pool thread with the return code and runs
                        // beside the refunds.
                        ThreadPool.QueueUserWorkItem(new WaitCallback(capture), salereturnCode);

                        #region 将退掉的方式退回到对应的地方去
                        // Entries are handled in payList order. Each kind is refunded at once,
                        // queued or reversed, and every entry that does not return early gets a
                        // RefundOrderModel.
                        foreach (PayItem pitem in payList)
                        {
                            if (pitem.payMethodTypeId == "MOBILEPAYMENTS")
                            {
                                // miya collects the refund reply for this mobile payment and is
                                // saved with the return.
                                MiyaPaymentModel miya = new MiyaPaymentModel();
                                miya.PAYMENT_ID = pitem.paymentId;
                                PaymentDll.paymentDll payment = new PaymentDll.paymentDll();

                                // Each entry is refunded for its whole amount, and success is read
                                // from the text 000000REFUNDSUCCESS in the reply. A failure
                                // returns before anything is written locally, after any refunds
                                // this loop already sent for earlier entries.
                                string refundRes = payment.refund(Convert.ToString(pitem.maxAmount), paymentId, serialNum, salereturnCode, "", "14");
                                if (refundRes.Contains("000000REFUNDSUCCESS"))
                                {
                                    //拿到之前购买人的openid
                                    string sq = "SELECT * FROM PAYMENT WHERE ORDER_ID  = @orderId  AND PAYMENT_METHOD_TYPE_ID='MOBILEPAYMENTS';";
                                    DataTable di = db.GetDataTable(sq, orderParameter);
                                    if (di != null && di.Rows.Count > 0)
                                    {
                                        // The buyer's USER_LOGIN_ID comes from the stored payment
                                        // of the original order, and with several rows the last
                                        // one wins. Without a stored row the refund reply supplies
                                        // it.
                                        foreach (DataRow di1 in di.Rows)
                                        {
                                            miya.USER_LOGIN_ID = (di1["USER_LOGIN_ID"]).ToString();
                                            pitem.userLoginId = miya.USER_LOGIN_ID;
                                        }
                                    }
                                    else
                                    {
                                        // myPayRep is read after refund returns, so it holds this
                                        // refund's reply.
                                        miya.USER_LOGIN_ID = payment.myPayRep.userLoginId;
                                        pitem.userLoginId = miya.USER_LOGIN_ID;
                                    }
                                    pitem.statusId = "PMNT_RECEIVED";
                                    // actualAmount arrives in cents, so 2350 becomes 23.50.
                                    miya.ACTUAL_AMOUNT = Convert.ToDecimal(payment.myPayRep.actualAmount) / 100;
                                    // The discount amounts are stored as given, without the
                                    // division by 100 applied to actualAmount.
                                    miya.ALIPY_OR_OTHER_DISCOUNT_AMOUNT = Convert.ToDecimal(payment.myPayRep.otherDiscountAmount);
                                    miya.DESCRIPTION = payment.myPayRep.reqDescribe.Trim();
                                    miya.DISCOUNT_AMOUNT = Convert.ToDecimal(payment.myPayRep.storeDiscountAmount);
                                    // PAYMENT_TIME is the current time with milliseconds dropped,
                                    // the same form as currentTime.
                                    miya.PAYMENT_TIME = Convert.ToDateTime(DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss"));
                                    miya.PAYTY_ID = "";
                                    miya.PLATFORM_TYPE = payment.myPayRep.payPlatformType.Trim();
                                    miya.QR_CODE_CONTENT = payment.myPayRep.qrCodeContent.Trim();
                                    miya.QR_CODE_IMAGE_URL = payment.myPayRep.qrCodeimgUrl.Trim();
                                    miya.QR_CODE_SIMALL_IMAGE_URL = payment.myPayRep.qrCodeSmallImgUrl;
                                    // REFUND_AMOUNT is the entry's full amount, and
                                    // ORIGINAL_AMOUNT is the form's maxMoney.
                                    miya.REFUND_AMOUNT = pitem.maxAmount;
                                    miya.STATUS = payment.myPayRep.orderStatus.Trim();
                                    miya.SYS_TRANSACTION_ID = payment.myPayRep.sysTransactionId.Trim();
                                    miya.ORIGINAL_AMOUNT = Convert.ToDecimal(maxMoney);
                                    miya.PRODUCT_STORE_ID = UserLoginModel.PRODUCT_STORE_ID;
                                    miya.POSTING_DATE = postingDate;
                                    pitem.sysTransactionId = payment.myPayRep.sysTransactionId.Trim();
                                    pitem.platformType = payment.myPayRep.payPlatformType.Trim();
                                    miyaPayItems.Add(miya);
                                    pitem.isSuccess = true;
                                }
                                else
                                {
                                    // On a failed mobile refund getLog runs and failMessage is
                                    // shown. OK opens LogForm with temporaryList joined by new
                                    // lines, or an empty LogForm.
                                    getLog();
                                    if (LookMessageDialogs.showDialog("提示消息", LookMessageDialogs.LookMessageDialogsStyle.Affirm, failMessage + "！") == DialogResult.OK)
                                    {
                                        if (temporaryList.Count > 0)
                                        {
                                            string newOutputStr = string.Join(Environment.NewLine, temporaryList);
                                            LogForm log = new LogForm(newOutputStr);
                                            log.ShowDialog();
                                        }
                                        else
                                        {
                                            LogForm log = new LogForm();
                                            log.ShowDialog();
                                        }

                                    }
                                    return;
                                }
                            }
                            else if (pitem.payMethodTypeId == "PRE_CARD")
                            {
                                // Card refunds are not sent here. They are collected and sent
                                // together after the loop, numbered 1, 2 and so on in preNumber.
                                DTL dtl = new DTL();
                                // The card number is the entry's extPaymentId, and the refund
                                // references serialNum.
                                dtl.cardId = pitem.extPaymentId;
                                dtl.productStoreId = storeId;
                                dtl.createId = userId;
                                dtl.prePaid = pitem.payMethodTypeId;
                                dtl.preNumber = (dtlList.Count + 1).ToString();
                                dtl.type = "R";
                                dtl.amount = pitem.maxAmount.ToString();
                                dtl.orderId = serialNum;
                                logger.Info("实体卡退货销售订单号:" + serialNum);
                                dtlList.Add(dtl);
                            }
                            else if (pitem.payMethodTypeId == "CRMMEMBERPAYMENTS")
                            {
                                //撤销余额
                                if (SystemCommon.flCode == "08" || SystemCommon.flCode == "11")
                                {
                                    // The balance reversal is sent only with an 11-character
                                    // returnPartyId and with the bizId saved in sysTransactionId
                                    // at sale time. Without them nothing is sent, and the entry
                                    // still gets a refund row below.
                                    if (!string.IsNullOrEmpty(returnPartyId) && returnPartyId.Length == 11 && !string.IsNullOrEmpty(pitem.sysTransactionId))
                                    {
                                        // The reversal is signed like the sale requests and
                                        // carries only the saved bizId in Params.
                                        string qmurl = SystemCommon.getStringSystemParam("QM_BALANCE_REVERSAL_URL");
                                        string openId = SystemCommon.getStringSystemParam("QM_OPEN_ID");
                                        string grantrcode = SystemCommon.getStringSystemParam("QM_GRANTRCODE");
                                        string open_key = SystemCommon.getStringSystemParam("QM_OPEN_KEY");
                                        string balanceReversal = SystemCommon.getStringSystemParam("QM_BALANCE_REVERSAL");
                                        string timestamp = StringUtil.CreateTimeStamp();
                                        Random randomNum = new Random();
                                        int number = randomNum.Next(1, 999) * 1000;
                                        string nonceNum = number.ToString();
                                        Dictionary<string, string> bodyDataSign = new Dictionary<string, string>();
                                        bodyDataSign.Add("OpenId", openId);
                                        bodyDataSign.Add("GrantCode", grantrcode);
                                        bodyDataSign.Add("Timestamp", timestamp);
                                        bodyDataSign.Add("Nonce", nonceNum);
                                        string signParams = StringUtil.SortStr(bodyDataSign);//拼接字符串
                                        string encrySignParam = StringUtil.HMACSHA1Text(signParams, open_key);//加密 并转化16进制大写
                                        string token = StringUtil.HttpUrlEncode(encrySignParam);//utf-8转码

                                        string body = "{\"bizId\":\"" + pitem.sysTransactionId + "\"}";
                                        string bodyData = "{\"OpenId\":\"" + openId + "\",\"GrantCode\":\"" + grantrcode + "\",\"Timestamp\":\"" + timestamp + "\",\"Nonce\":\"" + nonceNum + "\",\"Token\":\"" + token + "\",\"Action\": \"" + balanceReversal + "\",\"Params\":" + body + "}";

                                        logger.Info("企迈余额冲正接口  请求数据：" + bodyData);
                                        string res = RestClient.postForCrm(qmurl, bodyData);
                                        logger.Info("企迈余额冲正接口  返回数据：" + res);

                                        JObject json_OBJ = (JObject)JsonConvert.DeserializeObject(res);

                                        bool status = (bool)json_OBJ["status"];
                                        // A failed reversal shows the reason and returns before
                                        // anything is written locally. Refunds already sent in
                                        // this loop stay done.
                                        if (status && res.Contains("请求成功"))
                                        {
                                            pitem.statusId = "PMNT_RECEIVED";
                                            pitem.isSuccess = true;
                                        }
                                        else
                                        {
                                            if (status)
                                            {
                                                logger.Error("企迈余额冲正接口 失败消息 " + json_OBJ["msg"].ToString());
                                                NewMessageDialog.showDialog("失败消息", json_OBJ["msg"].ToString());
                                            }
                                            else
                                            {
                                                NewMessageDialog.showDialog("失败消息", json_OBJ["message"].ToString());

                                                logger.Error("企迈余额冲正接口 失败消息 " + json_OBJ["message"].ToString());
                                            }
                                            return;
                                        }
                                    }
                                }
                                else
                                {
                                    // Outside those two flCode values, the reversal runs only
                                    // where QM_TEST_AREA is "*" or contains geo_Id.
                                    if (SystemCommon.getStringSystemParam("QM_TEST_AREA") == "*" || SystemCommon.getStringSystemParam("QM_TEST_AREA").Contains(geo_Id))
                                    {
                                        // The request here is the same balance reversal as in the
                                        // branch above.
                                        if (!string.IsNullOrEmpty(returnPartyId) && returnPartyId.Length == 11 && !string.IsNullOrEmpty(pitem.sysTransactionId))
                                        {
                                            string qmurl = SystemCommon.getStringSystemParam("QM_BALANCE_REVERSAL_URL");
                                            string openId = SystemCommon.getStringSystemParam("QM_OPEN_ID");
                                            string grantrcode = SystemCommon.getStringSystemParam("QM_GRANTRCODE");
                                            string open_key = SystemCommon.getStringSystemParam("QM_OPEN_KEY");
                                            string balanceReversal = SystemCommon.getStringSystemParam("QM_BALANCE_REVERSAL");
                                            string timestamp = StringUtil.CreateTimeStamp();
                                            Random randomNum = new Random();
                                            int number = randomNum.Next(1, 999) * 1000;
                                            string nonceNum = number.ToString();
                                            Dictionary<string, string> bodyDataSign = new Dictionary<string, string>();
                                            bodyDataSign.Add("OpenId", openId);
                                            bodyDataSign.Add("GrantCode", grantrcode);
                                            bodyDataSign.Add("Timestamp", timestamp);
                                            bodyDataSign.Add("Nonce", nonceNum);
                                            string signParams = StringUtil.SortStr(bodyDataSign);//拼接字符串
                                            string encrySignParam = StringUtil.HMACSHA1Text(signParams, open_key);//加密 并转化16进制大写
                                            string token = StringUtil.HttpUrlEncode(encrySignParam);//utf-8转码

                                            string body = "{\"bizId\":\"" + pitem.sysTransactionId + "\"}";
                                            string bodyData = "{\"OpenId\":\"" + openId + "\",\"GrantCode\":\"" + grantrcode + "\",\"Timestamp\":\"" + timestamp + "\",\"Nonce\":\"" + nonceNum + "\",\"Token\":\"" + token + "\",\"Action\": \"" + balanceReversal + "\",\"Params\":" + body + "}";

                                            logger.Info("企迈余额冲正接口  请求数据：" + bodyData);
                                            string res = RestClient.postForCrm(qmurl, bodyData);
                                            logger.Info("企迈余额冲正接口  返回数据：" + res);

                                            JObject json_OBJ = (JObject)JsonConvert.DeserializeObject(res);

                                            bool status = (bool)json_OBJ["status"];
                                            if (status && res.Contains("请求成功"))
                                            {
                                                pitem.statusId = "PMNT_RECEIVED";
                                                pitem.isSuccess = true;
                                            }
                                            else
                                            {
                                                if (status)
                                                {
                                                    logger.Error("企迈余额冲正接口 失败消息 " + json_OBJ["msg"].ToString());
                                                    NewMessageDialog.showDialog("失败消息", json_OBJ["msg"].ToString());
                                                }
                                                else
                                                {
                                                    NewMessageDialog.showDialog("失败消息", json_OBJ["message"].ToString());

                                                    logger.Error("企迈余额冲正接口 失败消息 " + json_OBJ["message"].ToString());
                                                }
                                                return;
                                            }
                                        }
                                    }
                                }
                            }
                            else if (pitem.payMethodTypeId == "CRMQUAN_PAY")
                            {
                                //撤销优惠券
                                if (SystemCommon.flCode == "08" || SystemCommon.flCode == "11")
                                {
                                    if (!string.IsNullOrEmpty(returnPartyId) && returnPartyId.Length == 11 && !string.IsNullOrEmpty(pitem.sysTransactionId))
                                    {
                                        // The coupon reversal also sends changeType, read from
                                        // QM_COUPON_REDEMPTION_CHANGTYPE.
                                        string couReUrl = SystemCommon.getStringSystemParam("QM_COUPON_REDEMPTION_URL");
                                        string openId = SystemCommon.getStringSystemParam("QM_OPEN_ID");
                                        string grantrcode = SystemCommon.getStringSystemParam("QM_GRANTRCODE");
                                        string open_key = SystemCommon.getStringSystemParam("QM_OPEN_KEY");
                                        string couponReDemption = SystemCommon.getStringSystemParam("QM_COUPON_REDEMPTION");
                                        string couponReDemptionChangType = SystemCommon.getStringSystemParam("QM_COUPON_REDEMPTION_CHANGTYPE");
                                        string timestamp = StringUtil.CreateTimeStamp();
                                        Random randomNum = new Random();
                                        int number = randomNum.Next(1, 999) * 1000;
                                        string nonceNum = number.ToString();
                                        Dictionary<string, string> bodyDataSign = new Dictionary<string, string>();
                                        bodyDataSign.Add("OpenId", openId);
                                        bodyDataSign.Add("GrantCode", grantrcode);
                                        bodyDataSign.Add("Timestamp", timestamp);
                                        bodyDataSign.Add("Nonce", nonceNum);
                                        string signParams = StringUtil.SortStr(bodyDataSign);//拼接字符串
                                        string encrySignParam = StringUtil.HMACSHA1Text(signParams, open_key);//加密 并转化16进制大写
                                        string token = StringUtil.HttpUrlEncode(encrySignParam);//utf-8转码

                                        // The bizId sent back is the one saved at sale time, which
                                        // is orderId with "Q" appended.
                                        var body = "{\"changeType\":\"" + couponReDemptionChangType + "\",\"bizId\":\"" + pitem.sysTransactionId + "\"}";

                                        var bodyData = "{\"OpenId\":\"" + openId +
                                                        "\",\"GrantCode\":\"" + grantrcode +
                                                        "\",\"Timestamp\":\"" + timestamp +
                                                        "\",\"Nonce\":\"" + nonceNum +
                                                        "\",\"Token\":\"" + token +
                                                        "\",\"Action\": \"" + couponReDemption +
                                                        "\",\"Params\":" + body + "}";

                                        logger.Info("企迈优惠券冲正接口  请求数据：" + bodyData);
                                        string res = RestClient.postForCrm(couReUrl, bodyData);
                                        logger.Info("企迈优惠券冲正接口  返回数据：" + res);

                                        JObject json_OBJ = (JObject)JsonConvert.DeserializeObject(res);

                                        bool status = (bool)json_OBJ["status"];
                                        if (status && res.Contains("请求成功"))
                                        {
                                            pitem.statusId = "PMNT_RECEIVED";
                                            pitem.isSuccess = true;
                                        }
                                        else
                                        {
                                            if (status)
                                            {
                                                logger.Error("企迈优惠券冲正接口 失败消息 " + json_OBJ["msg"].ToString());
                                                NewMessageDialog.showDialog("失败消息", json_OBJ["msg"].ToString());
                                            }
                                            else
                                            {
                                                NewMessageDialog.showDialog("失败消息", json_OBJ["message"].ToString());
                                                logger.Error("企迈优惠券冲正接口 失败消息 " + json_OBJ["message"].ToString());
                                            }
                                            return;
                                        }
                                    }
                                }
                                else
                                {
                                    if (SystemCommon.getStringSystemParam("QM_TEST_AREA") == "*" || SystemCommon.getStringSystemParam("QM_TEST_AREA").Contains(geo_Id))
                                    {
                                        if (!string.IsNullOrEmpty(returnPartyId) && returnPartyId.Length == 11 && !string.IsNullOrEmpty(pitem.sysTransactionId))
                                        {
                                            string couReUrl = SystemCommon.getStringSystemParam("QM_COUPON_REDEMPTION_URL");
                                            string openId = SystemCommon.getStringSystemParam("QM_OPEN_ID");
                                            string grantrcode = SystemCommon.getStringSystemParam("QM_GRANTRCODE");
                                            string open_key = SystemCommon.getStringSystemParam("QM_OPEN_KEY");
                                            string couponReDemption = SystemCommon.getStringSystemParam("QM_COUPON_REDEMPTION");
                                            string couponReDemptionChangType = SystemCommon.getStringSystemParam("QM_COUPON_REDEMPTION_CHANGTYPE");
                                            string timestamp = StringUtil.CreateTimeStamp();
                                            Random randomNum = new Random();
                                            int number = randomNum.Next(1, 999) * 1000;
                                            string nonceNum = number.ToString();
                                            Dictionary<string, string> bodyDataSign = new Dictionary<string, string>();
                                            bodyDataSign.Add("OpenId", openId);
                                            bodyDataSign.Add("GrantCode", grantrcode);
                                            bodyDataSign.Add("Timestamp", timestamp);
                                            bodyDataSign.Add("Nonce", nonceNum);
                                            string signParams = StringUtil.SortStr(bodyDataSign);//拼接字符串
                                            string encrySignParam = StringUtil.HMACSHA1Text(signParams, open_key);//加密 并转化16进制大写
                                            string token = StringUtil.HttpUrlEncode(encrySignParam);//utf-8转码

                                            var body = "{\"changeType\":\"" + couponReDemptionChangType + "\",\"bizId\":\"" + pitem.sysTransactionId + "\"}";

                                            var bodyData = "{\"OpenId\":\"" + openId +
                                                            "\",\"GrantCode\":\"" + grantrcode +
                                                            "\",\"Timestamp\":\"" + timestamp +
                                                            "\",\"Nonce\":\"" + nonceNum +
                                                            "\",\"Token\":\"" + token +
                                                            "\",\"Action\": \"" + couponReDemption +
                                                            "\",\"Params\":" + body + "}";

                                            logger.Info("企迈优惠券冲正接口  请求数据：" + bodyData);
                                            string res = RestClient.postForCrm(couReUrl, bodyData);
                                            logger.Info("企迈优惠券冲正接口  返回数据：" + res);

                                            JObject json_OBJ = (JObject)JsonConvert.DeserializeObject(res);

                                            bool status = (bool)json_OBJ["status"];
                                            if (status && res.Contains("请求成功"))
                                            {
                                                pitem.statusId = "PMNT_RECEIVED";
                                                pitem.isSuccess = true;
                                            }
                                            else
                                            {
                                                if (status)
                                                {
                                                    NewMessageDialog.showDialog("失败消息", json_OBJ["msg"].ToString());
                                                    logger.Error("企迈优惠券冲正接口 失败消息 " + json_OBJ["msg"].ToString());
                                                }
                                                else
                                                {
                                                    NewMessageDialog.showDialog("失败消息", json_OBJ["message"].ToString());
                                                    logger.Error("企迈优惠券冲正接口 失败消息 " + json_OBJ["message"].ToString());
                                                }
                                                return;
                                            }
                                        }
                                    }
                                }
                            }
                            else if (pitem.payMethodTypeId == "CRMJIFEN_PAY")
                            {
                                // bizId is the sysTransactionId that the sale path set to orderId.
                                // As in the sale request, prams is left open and the trailing "}}"
                                // of body closes both objects.
                                var prams = "{\"changeType\":4,\"bizId\":\"" + pitem.sysTransactionId + @""",""pointsChannel"":8,""sourceType"":31";

                                // The points reversal uses QM_POINTS_URL plus reversePoints, and
                                // changeType, pointsChannel and sourceType are fixed values in
                                // prams.
                                string url = SystemCommon.getStringSystemParam("QM_POINTS_URL") + "reversePoints";
                                string openId = SystemCommon.getStringSystemParam("QM_OPEN_ID");
                                string grantrcode = SystemCommon.getStringSystemParam("QM_GRANTRCODE");
                                string open_key = SystemCommon.getStringSystemParam("QM_OPEN_KEY");
                                string timestamp = StringUtil.CreateTimeStamp();
                                Random randomNum = new Random();
                                int number = randomNum.Next(1, 999) * 1000;
                                string nonceNum = number.ToString();

                                Dictionary<string, string> bodyDataSign = new Dictionary<string, string>();

                                bodyDataSign.Add("OpenId", openId);
                                bodyDataSign.Add("GrantCode", grantrcode);
                                bodyDataSign.Add("Timestamp", timestamp);
                                bodyDataSign.Add("Nonce", nonceNum);

                                string signParams = StringUtil.SortStr(bodyDataSign);//拼接字符串

                                string encrySignParam = StringUtil.HMACSHA1Text(signParams, open_key);//加密 并转化16进制大写

                                string token = StringUtil.HttpUrlEncode(encrySignParam);//utf-8转码

                                string body = "{\"OpenId\":\"" + openId + "\",\"GrantCode\":\"" + grantrcode + "\",\"Timestamp\":\"" + timestamp + "\",\"Nonce\":\"" + nonceNum + "\",\"Token\":\"" + token + "\",\"params\":" + prams + "}}";

                                string res = RestClient.postForCrm(url, body);
                                logger.Info("企迈积分冲正请求数据：" + body + "，返回数据" + res);
                                JObject json_OBJ = (JObject)JsonConvert.DeserializeObject(res);


                                // A reply without code or status leaves the entry as it was, and
                                // it still gets its refund row.
                                if (json_OBJ["code"] != null && json_OBJ["status"] != null)
                                {
                                    string code = json_OBJ["code"].ToString();
                                    bool status = (bool)json_OBJ["status"];
                                    if (code.ToString() == "0" && status && res.Contains("请求成功"))
                                    {
                                        pitem.statusId = "PMNT_RECEIVED";
                                        pitem.isSuccess = true;
                                    }
                                    else
                                    {
                                        if (json_OBJ["message"] == null || json_OBJ["message"].ToString() == "")
                                        {
                                            pitem.isSuccess = false;
                                            NewMessageDialog.showDialog("提示消息", "企迈积分冲正失败，请核查网络状态！");
                                        }
                                        else
                                        {
                                            pitem.isSuccess = false;
                                            string msg = json_OBJ["message"].ToString();
                                            NewMessageDialog.showDialog("提示消息", msg);
                                        }

                                        return;
                                    }



                                }



                            }


                            // Points are given back only for entries still PMNT_NOT_PAID, as
                            // maxAmount × integralReturnPercent. There is no local catch here, so
                            // an exception ends in the catch of the return path.
                            if (pitem.payMethodTypeId == "INTEGRAL_PAY" && pitem.statusId == "PMNT_NOT_PAID")
                            {

                                // The points return uses integraladd with returnPartyId and
                                // serialNum, the member and order of the original sale.
                                string uri = SystemCommon.getStringSystemParam("RESTFUL_URL") + "consumer/integraladd";
                                string postData = "partyId=" + returnPartyId + "&integralNumber=" + (pitem.maxAmount * Convert.ToDecimal(integralReturnPercent))
                                                  + "&orderId=" + serialNum + "&productStoreId=" + UserLoginModel.PRODUCT_STORE_ID;
                                string data = RestClient.post(uri, postData);

                                IntegralConsumeInfo integralConsumeInfo = new IntegralConsumeInfo();
                                integralConsumeInfo = JsonTools.DeserializeObject<IntegralConsumeInfo>(data);

                                if (integralConsumeInfo.status == "0")
                                {
                                    pitem.statusId = "PMNT_RECEIVED";
                                    pitem.isSuccess = true;
                                }
                                else
                                {
                                    NewMessageDialog.showDialog("提示信息", "会员积分退回失败!" + integralConsumeInfo.message);
                                    return;
                                }
                            }
                            // The stored payment of the same method on the original order supplies
                            // EXT_PAYMENT_ID.
                            string sql1 = "SELECT * FROM PAYMENT WHERE ORDER_ID  = @orderId AND PAYMENT_METHOD_TYPE_ID=@payMethodTypeId";
                            Dictionary<string, object> paymentParameter = new Dictionary<string, object>();
                            paymentParameter.Add("orderId", serialNum);
                            paymentParameter.Add("payMethodTypeId", pitem.payMethodTypeId);
                            DataTable dt = db.GetDataTable(sql1, paymentParameter);
                            // EXT_PAYMENT_ID is taken from the stored payment of the same type,
                            // and with several rows the last one wins.
                            if (dt.Rows.Count > 0)
                            {
                                for (int i = 0; i < dt.Rows.Count; i++)
                                {
                                    pitem.extPaymentId = (dt.Rows[i]["EXT_PAYMENT_ID"]).ToString();
                                }
                            }
                            RefundOrderModel refund = new RefundOrderModel();
                            // LINE_NO is the entry's payItemIndex and DOC_ID the return code, so
                            // refund rows are numbered like the payment entries.
                            refund.LINE_NO = pitem.payItemIndex.ToString();
                            refund.DOC_ID = salereturnCode;
                            refund.PAYMENT_ID = (pitem.paymentId);
                            refund.AMOUNT = (pitem.maxAmount);
                            refund.REFUND_STATUS = "1";
                            refund.STYLE = (pitem.payMethodTypeId);
                            refund.CREATED_STAMP = currentTime;
                            refund.LAST_UPDATED_STAMP = currentTime;
                            refund.IS_SYNC = "0";
                            refund.PRODUCT_STORE_ID = storeId;
                            refund.POSTING_DATE = postingDate;
                            refund.EXT_PAYMENT_ID = (pitem.extPaymentId);
                            refund.PAY_NOTE = (pitem.payNote);
                            if (pitem.payMethodTypeId == "MOBILEPAYMENTS")
                            {
                                if (pitem.platformType == "3")
                                {
                                    refund.USER_LOGIN_ID = pitem.userLoginId;
                                }
                                else
                                {
                                    refund.USER_LOGIN_ID = pitem.userLoginId;
                                }
                                refund.PLATFORM_TYPE = pitem.platformType;
                                refund.SYS_TRANSACTION_ID = pitem.sysTransactionId;
                            }
                            // SYS_TRANSACTION_ID is kept for member balance entries under the same
                            // conditions that allow the reversal.
                            if (SystemCommon.flCode == "08" && pitem.payMethodTypeId == "CRMMEMBERPAYMENTS")
                            {
                                refund.SYS_TRANSACTION_ID = pitem.sysTransactionId;
                            }
                            else if (SystemCommon.flCode == "11" && pitem.payMethodTypeId == "CRMMEMBERPAYMENTS")
                            {
                                refund.SYS_TRANSACTION_ID = pitem.sysTransactionId;
                            } else if ((SystemCommon.getStringSystemParam("QM_TEST_AREA") == "*" || SystemCommon.getStringSystemParam("QM_TEST_AREA").Contains(geo_Id)) && pitem.payMethodTypeId == "CRMMEMBERPAYMENTS")
                            {
                                refund.SYS_TRANSACTION_ID = pitem.sysTransactionId;
                            }
                            refundOrders.Add(refund);
                        }
                        #endregion
                        // On return every VIP entry is used, whatever its isSuccess. cType R marks
                        // a return, and the discount fields are sent as null.
                        List<PayItem> cardItem = payList.Where(p => p.payMethodTypeId.Contains("VIP")).ToList();
                        PayItem vipCashPayMent = payList.Where(p => p.payMethodTypeId.Equals("VIP_MEMBER")).FirstOrDefault();
                        if (cardItem != null && cardItem.Count > 0 && memberData != null && memberData.Count > 0)
                        {
                            Dictionary<string, string> map = new Dictionary<string, string>();
                            // memberId comes from the VIP_MEMBER entry when there is one and from
                            // the first VIP entry otherwise, and valueCardId is sent empty.
                            map.Add("orderId", serialNum);
                            map.Add("valueCardId", "");
                            map.Add("storeId", storeId);
                            if (vipCashPayMent != null)
                            {
                                map.Add("memberId", vipCashPayMent.extPaymentId);
                                map.Add("cashAmount", vipCashPayMent.maxAmount.ToString());
                            }
                            else
                            {
                                map.Add("memberId", cardItem[0].extPaymentId);
                                map.Add("cashAmount", "0");
                            }

                            map.Add("rebateAmount", null);
                            map.Add("cType", "R");
                            map.Add("cardId", null);
                            map.Add("cardType", null);
                            map.Add("equityId", null);
                            map.Add("equityType", null);
                            map.Add("score", null);
                            map.Add("flag", "0");


                            Dictionary<string, object> data = new Dictionary<string, object>();

                            // A failed member call stops the return after the refunds and
                            // reversals above were sent, and nothing is saved locally.
                            ReturnBaseModel rs = BLL.DbBLL.useMemberPayMethod(map, ref data);
                            if (rs.flag == "F")
                            {
                                NewMessageDialog.showDialog("提示信息", NewMessageDialog.MessageDialogStyle.Affirm, rs.msg);
                                return;
                            }
                        }
                        if (dtlList != null && dtlList.Count > 0)
                        {
                            // All card refunds go in one changeCardValue request through
                            // JsonStr.dtl.
                            JsonStr str = new JsonStr();
                            str.dtl = dtlList;
                            CurrentResponseModel jsonRes = GetCardData.changeCardValue(str);
                            // The card refund needs both status "0" and flag S. payNote is parsed
                            // as a number and raised by the refunded amount, e.g. "50.00" plus 12
                            // gives "62.00". A non-numeric note throws.
                            if (jsonRes.status == "0" && jsonRes.jsonOut.flag == "S")
                            {
                                foreach (var p in payList)
                                {
                                    if (p.payMethodTypeId == "PRE_CARD")
                                    {
                                        p.statusId = "PMNT_RECEIVED";
                                        p.payNote = (Convert.ToDecimal(p.payNote) + p.maxAmount).ToString();
                                    }
                                }
                            }
                            else
                            {
                                NewMessageDialog.showDialog("提示消息", "紫燕卡退款失败!");
                                return;
                            }
                        }
                        #endregion
                        #region 订单抬头

                        // DOC_ID is the new return code and ORDER_ID the original order, which
                        // links the return to the sale.
                        orderHeader.DOC_ID = salereturnCode;
                        orderHeader.ORDER_ID = serialNum;
                        orderHeader.USER_ID = userId;
                        orderHeader.DOC_STATUS = "1";
                        orderHeader.RETURN_STATUS = "0";
                        orderHeader.PRODUCT_STORE_ID = storeId;
                        // RETURN_AMOUNT is the realPay of the return result.
                        orderHeader.RETURN_AMOUNT = Convert.ToDecimal(((OutResReturn)reRes).realPay);
                        orderHeader.PRINT_NUM = "1";
                        orderHeader.APPROVAL_USER_ID = userId;
                        // TG is used for the normal return reason and TF for any other. The
                        // receive header, return lines and stock movements follow the same rule.
                        orderHeader.TYPE = returnReason == "正常退货" ? "TG" : "TF";
                        orderHeader.MEMO = returnReason;
                        orderHeader.CREATED_STAMP = currentTime;
                        orderHeader.LAST_UPDATED_STAMP = currentTime;
                        orderHeader.IS_SYNC = "0";
                        orderHeader.POSTING_DATE = postingDate;
                        orderHeader.PARTY_ID = returnPartyId;
                        orderHeader.TAKEAWAY_DATE = takeawayDate;
                        string sql2 = "SELECT * FROM ORDER_HEADER WHERE ORDER_ID  = @orderId";
                        DataTable dt2 = db.GetDataTable(sql2, orderParameter);
                        if (dt2.Rows.Count > 0)
                        {
                            for (int i = 0; i < dt2.Rows.Count; i++)
                            {
                                // PRODUCT_PROMO_ID and EXTERNAL_ID are copied from the original
                                // order, and with several rows the last one wins.
                                orderHeader.PRODUCT_PROMO_ID = (dt2.Rows[i]["PRODUCT_PROMO_ID"]).ToString();
                                orderHeader.EXTERNAL_ID = dt2.Rows[i]["EXTERNAL_ID"].ToString();
                            }
                        }
                        #endregion
                        #region 生成销售退货详情
                        // The receive header takes the receive code and points at the return
                        // through BASE_ENTRY. Its POSTING_DATE is currentTime, not the store
                        // posting date.
                        inveH.DOC_ID = saleReceiveCode;
                        inveH.EXT_SYSTEM_NO = "";
                        inveH.EXT_DOC_NO = "";
                        inveH.POSTING_DATE = currentTime;
                        inveH.DOC_STATUS = "1";
                        inveH.MEMO = "";
                        inveH.STATUS = "0";
                        inveH.PRINT_NUM = 1;
                        inveH.BASE_ENTRY = salereturnCode;
                        inveH.MOVEMENT_TYPE_ID = returnReason == "正常退货" ? "TG" : "TF";
                        // The receive header records partId as user and updater, where the return
                        // header uses userId.
                        inveH.USER_ID = partId;
                        inveH.UPDATE_USER_ID = partId;
                        inveH.PRODUCT_STORE_ID = storeId;
                        inveH.PRODUCT_STORE_ID_FROM = "";
                        inveH.PARTY_ID = "";
                        inveH.PARTY_ID_FROM = "";
                        inveH.AMOUNT = Convert.ToDecimal(((OutResReturn)reRes).realPay);
                        inveH.CREATED_STAMP = currentTime;
                        inveH.UPDATED_STAMP = currentTime;
                        inveH.IS_SYNC = "0";
                        #endregion

                        #region 查询并验证退货销售订单信息
                        //商品原有信息
                        List<OrderItemModel> lisItem = new List<OrderItemModel>();
                        // The stored order lines and header must both exist. Either lookup coming
                        // back empty stops the return after refunds were sent.
                        string oldSqlMod = "SELECT *  FROM ORDER_ITEM where ORDER_ID = @orderId";
                        lisItem = db.getModelList<OrderItemModel>(oldSqlMod, orderParameter);
                        if (lisItem == null || !(lisItem.Count > 0))
                        {
                            NewMessageDialog.showDialog("提示信息", NewMessageDialog.MessageDialogStyle.Affirm, "获取销售明细、行号失败！");
                            return;
                        }

                        //原销售订单
                        List<OrderHeaderModel> lisHeader = new List<OrderHeaderModel>();
                        string oldSql = "SELECT * FROM ORDER_HEADER where ORDER_ID = @orderId";
                        lisHeader = db.getModelList2<OrderHeaderModel>(oldSql, orderParameter);
                        if (lisHeader == null || !(lisHeader.Count > 0))
                        {
                            NewMessageDialog.showDialog("提示信息", NewMessageDialog.MessageDialogStyle.Affirm, "获取销售明细、行号失败！");
                            return;
                        }
                        #endregion

                        #region 退货促销相关信息
                        #region 退货促销信息赋值退货促销信息表
                        // Every discount row of the original order is copied to the return with
                        // UDP1 R, whichever items are returned, and LINE_NO and POSTING_DATE keep
                        // their original values.
                        string sqlDis = "SELECT *  FROM ORDER_DISCOUNT where DOC_ID = @orderId";
                        orderDis = db.getModelList2<OrderDiscout>(sqlDis, orderParameter);
                        if (orderDis != null && orderDis.Count > 0)
                        {
                            for (int i = 0; i < orderDis.Count; i++)
                            {
                                ReturnOrderDiscout returnOrderDiscout = new ReturnOrderDiscout();
                                returnOrderDiscout.DOC_ID = salereturnCode;
                                returnOrderDiscout.STORE_ID = orderDis[i].STORE_ID;
                                returnOrderDiscout.LINE_NO = orderDis[i].LINE_NO;
                                returnOrderDiscout.LINE_NO_BASE_ENTRY = orderDis[i].LINE_NO_BASE_ENTRY;
                                returnOrderDiscout.BASE_ENTRY = orderDis[i].BASE_ENTRY;
                                returnOrderDiscout.PRODUCT_ID = orderDis[i].PRODUCT_ID;
                                returnOrderDiscout.PRODUCT_NAME = orderDis[i].PRODUCT_NAME;
                                returnOrderDiscout.BAR_CODES = orderDis[i].BAR_CODES;
                                returnOrderDiscout.IS_SYNC = "0";
                                returnOrderDiscout.EXT_NO = orderDis[i].EXT_NO;
                                returnOrderDiscout.SERIAL_NO = orderDis[i].SERIAL_NO;
                                returnOrderDiscout.PROMO_TYPE = orderDis[i].PROMO_TYPE;
                                returnOrderDiscout.PROMO_AMOUNT = orderDis[i].PROMO_AMOUNT;
                                returnOrderDiscout.PRODUCT_PROMO_ID = orderDis[i].PRODUCT_PROMO_ID;
                                returnOrderDiscout.UDP1 = ("R");
                                returnOrderDiscout.UDP2 = orderDis[i].UDP2;
                                returnOrderDiscout.UDP3 = orderDis[i].UDP3;
                                returnOrderDiscout.UDP4 = orderDis[i].UDP4;
                                returnOrderDiscout.LAST_UPDATED_STAMP = currentTime;
                                returnOrderDiscout.LAST_UPDATED_TX_STAMP = currentTime;
                                returnOrderDiscout.CREATED_STAMP = currentTime;
                                returnOrderDiscout.CREATED_TX_STAMP = currentTime;
                                returnOrderDiscout.POSTING_DATE = orderDis[i].POSTING_DATE;
                                returnOrderDiscouts.Add(returnOrderDiscout);
                            }
                        }
                        #endregion
                        #endregion
                        #region 退货商品数据赋值
                        decimal sumMemberPoint = 0;
                        decimal sumMaling = 0;
                        decimal totalSales = 0;
                        // One return line is built for each item in returnItemList, so
                        // combinations are returned as themselves here.
                        for (int i = 0; i < returnItemList.Count; i++)
                        {
                            ReturnOrderItemModel ret = new ReturnOrderItemModel();
                            ret.DOC_ID = salereturnCode;
                            ret.LINE_NO = returnItemList[i].orderLineNo;
                            ret.PRODUCT_STORE_ID = storeId;
                            ret.POSTING_DATE = postingDate;
                            // BOM_AMOUNT and PRODUCT_PROMO_ID come from the stored order line with
                            // the returned item's line number and product.
                            OrderItemModel baseLine = lisItem.FirstOrDefault(l => l.ORDER_ITEM_SEQ_ID == returnItemList[i].orderLineNo && l.PRODUCT_ID == returnItemList[i].productId) ?? lisItem[i];
                            ret.BOM_AMOUNT = baseLine.BASE_PRICE;
                            ret.PRODUCT_PROMO_ID = baseLine.PROMO_ID;
                            ret.PRODUCT_ID = returnItemList[i].productId;
                            ret.PRODUCT_NAME = returnItemList[i].productName;
                            ret.BATCH_ID = "";
                            // A null or empty price counts as 0.
                            decimal? price = (returnItemList[i].price != null && returnItemList[i].price != "") ? Convert.ToDecimal(returnItemList[i].price) : 0;
                            ret.UNIT_PRICE = price;
                            ret.RETURN_PRICE = Convert.ToDecimal(returnItemList[i].realPay);
                            ret.QUANTITY = Convert.ToDecimal(returnItemList[i].saleNum);
                            // A normal return books to the facility from queryFacilityId, and any
                            // other reason to the one from queryFFacilityId.
                            ret.FACILITY_ID = returnReason == "正常退货" ? DbBLL.queryFacilityId(storeId) : DbBLL.queryFFacilityId(storeId);
                            ret.MEMO = "";
                            ret.CREATED_STAMP = currentTime;
                            ret.LAST_UPDATED_STAMP = currentTime;
                            ret.IS_SYNC = "0";
                            // An empty memberPoint counts as 0, and the values are summed for the
                            // header.
                            ret.MEMBER_POINT = (string.IsNullOrEmpty(returnItemList[i].memberPoint) ? 0 : Convert.ToDecimal(returnItemList[i].memberPoint));

                            // Discount, rounding-off, promotion and gift fields are matched by
                            // order id, product and line number.
                            string oldSqlM = "SELECT * FROM ORDER_ITEM WHERE ORDER_ID  = @orderId and PRODUCT_ID=@productId and ORDER_ITEM_SEQ_ID=@orderLineNo";
                            Dictionary<string, object> itemParameter = new Dictionary<string, object>();
                            itemParameter.Add("orderId", serialNum);
                            itemParameter.Add("productId", returnItemList[i].productId);
                            itemParameter.Add("orderLineNo", returnItemList[i].orderLineNo);
                            // The first matching stored row supplies the copied discount,
                            // rounding-off, promotion and gift fields.
                            DataTable dtM = db.GetDataTable(oldSqlM, itemParameter);
                            if (dtM.Rows.Count > 0 || dtM != null)
                            {
                                ret.DISCOUNT_AMOUNT = Convert.ToDecimal(dtM.Rows[0]["DISCOUNT_AMOUNT"].ToString());
                                //饭店零售抹零
                                ret.BASE_PRICE = Convert.ToDecimal(dtM.Rows[0]["BASE_PRICE"].ToString());
                                ret.PROMO_ID = dtM.Rows[0]["PROMO_ID"].ToString();
                                ret.ATTR_NAME1 = Convert.ToDecimal(dtM.Rows[0]["ATTR_NAME1"].ToString());
                                ret.SALE_AMOUNT = Convert.ToDecimal(dtM.Rows[0]["SALE_AMOUNT"].ToString());
                                ret.IS_GIFT = dtM.Rows[0]["IS_GIFT"].ToString();
                            }
                            returnItems.Add(ret);

                            //积分
                            sumMemberPoint += ret.MEMBER_POINT.Value;
                            // sumMaling and totalSales add up BASE_PRICE and SALE_AMOUNT of the
                            // return lines and become the header's MALING_AMOUNT and SALE_AMOUNT.
                            sumMaling += ret.BASE_PRICE.Value;
                            totalSales += ret.SALE_AMOUNT.Value;
                        }
                        // With isReturnAllPoints set, returnPoints is used, and an empty value
                        // counts as 0. Otherwise the line points are summed.
                        orderHeader.MEMBER_POINT_AMOUNT = isReturnAllPoints ? Convert.ToDecimal(string.IsNullOrEmpty(returnPoints) ? "0" : returnPoints) : sumMemberPoint;

                        orderHeader.SALE_AMOUNT = totalSales;
                        orderHeader.MALING_AMOUNT = sumMaling;
                        #endregion

                        #region 退货商品插入ReceiveItem
                        // Receive lines and stock movements run over returnItemsOut, where
                        // combinations were replaced by their components.
                        for (int i = 0; i < returnItemsOut.Count; i++)
                        {
                            ReceiveItemModel sri = new ReceiveItemModel();
                            sri.DOC_ID = saleReceiveCode;
                            sri.BASE_ENTRY = salereturnCode;
                            sri.BASE_LINE_NO = Convert.ToDecimal(returnItemsOut[i].orderLineNo);
                            // Receive lines are numbered from 1 over returnItemsOut, and
                            // BASE_LINE_NO points at the sale line.
                            sri.LINE_NO = Convert.ToDecimal(i + 1);
                            sri.MEMO = "";
                            sri.QUANTITY = Convert.ToDecimal(returnItemsOut[i].saleNum);
                            sri.PRODUCT_ID = returnItemsOut[i].productId;
                            // The receiving facility follows each item's own returnReason, while
                            // the stock movement below follows the order-level reason.
                            sri.FACILITY_ID = returnItemsOut[i].returnReason == "正常退货" ? DbBLL.queryFacilityId(storeId) : DbBLL.queryFFacilityId(storeId);
                            sri.FACILITY_ID_FROM = DbBLL.queryFacilityId(storeId);
                            sri.PRICE = (returnItemsOut[i].price != null && returnItemsOut[i].price != "") ? Convert.ToDecimal(returnItemsOut[i].price) : 0;
                            sri.MINOR_UNIT = "";
                            sri.MINOR_QUANTITY = 0M;
                            sri.BATCH_ID = "";
                            sri.CREATED_STAMP = currentTime;
                            sri.UPDATED_STAMP = currentTime;
                            sri.BOX_ID = "";
                            sri.PRIMARY_UNIT = "";
                            sri.IS_SYNC = "0";
                            receiveItems.Add(sri);

                            //退货调账
                            string transferUUID = SetUpUUID.getTransferUUID();
                            // Each receive line gets one stock movement that points at the receive
                            // document.
                            InventoryTransferModel invItem = new InventoryTransferModel();
                            invItem.INVENTORY_TRANSFER_ID = transferUUID;
                            invItem.UPDATE_USER_ID = partId;
                            invItem.BASE_ENTRY = sri.DOC_ID;
                            // A positive ONHAND puts the returned quantity back into stock.
                            invItem.ONHAND = Convert.ToDecimal(returnItemsOut[i].saleNum);
                            invItem.PROMISE = 0M;
                            invItem.PRODUCT_STORE_ID = storeId;
                            invItem.INVENTORY_TRANSFER_TYPE_ID = "";
                            invItem.MOVEMENT_TYPE_ID = returnReason == "正常退货" ? "TG" : "TF";
                            invItem.CORPORATION_ID = "";
                            invItem.FACILITY_ID = returnReason == "正常退货" ? DbBLL.queryFacilityId(storeId) : DbBLL.queryFFacilityId(storeId);
                            invItem.PRODUCT_ID = returnItemsOut[i].productId;
                            invItem.BATCH_ID = "";
                            invItem.CREATED_STAMP = currentTime;
                            invItem.UPDATED_STAMP = currentTime;
                            invItems.Add(invItem);
                        }
                        #endregion

                        #region 调用插入方法
                        // All return records, the refund details, returnItemList, payList and
                        // serialNum go to ReturnDataInsert in one call, and only flag S counts as
                        // saved.
                        ReturnBaseModel flag = DbBLL.ReturnDataInsert(orderHeader, returnItems, returnOrderDiscouts
                        , refundOrders
                        , inveH
                        , receiveItems
                        , invItems, miyaPayItems, returnItemList, payList, serialNum);
                        #endregion
                        #region 调用打印
                        if (flag != null && flag.flag == "S")
                        {

                            // reserveFlag and planDate stay empty unless the original sale was a
                            // reservation.
                            string reserveFlag = "";
                            string planDate = "";
                            // ATTR_NAME1 "3" was written by the sale path for a reservation. The
                            // reservation is set to DOC_STATUS 2, and its planned pickup date goes
                            // on the slip. The return is already saved, so a failed update stops
                            // only the slip.
                            if (lisHeader.FirstOrDefault<OrderHeaderModel>().ATTR_NAME1 == "3")
                            {
                                // Single quotes are doubled because the id is placed straight into
                                // the SQL text.
                                string sqlRes = "UPDATE RESERVE_ORDER_HEADER SET DOC_STATUS='2' WHERE DOC_ID='" + (serialNum ?? string.Empty).Replace("'", "''") + "'";

                                int r = db.update(sqlRes);
                                if (r <= 0)
                                {
                                    NewMessageDialog.showDialog("提示信息", NewMessageDialog.MessageDialogStyle.Affirm, "该预定订单状态修改失败 请稍后再试！");
                                    return;
                                }

                                reserveFlag = "yes";
                                string sqlDate = "SELECT * FROM RESERVE_ORDER_HEADER WHERE DOC_ID=@orderId ";

                                List<ReserveOrderHeaderModel> listRec = new List<ReserveOrderHeaderModel>();

                                listRec = db.getModelList2<ReserveOrderHeaderModel>(sqlDate, orderParameter);

                                if (listRec == null || !(listRec.Count > 0))
                                {
                                    NewMessageDialog.showDialog("提示信息", NewMessageDialog.MessageDialogStyle.Affirm, "该预定订单未查询到！");
                                    return;
                                }
                                // PLAN_PICKUP_DATE is formatted as yyyy-MM-dd for the slip.
                                planDate = listRec.FirstOrDefault<ReserveOrderHeaderModel>().PLAN_PICKUP_DATE.Value.ToString("yyyy-MM-dd");

                            }
                            //扣除二维码兑换资格
                            foreach (var returnScReturnItem in returnItemList)
                            {
                                // Returned QR codes are set back to status 1, and the result is
                                // only logged.
                                if (returnScReturnItem.qrcodeCode != null && !"".Equals(returnScReturnItem.qrcodeCode))
                                {
                                    logger.Info("退货退款成功，修改商品二维码信息状态，二维码流水码为：" + returnScReturnItem.qrcodeCode);
                                    QrcodeInfo qrcodeInfo = new QrcodeInfo();
                                    qrcodeInfo.status = "1";
                                    qrcodeInfo.qrcodeCode = returnScReturnItem.qrcodeCode;
                                    ReturnBaseModel qrFlag = BLL.DbBLL.updateQrcodeInfo(qrcodeInfo);
                                    logger.Info("退货退款成功，修改商品二维码信息状态，修改的结果为：" + qrFlag.flag);
                                }
                            }


                            //打印小票
                            List<OrderItem> listItem = new List<OrderItem>();
                            string sqlItem = "SELECT * FROM ORDER_ITEM WHERE ORDER_ID = @orderId";
                            // listItem reloads the original lines to compare ordered and returned
                            // quantities.
                            listItem = db.getModelList<OrderItem>(sqlItem, orderParameter);
                            if (listItem == null || !(listItem.Count > 0))
                            {
                                NewMessageDialog.showDialog("提示信息", NewMessageDialog.MessageDialogStyle.Affirm, "获取订单明细失败！");
                                return;
                            }
                            // payType is cleared once the return is saved, so a later confirm on
                            // this form takes the sale path.
                            payType = null;

                            // The paper type defaults to "1". Under type 2, a printer name
                            // containing 58mm Series Printer prints directly, and any other uses
                            // the template.
                            string printPapearType = string.IsNullOrEmpty(isPrintParameter.printPaperType) ? "1" : isPrintParameter.printPaperType;
                            string scPrintName = string.IsNullOrEmpty(isPrintParameter.scPrintName) ? "不打印" : isPrintParameter.scPrintName;
                            string scPrintId = string.IsNullOrEmpty(isPrintParameter.scPrintId) ? "不打印" : isPrintParameter.scPrintId;
                            string bodyStr2 = "";
                            // The first line with quantity above returnQuantity, or with no
                            // returnQuantity, marks the order partly returned with status 2,
                            // prints and leaves. Only when every line is fully returned does the
                            // code after the loop set status 1.
                            foreach (OrderItem detailItem in listItem)
                            {
                                //下单数量大于退货数量或退货数量为空
                                if ((Convert.ToDecimal(detailItem.quantity) > detailItem.returnQuantity) || (detailItem.returnQuantity == null))
                                {
                                    updateReturnStatus(serialNum, 2);
                                    List<PayItem> partCashPayItem = payList.Where(w => w.payMethodTypeId == "CASH").ToList();
                                    if (partCashPayItem != null && partCashPayItem.Count > 0)
                                    {
                                        OpenCashDrawerEx();
                                    }
                                    if (printPapearType.Equals("2"))
                                    {
                                        if (scPrintName.Contains("58mm Series Printer"))
                                        {
                                            // The printed amount is shouldPay negated, e.g. 23.5
                                            // becomes "-23.50".
                                            PrintTicket.returnPrint(partId, returnItemList, (Convert.ToDouble(((OutResReturn)reRes).shouldPay) * -1).ToString("F2"), "0.00", label_paid.Text, label1_change.Text, payList, salereturnCode, "13000000000", null, reserveFlag,
                                                planDate, serialNum);
                                        }
                                        else
                                        {
                                            // returnPrintTemp builds the slip text, and
                                            // PosPrintTemplate.Run receives it only when it is not
                                            // empty.
                                            bodyStr2 = PrintTicket.returnPrintTemp(partId, returnItemList, (Convert.ToDouble(((OutResReturn)reRes).shouldPay) * -1).ToString("F2"), "0.00", label_paid.Text, label1_change.Text, payList, salereturnCode, "13000000000", null, reserveFlag,
                                               planDate);
                                            if (!string.IsNullOrEmpty(bodyStr2))
                                            {
                                                object obj;
                                                DllInvoke.Invoke("PosPrintTemplate.dll", "PosPrintTemplate.Run", "ReturnOrderPrint", new object[]{bodyStr2}, out obj);
                                            }
                                        }

                                    }
                                    else if (printPapearType.Equals("1"))
                                    {
                                        // Paper types 1 and 3 print through returnPrint, the same
                                        // call as the 58mm printer.
                                        PrintTicket.returnPrint(partId, returnItemList, (Convert.ToDouble(((OutResReturn)reRes).shouldPay) * -1).ToString("F2"), "0.00", label_paid.Text, label1_change.Text, payList, salereturnCode, "13000000000", null, reserveFlag,
                                           planDate, serialNum);
                                    }
                                    else if (printPapearType.Equals("3"))
                                    {
                                        PrintTicket.returnPrint(partId, returnItemList, (Convert.ToDouble(((OutResReturn)reRes).shouldPay) * -1).ToString("F2"), "0.00", label_paid.Text, label1_change.Text, payList, salereturnCode, "13000000000", null, reserveFlag,
                                          planDate, serialNum);
                                    }
                                    //返回主页面
                                    DllInvoke.Invoke("Return.dll", "Return.Run", "paymentToReturn", new object[] { ((OutResReturn)reRes).home }, out _);
                                    // The return screen is reopened through Return.Run with home
                                    // before this form closes.
                                    this.Close();
                                    FlushMemory();
                                    return;
                                }
                            }
                            // Reached only when every stored line is fully returned.
                            updateReturnStatus(serialNum, 1);

                            //订单状态为1
                            EnglishCustomerScreen.getInstance().timer1.Enabled = true;
                            CustomerScreen.getInstance().timer1.Enabled = true;
                            List<PayItem> cashPayItem = payList.Where(w => w.payMethodTypeId == "CASH").ToList();
                            if (cashPayItem != null && cashPayItem.Count > 0)
                            {
                                OpenCashDrawerEx();
                            }
                            // The paper type decides printing here in the same way as for a
                            // partial return.
                            if (printPapearType.Equals("2"))
                            {
                                if (scPrintName.Contains("58mm Series Printer"))
                                {
                                    PrintTicket.returnPrint(partId, returnItemList, (Convert.ToDouble(((OutResReturn)reRes).shouldPay) * -1).ToString("F2"), "0.00", label_paid.Text, label1_change.Text, payList, salereturnCode, "13000000000", null, reserveFlag,
                                           planDate, serialNum);
                                }
                                else
                                {
                                    bodyStr2 = PrintTicket.returnPrintTemp(partId, returnItemList, (Convert.ToDouble(((OutResReturn)reRes).shouldPay) * -1).ToString("F2"), "0.00", label_paid.Text, label1_change.Text, payList, salereturnCode, "13000000000", null, reserveFlag,
                                       planDate);
                                    if (!string.IsNullOrEmpty(bodyStr2))
                                    {
                                        object obj;
                                        DllInvoke.Invoke("PosPrintTemplate.dll", "PosPrintTemplate.Run", "ReturnOrderPrint", new object[]{bodyStr2}, out obj);
                                    }
                                }

                            }
                            else if (printPapearType.Equals("1"))
                            {
                                PrintTicket.returnPrint(partId, returnItemList, (Convert.ToDouble(((OutResReturn)reRes).shouldPay) * -1).ToString("F2"), "0.00", label_paid.Text, label1_change.Text, payList, salereturnCode, "13000000000", null, reserveFlag,
                                           planDate, serialNum);
                            }
                            else if (printPapearType.Equals("3"))
                            {
                                PrintTicket.returnPrint(partId, returnItemList, (Convert.ToDouble(((OutResReturn)reRes).shouldPay) * -1).ToString("F2"), "0.00", label_paid.Text, label1_change.Text, payList, salereturnCode, "13000000000", null, reserveFlag,
                                           planDate, serialNum);
                            }
                            //返回主页面
                            object homeObj;
                            DllInvoke.Invoke("Return.dll", "Return.Run", "paymentToReturn", new object[] { ((OutResReturn)reRes).home }, out homeObj);
                            this.Close();
                            FlushMemory();
                        #endregion

                        }
                        else
                        {
                            // A failed save shows the save result's message. Refunds and reversals
                            // already sent stay done.
                            NewMessageDialog.showDialog("提示信息", NewMessageDialog.MessageDialogStyle.Affirm, flag.msg);
                            return;
                        }
                    }
                    catch (Exception ex)
                    {
                        MessageBox.Show(ex.ToString());
                    }
                }
                #endregion

            }
            catch (Exception ex)
            {
                // TipsDialog.second is set before the timer starts, so the message closes after 3
                // seconds.
                logger.Error("Pay confirmBtn_Click:" + ex.Message+"获取导致当前异常的示例：" + ex.InnerException);
                TipsDialog.show("提示信息", "确定收款异常，请再试一次，如若依旧不行，请联系管理员！");
                TipsDialog.second = 3;
                TipsDialog.dialog.timer1.Enabled = true;
                return;
            }
        }
    }
}
