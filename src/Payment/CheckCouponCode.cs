/*
 * Collects a voucher code, typed on the on-screen keypad or the text box, and checks it against a
 * remote voucher service chosen by payMethod.payMethodTypeId. It works in either sale or return
 * mode, and the constructors decide which by setting pay or returnsPay together with payMethod. OK
 * or Enter runs simpleButtonOK_Click, which sends a request to an address built from the
 * MTCOUPON_URL system parameter. If the reply text contains the network-error marker, it retries
 * once against the backup address from getNetwork. The reply is kept in the shared result field
 * and handed to one of the get*Coupn helpers, which report errors through the shared dialog field.
 * On success a helper fills payMethod with a locked amount, the code and a CouponInfo, shows
 * payMethod modally, and then closes this form.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Linq;
using System.Text;
using System.Windows.Forms;
using DevExpress.XtraEditors;
using PosCommons.NetWork;
using PosCommons.UI;
using PosCommons.CommonMethod;
using PosCommons.Model;
using PosCommons.Database;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using PosCommons.Model.UserModel;
using PosCommons.Model.ProductModel;
using payment.BLL;

using NLog;

namespace payment
{
    public partial class CheckCouponCode : Form
    {
        /// <summary>
        /// Sale window that owns this check. Its label4.Text is read as the dish total, orderId as
        /// the sale order id, and payType to choose between redeem and revoke. Only the sale-mode
        /// constructors set it; it stays null in return mode, so sale-mode code must not run then.
        /// </summary>
        public Pay pay;

        /// <summary>
        /// Return window that owns this check. Only the return-mode constructors set it. Its
        /// serialNum becomes the refund outBizNo, and it is passed as the owner when payMethod is
        /// shown for a refund.
        /// </summary>
        public ReturnsPay returnsPay;

        /// <summary>
        /// Payment-step form that receives the checked voucher. Its payMethodTypeId picks the
        /// branch in both Load and OK, so every constructor except the parameterless one must
        /// supply it before the form is shown.
        /// </summary>
        public PayMethod payMethod;

        /// <summary>
        /// One message dialog reused across a check. Each branch assigns it from
        /// ChangeDialog.GetChangeDialog before calling a helper, because the helpers write into it
        /// without assigning it themselves.
        /// </summary>
        ChangeDialog dialog = null;
        #region 参数配置
        private Logger logger = LogManager.GetCurrentClassLogger();
        /// <summary>
        /// Raw reply text of the latest HTTP call. getAlipayCoupn and getMTCoupn parse this field
        /// instead of taking a parameter, so it must be assigned just before either is called.
        /// </summary>
        public string result = "";
        /// <summary>
        /// Set to "neterror" only when both the primary and the backup reply contain the
        /// network-error marker.
        /// </summary>
        private string resultCoupon = string.Empty;
        /// <summary>
        /// Products whose productId values are sent in the DYLK_PAY consume request. Only the
        /// three-argument sale constructor fills it; otherwise it is empty and the request carries
        /// "products":[].
        /// </summary>
        private List<SaleItem> saleItemsList = new List<SaleItem>();
        /// <summary>
        /// Code given by the four-argument constructors. It is also written into the text box as
        /// the starting input.
        /// </summary>
        public string couponId = "";
        /// <summary>
        /// The exact text "退 货", space included, marks return mode. Only the ReturnsPay
        /// constructors set it, and OK and Load compare against the same literal. It is separate
        /// from pay.payType, which also steers the sale path.
        /// </summary>
        public string payType = "";
        #endregion

        /// <summary>
        /// Builds only the controls. pay, returnsPay and payMethod stay null, so Load would fail on
        /// payMethod unless the caller sets the public fields first.
        /// </summary>
        public CheckCouponCode()
        {
            InitializeComponent();
        }

        /// <summary>
        /// Sale mode: payType stays empty, so OK and Load take the sale branches and read pay.
        /// </summary>
        public CheckCouponCode(Pay payWin, PayMethod payMethodWin)
        {
            InitializeComponent();
            pay = payWin;
            payMethod = payMethodWin;
        }

        /// <summary>
        /// Return mode. Setting payType to the return literal sends OK and Load down the refund
        /// branches, which read returnsPay and not pay.
        /// </summary>
        public CheckCouponCode(ReturnsPay returnPayWin, PayMethod payMethodWin)
        {
            InitializeComponent();
            returnsPay = returnPayWin;
            payMethod = payMethodWin;
            payType = "退 货";
        }

        /// <summary>
        /// Sale mode with the items whose product ids are sent when a DYLK_PAY code is consumed.
        /// </summary>
        public CheckCouponCode(Pay payWin, PayMethod payMethodWin, List<SaleItem> saleItems)
        {
            InitializeComponent();
            pay = payWin;
            payMethod = payMethodWin;
            saleItemsList = saleItems;
        }


        /// <summary>
        /// Sale mode with a code already entered. The text box is written after
        /// InitializeComponent, because that call resets EditValue to "".
        /// </summary>
        public CheckCouponCode(Pay payWin, PayMethod payMethodWin,string couponId, string couponName)
        {
            InitializeComponent();
            pay = payWin;
            payMethod = payMethodWin;
            this.couponId = couponId;
            textEdit_couponCode.Text = this.couponId;
        }

        /// <summary>
        /// Return mode with a code already entered, written after InitializeComponent so it is not
        /// reset.
        /// </summary>
        public CheckCouponCode(ReturnsPay returnPayWin, PayMethod payMethodWin, string couponId, string couponName)
        {
            InitializeComponent();
            returnsPay = returnPayWin;
            payMethod = payMethodWin;
            this.couponId = couponId;
            textEdit_couponCode.Text = this.couponId;
            payType = "退 货";
        }

        /// <summary>
        /// Main check, also called by the Enter key with null arguments, which it never reads.
        /// Return mode handles DYLK_PAY and ALIPAY_PAY. Sale mode handles DYLK_PAY, MEITUAN_PAY and
        /// ALIPAY_PAY only while pay.payType is null or empty. Any other combination does nothing
        /// and leaves the form open.
        /// </summary>
        private void simpleButtonOK_Click(object sender, EventArgs e)
        {
            // Every failure inside, such as a reply that is not a JSON object, a missing key or a
            // null owner window, ends in the catch below. The user then sees no message.
            try
            {
                // Return mode, recognised by exact equality with the literal set in the ReturnsPay
                // constructors.
                if (payType == "退 货")
                {
                    // An empty type id skips all return handling, and the click has no effect.
                    if (!string.IsNullOrEmpty(payMethod.payMethodTypeId))
                    {
                        //退货校验抖音券码
                        if (payMethod.payMethodTypeId == "DYLK_PAY")
                        {
                            // An empty code stops here with a prompt, before any request or dialog
                            // setup.
                            if (string.IsNullOrEmpty(textEdit_couponCode.Text))
                            {
                                NewMessageDialog.showDialog("提示信息", "请输入正确的抖音来客券码!");
                                return;
                            }
                            else
                            {
                                // Prepares the waiting dialog but does not show it. The confirm
                                // button stays disabled until a result branch re-enables it and
                                // calls ShowDialog.
                                dialog = ChangeDialog.GetChangeDialog();
                                dialog.title.Text = "提示信息";
                                dialog.message.Text = "正在查询可用优惠券和余额信息";
                                dialog.dialogImg.Image = System.Drawing.SystemIcons.Information.ToBitmap();
                                ChangeDialog.second = 3;
                                ChangeDialog.dialog.timer1.Enabled = true;
                                dialog.confirmBtn.Enabled = false;
                                dialog.StartPosition = FormStartPosition.CenterParent;

                                // Body for the cancel call, for example
                                // {"code":"123456","storeId":"S01"}, built from the text box and
                                // UserLoginModel.PRODUCT_STORE_ID.
                                string param = "{\"code\":\"" + textEdit_couponCode.Text + "\",\"storeId\":\"" + UserLoginModel.PRODUCT_STORE_ID + "\"}";

                                // The path is appended with no separator, so the MTCOUPON_URL
                                // value must end with a slash.
                                string url = SystemCommon.getStringSystemParam("MTCOUPON_URL") + "mark/api/coupon/douyin/cancel";

                                // Primary attempt through RestClient.DYPost. The reply goes into
                                // the shared result field and the log.
                                result = RestClient.DYPost(url, param);
                                logger.Info("DYLK_PAY 支付方式撤销接口返回 " + result);

                                // Parsed before the network check, so the reply must be a JSON
                                // object even when it reports a network failure, or the cast
                                // throws into the catch.
                                var Jresult = (JObject)JsonConvert.DeserializeObject(result);

                                // Failure is detected by the substring "网络异常" in the reply text.
                                // On a match, one retry goes to the backup address through
                                // RestClient.post.
                                if (result.Contains("网络异常"))
                                {
                                    //重写支付提交地址
                                    const string network = "MTCOUPON_URL";
                                    // Backup base address from the REGEXP_STR column of the
                                    // MTCOUPON_URL row. An empty value leaves only the relative
                                    // path.
                                    string  network_url = getNetwork(network);
                                    result = RestClient.post(network_url+ "mark/api/coupon/douyin/cancel", param);
                                    logger.Info("DYLK_PAY 第二次支付方式撤销接口返回 " + result);
                                    if ( result.Contains("网络异常"))
                                    {
                                        // Both attempts failed. Only the flag is set: no message
                                        // is shown and the form stays open for another try.
                                        resultCoupon = "neterror";
                                    }
                                    else
                                    {
                                        Jresult = (JObject)JsonConvert.DeserializeObject(result);
                                        // A backup reply is judged by the same helper as a primary
                                        // reply.
                                        getDYRevokeCoupn(Jresult);
                                    }

                                }
                                else
                                {
                                    // getDYRevokeCoupn needs both code "0" and a success message
                                    // before it looks up the local payment.
                                    getDYRevokeCoupn(Jresult);
                                }

                                
                            }
                        }


                        //退货校验支付宝团购券
                        if (payMethod.payMethodTypeId == "ALIPAY_PAY")
                        {
                            // An empty ALIPAY_PAY code stops with a prompt before the local
                            // lookup.
                            if (string.IsNullOrEmpty(textEdit_couponCode.Text))
                            {
                                NewMessageDialog.showDialog("提示信息", "请输入正确的支付宝团购券券码!");
                                return;
                            }
                            else
                            {
                                
                                // Waiting dialog set up as in the DYLK_PAY branch; it is shown
                                // only by an outcome branch below.
                                dialog = ChangeDialog.GetChangeDialog();
                                dialog.title.Text = "提示信息";
                                dialog.message.Text = "正在查询可用优惠券和余额信息";
                                dialog.dialogImg.Image = System.Drawing.SystemIcons.Information.ToBitmap();
                                ChangeDialog.second = 3;
                                ChangeDialog.dialog.timer1.Enabled = true;
                                dialog.confirmBtn.Enabled = false;
                                dialog.StartPosition = FormStartPosition.CenterParent;

                                //先获取当日营业日期
                                string posting_date = getPosingDate();

                               // Finds payment rows whose EXT_PAYMENT_ID equals the entered code,
                               // on orders of this store and posting date whose
                               // RETURN_APPLY_STATUS is not '1'. Doubling single quotes keeps the
                               // code inside its SQL literal. The date is inserted as
                               // DateTime.ToString text, so it must match the stored POSTING_DATE
                               // format.
                               string sql = "select  oh.ORDER_ID,oh.PRODUCT_STORE_ID,oh.POSTING_DATE," +
                                            "oh.RETURN_APPLY_STATUS,p.PAYMENT_ID ,p.EXT_PAYMENT_ID," +
                                            "p.PAY_NOTE,p.PAYMENT_METHOD_TYPE_ID,p.MAX_AMOUNT,p.SHOULD_AMOUNT," +
                                            "p.USER_LOGIN_ID,p.SYS_TRANSACTION_ID" +
                                            " from ORDER_HEADER oh" +
                                            " LEFT JOIN PAYMENT p on p.ORDER_ID = oh.ORDER_ID WHERE p.EXT_PAYMENT_ID " +
                                            "= '"+ textEdit_couponCode.Text.Replace("'", "''") + "' and oh.RETURN_APPLY_STATUS not in('1')  " +
                                            "and oh.POSTING_DATE = '"+ posting_date + "' and oh.PRODUCT_STORE_ID='" + UserLoginModel.PRODUCT_STORE_ID + "' ";

                                DataBase dataBase = new DataBase();
                                // Each row comes back as a column-name dictionary, and the checks
                                // below test its values against null.
                                var result_list = dataBase.getDictionaryList(sql);
                                // These locals are filled from the rows and become the refund
                                // request fields and the locked amount.
                                string user_login_id = "";
                                string out_biz_no = "";
                                string exter_no = "";
                                string max_amount = "";

                                // No row means the code has no refundable redemption today,
                                // handled in the else branch.
                                if (result_list.Count > 0)
                                {
                                    // Each row overwrites the locals, so with several matches the
                                    // last row supplies the user, code and amount. A null user or
                                    // payment id on any row stops the refund.
                                    foreach (var dict1 in result_list)
                                    {
                                        // A payment without USER_LOGIN_ID cannot be reversed
                                        // remotely, so the operator is told to refund in cash
                                        // ("请使用现金退款").
                                        if (dict1["USER_LOGIN_ID"] == null)
                                        {
                                            dialog.title.Text = "提示信息";
                                            dialog.message.Text = "请使用现金退款！";
                                            dialog.dialogImg.Image = System.Drawing.SystemIcons.Information.ToBitmap();
                                            dialog.confirmBtn.Enabled = true;
                                            ChangeDialog.second = 3;
                                            ChangeDialog.dialog.timer1.Enabled = true;
                                            dialog.StartPosition = FormStartPosition.CenterParent;
                                            textEdit_couponCode.Text = "";
                                            // ShowDialog is modal, and the return leaves this form
                                            // open with the text box cleared for a new scan.
                                            dialog.ShowDialog();
                                            return;
                                        }
                                        else
                                        {
                                            user_login_id = dict1["USER_LOGIN_ID"].ToString();
                                            // outBizNo comes from the return window's serialNum,
                                            // not from the stored row.
                                            out_biz_no = returnsPay.serialNum;
                                        }
                                        
                                        // Without EXT_PAYMENT_ID there is no voucher number to
                                        // send, so the same cash-refund message is shown.
                                        if (dict1["EXT_PAYMENT_ID"] == null)
                                        {
                                            dialog.title.Text = "提示信息";
                                            dialog.message.Text = "请使用现金退款！";
                                            dialog.dialogImg.Image = System.Drawing.SystemIcons.Information.ToBitmap();
                                            dialog.confirmBtn.Enabled = true;
                                            ChangeDialog.second = 3;
                                            ChangeDialog.dialog.timer1.Enabled = true;
                                            dialog.StartPosition = FormStartPosition.CenterParent;
                                            textEdit_couponCode.Text = "";
                                            dialog.ShowDialog();
                                            return;
                                        }
                                        else
                                        {
                                            exter_no = dict1["EXT_PAYMENT_ID"].ToString();
                                            // MAX_AMOUNT becomes two-decimal text, for example
                                            // 12.5 becomes "12.50". Convert.ToDecimal uses the
                                            // current culture, and a null MAX_AMOUNT throws into
                                            // the catch.
                                            max_amount = Convert.ToDecimal(dict1["MAX_AMOUNT"].ToString()).ToString("F2");
                                        }
                                        
                                    }
                                    
                                } 
                                else
                                {
                                    // No matching row today: the operator is asked to confirm the
                                    // code.
                                    dialog.title.Text = "提示信息";
                                    dialog.message.Text = "未找到当前券码核销记录，请确认券码正确性！";
                                    dialog.dialogImg.Image = System.Drawing.SystemIcons.Information.ToBitmap();
                                    dialog.confirmBtn.Enabled = true;
                                    ChangeDialog.second = 3;
                                    ChangeDialog.dialog.timer1.Enabled = true;
                                    dialog.StartPosition = FormStartPosition.CenterParent;
                                    textEdit_couponCode.Text = "";
                                    dialog.ShowDialog();
                                    return;
                                }

                                // Builds
                                // {"brandCode":…,"refundModel":{"userId":…,"outBizNo":…,"useOrderNoList":[code]}}.
                                // The list holds exactly one voucher number.
                                var refundModel = new JObject();
                                var useOrderNoList = new JArray();
                                useOrderNoList.Add(exter_no);
                                refundModel.Add("userId", user_login_id);
                                refundModel.Add("outBizNo", out_biz_no);
                                refundModel.Add("useOrderNoList", useOrderNoList);
                                var reqParam = new JObject();
                                reqParam.Add("brandCode", SystemCommon.flCode);
                                reqParam.Add("refundModel", refundModel);
                                // Formatting.None gives compact single-line JSON for the request
                                // body.
                                string param = reqParam.ToString(Newtonsoft.Json.Formatting.None);
                                // Same base parameter as the other calls, with the
                                // certificationRefund path appended.
                                string url = SystemCommon.getStringSystemParam("MTCOUPON_URL") + "mark/alipayTG/certificationRefund";
                                result = RestClient.DYPost(url, param);
                                logger.Debug("ALIPAY_PAY 支付方式撤销接口返回 " + result);
                                // Parsed before the network check, so a non-object reply throws
                                // into the catch.
                                var Jresult = (JObject)JsonConvert.DeserializeObject(result);
                                // Same one-retry scheme as the DYLK_PAY branch, using
                                // RestClient.post to the backup address.
                                if (result.Contains("网络异常"))
                                {
                                    //重写支付提交地址
                                    const string network = "MTCOUPON_URL";
                                    string network_url = getNetwork(network);
                                    result = RestClient.post(network_url + "mark/alipayTG/certificationRefund", param);
                                    logger.Debug("ALIPAY_PAY 第二次支付方式撤销接口返回 " + result);
                                    // Unlike the DYLK_PAY branch, a double network failure here
                                    // tells the operator to scan again.
                                    if (result.Contains("网络异常"))
                                    {
                                        resultCoupon = "neterror";
                                        dialog.title.Text = "提示信息";
                                        dialog.message.Text = "网络异常，请重新扫码！";
                                        dialog.dialogImg.Image = System.Drawing.SystemIcons.Information.ToBitmap();
                                        dialog.confirmBtn.Enabled = true;
                                        ChangeDialog.second = 3;
                                        ChangeDialog.dialog.timer1.Enabled = true;
                                        dialog.StartPosition = FormStartPosition.CenterParent;
                                        textEdit_couponCode.Text = "";
                                        dialog.ShowDialog();
                                        return;

                                    }
                                    else
                                    {
                                        // On the backup address, the reply must report a
                                        // successful reversal before the payment step opens.
                                        Jresult = (JObject)JsonConvert.DeserializeObject(result);
                                        // The null-conditional chain gives null instead of
                                        // throwing when code is not "200" or data or the list is
                                        // missing. For example {"code":"500"} leads to the failure
                                        // message below.
                                        var reverseList = Jresult?["code"]?.ToString() == "200" ? (Jresult["data"] as JObject)?["certificateReverseResultList"] as JArray : null;
                                        // Only the last list entry's result is tested; an empty
                                        // list counts as failure.
                                        if (reverseList == null || reverseList.Count == 0 || !(reverseList.Last["result"]?.ToString() ?? "").Contains("SUCCESS"))
                                        {
                                            dialog.title.Text = "提示信息";
                                            dialog.dialogImg.Image = System.Drawing.SystemIcons.Information.ToBitmap();
                                            dialog.message.Text = "撤销券码失败，请重新扫码！";
                                            dialog.confirmBtn.Enabled = true;
                                            ChangeDialog.second = 3;
                                            ChangeDialog.dialog.timer1.Enabled = true;
                                            dialog.StartPosition = FormStartPosition.CenterParent;
                                            textEdit_couponCode.Text = "";
                                            dialog.ShowDialog();
                                            return;
                                        }
                                        // Refund accepted. payMethod gets the voucher number, the
                                        // return serial, the stored MAX_AMOUNT locked in its box
                                        // and an empty CouponInfo. It is shown over returnsPay,
                                        // and this form closes after it returns.
                                        CouponInfo couponInfo = new CouponInfo();
                                        payMethod.couponCode = exter_no;
                                        payMethod.saleOrderId = out_biz_no;
                                        payMethod.textBox_payAmount.Text = max_amount;
                                        payMethod.textBox_payAmount.Enabled = false;
                                        payMethod.couponInfo = couponInfo;
                                        payMethod.ShowDialog(returnsPay);
                                        Close();
                                    }

                                }
                                else
                                {
                                    // The primary reply is read with plain indexers, so a missing
                                    // code, data or list key throws into the catch instead of
                                    // showing a message.
                                    if (Jresult["code"].ToString() == "200")
                                    {
                                        // The list is turned back into text and parsed again into
                                        // a token list.
                                        string result0 = Jresult["data"]["certificateReverseResultList"].ToString();
                                        List<JToken> jArray = JToken.Parse(result0).ToList();
                                        string result1 = "";
                                        string result2 = "";
                                        if (jArray.Count > 0)
                                        {
                                            // Each pass overwrites result1 and result2, so only
                                            // the last entry decides. For example
                                            // [{"result":"SUCCESS"},{"result":"FAIL","msg":"x"}]
                                            // ends with the message "x".
                                            for (int i = 0; i < jArray.Count(); i++)
                                            {
                                                result1 = jArray[i]["result"].ToString();
                                                result2 = jArray[i]["msg"].ToString();
                                            }

                                            // The test is a substring match, so any result text
                                            // containing SUCCESS passes.
                                            if (result1.Contains("SUCCESS"))
                                            {
                                                
                                                // Same hand-off as the backup path: stored amount
                                                // locked, the return serial as order id, and
                                                // payMethod shown over returnsPay before this form
                                                // closes.
                                                CouponInfo couponInfo = new CouponInfo();
                                                payMethod.couponCode = exter_no;
                                                payMethod.saleOrderId = out_biz_no;
                                                payMethod.textBox_payAmount.Text = max_amount;
                                                payMethod.textBox_payAmount.Enabled = false;
                                                payMethod.couponInfo = couponInfo;
                                                payMethod.ShowDialog(returnsPay);
                                                Close();

                                            }
                                            else
                                            {
                                                dialog.title.Text = "提示信息";
                                                dialog.dialogImg.Image = System.Drawing.SystemIcons.Information.ToBitmap();
                                                // Shows the service's msg for the last entry.
                                                dialog.message.Text = result2.ToString();
                                                dialog.confirmBtn.Enabled = true;
                                                ChangeDialog.second = 3;
                                                ChangeDialog.dialog.timer1.Enabled = true;
                                                dialog.StartPosition = FormStartPosition.CenterParent;
                                                textEdit_couponCode.Text = "";
                                                dialog.ShowDialog();
                                                return;

                                            }

                                        }
                                        else
                                        {
                                            // A 200 reply with an empty list is treated as a
                                            // failed reversal.
                                            dialog.title.Text = "提示信息";
                                            dialog.dialogImg.Image = System.Drawing.SystemIcons.Information.ToBitmap();
                                            dialog.message.Text = "撤销券码失败，请重新扫码！";
                                            dialog.confirmBtn.Enabled = true;
                                            ChangeDialog.second = 3;
                                            ChangeDialog.dialog.timer1.Enabled = true;
                                            dialog.StartPosition = FormStartPosition.CenterParent;
                                            textEdit_couponCode.Text = "";
                                            dialog.ShowDialog();
                                            return;

                                        }

                                    }
                                    else
                                    {
                                        // Any code other than "200" shows data.subMsg, which must
                                        // exist or the catch only logs.
                                        dialog.title.Text = "提示信息";
                                        dialog.dialogImg.Image = System.Drawing.SystemIcons.Information.ToBitmap();
                                        dialog.message.Text = Jresult["data"]["subMsg"].ToString();
                                        dialog.confirmBtn.Enabled = true;
                                        ChangeDialog.second = 3;
                                        ChangeDialog.dialog.timer1.Enabled = true;
                                        dialog.StartPosition = FormStartPosition.CenterParent;
                                        textEdit_couponCode.Text = "";
                                        dialog.ShowDialog();
                                        return;

                                    }
                                }

                            }
                        }
                        

                    }
                }
                else
                {
                    // Sale path runs only while pay.payType is null or empty. Load shows a revoke
                    // caption when pay.payType is not null, yet OK does nothing in that state.
                    if (!string.IsNullOrEmpty(payMethod.payMethodTypeId) && string.IsNullOrEmpty(pay.payType))
                    {
                        //抖音 验券接口
                        if (payMethod.payMethodTypeId == "DYLK_PAY")
                        {
                            // An empty DYLK_PAY code stops with a prompt before any request.
                            if (string.IsNullOrEmpty(textEdit_couponCode.Text))
                            {
                                NewMessageDialog.showDialog("提示信息", "请输入正确的抖音来客券码!");
                                return;
                            }
                            else
                            {
                                // A dialog left from an earlier attempt is closed first, so only
                                // one instance is in use.
                                if (dialog != null && !dialog.IsDisposed)
                                {
                                    dialog.Close();
                                }
                                dialog = ChangeDialog.GetChangeDialog();
                                dialog.title.Text = "提示信息";
                                dialog.message.Text = "正在查询可用优惠券和余额信息";
                                dialog.dialogImg.Image = System.Drawing.SystemIcons.Information.ToBitmap();
                                ChangeDialog.second = 3;
                                ChangeDialog.dialog.timer1.Enabled = true;
                                dialog.confirmBtn.Enabled = false;
                                dialog.StartPosition = FormStartPosition.CenterParent;
                                StringBuilder sb1 = new StringBuilder();
                                // Body {"shortUrl":code,"storeId":…,"products":[…]}, with the
                                // products filled by the loop below.
                                sb1.Append("{\"shortUrl\":\"" + textEdit_couponCode.Text + "\",\"storeId\":\"" + UserLoginModel.PRODUCT_STORE_ID + "\",\"products\":[");
                                // Each product id is quoted and followed by a comma. Ids "A" and
                                // "B" give "A","B", and the trim below drops the last comma.
                                for (int i = 0; i < saleItemsList.Count; i++)
                                {
                                    sb1.Append("\"" + saleItemsList[i].productId + "\",");
                                }
                                // With no items the text ends in "[" and gets "]}", giving an
                                // empty array; with items "A","B" it gives "A","B"]}.
                                string saleitemsString = sb1.ToString().TrimEnd(',') + "]}";

                                // Consume endpoint under the same MTCOUPON_URL base as the other
                                // calls.
                                string url = SystemCommon.getStringSystemParam("MTCOUPON_URL") + "mark/api/coupon/douyin/consume";

                                result = RestClient.DYPost(url, saleitemsString);
                                logger.Info("DYLK_PAY 支付方式验证核销接口返回 " + result);

                                // Parsed before the network check, so the reply must be a JSON
                                // object in every case.
                                var Jresult = (JObject)JsonConvert.DeserializeObject(result);

                                // One retry against the backup address when the reply contains the
                                // network-error marker.
                                if (result.Contains("网络异常"))
                                {
                                    //重写支付提交地址
                                    const string network = "MTCOUPON_URL";
                                    string network_url = getNetwork(network);
                                    result = RestClient.post(network_url + "mark/api/coupon/douyin/consume", saleitemsString);
                                    logger.Info("DYLK_PAY 第二次支付方式验证核销接口返回 " + result);
                                    if (result.Contains("网络异常"))
                                    {
                                        // Double failure sets the flag only, with no message
                                        // shown.
                                        resultCoupon = "neterror";
                                    }
                                    else
                                    {
                                        Jresult = (JObject)JsonConvert.DeserializeObject(result);
                                        // getDYCoupn reads the parsed reply plus pay and
                                        // payMethod.
                                        getDYCoupn(Jresult);
                                    }

                                }
                                else
                                {
                                    getDYCoupn(Jresult);
                                }
                            }
                        }
                       

                        ///美团团购券
                        else if (payMethod.payMethodTypeId == "MEITUAN_PAY")
                        {
                            // MEITUAN_PAY needs exactly 12 characters, so an 11- or 13-character
                            // entry is rejected before any request.
                            if (string.IsNullOrEmpty(textEdit_couponCode.Text) || textEdit_couponCode.Text.Length != 12)
                            {
                                NewMessageDialog.showDialog("提示信息", "请输入12位数的券码!");
                                return;
                            }
                            else
                            {
                                if (dialog != null && !dialog.IsDisposed)
                                {
                                    dialog.Close();
                                }
                                dialog = ChangeDialog.GetChangeDialog();
                                dialog.title.Text = "提示信息";
                                dialog.message.Text = "正在查询可用优惠券和余额信息";
                                dialog.dialogImg.Image = System.Drawing.SystemIcons.Information.ToBitmap();
                                ChangeDialog.second = 3;
                                ChangeDialog.dialog.timer1.Enabled = true;
                                dialog.confirmBtn.Enabled = false;
                                dialog.StartPosition = FormStartPosition.CenterParent;

                                // Body carries the code as couponCode and the store id as ePoiId.
                                string param = "{\"couponCode\":\"" + textEdit_couponCode.Text + "\",\"ePoiId\":\"" + UserLoginModel.PRODUCT_STORE_ID + "\"}";

                                string url = SystemCommon.getStringSystemParam("MTCOUPON_URL") + "mark/tuangou/coupon/couponPrepare";

                                // The primary MEITUAN_PAY attempt uses RestClient.post and is not
                                // logged, unlike the other branches.
                                result = RestClient.post(url, param);

                                if (result.Contains("网络异常"))
                                {
                                    //重写支付提交地址
                                    const string network = "MTCOUPON_URL";
                                    string network_url = getNetwork(network);
                                    result = RestClient.post(network_url + "mark/tuangou/coupon/couponPrepare", param);
                                    if (result.Contains("网络异常"))
                                    {
                                        resultCoupon = "neterror";
                                    }
                                    else
                                    {
                                        // getMTCoupn parses the result field just assigned by the
                                        // backup call.
                                        getMTCoupn();
                                    }

                                }
                                else
                                {
                                    // getMTCoupn parses the primary reply held in result.
                                    getMTCoupn();
                                }

                                
                            }
                        }

                        ///支付宝团购券
                        else if (payMethod.payMethodTypeId == "ALIPAY_PAY")
                        {
                            // The ALIPAY_PAY sale branch has no empty-code check; the service's
                            // reply decides, and getAlipayCoupn reports a reply without code as an
                            // invalid code.
                            dialog = ChangeDialog.GetChangeDialog();
                            dialog.title.Text = "提示信息";
                            dialog.message.Text = "正在查询可用优惠券和余额信息";
                            dialog.dialogImg.Image = System.Drawing.SystemIcons.Information.ToBitmap();
                            ChangeDialog.second = 3;
                            ChangeDialog.dialog.timer1.Enabled = true;
                            dialog.confirmBtn.Enabled = false;
                            dialog.StartPosition = FormStartPosition.CenterParent;

                            // Prepare endpoint under the MTCOUPON_URL base.
                            string url = SystemCommon.getStringSystemParam("MTCOUPON_URL") + "mark/alipayTG/certificationPrepareuses";

                            // The scanned text is sent as encryptedData, with SystemCommon.flCode
                            // as brandCode.
                            string post_data = "{\"encryptedData\":\"" + textEdit_couponCode.Text + "\",\"brandCode\":\"" + SystemCommon.flCode + "\"}";

                            // This branch posts through RestClient.AlipayPostRequest and keeps the
                            // reply in result for getAlipayCoupn.
                            result = RestClient.AlipayPostRequest(url, post_data);

                            logger.Debug("ALIPAY_PAY 团购券验券接口返回 " + result);


                            if (result.Contains("网络异常"))
                            {
                                //重写支付提交地址
                                const string network = "MTCOUPON_URL";
                                // The backup base comes from getNetwork, and the body is rebuilt
                                // from the same text box and brand code.
                                string network_url = getNetwork(network);
                                network_url += "mark/alipayTG/certificationPrepareuse?encryptedData";
                                string post_data1 = "{\"encryptedData\":\"" + textEdit_couponCode.Text + "\",\"brandCode\":\"" + SystemCommon.flCode + "\"}";
                                result = RestClient.AlipayPostRequest(network_url, post_data1);
                                if (result.Contains("网络异常"))
                                {
                                    // Double failure sets only the flag, with no message.
                                    resultCoupon = "neterror";
                                }
                                else
                                {
                                    getAlipayCoupn();
                                }

                            }
                            else
                            {
                                // getAlipayCoupn parses the result field itself.
                                getAlipayCoupn();
                            }


                        }

                       

                    }

                }

            }
            catch (Exception ex)
            {
                // The log line holds the message and the inner exception text, and the form stays
                // open.
                logger.Error("CheckCouponCode simpleButtonOK_Click:" + ex.Message + "获取导致当前异常的示例：" + ex.InnerException?.ToString());
            }

        }

        #region 支付宝团购券 最新版接口
        /// <summary>
        /// Judges the ALIPAY_PAY prepare reply in result. No code reads as an invalid code, "200"
        /// with an empty certificate list reads as already used, and "500" and other codes show
        /// data.subMsg. On success it fills a CouponInfo, asks for confirmation when the voucher
        /// exceeds the dish total, hands the voucher to payMethod over pay and closes.
        /// </summary>
        public void getAlipayCoupn()
        {
            try
            {
                CouponInfo couponInfo = new CouponInfo();
                // The cast needs a JSON object. A reply of other text throws here and is only
                // logged.
                var result_JObject = (JObject)JsonConvert.DeserializeObject(result);

                if (result_JObject != null)
                {
                    // A reply without a code key is reported as an invalid code ("请输入12位的有效券码")
                    // and the text box is cleared.
                    if (result_JObject["code"] == null)
                    {
                        dialog.title.Text = "提示信息";
                        dialog.message.Text = "请输入12位的有效券码！";
                        dialog.dialogImg.Image = System.Drawing.SystemIcons.Information.ToBitmap();
                        dialog.confirmBtn.Enabled = true;
                        textEdit_couponCode.Text = "";
                        ChangeDialog.second = 3;
                        ChangeDialog.dialog.timer1.Enabled = true;
                        dialog.StartPosition = FormStartPosition.CenterParent;
                        dialog.ShowDialog();
                        return;
                    }
                    // Only "200" proceeds to read the voucher data.
                    if (result_JObject["code"].ToString() == "200")
                    {
                        string result_data = result_JObject["data"].ToString();
                        // The data token is turned into text and parsed again. Data that is not an
                        // object fails the cast and lands in the catch.
                        var data_JObject = (JObject)JsonConvert.DeserializeObject(result_data);
                        if (data_JObject != null)
                        {
                            string item_relations = data_JObject["certificatePrepareInfoList"].ToString();
                            // "" or a token without child values, such as "[]", means nothing is
                            // left to redeem, shown as already used ("该券码已使用").
                            if (item_relations.ToString() == "" || !JToken.Parse(item_relations).HasValues)
                            {
                                dialog.title.Text = "提示信息";
                                dialog.message.Text = "该券码已使用！";
                                dialog.dialogImg.Image = System.Drawing.SystemIcons.Information.ToBitmap();
                                dialog.confirmBtn.Enabled = true;
                                textEdit_couponCode.Text = "";
                                ChangeDialog.second = 3;
                                ChangeDialog.dialog.timer1.Enabled = true;
                                dialog.StartPosition = FormStartPosition.CenterParent;
                                dialog.ShowDialog();
                                return;
                            }
                            string result0 = item_relations.ToString();
                            // The list is re-parsed into tokens, one per certificate.
                            List<JToken> jArray = JToken.Parse(result0).ToList();
                            if (jArray.Count > 0)
                            {
                                // Each entry overwrites couponInfo, so only the last voucher in
                                // the list is redeemed. An empty list has already returned
                                // above.
                                for (int i = 0; i < jArray.Count(); i++)
                                {
                                    // originalPrice becomes dealValue, the amount later locked in
                                    // payMethod; salePrice is kept only as dealPrice.
                                    couponInfo.dealValue = jArray[i]["amountInfo"]["originalPrice"].ToString();
                                    couponInfo.dealPrice = jArray[i]["amountInfo"]["salePrice"].ToString();
                                    couponInfo.dealTitle = jArray[i]["skuInfo"]["title"].ToString();
                                    // encryptedCode, not the scanned text, becomes couponCode and
                                    // later payMethod.couponCode.
                                    couponInfo.couponCode = jArray[i]["encryptedCode"].ToString();
                                    couponInfo.certificateId = jArray[i]["certificateId"].ToString();
                                }

                            }
                            // Compares the voucher face value with the dish total in
                            // pay.label4.Text, for example 50 against 38 asks the operator. Both
                            // strings must parse as decimals in the current culture.
                            if (Convert.ToDecimal(couponInfo.dealValue) > Convert.ToDecimal(pay.label4.Text))
                            {
                                if (NewMessageDialog.showDialog("提示消息", NewMessageDialog.MessageDialogStyle.YesNo, "菜金额为：" + pay.label4.Text + "\n券金额为：" + couponInfo.dealValue + "\n券金额大于已购买菜品金额\n是否继续结账！") == DialogResult.Cancel)
                                {
                                    // Only a Cancel answer stops, leaving this form open; any
                                    // other answer continues to payment.
                                    return;
                                }

                            }


                            // Keeps the scanned text, unlike couponCode, along with the orderId,
                            // userId and code from the data object.
                            couponInfo.couponCodeMsg = textEdit_couponCode.Text;
                            couponInfo.orderId = data_JObject["orderId"].ToString();
                            couponInfo.userId = data_JObject["userId"].ToString();
                            couponInfo.code = data_JObject["code"].ToString();
                            // The locked amount is the original price text, for example "50.00",
                            // not the sale price.
                            payMethod.textBox_payAmount.Text = couponInfo.dealValue;
                            payMethod.textBox_payAmount.Enabled = false;
                            payMethod.couponCode = couponInfo.couponCode;
                            // In sale mode the order id comes from pay.orderId.
                            payMethod.saleOrderId = pay.orderId;
                            payMethod.payMethodTypeId = "ALIPAY_PAY";
                            payMethod.couponInfo = couponInfo;
                            // ShowDialog with pay as owner blocks until payMethod closes; only
                            // then does this form close.
                            payMethod.ShowDialog(pay);
                            Close();

                        }
                        else
                        {
                            // A "200" reply whose data would not parse into an object shows
                            // data.subMsg.
                            dialog.title.Text = "提示信息";
                            dialog.message.Text = result_JObject["data"]["subMsg"].ToString();
                            dialog.dialogImg.Image = System.Drawing.SystemIcons.Information.ToBitmap();
                            dialog.confirmBtn.Enabled = true;
                            textEdit_couponCode.Text = "";
                            ChangeDialog.second = 3;
                            ChangeDialog.dialog.timer1.Enabled = true;
                            dialog.StartPosition = FormStartPosition.CenterParent;
                            dialog.ShowDialog();
                            return;
                        }

                    }
                    else if (result_JObject["code"].ToString() == "500")
                    {

                        dialog.title.Text = "提示信息";
                        // A subMsg containing "参数有误encryptedData" is shown as a wrong code
                        // ("券码错误") and logged with the full text.
                        if (result_JObject["data"]["subMsg"].ToString().Contains("参数有误encryptedData"))
                        {
                            dialog.message.Text = "券码错误";
                            logger.Error("支付宝团购券异常:" + result_JObject["data"]["subMsg"].ToString());
                        }
                        else
                        {
                            // Otherwise only the text after the last colon is shown: "a:b:c" shows
                            // "c", and text without a colon is shown whole.
                            string[] message_str = result_JObject["data"]["subMsg"].ToString().Split(':');
                            string mess_page = message_str[message_str.Length - 1];
                            dialog.message.Text = mess_page;
                        }
                        dialog.dialogImg.Image = System.Drawing.SystemIcons.Information.ToBitmap();
                        dialog.confirmBtn.Enabled = true;
                        textEdit_couponCode.Text = "";
                        ChangeDialog.second = 3;
                        ChangeDialog.dialog.timer1.Enabled = true;
                        dialog.StartPosition = FormStartPosition.CenterParent;
                        dialog.ShowDialog();
                        return;
                    }
                    else
                    {
                        // Any other code shows data.subMsg as given.
                        dialog.title.Text = "提示信息";
                        dialog.message.Text = result_JObject["data"]["subMsg"].ToString();
                        dialog.dialogImg.Image = System.Drawing.SystemIcons.Information.ToBitmap();
                        dialog.confirmBtn.Enabled = true;
                        textEdit_couponCode.Text = "";
                        ChangeDialog.second = 3;
                        ChangeDialog.dialog.timer1.Enabled = true;
                        dialog.StartPosition = FormStartPosition.CenterParent;
                        dialog.ShowDialog();
                        return;

                    }
                }
                else
                {
                    dialog.title.Text = "提示信息";
                    dialog.message.Text = result_JObject["data"]["subMsg"].ToString();
                    dialog.dialogImg.Image = System.Drawing.SystemIcons.Information.ToBitmap();
                    dialog.confirmBtn.Enabled = true;
                    textEdit_couponCode.Text = "";
                    ChangeDialog.second = 3;
                    ChangeDialog.dialog.timer1.Enabled = true;
                    dialog.StartPosition = FormStartPosition.CenterParent;
                    dialog.ShowDialog();
                    return;

                }

            }
            catch (Exception ex)
            {
                logger.Error("CheckCouponCode getAlipayCoupn:" + ex.Message + "获取导致当前异常的示例：" + ex.InnerException?.ToString());
            }
        }
        #endregion

        #region 美团团购券 接口
        /// <summary>
        /// Judges the MEITUAN_PAY prepare reply in result by deserializing it straight into
        /// CouponInfo. Code "0" hands off to payMethod, "2" reports an invalid code, and other
        /// codes show remark. With no code, status "1" shows msg, and any other status does
        /// nothing, with no message and the form still open.
        /// </summary>
        public void getMTCoupn()
        {
            try
            {
                CouponInfo couponInfo = new CouponInfo();
                // The reply's property names must match CouponInfo for code, dealValue,
                // couponCode, remark, status and msg to be filled. The first instance is replaced
                // outright.
                couponInfo = JsonTools.DeserializeObject<CouponInfo>(result);

                if (!string.IsNullOrEmpty(couponInfo.code))
                {
                    if (couponInfo.code == "0")
                    {
                        // Same over-total check as getAlipayCoupn: a dealValue above
                        // pay.label4.Text asks, and only Cancel stops.
                        if (Convert.ToDecimal(couponInfo.dealValue) > Convert.ToDecimal(pay.label4.Text))
                        {
                            if (NewMessageDialog.showDialog("提示消息", NewMessageDialog.MessageDialogStyle.YesNo, "菜金额为：" + pay.label4.Text + "\n券金额为：" + couponInfo.dealValue + "\n券金额大于已购买菜品金额\n是否继续结账！") == DialogResult.Cancel)
                            {
                                return;
                            }

                        }
                        // The reply's dealValue text goes into payMethod unchanged and is locked
                        // against editing.
                        payMethod.textBox_payAmount.Text = couponInfo.dealValue;
                        payMethod.textBox_payAmount.Enabled = false;
                        payMethod.couponCode = couponInfo.couponCode;
                        payMethod.saleOrderId = pay.orderId;
                        payMethod.payMethodTypeId = "MEITUAN_PAY";
                        payMethod.couponInfo = couponInfo;
                        payMethod.ShowDialog(pay);
                        Close();
                    }
                    else if (couponInfo.code == "2")
                    {

                        // Code "2" is reported as an invalid 12-digit code and the input is
                        // cleared.
                        dialog.title.Text = "提示信息";
                        dialog.message.Text = "请输入12位的有效券码！";
                        dialog.dialogImg.Image = System.Drawing.SystemIcons.Information.ToBitmap();
                        dialog.confirmBtn.Enabled = true;
                        textEdit_couponCode.Text = "";
                        ChangeDialog.second = 3;
                        ChangeDialog.dialog.timer1.Enabled = true;
                        dialog.StartPosition = FormStartPosition.CenterParent;
                        dialog.ShowDialog();
                        return;
                    }
                    else
                    {

                        // Any other non-empty code shows the reply's remark.
                        dialog.title.Text = "提示信息";
                        dialog.message.Text = couponInfo.remark;
                        dialog.dialogImg.Image = System.Drawing.SystemIcons.Information.ToBitmap();
                        dialog.confirmBtn.Enabled = true;
                        textEdit_couponCode.Text = "";
                        ChangeDialog.second = 3;
                        ChangeDialog.dialog.timer1.Enabled = true;
                        dialog.StartPosition = FormStartPosition.CenterParent;
                        dialog.ShowDialog();
                        return;

                    }
                }
                else
                {
                    // Without a code, only status "1" produces a message.
                    if (couponInfo.status == "1")
                    {

                        dialog.title.Text = "提示信息";
                        dialog.message.Text = couponInfo.msg;
                        dialog.dialogImg.Image = System.Drawing.SystemIcons.Information.ToBitmap();
                        dialog.confirmBtn.Enabled = true;
                        ChangeDialog.second = 3;
                        ChangeDialog.dialog.timer1.Enabled = true;
                        textEdit_couponCode.Text = "";
                        dialog.StartPosition = FormStartPosition.CenterParent;
                        dialog.ShowDialog();
                        return;
                    }
                }

            }
            catch (Exception ex)
            {
                logger.Error("CheckCouponCode getMTCoupn:" + ex.Message + "获取导致当前异常的示例：" + ex.InnerException?.ToString());
            }

        }

        #endregion

        #region 抖音 接口
        /// <summary>
        /// Judges a DYLK_PAY consume reply. Code "0" with a data object carrying a non-empty code
        /// hands off to payMethod over pay. A "0" reply without such a data code shows remark, and
        /// any other reply code shows the reply's msg. The caller parses the reply and passes it
        /// in.
        /// </summary>
        public void getDYCoupn(JObject resultJson)
        {
            try
            {
                if (resultJson["code"].ToString() == "0")
                {
                    CouponInfo couponInfo = new CouponInfo();
                    // The data token's properties are mapped onto CouponInfo by name, so the
                    // voucher fields sit under data and not at the top level.
                    couponInfo = JsonTools.DeserializeObject<CouponInfo>(resultJson["data"].ToString());
                    if (!string.IsNullOrEmpty(couponInfo.code))
                    {
                        // listMarketAmount is divided by 100 and shown with two decimals, for
                        // example "1990" becomes "19.90". It must parse as a decimal, or the catch
                        // only logs.
                        payMethod.textBox_payAmount.Text = (Convert.ToDecimal(couponInfo.listMarketAmount) / 100).ToString("F2");
                        payMethod.textBox_payAmount.Enabled = false;
                        // The data's code becomes payMethod.couponCode.
                        payMethod.couponCode = couponInfo.code;
                        payMethod.saleOrderId = pay.orderId;
                        payMethod.payMethodTypeId = "DYLK_PAY";
                        payMethod.couponInfo = couponInfo;
                        payMethod.ShowDialog(pay);
                        Close();
                    }
                    else
                    {

                        // Shows the data's remark when it carries no code.
                        dialog.title.Text = "提示信息";
                        dialog.message.Text = couponInfo.remark;
                        dialog.dialogImg.Image = System.Drawing.SystemIcons.Information.ToBitmap();
                        dialog.confirmBtn.Enabled = true;
                        ChangeDialog.second = 3;
                        ChangeDialog.dialog.timer1.Enabled = true;
                        textEdit_couponCode.Text = "";
                        dialog.StartPosition = FormStartPosition.CenterParent;
                        dialog.ShowDialog();
                        return;

                    }
                }
                else
                {
                    // A code other than "0" shows the top-level msg, which must exist or the catch
                    // only logs.
                    dialog.title.Text = "提示信息";
                    dialog.message.Text = resultJson["msg"].ToString();
                    dialog.dialogImg.Image = System.Drawing.SystemIcons.Information.ToBitmap();
                    dialog.confirmBtn.Enabled = true;
                    ChangeDialog.second = 3;
                    ChangeDialog.dialog.timer1.Enabled = true;
                    dialog.StartPosition = FormStartPosition.CenterParent;
                    textEdit_couponCode.Text = "";
                    dialog.ShowDialog();
                    return;

                }
            }
            catch (Exception ex)
            {
                logger.Error("CheckCouponCode getDYCoupn:" + ex.Message + "获取导致当前异常的示例：" + ex.InnerException?.ToString());
            }
        }

        /// <summary>
        /// Handles a DYLK_PAY cancel reply for a return. It first checks the remote success, then
        /// looks up the local payment of today to get the refund amount. It hands the first
        /// matching row to payMethod over returnsPay; otherwise it shows either the not-found
        /// message or the service's msg.
        /// </summary>
        public void getDYRevokeCoupn(JObject resultJson)
        {
            try
            {
                // Both conditions are needed: code "0" and msg containing "核销成功". A "0" reply with
                // any other msg goes to the else branch and shows that msg.
                if (resultJson["code"].ToString() == "0"&& resultJson["msg"].ToString().Contains("核销成功"))
                {
                    //最大金额使用
                    string posting_date = getPosingDate();
                    // Same filter as the ALIPAY_PAY return lookup: the entered code, this store,
                    // today's posting date and RETURN_APPLY_STATUS not '1'. Quotes in the code are
                    // doubled.
                    string sql = "select  oh.ORDER_ID,oh.PRODUCT_STORE_ID,oh.POSTING_DATE," +
                                 "oh.RETURN_APPLY_STATUS,p.PAYMENT_ID ,p.EXT_PAYMENT_ID," +
                                 "p.PAY_NOTE,p.PAYMENT_METHOD_TYPE_ID,p.MAX_AMOUNT,p.SHOULD_AMOUNT" +
                                 " from ORDER_HEADER oh" +
                                 " LEFT JOIN PAYMENT p on p.ORDER_ID = oh.ORDER_ID WHERE p.EXT_PAYMENT_ID " +
                                 "= '" + textEdit_couponCode.Text.Replace("'", "''") + "' and oh.RETURN_APPLY_STATUS not in('1')  " +
                                 "and oh.POSTING_DATE = '" + posting_date + "' and oh.PRODUCT_STORE_ID='" + UserLoginModel.PRODUCT_STORE_ID + "' ";

                    DataBase dataBase = new DataBase();
                    var result_list = dataBase.getDictionaryList(sql);

                    
                    // The service accepted the cancel, but a missing local row still stops the
                    // refund with a message.
                    if (result_list.Count > 0 )
                    {
                        // The first matching row sets its MAX_AMOUNT, with two decimals, as the
                        // locked refund amount and opens the payment step over returnsPay once.
                        // No sale order id is set on this path.
                        foreach (var dict in result_list)
                        {
                            CouponInfo couponInfo = new CouponInfo();
                            payMethod.textBox_payAmount.Text = Convert.ToDecimal(dict["MAX_AMOUNT"].ToString()).ToString("F2");
                            payMethod.textBox_payAmount.Enabled = false;
                            payMethod.couponCode = dict["EXT_PAYMENT_ID"].ToString();
                            payMethod.couponInfo = couponInfo;
                            payMethod.ShowDialog(returnsPay);
                            Close();
                            break;
                        }
                    }
                    else
                    {
                        // The cancel succeeded remotely, but there is no refundable local record
                        // today, so the operator is asked to check the code.
                        dialog.title.Text = "提示信息";
                        dialog.message.Text = "未找到当前券码核销记录，请确认券码正确性！";
                        dialog.dialogImg.Image = System.Drawing.SystemIcons.Information.ToBitmap();
                        dialog.confirmBtn.Enabled = true;
                        ChangeDialog.second = 3;
                        ChangeDialog.dialog.timer1.Enabled = true;
                        dialog.StartPosition = FormStartPosition.CenterParent;
                        textEdit_couponCode.Text = "";
                        dialog.ShowDialog();
                        return;
                    }

                }
                else
                {
                    // Shows the service's msg when the cancel was not confirmed.
                    dialog.title.Text = "提示信息";
                    dialog.message.Text = resultJson["msg"].ToString();
                    dialog.dialogImg.Image = System.Drawing.SystemIcons.Information.ToBitmap();
                    dialog.confirmBtn.Enabled = true;
                    ChangeDialog.second = 3;
                    ChangeDialog.dialog.timer1.Enabled = true;
                    dialog.StartPosition = FormStartPosition.CenterParent;
                    textEdit_couponCode.Text = "";
                    dialog.ShowDialog();
                    return;

                }
            }
            catch (Exception ex)
            {
                logger.Error("CheckCouponCode getDYRevokeCoupn:" + ex.Message + "获取导致当前异常的示例：" + ex.InnerException?.ToString());
            }
        }

        /// <summary>
        /// Refund lookup for ALIPAY_PAY without any remote call. It matches the entered code on
        /// today's orders, excluding RETURN_APPLY_STATUS '1' and '2'. It shows payMethod over pay
        /// with pay.orderId, so pay must be set when it runs.
        /// </summary>
        public void getAlipayRevokeCoupn()
        {
            try
            {
                //最大金额使用
                string posting_date = getPosingDate();
                // Unlike the other lookups, status '2' is also excluded, and quotes in the code
                // are doubled.
                string sql = "select  oh.ORDER_ID,oh.PRODUCT_STORE_ID,oh.POSTING_DATE," +
                             "oh.RETURN_APPLY_STATUS,p.PAYMENT_ID ,p.EXT_PAYMENT_ID," +
                             "p.PAY_NOTE,p.PAYMENT_METHOD_TYPE_ID,p.MAX_AMOUNT,p.SHOULD_AMOUNT" +
                             " from ORDER_HEADER oh" +
                             " LEFT JOIN PAYMENT p on p.ORDER_ID = oh.ORDER_ID WHERE p.EXT_PAYMENT_ID " +
                             "= '" + textEdit_couponCode.Text.Replace("'", "''") + "' and oh.RETURN_APPLY_STATUS not in('1', '2')  " +
                             "and oh.POSTING_DATE = '" + posting_date + "' and oh.PRODUCT_STORE_ID='" + UserLoginModel.PRODUCT_STORE_ID + "' ";

                DataBase dataBase = new DataBase();
                var result_list = dataBase.getDictionaryList(sql);

                // No row gives the same not-found message as the other lookups.
                if (result_list.Count > 0)
                {
                    // The loop runs for each matching row, locking that row's MAX_AMOUNT to two
                    // decimals and passing its EXT_PAYMENT_ID as the code.
                    foreach (var dict in result_list)
                    {
                        CouponInfo couponInfo = new CouponInfo();
                        payMethod.textBox_payAmount.Text = Convert.ToDecimal(dict["MAX_AMOUNT"].ToString()).ToString("F2");
                        payMethod.textBox_payAmount.Enabled = false;
                        payMethod.couponCode = dict["EXT_PAYMENT_ID"].ToString();
                        payMethod.saleOrderId = pay.orderId;
                        payMethod.couponInfo = couponInfo;
                        payMethod.ShowDialog(pay);
                        Close();
                    }
                }
                else
                {
                    dialog.title.Text = "提示信息";
                    dialog.message.Text = "未找到当前券码核销记录，请确认券码正确性！";
                    dialog.dialogImg.Image = System.Drawing.SystemIcons.Information.ToBitmap();
                    dialog.confirmBtn.Enabled = true;
                    ChangeDialog.second = 3;
                    ChangeDialog.dialog.timer1.Enabled = true;
                    dialog.StartPosition = FormStartPosition.CenterParent;
                    textEdit_couponCode.Text = "";
                    dialog.ShowDialog();
                    return;
                }

            }
            catch (Exception ex)
            {
                logger.Error("CheckCouponCode getDYRevokeCoupn:" + ex.Message + "获取导致当前异常的示例：" + ex.InnerException?.ToString());
            }
        }
        #endregion


        #region 获取门店过账信息
        /// <summary>
        /// Returns the store's current posting date as DateTime.ToString text in the current
        /// culture, which the SQL lookups compare with POSTING_DATE. On failure it shows a message
        /// and still returns the value left in posting_date.
        /// </summary>
        public string getPosingDate()
        {

            DateTime posting_date;
            // The value starts as default(DateTime), which is what remains if getPostingData does
            // not set it.
            posting_date = default(DateTime);
            // getPostingData fills posting_date through ref and reports success in the returned
            // model.
            ReturnBaseModel result = BLL.DbBLL.getPostingData(UserLoginModel.PRODUCT_STORE_ID,ref posting_date);

            // A null result or flag "F" counts as failure ("获取门店过账日期失败").
            if (result == null || result.flag == "F")
            {
                NewMessageDialog.showDialog("提示信息", NewMessageDialog.MessageDialogStyle.Ok, "获取门店过账日期失败！");
                return posting_date.ToString();
            }
            else
            {
                return posting_date.ToString();
                
            }
        }
        #endregion

        public class Source
        {
            public int id { get; set; }
            public string url { get; set; }
        }

        /// <summary>
        /// Property names match the amountInfo keys read in getAlipayCoupn: originalPrice and
        /// salePrice.
        /// </summary>
        public class AmountInfo
        {
            public string originalPrice { get; set; }
            public string receiptAmount { get; set; }
            public string salePrice { get; set; }
        }

        public class ItemRelation
        {
            public AmountInfo amount1 { get; set; }
        }

        public class RootObject
        {
            public List<ItemRelation> ItemRelations { get; set; }
        }

        /// <summary>
        /// Voucher data handed to payMethod.couponInfo. getMTCoupn and getDYCoupn fill it by JSON
        /// property name, getAlipayCoupn fills it field by field, and the return paths pass an
        /// empty instance. All fields are strings, and amounts are converted with Convert.ToDecimal
        /// where they are used.
        /// </summary>
        public class CouponInfo
        {
            public string userId { get; set; }

            public string encryptedCode { get; set; }
            public string orderId { get; set; }
            public string status { get; set; }
            public string msg { get; set; }
            /// <summary>
            /// Holds the service's status code in getMTCoupn ("0", "2", …) and in getDYCoupn
            /// becomes the voucher code passed to payMethod.
            /// </summary>
            public string code { get; set; }
            public string certificateId { get; set; }
            public string couponCode { get; set; }
            public string couponEndTime { get; set; }
            public string dealTitle { get; set; }
            public string dealPrice { get; set; }
            /// <summary>
            /// Face value, locked into payMethod and compared with the dish total in getAlipayCoupn
            /// and getMTCoupn.
            /// </summary>
            public string dealValue { get; set; }
            public string startTime { get; set; }
            public string remark { get; set; }
            public string name { get; set; }
            public string originalAmount { get; set; }
            /// <summary>
            /// Divided by 100 and shown with two decimals in getDYCoupn.
            /// </summary>
            public string listMarketAmount { get; set; }
            public string payAmount { get; set; }
            public string merchantTicketAmount { get; set; }
            public string paymentDiscountAmount { get; set; }
            public string platformDiscountAmount { get; set; }
            public string couponPayAmount { get; set; }
            /// <summary>
            /// Scanned text in the ALIPAY_PAY path, kept apart from couponCode, which holds the
            /// service's encryptedCode.
            /// </summary>
            public string couponCodeMsg { get; set; }
        }

        /// <summary>
        /// Reads REGEXP_STR from the SYSTEM_PARAM row whose PARAM_NAME is network, used as the
        /// backup base address. Callers append a path directly, so a non-empty value must end with
        /// a slash.
        /// </summary>
        public string getNetwork(string network)
        {
            string regexStr = "";

            DataBase dataBase = new DataBase();
            StringBuilder sb = new StringBuilder();
            // The name is inserted into the SQL text directly; every caller in this file passes
            // the constant "MTCOUPON_URL".
            sb.Append(" select  REGEXP_STR  from SYSTEM_PARAM where PARAM_NAME=  '" + network + "' ");
            List<SystemParam> list = dataBase.GetDataSql<SystemParam>(sb.ToString(), null);

            // Only the first row is used, and a null or empty value leaves the result "".
            if (list != null && list.Count > 0 )
            {
                if (!string.IsNullOrEmpty(list[0].REGEXP_STR))
                {
                    regexStr = list[0].REGEXP_STR;
                }
            }
            return regexStr;

        }
        #region 数字键盘
        /// <summary>
        /// Shared by every digit key, "00" and ".". SendKeys types the caption into the focused
        /// control, so "00" enters two zeros. The keypad buttons have AllowFocus false, so focus
        /// stays on the code box.
        /// </summary>
        private void simpleButton9_Click(object sender, EventArgs e)
        {
            System.Windows.Forms.SendKeys.Send(((SimpleButton)sender).Text);
        }
        private void simpleButtonBackSpace_Click(object sender, EventArgs e)
        {
            // Sends a Backspace keystroke, which removes the character before the caret in the
            // focused code box.
            System.Windows.Forms.SendKeys.Send("{BACKSPACE}");
        }

        private void simpleButtonClear_Click(object sender, EventArgs e)
        {
            // Clears only the text box, and no other state changes.
            textEdit_couponCode.Text = "";
        }
        #endregion

        private void simpleButtonCancel_Click(object sender, EventArgs e)
        {
            // Closes without changing payMethod, so no voucher is handed over.
            Close();
        }

        /// <summary>
        /// Sets the OK caption from the mode. In return mode, DYLK_PAY and ALIPAY_PAY show a revoke
        /// caption. In sale mode, pay.payType null shows a redeem caption and non-null shows
        /// revoke. Any other type keeps the initial "立即验证" caption. Sale mode reads pay here, so
        /// pay must be set.
        /// </summary>
        private void CheckCouponCode_Load(object sender, EventArgs e)
        {
            if (payType == "退 货")
            {
                if (payMethod.payMethodTypeId == "DYLK_PAY")
                {
                    simpleButtonOK.Text = "立\n即\n撤\n销";
                }

                if (payMethod.payMethodTypeId == "ALIPAY_PAY")
                {
                    simpleButtonOK.Text = "立\n即\n撤\n销";
                }
                
            }
            else
            {
                if (pay.payType == null && payMethod.payMethodTypeId == "DYLK_PAY")
                {
                    simpleButtonOK.Text = "立\n即\n核\n销";
                }
                else if(pay.payType != null && payMethod.payMethodTypeId == "DYLK_PAY")
                {
                    simpleButtonOK.Text = "立\n即\n撤\n销";
                }

                if (pay.payType == null && payMethod.payMethodTypeId == "ALIPAY_PAY")
                {
                    simpleButtonOK.Text = "立\n即\n核\n销";
                }
                else if (pay.payType != null && payMethod.payMethodTypeId == "ALIPAY_PAY")
                {
                    simpleButtonOK.Text = "立\n即\n撤\n销";
                }
                
            }

            // Turning off the input method keeps keypad and keyboard input going straight into the
            // box as plain characters.
            textEdit_couponCode.ImeMode = ImeMode.Disable;
        }

        //文本按下回车键触发提交
        private void textEdit_couponCode_KeyDown(object sender, KeyEventArgs e)
        {
            // Errors from the check are already caught inside simpleButtonOK_Click; this catch
            // covers anything thrown outside it.
            try
            {
                // Enter runs the same check as the OK button, with null arguments that the handler
                // does not read.
                if (e.KeyCode == Keys.Return)
                {
                    simpleButtonOK_Click(null, null);
                }
            }
            catch (Exception ex)
            {
                logger.Error("PayMethod textEdit_couponCode_KeyDown:" + ex.Message + "获取导致当前异常的示例：" + ex.InnerException?.ToString());
            }
        }
    }
}
