/*
 * Completes a sales return after the refund methods have been chosen. It expands bundled products
 * into their component lines and reverses each payment line through its own channel:
 * mobile-payment refund, stored-value card batch, CRM balance, coupon and points reversals, and
 * integral top-up. It then builds the return order, refund rows, discount copies, goods-receipt
 * document and inventory movements, and saves them all in one ReturnDataInsert call. The form
 * fields reRes, payList, serialNum, storeId and returnPartyId supply the input, and miyaPayItems
 * collects mobile-payment records during the loop. Every remote reversal runs before anything is
 * written locally, and a reversal that reports failure returns early. After a successful save it
 * updates follow-up records, prints, and hands control back to Return.dll.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Linq;
using System.Threading;
using PosCommons.Moudule;
using PosCommons.Model;
using PosCommons.Model.UserModel;
using PosCommons.CustomerScreen;
using System.Drawing.Imaging;
using PosCommons.Event;
using ThoughtWorks.QRCode.Codec;
using Newtonsoft.Json.Linq;
using Newtonsoft.Json;
using PaymentDll;
using PosCommons.Model.ProductModel;
using System.Windows.Forms;
using PosCommons.UUID;
using payment.BLL;
using PosCommons.Database;
using PosCommons.Model.ReturnModel;
using PosCommons.UI.Dialog;
using PosCommons.NetWork;
using PosCommons.Model.Temp;
using PosCommons.PayMethod;
using PosCommons.UI;
using PosCommons.Model.ReceiveModel;
using PosCommons.CommonMethod;
using PosCommons.Card;
using PosCommons.Model.QrcodeModel;
using PosCommons.Moudule.DLL;

namespace payment
{
    public partial class ReturnsPay : BaseForm
    {
        /// <summary>
        /// Runs in fixed phases: posting date, bundle expansion, customer displays, document ids,
        /// per-payment reversals, member and card batch calls, building the documents, one save
        /// call, then follow-up work and printing. Every early return before ReturnDataInsert
        /// leaves the form open with nothing saved locally. The early returns after it happen once
        /// the return documents are already stored.
        /// </summary>
        private void confirmBtn_Click(object sender, EventArgs e)
        {
            try
            {
                OrderHeaderModel orderHeader = new OrderHeaderModel();                                          //销售单头实例
                ReserveOrderHeaderModel reserveOrderHeader = null;                                              //预定头实例
                List<OrderItemModel> orderItems = new List<OrderItemModel>();                                   //销售单行集合

                DeliveryHeaderModel deliveryHeader = new DeliveryHeaderModel();                                 //发货单头实例
                List<DeliveryItemModel> deliveryItems = new List<DeliveryItemModel>();                          //发货单行集合

                List<InventoryTransferModel> inventorys = new List<InventoryTransferModel>();                  //库存集合

                // The return header and lines, the refund rows and the receipt header and lines
                // declared here are all passed together to ReturnDataInsert near the end. They
                // must all be fully built before that call.
                ReturnOrderHeadModel returnOrder = new ReturnOrderHeadModel();                                  //退货单头实例
                List<ReturnOrderItemModel> returnItems = new List<ReturnOrderItemModel>();                      //退货单行集合
                List<RefundOrderModel> refundOrders = new List<RefundOrderModel>();                             //退款单实例

                ReceiveHeaderModel receiveHeader = new ReceiveHeaderModel();                                    //收货单头实例
                List<ReceiveItemModel> receiveItems = new List<ReceiveItemModel>();                             //收货单行集合

                // orderDiscouts is replaced by the query result further down. returnOrderDiscouts
                // then receives one copy of each original discount row, re-keyed to the new return
                // id.
                List<OrderDiscout> orderDiscouts = new List<OrderDiscout>();                                    //订单行优惠集合
                List<ReturnOrderDiscout> returnOrderDiscouts = new List<ReturnOrderDiscout>();                  //退货单行优惠集合

                // Formatting to whole seconds and parsing back drops the fractional seconds. Every
                // created and updated stamp in this return then shares the same second-precision
                // value.
                DateTime time = Convert.ToDateTime(DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss"));               //时间
                string loginPartyId = UserLoginModel.PARTY_ID;                                                  //当前员工编码
                // Card rows are only collected inside the refund loop. They are sent in one batch
                // afterwards, so a card failure is detected only after all other reversals in the
                // loop have already run.
                List<DTL> dtlList = new List<DTL>();                                                            //实体卡数据集合

                #region 获取POS过账日期
                DateTime postingTime = new DateTime();
                // getPostingData fills postingTime through the ref argument. A null result or flag
                // "F" stops the return before any remote call is made. postingTime is then stamped
                // on the refund, return, discount-line and mobile-payment records, but not on the
                // receipt header.
                var result = BLL.DbBLL.getPostingData(storeId, ref postingTime);
                if (result == null || result.flag == "F")
                {
                    NewMessageDialog.showDialog("提示信息", NewMessageDialog.MessageDialogStyle.Affirm, "获取门店过账日期失败！");
                    return;
                }
                #endregion
                #region 退货
                // Exceptions inside this block are shown in a message box by the inner catch at
                // the end. The outer catch then only sees failures from the setup above.
                try
                {
                    //退货原因
                    String memo = ((OutResReturn)reRes).returnReason;

                    //需要退回的数据
                    List<ReturnItem> returnItemsOutTemp = new List<ReturnItem>();
                    List<ReturnItem> returnItemsOutTemp2 = new List<ReturnItem>();
                    // This is the return selection carried by reRes. Bundle expansion below may
                    // reassign it to a new list and append component lines to it. Receipt and
                    // inventory lines are built from this list later.
                    List<ReturnItem> returnItemsOut = ((OutResReturn)reRes).returnItemsOut;

                    #region 组合品处理

                    DataBase db = new DataBase();
                    // Snapshot of the original return lines. The bundle loop iterates this copy
                    // while returnItemsOut is reassigned and extended. Return order lines and
                    // receipt printing also use this unexpanded copy.
                    foreach (ReturnItem r in returnItemsOut) { returnItemsOutTemp.Add(r); }
                    foreach (ReturnItem returnItem in returnItemsOutTemp)
                    {
                        //组合商品表 新组合
                        List<ProductComponent> Components = new List<ProductComponent>();
                        List<ProductComponent> Components2 = new List<ProductComponent>();


                        #region Components2

                        // Looks up component rows for this one product. A non-empty result marks
                        // the product as a bundle that must be split.
                        string strEntity2 = "SELECT * FROM PRODUCT_ASSOC WHERE PRODUCT_ID = '" + returnItem.productId +
                                            "' AND PRODUCT_ASSOC_TYPE_ID ='PRODUCT_COMPONENT'";
                        Components2 = db.getModelList<ProductComponent>(strEntity2);

                        #endregion

                        if (Components2.Count > 0 && Components2 != null)
                        {
                            #region Components

                            string strEntity = "SELECT * FROM PRODUCT_ASSOC WHERE PRODUCT_ASSOC_TYPE_ID ='PRODUCT_COMPONENT'";
                            // Loads every component row of every product. The loop below keeps
                            // only the rows whose productId equals the returned product.
                            Components = db.getModelList<ProductComponent>(strEntity);

                            // Finding a bundle above but no component rows here aborts the whole
                            // return before any refund is attempted.
                            if (Components.Count < 1 || Components == null)
                            {
                                NewMessageDialog.showDialog("提示消息", NewMessageDialog.MessageDialogStyle.Affirm, "未获取到组合商品数据！");
                                return;
                            }
                            #endregion

                            // Cleared per bundle, so only the components of the current product
                            // are appended after DeleteList.
                            returnItemsOutTemp2.Clear();
                            foreach (ProductComponent productsc in Components)
                            {

                                if (returnItem.productId == productsc.productId)
                                {
                                    ReturnItem temp = new ReturnItem();
                                    temp.productId = productsc.productIdTo;
                                    temp.productName = returnItem.productName;
                                    temp.returnReason = returnItem.returnReason;
                                    temp.orderLineNo = returnItem.orderLineNo;
                                    temp.ID = returnItem.ID;
                                    temp.proTare = returnItem.proTare;
                                    temp.unit = returnItem.unit;
                                    temp.typeId = returnItem.typeId;
                                    temp.price = returnItem.price;
                                    // Component quantity is the returned quantity times the
                                    // component's QUANTITY, kept to three decimals. Example:
                                    // saleNum "2" with QUANTITY 3 gives "6.000". realPay on the
                                    // next line is scaled the same way: "10.5" times 3 gives
                                    // "31.50".
                                    temp.saleNum = (Convert.ToDouble(returnItem.saleNum) * Convert.ToDouble(productsc.QUANTITY)).ToString("F3");
                                    temp.realPay = (Convert.ToDouble(returnItem.realPay) * Convert.ToDouble(productsc.QUANTITY)).ToString("F2");
                                    returnItemsOutTemp2.Add(temp);
                                }
                            }
                            // The list returned by DeleteList, given the current return lines and
                            // all component rows, replaces returnItemsOut. The component lines
                            // built above are then appended to it.
                            returnItemsOut = DeleteList(returnItemsOut, Components);
                            foreach (ReturnItem item in returnItemsOutTemp2)
                            {
                                returnItemsOut.Add(item);
                            }
                        }

                    }


                    #endregion

                    #region  英文客显页面样式

                    // Both customer displays switch to their summary view. The item grid and
                    // running total are hidden, and the total and change texts are copied from
                    // this form's labels.
                    EnglishCustomerScreen.getInstance().gridControl1.Visible = false;//第二页
                    EnglishCustomerScreen.getInstance().label3.Visible = false;//第二页
                    EnglishCustomerScreen.getInstance().label_totalAmount.Visible = false;//第二页
                    EnglishCustomerScreen.getInstance().label7.Text = "Total:" + label4.Text;
                    EnglishCustomerScreen.getInstance().label9.Text = "Change:" + label1_change.Text;
                    EnglishCustomerScreen.getInstance().label7.Visible = true;//第二页
                    EnglishCustomerScreen.getInstance().label9.Visible = true;//第二页

                    #endregion

                    #region  中文客显页面样式

                    CustomerScreen.getInstance().gridControl1.Visible = false;//第二页
                    CustomerScreen.getInstance().label3.Visible = false;//第二页
                    CustomerScreen.getInstance().label_totalAmount.Visible = false;//第二页
                    CustomerScreen.getInstance().label7.Text = "合计:" + label4.Text;
                    CustomerScreen.getInstance().label9.Text = "找零:" + label1_change.Text;
                    CustomerScreen.getInstance().label7.Visible = true;//第二页
                    CustomerScreen.getInstance().label9.Visible = true;//第二页
                    #endregion
                    //新建单据编码
                    SetUpUUID uuid = new SetUpUUID();
                    //退货单id
                    String returnId = uuid.getSaleReturnCode();
                    //收货单id
                    String receiveId = uuid.getSaleReceiveCode();

                    // capture runs on a thread-pool thread with the new return id as its state. It
                    // proceeds concurrently with the refund steps below, and nothing here waits
                    // for it.
                    ThreadPool.QueueUserWorkItem(new WaitCallback(capture), returnId);

                    #region 退款
                    // One pass per payment line. Each method type has its own reversal branch,
                    // then every line, whatever its type, gets a RefundOrderModel row. A reported
                    // failure in any branch returns out of the whole method before anything is
                    // saved.
                    foreach (PayItem pItem in payList)
                    {
                        //迈雅支付
                        if (pItem.payMethodTypeId == "MOBILEPAYMENTS")
                        {
                            MiyaPaymentModel mm = new MiyaPaymentModel();
                            mm.PAYMENT_ID = pItem.paymentId;
                            paymentDll myPayment = new paymentDll();
                            List<PaymentModel> list = new List<PaymentModel>();
                            // Refunds the line's maxAmount against the form-level paymentId and
                            // serialNum, tagged with the new return id. The response is read both
                            // as the returned string and through myPayment.myPayRep.
                            var res = myPayment.refund(pItem.maxAmount.ToString(), paymentId, serialNum, returnId, "", "14");
                            // Success is decided only by this marker substring in the raw
                            // response. Any other reply goes to the failure branch.
                            if (res.Contains("000000REFUNDSUCCESS"))
                            {
                                String sql = "SELECT * FROM PAYMENT WHERE ORDER_ID  = '" + serialNum + "'  AND PAYMENT_METHOD_TYPE_ID='MOBILEPAYMENTS';";
                                var dic = db.getDictionaryList(sql);
                                // When several PAYMENT rows match, the loop leaves the last row's
                                // USER_LOGIN_ID in both mm and pItem.
                                if (dic.Count > 0 && dic != null)
                                {
                                    foreach (var item in dic)
                                    {
                                        mm.USER_LOGIN_ID = item["USER_LOGIN_ID"].ToString();
                                        pItem.userLoginId = mm.USER_LOGIN_ID;
                                    }
                                }
                                else
                                {
                                    // Without a stored payment row, the login id reported by the
                                    // refund response is used instead.
                                    mm.USER_LOGIN_ID = myPayment.myPayRep.userLoginId;
                                    pItem.userLoginId = mm.USER_LOGIN_ID;
                                }
                                pItem.statusId = "PMNT_RECEIVED";
                                // Only the actual amount is divided by 100, for example "1250"
                                // becomes 12.5. The two discount amounts are stored as returned,
                                // without scaling.
                                mm.ACTUAL_AMOUNT = Convert.ToDecimal(myPayment.myPayRep.actualAmount) / 100;
                                mm.ALIPY_OR_OTHER_DISCOUNT_AMOUNT = Convert.ToDecimal(myPayment.myPayRep.otherDiscountAmount);
                                mm.DESCRIPTION = myPayment.myPayRep.reqDescribe.Trim();
                                mm.DISCOUNT_AMOUNT = Convert.ToDecimal(myPayment.myPayRep.storeDiscountAmount);
                                mm.PAYMENT_TIME = Convert.ToDateTime(DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss"));
                                mm.PAYTY_ID = "";
                                mm.PLATFORM_TYPE = myPayment.myPayRep.payPlatformType.Trim();
                                mm.QR_CODE_CONTENT = myPayment.myPayRep.qrCodeContent.Trim();
                                mm.QR_CODE_IMAGE_URL = myPayment.myPayRep.qrCodeimgUrl.Trim();
                                mm.QR_CODE_SIMALL_IMAGE_URL = myPayment.myPayRep.qrCodeSmallImgUrl;
                                mm.REFUND_AMOUNT = pItem.maxAmount;
                                mm.STATUS = myPayment.myPayRep.orderStatus.Trim();
                                mm.SYS_TRANSACTION_ID = myPayment.myPayRep.sysTransactionId.Trim();
                                mm.ORIGINAL_AMOUNT = Convert.ToDecimal(maxMoney);
                                mm.PRODUCT_STORE_ID = UserLoginModel.PRODUCT_STORE_ID;
                                mm.POSTING_DATE = postingTime;
                                pItem.sysTransactionId = myPayment.myPayRep.sysTransactionId.Trim();
                                pItem.platformType = myPayment.myPayRep.payPlatformType.Trim();
                                // miyaPayItems gathers one record per successful mobile refund. It
                                // is passed to ReturnDataInsert with the other documents.
                                miyaPayItems.Add(mm);
                                pItem.isSuccess = true;
                            }
                            else
                            {
                                // Failure path: shows failMessage. After OK it opens a log window
                                // with the collected temporaryList lines, or an empty log window
                                // when none were collected.
                                getLog();
                                if (LookMessageDialogs.showDialog("提示消息", LookMessageDialogs.LookMessageDialogsStyle.LookMessage, failMessage + "！") == DialogResult.OK)
                                {
                                    if (temporaryList.Count > 0)
                                    {
                                        string dis = string.Join(Environment.NewLine, temporaryList);
                                        LogForm f = new LogForm(dis);
                                        f.ShowDialog();
                                    }
                                    else
                                    {
                                        LogForm f = new LogForm();
                                        f.ShowDialog();
                                    }

                                }
                                // Leaves the whole confirmation, so no return documents are
                                // written and later payment lines are not processed.
                                return;
                            }
                        }
                        else if (pItem.payMethodTypeId == "PRE_CARD")
                        {
                            // Card lines are not reversed here. A DTL row is queued and sent in
                            // the batch call after the loop. pItem.extPaymentId supplies the card
                            // id.
                            DTL dtlRow = new DTL();
                            dtlRow.cardId = pItem.extPaymentId;
                            dtlRow.productStoreId = storeId;
                            dtlRow.createId = loginPartyId;
                            dtlRow.prePaid = pItem.payMethodTypeId;
                            // preNumber numbers the queued card rows 1, 2, 3 in payList order.
                            dtlRow.preNumber = (dtlList.Count + 1) + "";
                            dtlRow.type = "R";
                            dtlRow.amount = pItem.maxAmount + "";
                            dtlRow.orderId = serialNum;
                            logger.Info("实体卡退货销售订单号:"+serialNum);
                            dtlList.Add(dtlRow);
                        }
                        else if (pItem.payMethodTypeId == "CRMMEMBERPAYMENTS")
                        {
                            // The balance reversal runs when flCode is "08" or "11". Otherwise it
                            // runs only under the QM_TEST_AREA check in the else branch below.
                            if (SystemCommon.flCode == "08" || SystemCommon.flCode == "11")
                            {
                                // Needs an 11-character returnPartyId and a stored transaction id.
                                // Without them the reversal is skipped silently: the line is not
                                // marked successful, yet it still gets a refund row below.
                                if (!string.IsNullOrEmpty(returnPartyId) && returnPartyId.Length == 11 && !string.IsNullOrEmpty(pItem.sysTransactionId))
                                {

                                    String QMBalanceReversalUrl = SystemCommon.getStringSystemParam("QM_BALANCE_REVERSAL_URL");
                                    var QMOpenId = SystemCommon.getStringSystemParam("QM_OPEN_ID");
                                    var QMGrantCode = SystemCommon.getStringSystemParam("QM_GRANTRCODE");
                                    var QMOpenKey = SystemCommon.getStringSystemParam("QM_OPEN_KEY");
                                    var QMBalanceReversal = SystemCommon.getStringSystemParam("QM_BALANCE_REVERSAL");

                                    //时间戳
                                    var tTimestamp = StringUtil.CreateTimeStamp();
                                    //随机数
                                    Random rd = new Random();
                                    // Next(1, 999) returns 1 to 998, so the nonce is a multiple of
                                    // 1000 from 1000 to 998000; for example 57 becomes "57000".
                                    // The nonce, timestamp, OpenId and GrantCode are then sorted,
                                    // signed with HMAC-SHA1 using the open key, and URL-encoded
                                    // into the token.
                                    var tNonce = (rd.Next(1, 999) * 1000).ToString();

                                    //二次签名排序
                                    var tVStr = StringUtil.SortStr(new System.Collections.Generic.Dictionary<string, string>
                                    {
                                        {"OpenId", QMOpenId},
                                        {"GrantCode", QMGrantCode},
                                        {"Timestamp", tTimestamp},
                                        {"Nonce", tNonce}
                                    });
                                    //二次签名加密
                                    var token = StringUtil.HMACSHA1Text(tVStr, QMOpenKey);
                                    //将参数encode
                                    var encodedToken = PosCommons.CommonMethod.StringUtil.HttpUrlEncode(token);
                                    //业务参数
                                    var ParamsInfo = "{\"bizId\":\"" + pItem.sysTransactionId + "\"}";

                                    // The envelope is built by string concatenation. Params is
                                    // inserted as raw JSON, not as a quoted string.
                                    var requestData = "{\"OpenId\":\"" + QMOpenId + "\",\"GrantCode\":\"" + QMGrantCode + "\",\"Timestamp\":\"" + tTimestamp + "\",\"Nonce\":\"" + tNonce + "\",\"Token\":\"" + encodedToken + "\",\"Action\": \"" + QMBalanceReversal + "\",\"Params\":" + ParamsInfo + "}";
                                    // Only the business parameters are logged, not the signed
                                    // envelope.
                                    logger.Info("企迈余额冲正接口  请求数据：" + ParamsInfo);
                                    var qmLQReversalResult = PosCommons.NetWork.RestClient.postForCrm(QMBalanceReversalUrl, requestData);
                                    logger.Info("企迈余额冲正接口  返回数据：" + qmLQReversalResult);
                                    // The reply is parsed as a JSON object, and its "status" field
                                    // is cast to bool on the next line.
                                    JObject qmLQRevJsonResult = (JObject)JsonConvert.DeserializeObject(qmLQReversalResult);
                                    var qmLQRevStatus = (bool)qmLQRevJsonResult["status"];
                                    // Success needs both a true status and the literal success
                                    // text somewhere in the raw reply.
                                    if (qmLQRevStatus && qmLQReversalResult.Contains("请求成功"))
                                    {
                                        pItem.statusId = "PMNT_RECEIVED";

                                        pItem.isSuccess = true;
                                    }
                                    else
                                    {
                                        // The error text is read from "msg" when status is true
                                        // and from "message" when status is false.
                                        if (qmLQRevStatus)
                                        {
                                            logger.Error("企迈余额冲正接口 失败消息 " + qmLQRevJsonResult["msg"].ToString());
                                            NewMessageDialog.showDialog("失败消息", qmLQRevJsonResult["msg"].ToString());
                                        }
                                        else
                                        {
                                            NewMessageDialog.showDialog("失败消息", qmLQRevJsonResult["message"].ToString());
                                            logger.Error("企迈余额冲正接口 失败消息 " + qmLQRevJsonResult["message"].ToString());
                                        }
                                        // Any reported reversal failure ends the confirmation
                                        // before local documents are written.
                                        return;
                                    }
                                }
                            }
                            else
                            {
                                // For other flCode values, a QM_TEST_AREA of "*" enables every
                                // area. Otherwise the parameter must contain this store's geo_Id.
                                if (SystemCommon.getStringSystemParam("QM_TEST_AREA") == "*" || SystemCommon.getStringSystemParam("QM_TEST_AREA").Contains(geo_Id))
                                {
                                    // Same preconditions and request as the branch above. Only the
                                    // gating condition differs.
                                    if (!string.IsNullOrEmpty(returnPartyId) && returnPartyId.Length == 11 && !string.IsNullOrEmpty(pItem.sysTransactionId))
                                    {

                                        String QMBalanceReversalUrl = SystemCommon.getStringSystemParam("QM_BALANCE_REVERSAL_URL");
                                        var QMOpenId = SystemCommon.getStringSystemParam("QM_OPEN_ID");
                                        var QMGrantCode = SystemCommon.getStringSystemParam("QM_GRANTRCODE");
                                        var QMOpenKey = SystemCommon.getStringSystemParam("QM_OPEN_KEY");
                                        var QMBalanceReversal = SystemCommon.getStringSystemParam("QM_BALANCE_REVERSAL");

                                        //时间戳
                                        var tTimestamp = StringUtil.CreateTimeStamp();
                                        //随机数
                                        Random rd = new Random();
                                        var tNonce = (rd.Next(1, 999) * 1000).ToString();

                                        //二次签名排序
                                        var tVStr = StringUtil.SortStr(new System.Collections.Generic.Dictionary<string, string>
                                    {
                                        {"OpenId", QMOpenId},
                                        {"GrantCode", QMGrantCode},
                                        {"Timestamp", tTimestamp},
                                        {"Nonce", tNonce}
                                    });
                                        //二次签名加密
                                        var token = StringUtil.HMACSHA1Text(tVStr, QMOpenKey);
                                        //将参数encode
                                        var encodedToken = PosCommons.CommonMethod.StringUtil.HttpUrlEncode(token);
                                        //业务参数
                                        var ParamsInfo = "{\"bizId\":\"" + pItem.sysTransactionId + "\"}";

                                        var requestData = "{\"OpenId\":\"" + QMOpenId + "\",\"GrantCode\":\"" + QMGrantCode + "\",\"Timestamp\":\"" + tTimestamp + "\",\"Nonce\":\"" + tNonce + "\",\"Token\":\"" + encodedToken + "\",\"Action\": \"" + QMBalanceReversal + "\",\"Params\":" + ParamsInfo + "}";
                                        logger.Info("企迈余额冲正接口  请求数据：" + ParamsInfo);
                                        var qmLQReversalResult = PosCommons.NetWork.RestClient.postForCrm(QMBalanceReversalUrl, requestData);
                                        logger.Info("企迈余额冲正接口  返回数据：" + qmLQReversalResult);
                                        JObject qmLQRevJsonResult = (JObject)JsonConvert.DeserializeObject(qmLQReversalResult);
                                        var qmLQRevStatus = (bool)qmLQRevJsonResult["status"];
                                        if (qmLQRevStatus && qmLQReversalResult.Contains("请求成功"))
                                        {
                                            pItem.statusId = "PMNT_RECEIVED";

                                            pItem.isSuccess = true;
                                        }
                                        else
                                        {
                                            if (qmLQRevStatus)
                                            {
                                                logger.Error("企迈余额冲正接口 失败消息 " + qmLQRevJsonResult["msg"].ToString());
                                                NewMessageDialog.showDialog("失败消息", qmLQRevJsonResult["msg"].ToString());
                                            }
                                            else
                                            {
                                                NewMessageDialog.showDialog("失败消息", qmLQRevJsonResult["message"].ToString());
                                                logger.Error("企迈余额冲正接口 失败消息 " + qmLQRevJsonResult["message"].ToString());
                                            }
                                            return;
                                        }
                                    }
                                }
                            }
                        }
                        else if (pItem.payMethodTypeId == "CRMQUAN_PAY")
                        {
                            // Coupon reversal uses the same flCode and QM_TEST_AREA gating, the
                            // same preconditions and the same signing as the balance reversal, but
                            // its own URL and action.
                            if (SystemCommon.flCode == "08" || SystemCommon.flCode == "11")
                            {
                                if (!string.IsNullOrEmpty(returnPartyId) && returnPartyId.Length == 11 && !string.IsNullOrEmpty(pItem.sysTransactionId))
                                {

                                    String QMCouponRedemptionUrl = SystemCommon.getStringSystemParam("QM_COUPON_REDEMPTION_URL");
                                    var QMOpenId = SystemCommon.getStringSystemParam("QM_OPEN_ID");
                                    var QMGrantCode = SystemCommon.getStringSystemParam("QM_GRANTRCODE");
                                    var QMOpenKey = SystemCommon.getStringSystemParam("QM_OPEN_KEY");
                                    var QMCouponRedemption = SystemCommon.getStringSystemParam("QM_COUPON_REDEMPTION");

                                    // changeType comes from a system parameter and is sent as a
                                    // string inside Params.
                                    var QMCouponRedemptionChangeType = SystemCommon.getStringSystemParam("QM_COUPON_REDEMPTION_CHANGTYPE");

                                    //时间戳
                                    var tTimestamp = StringUtil.CreateTimeStamp();
                                    //随机数
                                    Random rd = new Random();
                                    var tNonce = (rd.Next(1, 999) * 1000).ToString();

                                    //二次签名排序
                                    var tVStr = StringUtil.SortStr(new System.Collections.Generic.Dictionary<string, string>
                                    {
                                        {"OpenId", QMOpenId},
                                        {"GrantCode", QMGrantCode},
                                        {"Timestamp", tTimestamp},
                                        {"Nonce", tNonce}
                                    });
                                    //二次签名加密
                                    var token = StringUtil.HMACSHA1Text(tVStr, QMOpenKey);
                                    //将参数encode
                                    var encodedToken = PosCommons.CommonMethod.StringUtil.HttpUrlEncode(token);
                                    //业务参数
                                    var ParamsInfo = "{\"changeType\":\"" + QMCouponRedemptionChangeType + "\",\"bizId\":\"" + pItem.sysTransactionId + "\"}";

                                    // Envelope layout matches the balance reversal. Only the
                                    // action and Params differ.
                                    var requestData = "{\"OpenId\":\"" + QMOpenId + "\",\"GrantCode\":\"" + QMGrantCode + "\",\"Timestamp\":\"" + tTimestamp + "\",\"Nonce\":\"" + tNonce + "\",\"Token\":\"" + encodedToken + "\",\"Action\": \"" + QMCouponRedemption + "\",\"Params\":" + ParamsInfo + "}";
                                    logger.Info("企迈优惠券冲正接口  请求数据：" + ParamsInfo);
                                    var qmLQReversalResult = PosCommons.NetWork.RestClient.postForCrm(QMCouponRedemptionUrl, requestData);
                                    logger.Info("企迈优惠券冲正接口  返回数据：" + qmLQReversalResult);
                                    JObject qmLQRevJsonResult = (JObject)JsonConvert.DeserializeObject(qmLQReversalResult);
                                    var qmLQRevStatus = (bool)qmLQRevJsonResult["status"];
                                    if (qmLQRevStatus && qmLQReversalResult.Contains("请求成功"))
                                    {
                                        pItem.statusId = "PMNT_RECEIVED";

                                        pItem.isSuccess = true;
                                    }
                                    else
                                    {
                                        if (qmLQRevStatus)
                                        {
                                            logger.Error("企迈优惠券冲正接口 失败消息 " + qmLQRevJsonResult["msg"].ToString());
                                            NewMessageDialog.showDialog("失败消息", qmLQRevJsonResult["msg"].ToString());
                                        }
                                        else
                                        {
                                            NewMessageDialog.showDialog("失败消息", qmLQRevJsonResult["message"].ToString());
                                            logger.Error("企迈优惠券冲正接口 失败消息 " + qmLQRevJsonResult["message"].ToString());
                                        }
                                        return;
                                    }
                                }
                            }
                            else
                            {
                                // Same test-area gating as the balance reversal's else branch.
                                if (SystemCommon.getStringSystemParam("QM_TEST_AREA") == "*" || SystemCommon.getStringSystemParam("QM_TEST_AREA").Contains(geo_Id))
                                {
                                    if (!string.IsNullOrEmpty(returnPartyId) && returnPartyId.Length == 11 && !string.IsNullOrEmpty(pItem.sysTransactionId))
                                    {

                                        String QMCouponRedemptionUrl = SystemCommon.getStringSystemParam("QM_COUPON_REDEMPTION_URL");
                                        var QMOpenId = SystemCommon.getStringSystemParam("QM_OPEN_ID");
                                        var QMGrantCode = SystemCommon.getStringSystemParam("QM_GRANTRCODE");
                                        var QMOpenKey = SystemCommon.getStringSystemParam("QM_OPEN_KEY");
                                        var QMCouponRedemption = SystemCommon.getStringSystemParam("QM_COUPON_REDEMPTION");

                                        var QMCouponRedemptionChangeType = SystemCommon.getStringSystemParam("QM_COUPON_REDEMPTION_CHANGTYPE");
                                        //时间戳
                                        var tTimestamp = StringUtil.CreateTimeStamp();
                                        //随机数
                                        Random rd = new Random();
                                        var tNonce = (rd.Next(1, 999) * 1000).ToString();

                                        //二次签名排序
                                        var tVStr = StringUtil.SortStr(new System.Collections.Generic.Dictionary<string, string>
                                    {
                                        {"OpenId", QMOpenId},
                                        {"GrantCode", QMGrantCode},
                                        {"Timestamp", tTimestamp},
                                        {"Nonce", tNonce}
                                    });
                                        //二次签名加密
                                        var token = StringUtil.HMACSHA1Text(tVStr, QMOpenKey);
                                        //将参数encode
                                        var encodedToken = PosCommons.CommonMethod.StringUtil.HttpUrlEncode(token);
                                        //业务参数
                                        var ParamsInfo = "{\"changeType\":\"" + QMCouponRedemptionChangeType + "\",\"bizId\":\"" + pItem.sysTransactionId + "\"}";

                                        var requestData = "{\"OpenId\":\"" + QMOpenId + "\",\"GrantCode\":\"" + QMGrantCode + "\",\"Timestamp\":\"" + tTimestamp + "\",\"Nonce\":\"" + tNonce + "\",\"Token\":\"" + encodedToken + "\",\"Action\": \"" + QMCouponRedemption + "\",\"Params\":" + ParamsInfo + "}";
                                        logger.Info("企迈优惠券冲正接口  请求数据：" + ParamsInfo);
                                        var qmLQReversalResult = PosCommons.NetWork.RestClient.postForCrm(QMCouponRedemptionUrl, requestData);
                                        logger.Info("企迈优惠券冲正接口  返回数据：" + qmLQReversalResult);
                                        JObject qmLQRevJsonResult = (JObject)JsonConvert.DeserializeObject(qmLQReversalResult);
                                        var qmLQRevStatus = (bool)qmLQRevJsonResult["status"];
                                        if (qmLQRevStatus && qmLQReversalResult.Contains("请求成功"))
                                        {
                                            pItem.statusId = "PMNT_RECEIVED";

                                            pItem.isSuccess = true;
                                        }
                                        else
                                        {
                                            if (qmLQRevStatus)
                                            {
                                                NewMessageDialog.showDialog("失败消息", qmLQRevJsonResult["msg"].ToString());
                                                logger.Error("企迈优惠券冲正接口 失败消息 " + qmLQRevJsonResult["msg"].ToString());
                                            }
                                            else
                                            {
                                                NewMessageDialog.showDialog("失败消息", qmLQRevJsonResult["message"].ToString());
                                                logger.Error("企迈优惠券冲正接口 失败消息 " + qmLQRevJsonResult["message"].ToString());
                                            }
                                            return;
                                        }
                                    }
                                }
                            }
                          
                        }
                        else if (pItem.payMethodTypeId == "CRMJIFEN_PAY")
                        {
                            // paramStr is left without its closing brace. The two braces at the
                            // end of data close params and then the envelope. changeType and
                            // pointsChannel are sent as JSON numbers.
                            var paramStr = "{\"changeType\":" + 4 + ",\"bizId\":\"" + pItem.sysTransactionId + "\",\"pointsChannel\":" + 8 + ",\"sourceType\":31";
                            // The points URL is the QM_POINTS_URL parameter with "reversePoints"
                            // appended directly. This envelope carries no Action field.
                            var url = SystemCommon.getStringSystemParam("QM_POINTS_URL") + "reversePoints";

                            var OpenId = SystemCommon.getStringSystemParam("QM_OPEN_ID");
                            var GrantCode = SystemCommon.getStringSystemParam("QM_GRANTRCODE");
                            var OpenKey = SystemCommon.getStringSystemParam("QM_OPEN_KEY");
                            //时间戳
                            var timestamp = StringUtil.CreateTimeStamp();
                            //随机数
                            Random rd = new Random();
                            // Same nonce rule as above: a multiple of 1000 from 1000 to 998000.
                            var nonce = (rd.Next(1, 999) * 1000).ToString();

                            //二次签名排序
                            var vStr = StringUtil.SortStr(new Dictionary<string, string>
                            {
                                {"OpenId", OpenId},
                                {"GrantCode", GrantCode},
                                {"Timestamp", timestamp},
                                {"Nonce", nonce}
                            });
                            //二次签名加密
                            var token = StringUtil.HMACSHA1Text(vStr, OpenKey);
                            //将参数encode
                            var encodedToken = PosCommons.CommonMethod.StringUtil.HttpUrlEncode(token);
                            // Unlike the balance and coupon requests, this one uses a lowercase
                            // "params" key.
                            var data = "{\"OpenId\":\"" + OpenId + "\",\"GrantCode\":\"" + GrantCode + "\",\"Timestamp\":\"" + timestamp + "\",\"Nonce\":\"" + nonce + "\",\"Token\":\"" + encodedToken + "\",\"params\":" + paramStr + "}}";
                            var reverseResult = PosCommons.NetWork.RestClient.postForCrm(url, data);
                            logger.Info("企迈积分冲正请求数据：" + paramStr + "，返回数据" + reverseResult);
                            JObject json = (JObject)JsonConvert.DeserializeObject(reverseResult);

                            // When the reply lacks "code" or "status", nothing is decided: the
                            // line is neither marked successful nor rejected, and the loop
                            // continues.
                            if (json["code"] != null && json["status"] != null)
                            {
                                var res = json["code"].ToString();
                                var status = (bool)json["status"];
                                // Success needs code "0", a true status and the success text in
                                // the raw reply.
                                if (res.ToString() == "0" && status && reverseResult.Contains("请求成功"))
                                {
                                    pItem.statusId = "PMNT_RECEIVED";
                                    pItem.isSuccess = true;
                                }
                                else
                                {
                                    // An empty or absent message falls back to a network-check
                                    // prompt. Otherwise the server's message is shown.
                                    if (json["message"] == null || json["message"].ToString() == "")
                                    {
                                        pItem.isSuccess = false;
                                        NewMessageDialog.showDialog("提示消息", "企迈积分冲正失败，请核查网络状态！");
                                    }
                                    else
                                    {
                                        pItem.isSuccess = false;
                                        var mesg = json["message"].ToString();
                                        NewMessageDialog.showDialog("提示消息", mesg);
                                    }
                                    // Returns before the refund row for this line is added.
                                    return;
                                }

                            }
                        }
                        // A separate check, not part of the else-if chain. It applies only to
                        // integral lines still in PMNT_NOT_PAID.
                        if (pItem.payMethodTypeId == "INTEGRAL_PAY" && pItem.statusId == "PMNT_NOT_PAID")
                        {
                            string url = PosCommons.CommonMethod.SystemCommon.getStringSystemParam("RESTFUL_URL") + "consumer/integraladd";
                            // The points credited back are maxAmount times integralReturnPercent.
                            // For example, 20 times 0.5 gives 10.0. The parameters are sent
                            // form-encoded to the consumer/integraladd endpoint.
                            string param = "partyId=" + returnPartyId + "&integralNumber=" + pItem.maxAmount * Convert.ToDecimal(integralReturnPercent) + "&orderId=" + serialNum + "&productStoreId=" + UserLoginModel.PRODUCT_STORE_ID;
                            string jsonStr = PosCommons.NetWork.RestClient.post(url, param);
                            IntegralConsumeInfo returnIntegralPay = new IntegralConsumeInfo();
                            returnIntegralPay = JsonTools.DeserializeObject<IntegralConsumeInfo>(jsonStr);
                            // Only status "0" counts as success. Any other status shows the
                            // returned message and aborts.
                            if (returnIntegralPay.status == "0")
                            {
                                pItem.statusId = "PMNT_RECEIVED";
                                pItem.isSuccess = true;
                            }
                            else {
                                NewMessageDialog.showDialog("提示信息", "会员积分退回失败!"+ returnIntegralPay.message);
                                return;
                            }
                        }
                        // Reloads the original payment rows for this order and method, whatever
                        // the branch above did.
                        String sql2 = "SELECT * FROM PAYMENT WHERE ORDER_ID  = '" + serialNum + "' AND PAYMENT_METHOD_TYPE_ID='" + pItem.payMethodTypeId + "'";
                        DataTable Dt = db.GetDataTable(sql2);
                        if (Dt.Rows.Count > 0)
                        {
                            for (int i = 0; i < Dt.Rows.Count; i++)
                            {
                                // With several rows the last EXT_PAYMENT_ID wins. With none,
                                // pItem.extPaymentId keeps its current value.
                                pItem.extPaymentId = Dt.Rows[i]["EXT_PAYMENT_ID"].ToString();
                            }
                        }
                        // One refund row per payment line, keyed by the new return id and the
                        // line's payItemIndex.
                        RefundOrderModel refund = new RefundOrderModel();
                        refund.LINE_NO = pItem.payItemIndex.ToString();
                        refund.DOC_ID = returnId;
                        refund.PAYMENT_ID = pItem.paymentId;
                        // The refunded amount is the line's maxAmount. IS_SYNC "0" and
                        // REFUND_STATUS "1" are fixed for every row.
                        refund.AMOUNT = pItem.maxAmount;//退款金额
                        refund.REFUND_STATUS = "1";//退款类型默认为
                        refund.STYLE = pItem.payMethodTypeId;//退款类型
                        refund.CREATED_STAMP = time;
                        refund.LAST_UPDATED_STAMP = time;
                        refund.IS_SYNC = "0";
                        refund.PRODUCT_STORE_ID = storeId;
                        refund.POSTING_DATE = postingTime;
                        refund.EXT_PAYMENT_ID = pItem.extPaymentId;
                        refund.PAY_NOTE = pItem.payNote;
                        // Mobile-payment rows also copy the login id, platform type and
                        // transaction id that the successful refund wrote onto pItem.
                        if (pItem.payMethodTypeId == "MOBILEPAYMENTS")
                        {
                            if (pItem.platformType == "3")
                            {
                                refund.USER_LOGIN_ID = pItem.userLoginId;
                            }
                            else {
                                refund.USER_LOGIN_ID = pItem.userLoginId;
                            }
                            refund.PLATFORM_TYPE = pItem.platformType;
                            refund.SYS_TRANSACTION_ID = pItem.sysTransactionId;
                            
                        }
                        //企迈退款时会把订单交易的交易号退回按需求是C用会员支付需要
                        if (SystemCommon.flCode == "08" && pItem.payMethodTypeId == "CRMMEMBERPAYMENTS") {
                            refund.SYS_TRANSACTION_ID = pItem.sysTransactionId;
                        }
                        else if (SystemCommon.flCode == "11" && pItem.payMethodTypeId == "CRMMEMBERPAYMENTS")
                        {
                            refund.SYS_TRANSACTION_ID = pItem.sysTransactionId;
                        }
                        else
                        {
                            if ((SystemCommon.getStringSystemParam("QM_TEST_AREA") == "*" || SystemCommon.getStringSystemParam("QM_TEST_AREA").Contains(geo_Id)) && pItem.payMethodTypeId == "CRMMEMBERPAYMENTS")
                            {
                                refund.SYS_TRANSACTION_ID = pItem.sysTransactionId;
                            }

                        }


                        // Reached for every line that did not return early, including CRM lines
                        // whose reversal was skipped because of the preconditions.
                        refundOrders.Add(refund);
                    }
                    #endregion

                    #region 处理退款方式里的会员充值
                    #region 会员
                    //会员
                    var vipPayList = payList.Where(p => p.payMethodTypeId.Contains("VIP")).ToList();
                    // vipPayList matches any method id containing "VIP", while vipPItem matches
                    // only "VIP_MEMBER" exactly.
                    var vipPItem = payList.Where(p => p.payMethodTypeId.Equals("VIP_MEMBER")).FirstOrDefault();
                    //会员
                    if (vipPayList != null && vipPayList.Count > 0 && memberData != null && memberData.Count > 0)
                    {
                        Dictionary<String, String> jsonDic = new Dictionary<string, string>();
                        jsonDic.Add("orderId", this.serialNum);
                        jsonDic.Add("valueCardId", "");
                        jsonDic.Add("storeId", storeId);
                        // With a VIP_MEMBER line, its member id and maxAmount are sent. Otherwise
                        // the first VIP-type line's id is sent with a cash amount of "0".
                        if (vipPItem != null)
                        {
                            jsonDic.Add("memberId", vipPItem.extPaymentId);
                            jsonDic.Add("cashAmount", vipPItem.maxAmount + "");
                        }
                        else
                        {
                            jsonDic.Add("memberId", vipPayList[0].extPaymentId);
                            jsonDic.Add("cashAmount", "0");
                        }
                        // These keys are present but explicitly null, so the request carries them
                        // without values.
                        jsonDic.Add("rebateAmount", null);
                        jsonDic.Add("cType", "R");
                        jsonDic.Add("cardId", null);
                        jsonDic.Add("cardType", null);
                        jsonDic.Add("equityId", null);
                        jsonDic.Add("equityType", null);
                        jsonDic.Add("score", null);
                        jsonDic.Add("flag", "0");
                        Dictionary<String, Object> map = new Dictionary<string, Object>();
                        // Runs only when memberData holds entries. map receives extra output from
                        // useMemberPayMethod and is not read here.
                        ReturnBaseModel retMerPay = DbBLL.useMemberPayMethod(jsonDic, ref map);
                        // A flag of "F" stops the return with the returned message. The reversals
                        // already performed in the loop above are left as they are.
                        if (retMerPay.flag == "F")
                        {
                            NewMessageDialog.showDialog("提示信息", NewMessageDialog.MessageDialogStyle.Affirm, retMerPay.msg);
                            return;
                        }
                    }
                    #endregion
                    #endregion

                    #region 实体卡
                    //实体卡 start

                    if (dtlList != null && dtlList.Count > 0)
                    {
                        // All queued card rows go out in one changeCardValue call.
                        JsonStr dtlJson = new JsonStr();
                        dtlJson.dtl = dtlList;
                        CurrentResponseModel responseModel = GetCardData.changeCardValue(dtlJson);
                        // Success needs status "0" and a jsonOut flag of "S". Any other result
                        // aborts with a card-refund failure message.
                        if (responseModel.status == "0" && responseModel.jsonOut.flag == "S")
                        {
                            foreach (PayItem pItem in payList)
                            {
                                if (pItem.payMethodTypeId == "PRE_CARD")
                                {
                                    pItem.statusId = "PMNT_RECEIVED";
                                    // payNote is parsed as a number and increased by the refunded
                                    // amount, for example "50.00" plus 20 gives "70.00". The
                                    // refund rows built earlier already hold the previous payNote
                                    // text.
                                    pItem.payNote = (Convert.ToDecimal(pItem.payNote) + pItem.maxAmount).ToString();
                                }
                            }
                        }
                        else
                        {
                            NewMessageDialog.showDialog("提示消息", "青禾卡退款失败!");
                            return;
                        }
                    }
                    //实体卡 end
                    #endregion

                    #region 退货单头
                    returnOrder.DOC_ID = returnId;//退货单Id
                    // The return header links to the original sale through ORDER_ID and uses the
                    // logged-in party as both user and approver.
                    returnOrder.ORDER_ID = this.serialNum;//销售单Id
                    returnOrder.USER_ID = loginPartyId;//用户Id
                    returnOrder.DOC_STATUS = "1";//是否完成
                    returnOrder.RETURN_STATUS = "0";
                    returnOrder.PRODUCT_STORE_ID = storeId;//商店ID
                    // The return amount is taken from reRes.realPay, not from the sum of the
                    // refund rows.
                    returnOrder.RETURN_AMOUNT = Convert.ToDecimal(((OutResReturn)reRes).realPay);//退款金额
                    returnOrder.PRINT_NUM = "1";//打印次数
                    returnOrder.APPROVAL_USER_ID = loginPartyId;//审批人
                    // The type is "TG" when the return reason is "正常退货" (normal return) and "TF"
                    // otherwise. The same rule picks the receipt movement type and the inventory
                    // facility.
                    returnOrder.TYPE = memo == "正常退货" ? "TG" : "TF";//退货单类型
                    returnOrder.MEMO = memo;//退货备注
                    returnOrder.CREATED_STAMP = time;
                    returnOrder.LAST_UPDATED_STAMP = time;
                    returnOrder.IS_SYNC = "0";
                    returnOrder.POSTING_DATE = postingTime;
                    returnOrder.PARTY_ID = returnPartyId;
                    returnOrder.TAKEAWAY_DATE = takeawayDate;
                    // With several header rows, the last one's promotion id and external id end up
                    // on the return.
                    string sql1 = "SELECT * FROM ORDER_HEADER WHERE ORDER_ID  = '" + this.serialNum + "'";
                    DataTable Dt1 = db.GetDataTable(sql1);
                    if (Dt1.Rows.Count > 0)
                    {
                        for (int i = 0; i < Dt1.Rows.Count; i++)
                        {
                            //车间拼卡
                            returnOrder.PRODUCT_PROMO_ID = Dt1.Rows[i]["PRODUCT_PROMO_ID"].ToString();
                            returnOrder.EXTERNAL_ID = Dt1.Rows[i]["EXTERNAL_ID"].ToString();
                        }
                    }
                    #endregion
                    #region 收货单头
                    // The receipt header points back to the return through BASE_ENTRY.
                    receiveHeader.DOC_ID = receiveId;//主键
                    receiveHeader.EXT_SYSTEM_NO = "";//外部单据号
                    receiveHeader.EXT_DOC_NO = "";//外部文档编号
                    // The receipt uses the current time as its posting date, not the store posting
                    // date fetched at the start.
                    receiveHeader.POSTING_DATE = time;
                    receiveHeader.DOC_STATUS = "1";//单据状态
                    receiveHeader.MEMO = "";//备注
                    receiveHeader.STATUS = "0";//审批状态
                    receiveHeader.PRINT_NUM = 1;//打印次数
                    receiveHeader.BASE_ENTRY = returnId;//原单据编号
                    receiveHeader.MOVEMENT_TYPE_ID = memo == "正常退货" ? "TG" : "TF";//移动类型
                    // The receipt records partId as its user, while the return header uses
                    // loginPartyId.
                    receiveHeader.USER_ID = partId;//用户ID
                    receiveHeader.UPDATE_USER_ID = partId;//最后修改用户ID
                    receiveHeader.PRODUCT_STORE_ID = storeId;//门店ID
                    receiveHeader.PRODUCT_STORE_ID_FROM = "";//退货门店Id
                    receiveHeader.PARTY_ID = "";//供应商ID
                    receiveHeader.PARTY_ID_FROM = "";//生产厂商ID
                    // Same amount as the return header's RETURN_AMOUNT.
                    receiveHeader.AMOUNT = Convert.ToDecimal(((OutResReturn)reRes).realPay);                   //单据总金额
                    receiveHeader.CREATED_STAMP = time;
                    receiveHeader.UPDATED_STAMP = time;
                    receiveHeader.IS_SYNC = "0";
                    #endregion

                    #region 退货单行

                    #region 数据准备
                    //根据销售单Id取一下退货行所需数据
                    List<OrderItemModel> itemList = new List<OrderItemModel>();
                    // The original sale lines must exist. Without them the return stops before any
                    // document is saved.
                    string itemSql = "SELECT *  FROM ORDER_ITEM where ORDER_ID = '" + this.serialNum + "'";
                    itemList = db.getModelList<OrderItemModel>(itemSql);

                    if (itemList == null || itemList.Count <= 0)
                    {
                        NewMessageDialog.showDialog("提示信息", NewMessageDialog.MessageDialogStyle.Affirm, "获取销售明细、行号失败！");
                        return;
                    }

                    List<OrderHeaderModel> itemList1 = new List<OrderHeaderModel>();
                    string itemSql1 = "SELECT * FROM ORDER_HEADER where ORDER_ID = '" + this.serialNum + "'";
                    // The sale header is required too. Its first row later decides whether this
                    // was a reservation.
                    itemList1 = db.getModelList2<OrderHeaderModel>(itemSql1);

                    if (itemList1 == null || itemList1.Count <= 0)
                    {
                        NewMessageDialog.showDialog("提示信息", NewMessageDialog.MessageDialogStyle.Affirm, "获取销售明细、行号失败！");
                        return;
                    }

                    String sql3 = "SELECT *  FROM ORDER_DISCOUNT where DOC_ID = '" + this.serialNum + "'";
                    // Every discount row of the sale is copied to the return, not only those of
                    // the returned lines.
                    orderDiscouts = db.getModelList2<OrderDiscout>(sql3);
                    if (orderDiscouts != null && orderDiscouts.Count > 0)
                    {
                        for (int i = 0; i < orderDiscouts.Count; i++)
                        {
                            ReturnOrderDiscout orderDiscout = new ReturnOrderDiscout();
                            orderDiscout.DOC_ID = returnId;
                            orderDiscout.STORE_ID = orderDiscouts[i].STORE_ID;
                            orderDiscout.LINE_NO = orderDiscouts[i].LINE_NO;
                            orderDiscout.LINE_NO_BASE_ENTRY = orderDiscouts[i].LINE_NO_BASE_ENTRY;
                            orderDiscout.BASE_ENTRY = orderDiscouts[i].BASE_ENTRY;
                            orderDiscout.PRODUCT_ID = orderDiscouts[i].PRODUCT_ID;
                            orderDiscout.PRODUCT_NAME = orderDiscouts[i].PRODUCT_NAME;
                            orderDiscout.BAR_CODES = orderDiscouts[i].BAR_CODES;
                            orderDiscout.IS_SYNC = "0";
                            orderDiscout.EXT_NO = orderDiscouts[i].EXT_NO;
                            orderDiscout.SERIAL_NO = orderDiscouts[i].SERIAL_NO;
                            orderDiscout.PROMO_TYPE = orderDiscouts[i].PROMO_TYPE;
                            orderDiscout.PROMO_AMOUNT = orderDiscouts[i].PROMO_AMOUNT;
                            orderDiscout.PRODUCT_PROMO_ID = orderDiscouts[i].PRODUCT_PROMO_ID;
                            // UDP1 "R" marks the copy as a return-side discount. The remaining
                            // fields are carried over unchanged.
                            orderDiscout.UDP1 = "R";
                            orderDiscout.UDP2 = orderDiscouts[i].UDP2;
                            orderDiscout.UDP3 = orderDiscouts[i].UDP3;
                            orderDiscout.UDP4 = orderDiscouts[i].UDP4;
                            orderDiscout.LAST_UPDATED_STAMP = time;
                            orderDiscout.LAST_UPDATED_TX_STAMP = time;
                            orderDiscout.CREATED_STAMP = time;
                            orderDiscout.CREATED_TX_STAMP = time;
                            // Copies keep the original sale's posting date, not today's.
                            orderDiscout.POSTING_DATE = orderDiscouts[i].POSTING_DATE;
                            returnOrderDiscouts.Add(orderDiscout);
                        }
                    }
                    #endregion

                    // Running totals over the return lines: b sums member points, m sums base
                    // prices, sa sums sale amounts.
                    decimal b = 0;
                    decimal m = 0;
                    decimal sa = 0;

                    // Return lines follow the unexpanded snapshot, so a bundle appears as one line
                    // under its own product id and line number.
                    for (int i = 0; i < returnItemsOutTemp.Count; i++)
                    {
                        ReturnOrderItemModel item = new ReturnOrderItemModel();
                        item.DOC_ID = returnId;
                        item.LINE_NO = returnItemsOutTemp[i].orderLineNo;
                        item.PRODUCT_STORE_ID = storeId;
                        item.POSTING_DATE = postingTime;
                        item.PRODUCT_ID = returnItemsOutTemp[i].productId;
                        item.PRODUCT_NAME = returnItemsOutTemp[i].productName;
                        item.BATCH_ID = "";
                        // A null or empty price becomes 0. Otherwise the text is converted with
                        // Convert.ToDecimal.
                        item.UNIT_PRICE = returnItemsOutTemp[i].price != null && returnItemsOutTemp[i].price != "" ? Convert.ToDecimal(returnItemsOutTemp[i].price) : 0;
                        item.RETURN_PRICE = Convert.ToDecimal(returnItemsOutTemp[i].realPay);
                        item.QUANTITY = Convert.ToDecimal(returnItemsOutTemp[i].saleNum);
                        // One of two facility lookups, chosen by whether the return reason equals
                        // "正常退货".
                        item.FACILITY_ID = memo == "正常退货" ? PosCommons.Database.BLL.DbBLL.queryFacilityId(storeId) : PosCommons.Database.BLL.DbBLL.queryFFacilityId(storeId);
                        item.MEMO = "";
                        item.CREATED_STAMP = time;
                        item.LAST_UPDATED_STAMP = time;
                        item.IS_SYNC = "0";
                        // An empty member-point text counts as 0.
                        item.MEMBER_POINT = Convert.ToDecimal(string.IsNullOrEmpty(returnItemsOutTemp[i].memberPoint)?"0": returnItemsOutTemp[i].memberPoint);
                        //退货如果满赠不退则需要根据销售产品查询折扣完成后差额部分满足赠品条件
                        String sqltt = "SELECT * FROM ORDER_ITEM WHERE ORDER_ID  = '" + this.serialNum + "' and PRODUCT_ID='" + returnItemsOutTemp[i].productId + "' and ORDER_ITEM_SEQ_ID='" + returnItemsOutTemp[i].orderLineNo + "'";
                        // Finds the exact sale line by order, product and line sequence to copy
                        // its pricing fields.
                        DataTable itemtt = db.GetDataTable(sqltt);
                        if (itemtt.Rows.Count > 0 || itemtt != null)
                        {
                            // The fields are read from the first matching row.
                            item.DISCOUNT_AMOUNT = Convert.ToDecimal(itemtt.Rows[0]["DISCOUNT_AMOUNT"].ToString());
                            item.BASE_PRICE = Convert.ToDecimal(itemtt.Rows[0]["BASE_PRICE"].ToString());
                            item.PROMO_ID = itemtt.Rows[0]["PROMO_ID"].ToString();
                            item.ATTR_NAME1 = Convert.ToDecimal(itemtt.Rows[0]["ATTR_NAME1"].ToString());
                            item.SALE_AMOUNT = Convert.ToDecimal(itemtt.Rows[0]["SALE_AMOUNT"].ToString());
                            item.IS_GIFT = itemtt.Rows[0]["IS_GIFT"].ToString();
                            // BOM_AMOUNT is filled from the sale line's BASE_PRICE, as is
                            // BASE_PRICE itself.
                            item.BOM_AMOUNT = Convert.ToDecimal(itemtt.Rows[0]["BASE_PRICE"].ToString());
                            item.PRODUCT_PROMO_ID = itemtt.Rows[0]["PROMO_ID"].ToString();
                        }
                        returnItems.Add(item);
                        // b feeds the header's member-point total unless isReturnAllPoints is set.
                        // In that case returnPoints is used, with empty meaning 0. Example: line
                        // points 3 and 5 give 8.
                        b = b + (decimal)(item.MEMBER_POINT);
                        m = m + (decimal)item.BASE_PRICE;
                        sa = sa + (decimal)item.SALE_AMOUNT;
                    }

                    #region  退货单头数据
                    //退回的会员积分
                    returnOrder.MEMBER_POINT_AMOUNT = isReturnAllPoints ? Convert.ToDecimal(string.IsNullOrEmpty(returnPoints) ? "0" : returnPoints) : b;
                    // sa becomes the header's SALE_AMOUNT, and m, the base-price sum, becomes
                    // MALING_AMOUNT.
                    returnOrder.SALE_AMOUNT = sa;
                    returnOrder.MALING_AMOUNT = m;
                    #endregion

                    #endregion

                    #region 收货单行
                    // Receipt lines follow the expanded list, so bundles enter stock as their
                    // component products.
                    for (int i = 0; i < returnItemsOut.Count; i++)
                    {
                        //收货单行信息
                        ReceiveItemModel item = new ReceiveItemModel();
                        item.DOC_ID = receiveId;                                                                    //单据Id
                        item.BASE_ENTRY = returnId;                                                                 //原单据Id
                        // BASE_LINE_NO keeps the original sale line number, while LINE_NO numbers
                        // receipt lines from 1.
                        item.BASE_LINE_NO = Convert.ToDecimal(returnItemsOut[i].orderLineNo);                       //原单据的序号
                        item.LINE_NO = Convert.ToDecimal(i + 1);                                                    //序号
                        item.MEMO = "";                                                                             //备注
                        item.QUANTITY = Convert.ToDecimal(returnItemsOut[i].saleNum);                               //退货数量
                        item.PRODUCT_ID = returnItemsOut[i].productId;                                              //商品Id
                        // The facility here is chosen from each line's own returnReason, not from
                        // the header memo.
                        item.FACILITY_ID = returnItemsOut[i].returnReason == "正常退货" ? PosCommons.Database.BLL.DbBLL.queryFacilityId(storeId) : PosCommons.Database.BLL.DbBLL.queryFFacilityId(storeId);                                          //仓库Id
                        // FACILITY_ID_FROM always uses the standard facility lookup.
                        item.FACILITY_ID_FROM = PosCommons.Database.BLL.DbBLL.queryFacilityId(storeId);             //原仓库Id
                        item.PRICE = returnItemsOut[i].price != null && returnItemsOut[i].price != "" ? Convert.ToDecimal(returnItemsOut[i].price) : 0;                                                            //商品价格
                        item.MINOR_UNIT = "";                                                                       //最新单位
                        item.MINOR_QUANTITY = (decimal)0;                                                           //数量
                        item.BATCH_ID = "";                                                                         //批次ID
                        item.CREATED_STAMP = time;
                        item.UPDATED_STAMP = time;
                        item.BOX_ID = "";
                        item.PRIMARY_UNIT = "";
                        item.IS_SYNC = "0";
                        receiveItems.Add(item);

                        //库存表数据准备
                        String id = SetUpUUID.getTransferUUID();
                        // One inventory movement per receipt line, each with a fresh transfer id
                        // and BASE_ENTRY set to the receipt.
                        InventoryTransferModel itf = new InventoryTransferModel();
                        itf.INVENTORY_TRANSFER_ID = id;
                        itf.UPDATE_USER_ID = partId;
                        itf.BASE_ENTRY = receiveId;
                        // ONHAND is the returned quantity, and PROMISE is 0.
                        itf.ONHAND = Convert.ToDecimal(returnItemsOut[i].saleNum);//数量
                        itf.PROMISE = (decimal)0;
                        itf.PRODUCT_STORE_ID = storeId;//商店ID
                        itf.INVENTORY_TRANSFER_TYPE_ID = "";
                        itf.MOVEMENT_TYPE_ID = memo == "正常退货" ? "TG" : "TF";
                        itf.CORPORATION_ID = "";
                        // Unlike the receipt line above, the inventory facility follows the header
                        // memo.
                        itf.FACILITY_ID = memo == "正常退货" ? PosCommons.Database.BLL.DbBLL.queryFacilityId(storeId) : PosCommons.Database.BLL.DbBLL.queryFFacilityId(storeId);
                        itf.PRODUCT_ID = returnItemsOut[i].productId;
                        itf.BATCH_ID = "";
                        itf.CREATED_STAMP = time;
                        itf.UPDATED_STAMP = time;
                        inventorys.Add(itf);
                    }
                    #endregion
                    //返回数据定义
                    ReturnBaseModel baseModel = PosCommons.Database.BLL.DbBLL.ReturnDataInsert(returnOrder, returnItems, returnOrderDiscouts, refundOrders, receiveHeader, receiveItems, inventorys, miyaPayItems, returnItemsOutTemp, payList, serialNum);

                    #region 当执行数据操作成功后打印小票
                    // Saves every built document, the mobile-payment records and the payment list
                    // in one ReturnDataInsert call. Only flag "S" continues to reservation
                    // handling and printing.
                    if (baseModel != null && baseModel.flag == "S")
                    {
                        String reserveFlag = string.Empty;
                        String planDate = String.Empty;
                        //退预定的
                        if (itemList1.FirstOrDefault().ATTR_NAME1 == "3")
                        {
                            // When the first sale header has ATTR_NAME1 "3", the reservation
                            // record is set to DOC_STATUS '2'. Zero updated rows stops here, after
                            // the return has already been saved.
                            string sql = "UPDATE RESERVE_ORDER_HEADER SET DOC_STATUS='2' WHERE DOC_ID='" + this.serialNum + "'";
                            if (db.update(sql) <= 0)
                            {
                                NewMessageDialog.showDialog("提示信息", NewMessageDialog.MessageDialogStyle.Affirm, "该预定订单状态修改失败 请稍后再试！");
                                return;
                            }
                            reserveFlag = "yes";
                            string sql2 = "SELECT * FROM RESERVE_ORDER_HEADER WHERE DOC_ID='" + this.serialNum + "' ";
                            List<ReserveOrderHeaderModel> reList = db.getModelList2<ReserveOrderHeaderModel>(sql2);
                            if (reList == null || reList.Count <= 0)
                            {
                                NewMessageDialog.showDialog("提示信息", NewMessageDialog.MessageDialogStyle.Affirm, "该预定订单未查询到！");
                                return;
                            }
                            // The planned pickup date is formatted as yyyy-MM-dd for the receipt.
                            // The reservation flag is also set to "yes".
                            planDate = reList.FirstOrDefault().PLAN_PICKUP_DATE.Value.ToString("yyyy-MM-dd");
                        }
                        //修改对应商品的二维码信息
                        foreach (ReturnItem rItems in returnItemsOutTemp)
                        {
                            // Lines carrying a QR code get that code's record set to status "1".
                            // The result is only logged, so a failed update does not stop the
                            // flow.
                            if (rItems.qrcodeCode!= null && !"".Equals(rItems.qrcodeCode)) {
                                logger.Info("退货退款成功，修改商品二维码信息状态，二维码流水码为：" + rItems.qrcodeCode);
                                QrcodeInfo tempInfo = new QrcodeInfo();
                                tempInfo.status = "1";
                                tempInfo.qrcodeCode = rItems.qrcodeCode;
                                ReturnBaseModel qrcodeResult=DbBLL.updateQrcodeInfo(tempInfo);
                                logger.Info("退货退款成功，修改商品二维码信息状态，修改的结果为："+ qrcodeResult.flag);
                            }
                           
                        }



                        List<OrderItem> ditems = new List<OrderItem>();
                        String Sql2 = "SELECT * FROM ORDER_ITEM WHERE ORDER_ID = '" + serialNum + "'";
                        // Re-reads the sale lines after the save to decide between a partial and a
                        // full return.
                        ditems = db.getModelList<OrderItem>(Sql2);

                        if (ditems == null || ditems.Count <= 0)
                        {
                            NewMessageDialog.showDialog("提示信息", NewMessageDialog.MessageDialogStyle.Affirm, "获取订单明细失败！");
                            return;
                        }
                        payType = null;

                        // An empty paper type defaults to "1". Empty printer name and id default
                        // to "不打印".
                        String printPaperType = string.IsNullOrEmpty(isPrintParameter.printPaperType) ? "1" : isPrintParameter.printPaperType;
                        String scPrintName = string.IsNullOrEmpty(isPrintParameter.scPrintName) ? "不打印" : isPrintParameter.scPrintName;
                        String scPrintId = string.IsNullOrEmpty(isPrintParameter.scPrintId) ? "不打印" : isPrintParameter.scPrintId;
                        string tem = "";
                        foreach (OrderItem oitems in ditems)
                        {
                            // Any line whose quantity exceeds its returned quantity, or has no
                            // returned quantity, makes this a partial return. For example,
                            // quantity 3 with 1 returned qualifies. The branch returns, so the
                            // full-return path below is skipped.
                            if (Convert.ToDecimal(oitems.quantity) > oitems.returnQuantity || oitems.returnQuantity == null)
                            {
                                // Status 2 marks the sale as partly returned, and status 1 below
                                // marks it fully returned. The partial path does not restart the
                                // customer-display timers.
                                updateReturnStatus(serialNum, 2);
                                if (payList.Any(w => w.payMethodTypeId == "CASH"))
                                {
                                    // The cash drawer opens only when a CASH payment line exists.
                                    OpenCashDrawerEx();
                                }
                                // Paper type "2" prints directly on a 58mm printer and otherwise
                                // renders a template through PosPrintTemplate.dll. Types "1" and
                                // "3" print directly. Other values print nothing.
                                if (printPaperType.Equals("2"))
                                {
                                    if (scPrintName.Contains("58mm Series Printer"))
                                    {
                                        // The amount printed is shouldPay negated with two
                                        // decimals, so "25.5" prints as "-25.50".
                                        PosCommons.Print.PrintTicket.returnPrint(partId, returnItemsOutTemp, (Convert.ToDouble(((OutResReturn)reRes).shouldPay) * -1).ToString("F2"), "0.00", label_paid.Text, label1_change.Text, payList, returnId, "13800000000", null, reserveFlag, planDate, serialNum);
                                    }
                                    else
                                    {
                                        // The template text is sent to the template printer only
                                        // when returnPrintTemp returns non-empty text.
                                        tem = PosCommons.Print.PrintTicket.returnPrintTemp(partId, returnItemsOutTemp, (Convert.ToDouble(((OutResReturn)reRes).shouldPay) * -1).ToString("F2"), "0.00", label_paid.Text, label1_change.Text, payList, returnId, "13800000000", null, reserveFlag, planDate);
                                        if (!string.IsNullOrEmpty(tem))
                                        {
                                            DllInvoke.Invoke("PosPrintTemplate.dll", "PosPrintTemplate.Run", "ReturnOrderPrint", new object[] { tem }, out _);
                                        }
                                    }
                                }
                                else if (printPaperType.Equals("1"))
                                {
                                    PosCommons.Print.PrintTicket.returnPrint(partId, returnItemsOutTemp, (Convert.ToDouble(((OutResReturn)reRes).shouldPay) * -1).ToString("F2"), "0.00", label_paid.Text, label1_change.Text, payList, returnId, "13800000000", null, reserveFlag, planDate, serialNum);
                                }
                                else if (printPaperType.Equals("3"))
                                {
                                    PosCommons.Print.PrintTicket.returnPrint(partId, returnItemsOutTemp, (Convert.ToDouble(((OutResReturn)reRes).shouldPay) * -1).ToString("F2"), "0.00", label_paid.Text, label1_change.Text, payList, returnId, "13800000000", null, reserveFlag, planDate, serialNum);
                                }
                                object closeForm;//返回的object无用
                                // Hands control back to Return.dll, passing reRes.home. The out
                                // value is discarded.
                                DllInvoke.Invoke("Return.dll", "Return.Run", "paymentToReturn", new object[] { ((OutResReturn)reRes).home }, out closeForm);//返回Return DLL程序集，closeForm 方法只为关闭面板
                                // The form closes only after printing and the hand-back, and
                                // FlushMemory runs after Close.
                                this.Close();
                                FlushMemory();

                                return;
                            }
                        }

                        // Reached only when every sale line is fully returned.
                        updateReturnStatus(serialNum, 1);//修改订单是否退单状态
                        //打开客显 第二页
                        EnglishCustomerScreen.getInstance().timer1.Enabled = true;
                        // Enabling both timers restarts the customer displays after the summary
                        // shown earlier.
                        CustomerScreen.getInstance().timer1.Enabled = true;

                        //弹出钱箱 start
                        List<PayItem> cashPayList = payList.Where(w => w.payMethodTypeId == "CASH").ToList();
                        // Same cash-drawer rule as the partial path.
                        if (cashPayList != null && cashPayList.Count > 0)
                        {
                            OpenCashDrawerEx();
                        }
                        //弹出钱箱 end

                        if (printPaperType.Equals("2"))
                        {
                            // Same printer selection as the partial path.
                            if (scPrintName.Contains("58mm Series Printer"))
                            {
                                PosCommons.Print.PrintTicket.returnPrint(partId, returnItemsOutTemp, (Convert.ToDouble(((OutResReturn)reRes).shouldPay) * -1).ToString("F2"), "0.00", label_paid.Text, label1_change.Text, payList, returnId, "13800000000", null, reserveFlag, planDate, serialNum);
                            }
                            else
                            {
                                tem = PosCommons.Print.PrintTicket.returnPrintTemp(partId, returnItemsOutTemp, (Convert.ToDouble(((OutResReturn)reRes).shouldPay) * -1).ToString("F2"), "0.00", label_paid.Text, label1_change.Text, payList, returnId, "13800000000", null, reserveFlag, planDate);
                                if (!string.IsNullOrEmpty(tem))
                                {
                                    DllInvoke.Invoke("PosPrintTemplate.dll", "PosPrintTemplate.Run", "ReturnOrderPrint", new object[] { tem }, out _);
                                }
                            }
                        }
                        else if (printPaperType.Equals("1"))
                        {
                            PosCommons.Print.PrintTicket.returnPrint(partId, returnItemsOutTemp, (Convert.ToDouble(((OutResReturn)reRes).shouldPay) * -1).ToString("F2"), "0.00", label_paid.Text, label1_change.Text, payList, returnId, "13800000000", null, reserveFlag, planDate, serialNum);
                        }
                        else if (printPaperType.Equals("3"))
                        {
                            PosCommons.Print.PrintTicket.returnPrint(partId, returnItemsOutTemp, (Convert.ToDouble(((OutResReturn)reRes).shouldPay) * -1).ToString("F2"), "0.00", label_paid.Text, label1_change.Text, payList, returnId, "13800000000", null, reserveFlag, planDate, serialNum);
                        }

                        object closeFrom;//返回的object无用
                        // Same hand-back and close sequence as the partial path.
                        DllInvoke.Invoke("Return.dll", "Return.Run", "paymentToReturn", new object[] { ((OutResReturn)reRes).home }, out closeFrom);//返回Return DLL程序集，closeFrom 方法只为关闭面板
                        this.Close();
                        FlushMemory();
                    }
                    else
                    {
                        // The save failed. No printing or status change follows, and the message
                        // from ReturnDataInsert is shown.
                        NewMessageDialog.showDialog("提示信息", NewMessageDialog.MessageDialogStyle.Affirm, baseModel.msg);
                        return;
                    }
                    #endregion
                }
                catch (Exception ex)
                {
                    // Shows the full exception text and leaves the form open.
                    MessageBox.Show(ex.ToString());
                }
                #endregion
            }
            catch (Exception ex)
            {
                // Logs the message and inner exception, then shows a tips dialog.
                logger.Error("Pay confirmBtn_Click:" + ex.Message + "获取导致当前异常的示例：" + ex.InnerException);
                TipsDialog.show("提示信息","确定收款异常，请再试一次，如若依旧不行，请联系管理员！");
                // Sets the tips dialog's second count to 3 and then enables its timer.
                TipsDialog.second = 3;
                TipsDialog.dialog.timer1.Enabled = true;
            }
        }
    }
}
