/*
 * Lets a cashier type, key in on the on-screen keypad, or scan a coupon code, and then either
 * verify and redeem it against the current sale or reverse an earlier redemption for a return. The
 * OK handler picks a branch from payMethod.payMethodTypeId or from the code's length. It posts to
 * an endpoint built from the MTCOUPON_URL system parameter, or from ZTCRMPAY_URL for the CRM
 * coupon. When a reply contains the network-error text, it retries once on a host read from
 * SYSTEM_PARAM. Parsed replies go to getDYCoupn, getMTCoupn, getAlipayCoupn or getDYRevokeCoupn.
 * On success these fill the shared payMethod form's amount, couponCode, saleOrderId and
 * couponInfo, lock the amount box, show payMethod modally over pay or returnsPay, and close this
 * form. getMTCoupn and getAlipayCoupn read the raw reply from the result field, so it must be
 * assigned before they run.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Linq;
using System.Text;
using System.Windows.Forms;
using DevExpress.XtraEditors;
using PosCommons;
using PosCommons.Model;
using PosCommons.Model.UserModel;
using PosCommons.NetWork;
using PosCommons.UI;
using PosCommons.UUID;
using NLog;
using payment.BLL;
using PosCommons.CommonMethod;
using PosCommons.Database;
using Newtonsoft.Json.Linq;
using Newtonsoft.Json;
using PosCommons.Model.ProductModel;
using ThoughtWorks.QRCode.Codec;
using System.Data.SqlClient;

namespace payment
{
    /// <summary>
    /// Works against either the sale screen (pay) or the return screen (returnsPay), depending on
    /// the constructor. The sale constructors leave returnsPay null and the return constructors
    /// leave pay null, so each OK branch touches only the screen that matches payType.
    /// </summary>
    public class JHCheckCouponCode : System.Windows.Forms.Form
    {
        /// <summary>
        /// Sale payment screen. Its payList, label_paid (amount paid), label4 (amount due),
        /// orderId, orderPromoId and payType are read, and in the CRM coupon branch they are also
        /// updated. It is null when a return constructor was used.
        /// </summary>
        public Pay pay;
        /// <summary>
        /// Return screen. Its serialNum becomes the Alipay refund's outBizNo and payMethod's
        /// saleOrderId, and it is the owner when payMethod is shown for a refund.
        /// </summary>
        public ReturnsPay returnsPay;
        /// <summary>
        /// Amount-entry form that receives the verified coupon. Its payMethodTypeId also steers the
        /// branch taken on OK and the caption chosen on Load.
        /// </summary>
        public PayMethod payMethod;
        /// <summary>
        /// ChangeDialog taken from ChangeDialog.GetChangeDialog before each remote call and then
        /// rewritten with title, message, icon and a 3-second timer by whichever step reports an
        /// error or a result.
        /// </summary>
        ChangeDialog dialog = null;
        /// <summary>
        /// Set to "neterror" when both the first attempt and the retry return the network-error
        /// text. No other value is assigned in this class.
        /// </summary>
        String resultCoupon = String.Empty;
        Logger logger = LogManager.GetCurrentClassLogger();
        /// <summary>
        /// Raw text of the last coupon-service reply. getMTCoupn and getAlipayCoupn deserialize
        /// this field rather than taking a parameter, so each caller stores the reply here first.
        /// The CRM branch and getAlipayCoupn declare locals with the same name that hide it.
        /// </summary>
        public string result = "";
        /// <summary>
        /// Sale lines used to build the product lists in the Douyin consume request and the CRM
        /// verify request. Unless the four-argument constructor with saleItems is used it stays an
        /// empty list, which yields "products":[] and an empty productData array.
        /// </summary>
        List<SaleItem> saleItemsList = new List<SaleItem>();

        /// <summary>
        /// Code handed in by a caller. The constructors that take it also prefill the input box
        /// with it.
        /// </summary>
        public string couponId = "";
        /// <summary>
        /// The exact text "退 货" (with its inner space) switches both Load and the OK handler into
        /// return mode. Only the two ReturnsPay constructors set it.
        /// </summary>
        public string payType = "";
        public string partyId = null;

        /// <summary>
        /// Designer component container, disposed in Dispose when not null.
        /// </summary>
        private System.ComponentModel.IContainer components = null;

        private SimpleButton simpleButtonOK;
        private SimpleButton simpleButtonCancel;
        private SimpleButton simpleButtonPoint;
        private SimpleButton simpleButton00;
        private SimpleButton simpleButton0;
        private SimpleButton simpleButton3;
        private SimpleButton simpleButton2;
        private SimpleButton simpleButton1;
        private SimpleButton simpleButtonClear;
        private SimpleButton simpleButton6;
        private SimpleButton simpleButton5;
        private SimpleButton simpleButton4;
        private SimpleButton simpleButtonBackSpace;
        private SimpleButton simpleButton9;
        private SimpleButton simpleButton8;
        private SimpleButton simpleButton7;
        public Panel panel2;
        /// <summary>
        /// Holds the coupon code or scanned link. It is public so callers and constructors can
        /// prefill it, and every error path clears it so the next scan starts empty.
        /// </summary>
        public TextEdit textEdit_couponCode;
        private Label label1;
        public Label label_pay;
        public Label label2;

        /// <summary>
        /// pay and payMethod stay null here. Load reads payMethod.payMethodTypeId and, outside
        /// return mode, pay.payType, so both public fields must be assigned before the form is
        /// shown.
        /// </summary>
        public JHCheckCouponCode()
        {
            InitializeComponent();

        }
        /// <summary>
        /// Sale-mode constructor. payType stays empty and saleItemsList stays empty, so Douyin and
        /// CRM requests carry no product lines.
        /// </summary>
        public JHCheckCouponCode(Pay payWin, PayMethod payMethodWin)
        {
            InitializeComponent();
            this.pay = payWin;
            this.payMethod = payMethodWin;

        }
        /// <summary>
        /// Return-mode constructor. Setting payType makes Load label the OK button for reversal and
        /// makes OK run the reversal branches.
        /// </summary>
        public JHCheckCouponCode(ReturnsPay returnPayWin, PayMethod payMethodWin)
        {
            InitializeComponent();
            returnsPay = returnPayWin;
            payMethod = payMethodWin;
            payType = "退 货";

        }
        /// <summary>
        /// Sale-mode constructor that keeps the caller's saleItems list by reference, so later
        /// changes to that list show up in the product arrays sent to Douyin and CRM.
        /// </summary>
        public JHCheckCouponCode(Pay payWin, PayMethod payMethodWin, string partyId, List<SaleItem> saleItems)
        {
            InitializeComponent();
            this.pay = payWin;
            this.payMethod = payMethodWin;
            this.saleItemsList = saleItems;

        }
        /// <summary>
        /// Sale-mode constructor that prefills the input with couponId, so the cashier only needs
        /// to confirm.
        /// </summary>
        public JHCheckCouponCode(Pay payWin, PayMethod payMethodWin, string couponId, string couponName)
        {
            InitializeComponent();
            this.pay = payWin;
            this.payMethod = payMethodWin;
            this.couponId = couponId;
            this.textEdit_couponCode.Text = this.couponId;
        }
        /// <summary>
        /// Return-mode counterpart of the prefilling constructor. It also sets payType, so OK runs
        /// a reversal for the prefilled code.
        /// </summary>
        public JHCheckCouponCode(ReturnsPay returnPayWin, PayMethod payMethodWin, string couponId, string couponName)
        {
            InitializeComponent();
            this.returnsPay = returnPayWin;
            this.payMethod = payMethodWin;
            this.couponId = couponId;
            this.textEdit_couponCode.Text = this.couponId;
            payType = "退 货";
        }

        /// <summary>
        /// Doubles each single quote so a value can sit inside a '…'-quoted SQL literal; for
        /// example O'B becomes O''B. A null input returns null.
        /// </summary>
        private static string SqlQuote(string value)
        {
            return value == null ? null : value.Replace("'", "''");
        }

        /// <summary>
        /// Entry point for OK and for Enter in the input box. Return mode handles only DYLK_PAY and
        /// ALIPAY_PAY, and any other type does nothing. Sale mode routes by type or code length.
        /// Any exception not caught inside a branch is only logged by the outer catch, with no
        /// message to the cashier.
        /// </summary>
        private void simpleButtonOK_Click(object sender, EventArgs e)
        {
            try
            {
                // Return mode: reverse a coupon already redeemed on an order of this store's
                // current posting date.
                if (payType == "退 货")
                {
                    //退货 券验证
                    if (!String.IsNullOrEmpty(payMethod.payMethodTypeId))
                    {
                        ///抖音来客
                        if (payMethod.payMethodTypeId == "DYLK_PAY")
                        {
                            
                            // An empty code stops here before any dialog or request is prepared.
                            if (String.IsNullOrEmpty(textEdit_couponCode.Text))
                            {
                                NewMessageDialog.showDialog("提示信息", "请输入正确的抖音来客券码!");
                                return;
                            }
                            // Prepares the shared dialog as a "querying" notice with a 3-second
                            // timer and the confirm button disabled. It is only displayed if a
                            // later step rewrites it and calls ShowDialog.
                            dialog = ChangeDialog.GetChangeDialog();
                            dialog.title.Text = "提示信息";
                            dialog.message.Text = "正在查询可用优惠券和余额信息";
                            dialog.dialogImg.Image = SystemIcons.Information.ToBitmap();
                            ChangeDialog.second = 3;
                            ChangeDialog.dialog.timer1.Enabled = true;
                            dialog.confirmBtn.Enabled = false;
                            dialog.StartPosition = FormStartPosition.CenterParent;
                            // JsonConvert.ToString quotes and escapes the scanned code, while the
                            // store id is inserted between literal quotes. A code 1234 gives
                            // {"code":"1234","storeId":"<store>"}.
                            string jsonDY = "{\"code\":" + JsonConvert.ToString(textEdit_couponCode.Text) + ",\"storeId\":\"" + UserLoginModel.PRODUCT_STORE_ID + "\"}";
                            string adressDY = SystemCommon.getStringSystemParam("MTCOUPON_URL") + "mark/api/coupon/douyin/cancel";
                            // The first attempt goes through RestClient.DYPost to the configured
                            // base; the retry below uses RestClient.post on the fallback host.
                            this.result = RestClient.DYPost(adressDY, jsonDY);
                            logger.Info("DYLK_PAY 支付方式撤销接口返回 " + result);
                            // jsonDYRevoke is used only when the reply has no network-error text.
                            // After a retry, the retried reply is parsed and handed on instead.
                            JObject jsonDYRevoke = (JObject)JsonConvert.DeserializeObject(result);
                            // Any occurrence of 网络异常 in the reply triggers one retry. The retry
                            // sends the same path and body to the host stored under MTCOUPON_URL
                            // in SYSTEM_PARAM's REGEXP_STR column.
                            if (result.Contains("网络异常"))
                            {

                                string NetWork = "MTCOUPON_URL";
                                string reqResult = getNetwork(NetWork);
                                result = RestClient.post(reqResult + "mark/api/coupon/douyin/cancel", jsonDY);
                                logger.Info("DYLK_PAY 第二次支付方式撤销接口返回 " + result);
                                if (result.Contains("网络异常"))
                                {
                                    // Both attempts failed. Only the flag is set, and no message
                                    // is shown on this Douyin path.
                                    resultCoupon = "neterror";
                                }
                                else
                                {
                                    // The retried reply goes through the same reversal handling as
                                    // a first-attempt reply.
                                    getDYRevokeCoupn((JObject)JsonConvert.DeserializeObject(result));
                                }
                            }
                            else
                            {
                                // getDYRevokeCoupn checks that the reversal succeeded and then
                                // looks up the original payment to open the refund screen.
                                getDYRevokeCoupn(jsonDYRevoke);
                            }
                        }
                        //支付宝团购券
                        if (payMethod.payMethodTypeId == "ALIPAY_PAY")
                        {

                            // A separate if, not an else, from the Douyin check above; a type
                            // matches at most one of them. Alipay reversal looks up the original
                            // payment locally before calling the refund endpoint, because the
                            // request needs the paying user and the original order number.
                            if (String.IsNullOrEmpty(textEdit_couponCode.Text))
                            {
                                NewMessageDialog.showDialog("提示信息", "请输入正确的支付宝团购券券码!");
                                return;
                            }

                            dialog = ChangeDialog.GetChangeDialog();
                            dialog.title.Text = "提示信息";
                            dialog.message.Text = "正在查询可用优惠券和余额信息";
                            dialog.dialogImg.Image = SystemIcons.Information.ToBitmap();
                            ChangeDialog.second = 3;
                            ChangeDialog.dialog.timer1.Enabled = true;
                            dialog.confirmBtn.Enabled = false;
                            dialog.StartPosition = FormStartPosition.CenterParent;

                            // The lookup is limited to orders whose POSTING_DATE equals the string
                            // returned by getPosingDate, which is the store's current business
                            // day.
                            string posingData = getPosingDate();
                            // Finds payments whose EXT_PAYMENT_ID equals the scanned code, whose
                            // order is in this store, whose RETURN_APPLY_STATUS is not '1', and
                            // whose order is on today's posting date. The WHERE condition on p
                            // makes the LEFT JOIN return only orders that have a matching payment.
                            string sql = @"select  oh.ORDER_ID,oh.PRODUCT_STORE_ID,oh.POSTING_DATE,
                                            oh.RETURN_APPLY_STATUS,p.PAYMENT_ID ,p.EXT_PAYMENT_ID,
                                            p.PAY_NOTE,p.PAYMENT_METHOD_TYPE_ID,p.MAX_AMOUNT,p.SHOULD_AMOUNT,
                                            p.USER_LOGIN_ID,p.SYS_TRANSACTION_ID
                                            from ORDER_HEADER oh
                                            LEFT JOIN PAYMENT p on p.ORDER_ID = oh.ORDER_ID WHERE p.EXT_PAYMENT_ID 
                                            = '" + SqlQuote(textEdit_couponCode.Text) + @"' and oh.RETURN_APPLY_STATUS not in('1')  and oh.POSTING_DATE = '" + posingData + "' and oh.PRODUCT_STORE_ID='" + UserLoginModel.PRODUCT_STORE_ID + "' ";
                            DataBase db = new DataBase();
                            List<Dictionary<string, Object>> dicList = db.getDictionaryList(sql);
                            string userLoginId = "";
                            string caseNo = "";
                            string originalOrderNoList = "";
                            string maxAmount = "";
                            // When several rows match, each overwrites the same locals, so the
                            // last row's user, order number and amount are the ones sent. A row
                            // lacking USER_LOGIN_ID or EXT_PAYMENT_ID ends the flow with a "refund
                            // in cash" message.
                            if (dicList.Count > 0)
                            {
                                foreach (Dictionary<string, Object> dic in dicList)
                                {
                                    if (dic["USER_LOGIN_ID"] == null)
                                    {
                                        dialog.title.Text = "提示信息";
                                        dialog.message.Text = "请使用现金退款！";
                                        dialog.dialogImg.Image = SystemIcons.Information.ToBitmap();
                                        dialog.confirmBtn.Enabled = true;
                                        ChangeDialog.second = 3;
                                        ChangeDialog.dialog.timer1.Enabled = true;
                                        dialog.StartPosition = FormStartPosition.CenterParent;
                                        textEdit_couponCode.Text = "";
                                        dialog.ShowDialog();
                                        return;
                                    }
                                    userLoginId = dic["USER_LOGIN_ID"].ToString();
                                    // The return screen's serial number serves as the refund's
                                    // outBizNo and later as payMethod.saleOrderId.
                                    caseNo = returnsPay.serialNum;
                                    if (dic["EXT_PAYMENT_ID"] == null)
                                    {
                                        dialog.title.Text = "提示信息";
                                        dialog.message.Text = "请使用现金退款！";
                                        dialog.dialogImg.Image = SystemIcons.Information.ToBitmap();
                                        dialog.confirmBtn.Enabled = true;
                                        ChangeDialog.second = 3;
                                        ChangeDialog.dialog.timer1.Enabled = true;
                                        dialog.StartPosition = FormStartPosition.CenterParent;
                                        textEdit_couponCode.Text = "";
                                        dialog.ShowDialog();
                                        return;
                                    }
                                    originalOrderNoList = dic["EXT_PAYMENT_ID"].ToString();
                                    // MAX_AMOUNT is reformatted to two decimals; for example
                                    // "12.5" becomes "12.50". This value is later locked into
                                    // payMethod's amount box.
                                    maxAmount = Convert.ToDecimal(dic["MAX_AMOUNT"].ToString()).ToString("F2");

                                }
                            }
                            else
                            {
                                // No matching redemption on today's posting date, so nothing is
                                // sent to the refund endpoint.
                                dialog.title.Text = "提示信息";
                                dialog.message.Text = "未找到当前券码核销记录，请确认券码正确性！";
                                dialog.dialogImg.Image = SystemIcons.Information.ToBitmap();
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
                            // The list always holds exactly one order number.
                            JObject postData = new JObject();
                            JArray jarr = new JArray();
                            jarr.Add(originalOrderNoList);
                            postData.Add("userId", userLoginId);
                            postData.Add("outBizNo", caseNo);
                            postData.Add("useOrderNoList", jarr);

                            JObject jsonParamObject = new JObject();
                            jsonParamObject.Add("brandCode", PosCommons.CommonMethod.SystemCommon.flCode);
                            jsonParamObject.Add("refundModel", postData);

                            // Formatting.None serializes the body on a single line with no
                            // indentation.
                            string jsonParam = jsonParamObject.ToString(Formatting.None);

                            string adressAlipay = SystemCommon.getStringSystemParam("MTCOUPON_URL") + "mark/alipayTG/certificationRefund";

                            this.result = RestClient.DYPost(adressAlipay, jsonParam);
                            logger.Debug("ALIPAY_PAY 支付方式撤销接口返回 " + result);
                            JObject jsonAlipayRevoke = (JObject)JsonConvert.DeserializeObject(result);
                            // Same network-failure marker and single retry as the DYLK_PAY
                            // reversal. A retry that returns anything else opens the refund screen
                            // only when it confirms the reversal.
                            if (result.Contains("网络异常"))
                            {
                                string NetWork = "MTCOUPON_URL";
                                string reqResult = getNetwork(NetWork);
                                result = RestClient.post(reqResult + "mark/alipayTG/certificationRefund", jsonParam);
                                logger.Debug("ALIPAY_PAY 第二次支付方式撤销接口返回 " + result);
                                if (result.Contains("网络异常"))
                                {
                                    resultCoupon = "neterror";
                                    dialog.title.Text = "提示信息";
                                    dialog.message.Text = "网络异常，请重新扫码！";
                                    dialog.dialogImg.Image = SystemIcons.Information.ToBitmap();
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
                                    jsonAlipayRevoke = (JObject)JsonConvert.DeserializeObject(result);
                                    // On code "200", only the last element of
                                    // data.certificateReverseResultList is checked. Any other
                                    // code, or an empty list, leaves lastReverse null and is
                                    // treated as a failed reversal.
                                    JToken lastReverse = jsonAlipayRevoke["code"].ToString() == "200" ? jsonAlipayRevoke["data"]["certificateReverseResultList"].LastOrDefault() : null;
                                    // Success requires the result text to contain "SUCCESS";
                                    // anything else shows the failure message and clears the
                                    // input.
                                    if (lastReverse == null || !lastReverse["result"].ToString().Contains("SUCCESS"))
                                    {
                                        dialog.title.Text = "提示信息";
                                        dialog.dialogImg.Image = SystemIcons.Information.ToBitmap();
                                        dialog.message.Text = "撤销券码失败，请重新扫码！";
                                        dialog.confirmBtn.Enabled = true;
                                        ChangeDialog.second = 3;
                                        ChangeDialog.dialog.timer1.Enabled = true;
                                        dialog.StartPosition = FormStartPosition.CenterParent;
                                        textEdit_couponCode.Text = "";
                                        dialog.ShowDialog();
                                        return;
                                    }
                                    // Hands the refund to payMethod with an empty CouponInfo and
                                    // the amount locked to the original MAX_AMOUNT.
                                    // ShowDialog(returnsPay) blocks until payMethod closes, and
                                    // only then does this form close.
                                    CheckCouponCode.CouponInfo info1 = new CheckCouponCode.CouponInfo();
                                    payMethod.couponCode = originalOrderNoList;
                                    payMethod.saleOrderId = caseNo;
                                    payMethod.textBox_payAmount.Text = maxAmount;
                                    payMethod.textBox_payAmount.Enabled = false;
                                    payMethod.couponInfo = info1;
                                    payMethod.ShowDialog(returnsPay);

                                    Close();
                                }
                            }
                            else
                            {
                                // First-attempt reply. A code other than "200" falls to the else
                                // below, which shows data.subMsg.
                                if (jsonAlipayRevoke["code"].ToString() == "200")
                                {

                                    // The list is re-serialized and parsed again only to obtain
                                    // its elements as JTokens.
                                    string reqResult = jsonAlipayRevoke["data"]["certificateReverseResultList"].ToString();

                                    List<JToken> jsonResults = (Newtonsoft.Json.Linq.JToken.Parse(reqResult)).ToList();
                                    string result1 = "";
                                    string msg = "";
                                    if (jsonResults.Count() > 0)
                                    {
                                        // Overwrites result1 and msg on each pass, so only the
                                        // last element decides the outcome, which matches the
                                        // LastOrDefault check used after a retry.
                                        for (int t = 0; t < jsonResults.Count(); t++)
                                        {
                                            result1 = jsonResults[t]["result"].ToString();
                                            msg = jsonResults[t]["msg"].ToString();
                                        }
                                        // Contains("SUCCESS") also accepts any longer text that
                                        // includes it.
                                        if (result1.Contains("SUCCESS"))
                                        {
                                            CheckCouponCode.CouponInfo info1 = new CheckCouponCode.CouponInfo();
                                            payMethod.couponCode = originalOrderNoList;
                                            payMethod.saleOrderId = caseNo;
                                            payMethod.textBox_payAmount.Text = maxAmount;
                                            payMethod.textBox_payAmount.Enabled = false;
                                            payMethod.couponInfo = info1;
                                            payMethod.ShowDialog(returnsPay);

                                            Close();
                                        }
                                        else
                                        {
                                            // The failure message is the last element's msg as
                                            // returned by the service.
                                            dialog.title.Text = "提示信息";
                                            dialog.dialogImg.Image = SystemIcons.Information.ToBitmap();
                                            dialog.message.Text = msg.ToString();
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
                                        // An empty reverse-result list is treated as a failed
                                        // reversal.
                                        dialog.title.Text = "提示信息";
                                        dialog.dialogImg.Image = SystemIcons.Information.ToBitmap();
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

                                    // Non-200 replies are expected to carry data.subMsg, which
                                    // becomes the message text.
                                    dialog.title.Text = "提示信息";
                                    dialog.dialogImg.Image = SystemIcons.Information.ToBitmap();
                                    dialog.message.Text = jsonAlipayRevoke["data"]["subMsg"].ToString();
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
                else
                {
                    // Sale mode acts only when payMethod has a type and pay.payType is null or
                    // empty; otherwise the click does nothing. Branches are tried in order: Douyin
                    // (DYLK_PAY, a 16-character code, or text containing http/HTTP), Meituan
                    // (MEITUAN_PAY or 12 characters), Alipay (ALIPAY_PAY or 35 characters), CRM
                    // coupon (CRMQUAN_PAY_YY or 21 characters), and finally an unknown-code tip.
                    // An earlier match wins, so with ALIPAY_PAY selected a 16-character code still
                    // goes to Douyin.
                    if (!String.IsNullOrEmpty(payMethod.payMethodTypeId) && String.IsNullOrEmpty(pay.payType))
                    {

                        // An empty code stops before any branch is chosen.
                        if (String.IsNullOrEmpty(textEdit_couponCode.Text))
                        {
                            NewMessageDialog.showDialog("提示信息", "请输入正确的券码!");
                            return;
                        }
                        // Closes the dialog left from a previous attempt if it is still open,
                        // before a fresh one is prepared for this attempt.
                        if (dialog != null && !dialog.IsDisposed)
                        {
                            dialog.Close();
                        }

                        //抖音来客
                        if (payMethod.payMethodTypeId == "DYLK_PAY" || textEdit_couponCode.Text.Length == 16
                            || textEdit_couponCode.Text.Contains("http") || textEdit_couponCode.Text.Contains("HTTP"))
                        {
                            // One-coupon rule: if any existing pay line's trimmed type is
                            // ALIPAY_PAY, DYLK_PAY, MEITUAN_PAY or CRMQUAN_PAY_YY, the cashier is
                            // told and this form closes.
                            for (int i = 0; i < pay.payList.Count; i++)
                            {
                                if (pay.payList[i].payMethodTypeId.Trim().Equals("ALIPAY_PAY")
                                    || pay.payList[i].payMethodTypeId.Trim().Equals("DYLK_PAY")
                                    || pay.payList[i].payMethodTypeId.Trim().Equals("MEITUAN_PAY")
                                    || pay.payList[i].payMethodTypeId.Trim().Equals("CRMQUAN_PAY_YY"))
                                {
                                    NewMessageDialog.showDialog("提示消息", "单笔订单仅能使用一张优惠券！");
                                    this.Close();
                                    return;
                                }
                            }

                            // Same "querying" setup as the other branches. The dialog shows only
                            // if getDYCoupn reports an error.
                            dialog = ChangeDialog.GetChangeDialog();
                            dialog.title.Text = "提示信息";
                            dialog.message.Text = "正在查询可用优惠券和余额信息";
                            dialog.dialogImg.Image = SystemIcons.Information.ToBitmap();
                            ChangeDialog.second = 3;
                            ChangeDialog.dialog.timer1.Enabled = true;
                            dialog.confirmBtn.Enabled = false;
                            dialog.StartPosition = FormStartPosition.CenterParent;


                            // Builds {"shortUrl":<code>,"storeId":"…","products":["p1","p2"]}. The
                            // scanned text, short link or code, is sent as shortUrl, and each sale
                            // line adds its productId.
                            StringBuilder jsonDYbuilder = new StringBuilder();
                            jsonDYbuilder.Append("{\"shortUrl\":" + JsonConvert.ToString(textEdit_couponCode.Text) + ",\"storeId\":\"" + UserLoginModel.PRODUCT_STORE_ID + "\"" + ",\"products\":[");
                            for (int i = 0; i < saleItemsList.Count; i++)
                            {
                                jsonDYbuilder.Append("\"" + saleItemsList[i].productId + "\",");
                            }
                            // TrimEnd removes the comma left after the last product id. With no
                            // sale lines the text ends in "[", so the array closes as [].
                            string jsonDY = jsonDYbuilder.ToString().TrimEnd(',') + "]}";
                            string adressDY = SystemCommon.getStringSystemParam("MTCOUPON_URL") + "mark/api/coupon/douyin/consume";
                            // The consume call redeems the coupon. Its reply then fills payMethod
                            // through getDYCoupn.
                            this.result = RestClient.DYPost(adressDY, jsonDY);
                            logger.Info("DYLK_PAY 支付方式验证核销接口返回 " + result);
                            JObject jsonDYV = (JObject)JsonConvert.DeserializeObject(result);
                            // Same single-retry pattern as the reversal: the same path and body
                            // are sent to the SYSTEM_PARAM host.
                            if (result.Contains("网络异常"))
                            {

                                string NetWork = "MTCOUPON_URL";
                                string reqResult = getNetwork(NetWork);
                                result = RestClient.post(reqResult + "mark/api/coupon/douyin/consume", jsonDY);
                                logger.Info("DYLK_PAY 第二次支付方式验证核销接口返回 " + result);
                                if (result.Contains("网络异常"))
                                {
                                    // Both attempts reported a network error. Only the flag is
                                    // set, with no message shown on this path.
                                    resultCoupon = "neterror";
                                }
                                else
                                {
                                    getDYCoupn((JObject)JsonConvert.DeserializeObject(result));
                                }
                            }
                            else
                            {
                                getDYCoupn(jsonDYV);
                            }
                        }
                        //美团团购券

                        else if (payMethod.payMethodTypeId == "MEITUAN_PAY" || textEdit_couponCode.Text.Length == 12)
                        {

                            // Meituan uses a different rule: any existing pay line whose type is
                            // not MEITUAN_PAY blocks the coupon and closes the form. For example,
                            // a list holding one MEITUAN_PAY line passes, but a list holding one
                            // line of another type is blocked.
                            var notmtpay = pay.payList.Where(w => w.payMethodTypeId != "MEITUAN_PAY").ToList();
                            if (notmtpay != null && notmtpay.Count() > 0)
                            {
                                NewMessageDialog.showDialog("提示信息", "单笔订单仅能使用一张优惠券！");
                                this.Close();
                                return;
                            }
                            // The dialog is only displayed if getMTCoupn reports an error.
                            dialog = ChangeDialog.GetChangeDialog();
                            dialog.title.Text = "提示信息";
                            dialog.message.Text = "正在查询可用优惠券和余额信息";
                            dialog.dialogImg.Image = SystemIcons.Information.ToBitmap();
                            ChangeDialog.second = 3;
                            ChangeDialog.dialog.timer1.Enabled = true;
                            dialog.confirmBtn.Enabled = false;
                            dialog.StartPosition = FormStartPosition.CenterParent;
                            // Body is {"couponCode":<code>,"ePoiId":"<store>"}, with the store id
                            // in the ePoiId field.
                            string json = "{\"couponCode\":" + JsonConvert.ToString(textEdit_couponCode.Text) + ",\"ePoiId\":\"" + UserLoginModel.PRODUCT_STORE_ID + "\"}";
                            string adress = SystemCommon.getStringSystemParam("MTCOUPON_URL") + "mark/tuangou/coupon/couponPrepare";
                            // Stored in the result field because getMTCoupn parses that field
                            // rather than a parameter.
                            result = RestClient.post(adress, json);

                            // Single retry on the SYSTEM_PARAM host when the reply contains the
                            // network-error text.
                            if (result.Contains("网络异常"))
                            {

                                string NetWork = "MTCOUPON_URL";
                                string reqResult = getNetwork(NetWork);
                                result = RestClient.post(reqResult + "mark/tuangou/coupon/couponPrepare", json);
                                if (result.Contains("网络异常"))
                                {
                                    resultCoupon = "neterror";
                                }
                                else
                                {
                                    // result now holds the retried reply, which getMTCoupn reads.
                                    getMTCoupn();
                                }
                            }
                            else
                            {
                                getMTCoupn();
                            }

                        }
                        //支付宝团购券

                        else if (payMethod.payMethodTypeId == "ALIPAY_PAY" || textEdit_couponCode.Text.Length == 35)
                        {
                            // Same four-type one-coupon rule as the Douyin branch.
                            for (int i = 0; i < pay.payList.Count; i++)
                            {
                                if (pay.payList[i].payMethodTypeId.Trim().Equals("ALIPAY_PAY")
                                    || pay.payList[i].payMethodTypeId.Trim().Equals("DYLK_PAY")
                                    || pay.payList[i].payMethodTypeId.Trim().Equals("MEITUAN_PAY")
                                    || pay.payList[i].payMethodTypeId.Trim().Equals("CRMQUAN_PAY_YY"))
                                {
                                    NewMessageDialog.showDialog("提示消息", "单笔订单仅能使用一张优惠券！");
                                    this.Close();
                                    return;
                                }
                            }

                            dialog = ChangeDialog.GetChangeDialog();
                            dialog.title.Text = "提示信息";
                            dialog.message.Text = "正在查询可用优惠券和余额信息";
                            dialog.dialogImg.Image = SystemIcons.Information.ToBitmap();
                            ChangeDialog.second = 3;
                            ChangeDialog.dialog.timer1.Enabled = true;
                            dialog.confirmBtn.Enabled = false;
                            dialog.StartPosition = FormStartPosition.CenterParent;

                            // First attempt path on the configured MTCOUPON_URL base.
                            string adressAlipay = SystemCommon.getStringSystemParam("MTCOUPON_URL") + "mark/alipayTG/certificationPrepareuses";

                            // Body is {"encryptedData":<code>,"brandCode":"<flCode>"}, with the
                            // scanned code escaped by JsonConvert.ToString.
                            string jsonAlipay = "{\"encryptedData\":" + JsonConvert.ToString(textEdit_couponCode.Text) + ",\"brandCode\":\"" + PosCommons.CommonMethod.SystemCommon.flCode + "\"}";

                            // Stored in the result field because getAlipayCoupn parses that field.
                            result = RestClient.AlipayPostRequest(adressAlipay, jsonAlipay);

                            logger.Debug("ALIPAY_PAY 团购券验券接口返回 " + result);
                            // Single retry on the SYSTEM_PARAM host. It rebuilds the same body and
                            // posts it to the path appended just below.
                            if (result.Contains("网络异常"))
                            {

                                string NetWork = "MTCOUPON_URL";
                                string reqResult = getNetwork(NetWork);
                                // The retry URL is formed from the fallback host, this path and
                                // this query suffix.
                                reqResult = reqResult + "mark/alipayTG/certificationPrepareuse?encryptedData";
                                string json = "{\"encryptedData\":" + JsonConvert.ToString(textEdit_couponCode.Text) + ",\"brandCode\":\"" + PosCommons.CommonMethod.SystemCommon.flCode + "\"}";

                                result = RestClient.AlipayPostRequest(reqResult, json);
                                if (result.Contains("网络异常"))
                                {
                                    // Both attempts reported a network error. Only the flag is
                                    // set, with no message shown.
                                    resultCoupon = "neterror";
                                }
                                else
                                {
                                    getAlipayCoupn();
                                }
                            }
                            else
                            {
                                getAlipayCoupn();
                            }

                        }
                        else
                        {
                            //异业券
                            if (payMethod.payMethodTypeId == "CRMQUAN_PAY_YY" || textEdit_couponCode.Text.Length == 21) 
                            {
                                #region
                                // A sale that already carries an order promotion cannot take this
                                // coupon. Unlike the coupon-type check below, this returns without
                                // closing the form.
                                if (!string.IsNullOrEmpty(pay.orderPromoId))
                                {
                                    NewMessageDialog.showDialog("提示消息", "单笔订单只能使用一种优惠方式");
                                    return;
                                }

                                // Same four-type one-coupon rule as the other sale branches; a
                                // match closes the form.
                                for (int i = 0; i < pay.payList.Count; i++)
                                {
                                    if (pay.payList[i].payMethodTypeId.Trim().Equals("ALIPAY_PAY")
                                        || pay.payList[i].payMethodTypeId.Trim().Equals("DYLK_PAY")
                                        || pay.payList[i].payMethodTypeId.Trim().Equals("MEITUAN_PAY")
                                        || pay.payList[i].payMethodTypeId.Trim().Equals("CRMQUAN_PAY_YY"))
                                    {
                                        NewMessageDialog.showDialog("提示消息", "单笔订单仅能使用一张优惠券！");
                                        this.Close();
                                        return;
                                    }
                                }
                                // Amounts come from label text parsed in the current culture.
                                // These lines sit outside the inner try, so text that fails to
                                // parse ends in the outer catch, which only logs.
                                double paidamount = Convert.ToDouble(pay.label_paid.Text);
                                double amounttopay = Convert.ToDouble(pay.label4.Text);

                                double amounttoo = paidamount - amounttopay;

                                // Exact double comparison. For example, 50.00 paid against 50.00
                                // due gives 0 and stops with "amount satisfied", while any
                                // non-zero difference continues.
                                if (amounttoo == 0)
                                {

                                    NewMessageDialog.showDialog("提示消息", "金额已满足!");
                                    return;

                                }
                                // Exceptions from the verify and redeem calls are caught here and
                                // shown as a network error. The input is cleared so the code can
                                // be scanned again.
                                try
                                {


                                    // New pay line indexed one past the current count; for
                                    // example, 2 existing lines give payItemIndex 3.
                                    PayItem yyPayItem = new PayItem();
                                    yyPayItem.payItemIndex = pay.payList.Count + 1;
                                    // Timestamp taken once and reused in the sign computed after
                                    // verification.
                                    string clientTime = StringUtil.CreateTimeStamp();
                                    // Builds
                                    // {storeId:"…",couponCode:"…",couponType:"2",productData:[…]}.
                                    // The couponCode value is escaped and trimmed.
                                    string json = "{storeId:\"" + UserLoginModel.PRODUCT_STORE_ID + "\"" +
                                        ",couponCode:" + JsonConvert.ToString(this.textEdit_couponCode.Text.Trim()) + ",couponType:\"2\",productData:[";

                                    string jsondetil = string.Empty;
                                    // Each sale line adds
                                    // {productId:"P",quantity:"2",productUnitPrice:"9.5","actualAmount":"19"}-style
                                    // fields, using its saleNum, unitPrice and realPay as text.
                                    if (saleItemsList != null && saleItemsList.Count > 0)
                                    {
                                        foreach (SaleItem si in saleItemsList)
                                        {
                                            jsondetil = jsondetil + "{productId:\"" + si.productId + "\""
                                                + ",quantity:\"" + si.saleNum.ToString() + "\""
                                                + ",productUnitPrice:\"" + si.unitPrice.ToString() + "\""
                                                + ",\"actualAmount\":\"" + si.realPay.ToString()
                                                + "\"},";
                                        }
                                    }
                                    // Removes the comma after the last product object. With no
                                    // lines, productData stays empty.
                                    jsondetil = jsondetil.TrimEnd(',');

                                    json = json + jsondetil + "]}";

                                    logger.Info("异业券 验证 请求参数" + json);
                                    string adress = SystemCommon.getStringSystemParam("ZTCRMPAY_URL");
                                    // Verification is posted to the ZTCRMPAY_URL base with
                                    // postForCrm; the reply is logged below.
                                    string reqResult = RestClient.postForCrm(adress + "coupontoziyan/verifyCoupon", json);

                                    logger.Info("异业券 验证 接口返回信息" + reqResult);
                                    JObject resultJObjectMessage = (JObject)JsonConvert.DeserializeObject(reqResult);

                                    // A network-error msg ends the branch after the cashier
                                    // acknowledges it. The prepared pay line is never added to
                                    // pay.payList on this path, and the grid is only refreshed.
                                    if (resultJObjectMessage["msg"].Contains("网络异常！"))
                                    {

                                        if (NewMessageDialog.showDialog("提示消息", NewMessageDialog.MessageDialogStyle.Default, "异业券验证失败，请检查网络状态！") == DialogResult.OK)
                                        {
                                            yyPayItem.isSuccess = false;
                                        }
                                        this.pay.gridControl1.RefreshDataSource();
                                        return;
                                    }

                                    // The reply's "result" is itself JSON text and is parsed a
                                    // second time.
                                    JObject resultJObject = (JObject)JsonConvert.DeserializeObject(resultJObjectMessage["result"].ToString());

                                    if (resultJObject != null)
                                    {
                                        string store = "";
                                        string time = "";
                                        string status = "";
                                        // Having both time and status in the result means the
                                        // coupon was already used. The cashier sees where (store,
                                        // if present), when, and in what state, and the input is
                                        // cleared.
                                        if (resultJObject["time"] != null && resultJObject["status"] != null)
                                        {
                                            if (resultJObject["store"] != null)
                                            {
                                                store = resultJObject["store"].ToString();
                                            }
                                            time = resultJObject["time"].ToString();
                                            status = resultJObject["status"].ToString();
                                            NewMessageDialog.showDialog("提示消息", "该券已在" + store + "于" + time + "，" + status);
                                            textEdit_couponCode.Text = "";
                                            textEdit_couponCode.Focus();
                                            return;
                                        }
                                    }
                                    // Only code "200" proceeds to redemption. Any other code shows
                                    // msg and clears the input.
                                    if (resultJObjectMessage["code"] != null && "200".Equals(resultJObjectMessage["code"].ToString()))
                                    {

                                        JObject resultJDataObject = (JObject)JsonConvert.DeserializeObject(resultJObjectMessage["result"].ToString());
                                        string cardcode = this.textEdit_couponCode.Text.Trim();
                                        string appid = SystemCommon.getStringSystemParam("CRMPAY_APPID");
                                        string appsecret = SystemCommon.getStringSystemParam("CRMPAY_APPSECERET");
                                        // Sorts appid, appsecret and the timestamp with
                                        // StringUtil.OrderAscii, joins the three in that order,
                                        // and hashes them with StringUtil.Sha1 over UTF-8.
                                        string[] sortedSignParts = StringUtil.OrderAscii(new string[] { appid, appsecret, clientTime });
                                        string sign = StringUtil.Sha1(sortedSignParts[0] + sortedSignParts[1] + sortedSignParts[2], Encoding.UTF8);
                                        // Body is
                                        // {"cardCode":<code>,"fee":"<couponInterests>","orderNum":"<pay.orderId>","type":"2","storeId":"…"}.
                                        // fee is the double's default text; for example 20 becomes
                                        // "20" and 20.5 becomes "20.5".
                                        string useCouponJson = "{\"cardCode\":" + JsonConvert.ToString(cardcode) + ",\"fee\":\"" + Convert.ToDouble(resultJDataObject["couponInterests"]).ToString()
                                            + "\",\"orderNum\":\"" + this.pay.orderId + "\",\"type\":\"2\""
                                            + ",\"storeId\":\"" + UserLoginModel.PRODUCT_STORE_ID + "\"}";


                                        string adress1 = SystemCommon.getStringSystemParam("CRMPAY_URL");
                                        // useCoupon is posted to the same ZTCRMPAY_URL base as
                                        // verifyCoupon. This local result hides the field of the
                                        // same name.
                                        string result = RestClient.postForCrm(adress + "coupontoziyan/useCoupon", useCouponJson);

                                        logger.Info("异业券核销  请求地址：" + adress + "===" + useCouponJson);
                                        logger.Info("异业券核销  请求数据：" + adress + "======异业券核销  返回数据：" + result);

                                        // The outcome is decided in order: status "1" means
                                        // failure, then httpcode "200" means success, and anything
                                        // else is a failure that shows httpmsg.
                                        JObject resultJObject1 = (JObject)JsonConvert.DeserializeObject(result);

                                        //支付失败
                                        if (resultJObject1["status"] != null && "1".Equals(resultJObject1["status"].ToString()))
                                        {

                                            // On failure the line is marked unpaid only if the
                                            // cashier presses OK. It is not added to pay.payList
                                            // either way.
                                            if (NewMessageDialog.showDialog("提示消息", NewMessageDialog.MessageDialogStyle.Default, "支付失败，请检查余额是否充足或核查网络状态！") == DialogResult.OK)
                                            {
                                                yyPayItem.isSuccess = false;
                                                yyPayItem.statusId = "PMNT_NOT_PAID";
                                            }
                                            this.pay.gridControl1.RefreshDataSource();
                                            return;
                                        }
                                        else if (resultJObject1["httpcode"] != null && "200".Equals(resultJObject1["httpcode"].ToString()))
                                        {
                                            // Success marks the line received. stageType, when
                                            // present, is copied as the line's platform_type.
                                            yyPayItem.statusId = "PMNT_RECEIVED";
                                            yyPayItem.isSuccess = true;
                                            if (resultJObject1["stageType"] != null)
                                            {
                                                yyPayItem.platform_type = resultJObject1["stageType"].ToString();
                                            }
                                        }
                                        else
                                        {

                                            // Fallback failure, reached when neither status "1"
                                            // nor httpcode "200" is present.
                                            if (NewMessageDialog.showDialog("提示消息", NewMessageDialog.MessageDialogStyle.Default, "支付失败 " + resultJObject1["httpmsg"].ToString()) == DialogResult.OK)
                                            {
                                                yyPayItem.isSuccess = false;
                                                yyPayItem.statusId = "PMNT_NOT_PAID";
                                            }
                                            this.pay.gridControl1.RefreshDataSource();
                                            return;
                                        }

                                        // Amounts are re-read after the remote calls, and empty
                                        // label text counts as 0.
                                        double paid = Convert.ToDouble(string.IsNullOrEmpty(pay.label_paid.Text) ? "0" : pay.label_paid.Text);

                                        double amounttopayq = Convert.ToDouble(string.IsNullOrEmpty(pay.label4.Text) ? "0" : pay.label4.Text);

                                        // The coupon's value is added to the amount paid; for
                                        // example 30.00 paid plus couponInterests 20 gives 50,
                                        // shown as "50.00".
                                        paid += Convert.ToDouble(resultJDataObject["couponInterests"]);

                                        pay.label_paid.Text = paid.ToString("F2");

                                        // The pay line records couponFlAmount as its note,
                                        // couponInterests as maxAmount, the due amount as
                                        // shouldAmount, the trimmed code as extPaymentId, and a
                                        // new payment UUID.
                                        yyPayItem.payMethod = "异业电子券";
                                        yyPayItem.payNote = resultJDataObject["couponFlAmount"].ToString();
                                        yyPayItem.maxAmount = Convert.ToDecimal(resultJDataObject["couponInterests"]);
                                        yyPayItem.payNote = resultJDataObject["couponFlAmount"].ToString();
                                        yyPayItem.extPaymentId = this.textEdit_couponCode.Text.Trim();
                                        yyPayItem.shouldAmount = Convert.ToDecimal(amounttopayq);
                                        yyPayItem.paymentId = SetUpUUID.getPaymentUUID();
                                        yyPayItem.payMethodTypeId = "CRMQUAN_PAY_YY";
                                        // Formatting the current time and parsing it back drops
                                        // the fractional seconds from createdStamp.
                                        yyPayItem.createdStamp = Convert.ToDateTime(DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss"));

                                        // Adds the line to both the pay list and the method list.
                                        // Rebinding the grid and setting couponType to "yycoupon"
                                        // come before pay.pay recomputes the totals.
                                        pay.payList.Add(yyPayItem);

                                        pay.payItemListMethod.Add(yyPayItem.payMethodTypeId);
                                        pay.gridControl1.RefreshDataSource();
                                        pay.gridControl1.DataSource = pay.payList;
                                        pay.couponType = "yycoupon";

                                        // Hands the new paid total and the due amount to the sale
                                        // screen for recalculation, then this form closes.
                                        pay.pay(paid, amounttopayq);
                                        logger.Info("异业券刷新金额：" + paid.ToString(), "====="+ amounttopayq.ToString());
                                        Close();
                                    }
                                    else
                                    {
                                        NewMessageDialog.showDialog("提示消息", resultJObjectMessage["msg"].ToString());
                                        textEdit_couponCode.Text = "";
                                        textEdit_couponCode.Focus();
                                        return;
                                    }
                                }
                                catch (Exception excep)
                                {
                                    // Only the exception message is logged here; the cashier sees
                                    // a generic network-error notice.
                                    logger.Error("Payment simpleButtonOK_Click CRMQUAN_PAY_YY exception:" + excep.Message);
                                    NewMessageDialog.showDialog("提示消息", "网络异常!");

                                    textEdit_couponCode.Text = "";
                                    textEdit_couponCode.Focus();
                                    return;
                                }
                                #endregion
                            }
                            else // 未知券
                            {
                                // No branch matched the type or the code length, so a tip is shown
                                // for 3 seconds and nothing is sent.
                                TipsDialog.show("提示信息", "录入的券码错误，请使用平台支付方式重试！");
                                TipsDialog.second = 3;
                                TipsDialog.dialog.timer1.Enabled = true;
                                return;
                            }
                        } 
                    }
                }
            }
            catch (Exception excep)
            {
                // Logs the message and inner exception only. The cashier gets no message from this
                // catch.
                logger.Error("JHCheckCouponCode simpleButtonOK_Click:" + excep.Message + "获取导致当前异常的示例：" + excep.InnerException);
            }

        }

        #region 支付宝团购券验证
        /// <summary>
        /// Parses the Alipay prepare reply stored in result. On code "200" it takes the certificate
        /// list from data; an empty list means the coupon is already used. The last certificate's
        /// prices, title, encryptedCode and certificateId fill a CouponInfo, and the sale's orderId
        /// is attached before payMethod opens over pay. Non-200 codes show the service's subMsg.
        /// Exceptions are only logged.
        /// </summary>
        public void getAlipayCoupn()
        {
            #region MyRegion


            try
            {
                CheckCouponCode.CouponInfo info = new CheckCouponCode.CouponInfo();

                // The field holds the reply from the first attempt or, if one happened, from the
                // retry.
                JObject resultjson = (JObject)JsonConvert.DeserializeObject(result);

                if (resultjson != null)
                {
                    // A reply with no code is shown as an invalid-code message, and the input is
                    // cleared.
                    if (resultjson["code"] == null)
                    {
                        dialog.title.Text = "提示信息";
                        dialog.message.Text = "请输入12位的有效券码！";
                        dialog.dialogImg.Image = SystemIcons.Information.ToBitmap();
                        dialog.confirmBtn.Enabled = true;
                        textEdit_couponCode.Text = "";
                        ChangeDialog.second = 3;
                        ChangeDialog.dialog.timer1.Enabled = true;
                        dialog.StartPosition = FormStartPosition.CenterParent;
                        dialog.ShowDialog();
                        return;
                    }



                    //success
                    if (resultjson["code"].ToString() == "200")
                    {
                        // data is re-serialized and parsed again to get it as its own JObject.
                        string sessionStatus = resultjson["data"].ToString();

                        JObject responsejson = (JObject)JsonConvert.DeserializeObject(sessionStatus);

                        if (responsejson != null)
                        {
                            // The list's text is compared with "" and "[]" to detect that no
                            // certificate is available.
                            string list = responsejson["certificatePrepareInfoList"].ToString();

                            if (list.ToString() == "" || list.ToString() == "[]")
                            {
                                dialog.title.Text = "提示信息";
                                dialog.message.Text = "该券码已使用！";
                                dialog.dialogImg.Image = SystemIcons.Information.ToBitmap();
                                dialog.confirmBtn.Enabled = true;
                                textEdit_couponCode.Text = "";
                                ChangeDialog.second = 3;
                                ChangeDialog.dialog.timer1.Enabled = true;
                                dialog.StartPosition = FormStartPosition.CenterParent;
                                dialog.ShowDialog();
                                return;
                            }
                            string listValue = list.ToString();
                            // Parsing the list text yields its elements as JTokens.
                            List<JToken> jsonListName = (Newtonsoft.Json.Linq.JToken.Parse(listValue)).ToList();
                            if (jsonListName.Count() > 0)
                            {


                                // Each pass overwrites info, so with several certificates only the
                                // last one is used.
                                for (int i = 0; i < jsonListName.Count(); i++)
                                {
                                    info.dealValue = jsonListName[i]["amountInfo"]["originalPrice"].ToString();
                                    info.dealPrice = jsonListName[i]["amountInfo"]["salePrice"].ToString();
                                    info.dealTitle = jsonListName[i]["skuInfo"]["title"].ToString();
                                    info.couponCode = jsonListName[i]["encryptedCode"].ToString();
                                    info.certificateId = jsonListName[i]["certificateId"].ToString();
                                }
                            }

                            // Compares the coupon's original price with the amount due in label4.
                            // For example, a dealValue of 50 against 30.00 due asks whether to
                            // continue, and Cancel leaves this form open.
                            if (Convert.ToDecimal(info.dealValue) > Convert.ToDecimal(pay.label4.Text))
                            {
                                if (NewMessageDialog.showDialog("提示消息", NewMessageDialog.MessageDialogStyle.OKCancel, "菜金额为：" + pay.label4.Text +
                                    "\n" + "券金额为：" + info.dealValue + "\n" + "券金额大于已购买菜品金额" + "\n" + "是否继续结账！") == DialogResult.Cancel)
                                {
                                    return;
                                }
                            }
                            // Keeps the scanned text separately from the certificate's
                            // encryptedCode, which becomes payMethod.couponCode.
                            info.couponCodeMsg = textEdit_couponCode.Text;
                            info.orderId = responsejson["orderId"].ToString();
                            info.userId =responsejson["userId"].ToString();

                            info.code = responsejson["code"].ToString();
                            // payMethod's amount is fixed to the coupon's original price and
                            // locked before the modal is shown. This form closes only after
                            // payMethod returns.
                            payMethod.textBox_payAmount.Text = info.dealValue;
                            payMethod.textBox_payAmount.Enabled = false;
                            payMethod.couponCode = info.couponCode;
                            payMethod.saleOrderId = pay.orderId;
                            payMethod.payMethodTypeId = "ALIPAY_PAY";
                            payMethod.couponInfo = info;
                            payMethod.ShowDialog(pay);
                            Close();
                        }
                        else
                        {
                            // Taken when data does not parse to an object. The message then comes
                            // from data.subMsg.
                            dialog.title.Text = "提示信息";
                            dialog.message.Text = resultjson["data"]["subMsg"].ToString();
                            dialog.dialogImg.Image = SystemIcons.Information.ToBitmap();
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
                        // For code "500", a subMsg mentioning 参数有误encryptedData becomes a short
                        // invalid-code message and is logged. Any other subMsg shows only its text
                        // after the last colon; for example "a:b:c" shows "c", and text without a
                        // colon is shown whole.
                        if (resultjson["code"].ToString() == "500")
                        {

                            dialog.title.Text = "提示信息";
                            if (resultjson["data"]["subMsg"].ToString().Contains("参数有误encryptedData"))
                            {
                                dialog.message.Text = "券码错误";
                                logger.Error("支付宝团购券异常:" + resultjson["data"]["subMsg"].ToString());
                            }
                            else
                            {
                                string[] result = resultjson["data"]["subMsg"].ToString().Split(':');
                                var resultString = result[result.Length - 1];
                                dialog.message.Text = resultString;
                            }
                            dialog.dialogImg.Image = SystemIcons.Information.ToBitmap();
                            dialog.confirmBtn.Enabled = true;
                            textEdit_couponCode.Text = "";
                            ChangeDialog.second = 3;
                            ChangeDialog.dialog.timer1.Enabled = true;
                            dialog.StartPosition = FormStartPosition.CenterParent;
                            dialog.ShowDialog();
                            return;
                        }


                        // Codes other than 200 and 500 show subMsg unchanged.
                        dialog.title.Text = "提示信息";
                        dialog.message.Text = resultjson["data"]["subMsg"].ToString();
                        dialog.dialogImg.Image = SystemIcons.Information.ToBitmap();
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
                    // Reached when the reply deserializes to null.
                    dialog.title.Text = "提示信息";
                    dialog.message.Text = resultjson["data"]["subMsg"].ToString();
                    dialog.dialogImg.Image = SystemIcons.Information.ToBitmap();
                    dialog.confirmBtn.Enabled = true;
                    textEdit_couponCode.Text = "";
                    ChangeDialog.second = 3;
                    ChangeDialog.dialog.timer1.Enabled = true;
                    dialog.StartPosition = FormStartPosition.CenterParent;
                    dialog.ShowDialog();
                    return;
                }

            }
            catch (Exception excep)
            {
                logger.Error("JHCheckCouponCode getAlipayCoupn:" + excep.Message + "获取导致当前异常的示例：" + excep.InnerException);
            }
            #endregion
        }
        #endregion

        #region 美团券验证
        /// <summary>
        /// Deserializes the Meituan prepare reply from result into CouponInfo. code "0" opens
        /// payMethod over pay with the coupon's dealValue locked as the amount. "2" asks for a
        /// valid 12-digit code, and other codes show remark. A reply with no code falls through to
        /// the status check.
        /// </summary>
        public void getMTCoupn()
        {
            #region MyRegion

            try
            {
                CheckCouponCode.CouponInfo info = new CheckCouponCode.CouponInfo();
                info = JsonTools.DeserializeObject<CheckCouponCode.CouponInfo>(result);

                // When code is missing or empty, only the status check below runs. If status is
                // not "1" either, nothing is shown and the form stays open.
                if (!string.IsNullOrEmpty(info.code))
                {
                    if (info.code == "0")
                    {
                        // Same over-value prompt as the Alipay path. Cancel leaves this form open,
                        // and the code is not cleared.
                        if (Convert.ToDecimal(info.dealValue) > Convert.ToDecimal(pay.label4.Text))
                        {
                            if (NewMessageDialog.showDialog("提示消息", NewMessageDialog.MessageDialogStyle.OKCancel, "菜金额为：" + pay.label4.Text +
                                "\n" + "券金额为：" + info.dealValue + "\n" + "券金额大于已购买菜品金额" + "\n" + "是否继续结账！") == DialogResult.Cancel)
                            {
                                return;
                            }
                        }
                        // The MEITUAN_PAY type is set on payMethod before it is shown, so
                        // payMethod handles the sale as a Meituan payment.
                        payMethod.textBox_payAmount.Text = info.dealValue;
                        payMethod.textBox_payAmount.Enabled = false;
                        payMethod.couponCode = info.couponCode;
                        payMethod.saleOrderId = pay.orderId;
                        payMethod.couponInfo = info;
                        payMethod.payMethodTypeId = "MEITUAN_PAY";
                        payMethod.ShowDialog(pay);
                        this.Close();

                    }
                    else if (info.code == "2")
                    {
                        // Code "2" is reported as an invalid-code message rather than the
                        // service's remark.
                        dialog.title.Text = "提示信息";
                        dialog.message.Text = "请输入12位的有效券码！";
                        dialog.dialogImg.Image = SystemIcons.Information.ToBitmap();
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
                        // Any other non-empty code shows the service's remark.
                        dialog.title.Text = "提示信息";
                        dialog.message.Text = info.remark;
                        dialog.dialogImg.Image = SystemIcons.Information.ToBitmap();
                        dialog.confirmBtn.Enabled = true;
                        textEdit_couponCode.Text = "";
                        ChangeDialog.second = 3;
                        ChangeDialog.dialog.timer1.Enabled = true;
                        dialog.StartPosition = FormStartPosition.CenterParent;
                        dialog.ShowDialog();
                        return;
                    }
                }

                // status "1" carries an error text in msg.
                if (info.status == "1")
                {
                    dialog.title.Text = "提示信息";
                    dialog.message.Text = info.msg;
                    dialog.dialogImg.Image = SystemIcons.Information.ToBitmap();
                    dialog.confirmBtn.Enabled = true;
                    ChangeDialog.second = 3;
                    ChangeDialog.dialog.timer1.Enabled = true;
                    textEdit_couponCode.Text = "";
                    dialog.StartPosition = FormStartPosition.CenterParent;
                    dialog.ShowDialog();
                    return;
                }

            }
            catch (Exception excep)
            {
                logger.Error("JHCheckCouponCode getMTCoupn:" + excep.Message + "获取导致当前异常的示例：" + excep.InnerException);
            }
            #endregion
        }

        #endregion
        #region 抖音券验证
        /// <summary>
        /// Handles the Douyin consume reply. Top-level code "0" means the call succeeded, and data
        /// is deserialized into CouponInfo. A non-empty info.code is the redeemed coupon, which
        /// opens payMethod over pay. Otherwise remark is shown. A non-zero top-level code shows
        /// msg.
        /// </summary>
        public void getDYCoupn(JObject resultjsonDY)
        {
            #region MyRegion

            try
            {
                if (resultjsonDY["code"].ToString() == "0")
                {

                    CheckCouponCode.CouponInfo info = new CheckCouponCode.CouponInfo();
                    info = JsonTools.DeserializeObject<CheckCouponCode.CouponInfo>(resultjsonDY["data"].ToString());

                    if (!string.IsNullOrEmpty(info.code))
                    {
                        // listMarketAmount is divided by 100 before display; for example 3990
                        // becomes 39.9, shown as "39.90".
                        payMethod.textBox_payAmount.Text = (Convert.ToDecimal(info.listMarketAmount) / 100).ToString("F2");
                        payMethod.textBox_payAmount.Enabled = false;
                        // The coupon code returned by Douyin, not the scanned text, becomes
                        // payMethod.couponCode.
                        payMethod.couponCode = info.code;
                        payMethod.saleOrderId = pay.orderId;
                        payMethod.couponInfo = info;
                        payMethod.payMethodTypeId = "DYLK_PAY";
                        payMethod.ShowDialog(pay);
                        this.Close();

                    }
                    else
                    {
                        // A successful call with no coupon code in data is treated as a rejection,
                        // using the service's remark.
                        dialog.title.Text = "提示信息";
                        dialog.message.Text = info.remark;
                        dialog.dialogImg.Image = SystemIcons.Information.ToBitmap();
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
                    // Non-zero code: the service's msg is shown and the input cleared.
                    dialog.title.Text = "提示信息";
                    dialog.message.Text = resultjsonDY["msg"].ToString();
                    dialog.dialogImg.Image = SystemIcons.Information.ToBitmap();
                    dialog.confirmBtn.Enabled = true;
                    ChangeDialog.second = 3;
                    ChangeDialog.dialog.timer1.Enabled = true;
                    dialog.StartPosition = FormStartPosition.CenterParent;
                    textEdit_couponCode.Text = "";
                    dialog.ShowDialog();
                    return;
                }

            }
            catch (Exception excep)
            {
                logger.Error("JHCheckCouponCode getDYCoupn:" + excep.Message + "获取导致当前异常的示例：" + excep.InnerException);
            }
            #endregion
        }
        #endregion
        #region 抖音券撤销验证

        /// <summary>
        /// Checks a Douyin reversal reply. It goes on only when code is "0" and msg contains 核销成功.
        /// It then looks up the original payment by the scanned code in today's orders, to open the
        /// refund screen with the recorded amount.
        /// </summary>
        public void getDYRevokeCoupn(JObject resultjsonDY)
        {
            #region MyRegion
            try
            {
                if (resultjsonDY["code"].ToString() == "0" && resultjsonDY["msg"].ToString().Contains("核销成功"))
                {
                        // Same posting-date restriction as the Alipay reversal lookup.
                        string posingData = getPosingDate();

                        // Same filters as the Alipay reversal query (code, status not '1', posting
                        // date, store), without the user and transaction columns.
                        string sql = @"select  oh.ORDER_ID,oh.PRODUCT_STORE_ID,oh.POSTING_DATE,
                                            oh.RETURN_APPLY_STATUS,p.PAYMENT_ID ,p.EXT_PAYMENT_ID,
                                            p.PAY_NOTE,p.PAYMENT_METHOD_TYPE_ID,p.MAX_AMOUNT,p.SHOULD_AMOUNT
                                            from ORDER_HEADER oh
                                            LEFT JOIN PAYMENT p on p.ORDER_ID = oh.ORDER_ID WHERE p.EXT_PAYMENT_ID 
                                            = '" + SqlQuote(textEdit_couponCode.Text) + @"' and oh.RETURN_APPLY_STATUS not in('1')  and oh.POSTING_DATE = '" + posingData + "' and oh.PRODUCT_STORE_ID='" + UserLoginModel.PRODUCT_STORE_ID + "' ";
                        DataBase db = new DataBase();
                        List<Dictionary<string, Object>> dicList = db.getDictionaryList(sql);
                        if (dicList.Count > 0)
                        {
                            // The first matching row opens the refund screen over returnsPay once.
                            // saleOrderId is not set on this path.
                            foreach (Dictionary<string, Object> dic in dicList)
                            {
                            CheckCouponCode.CouponInfo info = new CheckCouponCode.CouponInfo();
                            payMethod.textBox_payAmount.Text = Convert.ToDecimal(dic["MAX_AMOUNT"].ToString()).ToString("F2");
                            payMethod.textBox_payAmount.Enabled = false;
                            payMethod.couponCode = dic["EXT_PAYMENT_ID"].ToString();
                            payMethod.couponInfo = info;
                            payMethod.ShowDialog(returnsPay);
                            this.Close();
                            break;
                            }
                        }
                        else
                        {
                        // The remote reversal went through, but no local redemption was found for
                        // today's posting date.
                        dialog.title.Text = "提示信息";
                        dialog.message.Text = "未找到当前券码核销记录，请确认券码正确性！";
                        dialog.dialogImg.Image = SystemIcons.Information.ToBitmap();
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
                    // Any other reply shows the service's msg.
                    dialog.title.Text = "提示信息";
                    dialog.message.Text = resultjsonDY["msg"].ToString();
                    dialog.dialogImg.Image = SystemIcons.Information.ToBitmap();
                    dialog.confirmBtn.Enabled = true;
                    ChangeDialog.second = 3;
                    ChangeDialog.dialog.timer1.Enabled = true;
                    dialog.StartPosition = FormStartPosition.CenterParent;
                    textEdit_couponCode.Text = "";
                    dialog.ShowDialog();
                    return;
                }

            }
            catch (Exception excep)
            {
                // Exceptions, such as a reply without code or msg, are only logged.
                logger.Error("JHCheckCouponCode getDYRevokeCoupn:" + excep.Message + "获取导致当前异常的示例：" + excep.InnerException);
            }
            #endregion
        }
        #endregion

        #region 支付宝券撤销验证

        /// <summary>
        /// Looks up today's redemption of the scanned code and feeds its MAX_AMOUNT and
        /// EXT_PAYMENT_ID to payMethod, which is shown over the sale screen with the sale's
        /// orderId. No remote call is made.
        /// </summary>
        public void getAlipayRevokeCoupn()
        {
            #region MyRegion
            try
            {
                string posingData = getPosingDate();

                // Unlike the other reversal lookups, this one also excludes orders whose
                // RETURN_APPLY_STATUS is '2'.
                string sql = @"select  oh.ORDER_ID,oh.PRODUCT_STORE_ID,oh.POSTING_DATE,
                                            oh.RETURN_APPLY_STATUS,p.PAYMENT_ID ,p.EXT_PAYMENT_ID,
                                            p.PAY_NOTE,p.PAYMENT_METHOD_TYPE_ID,p.MAX_AMOUNT,p.SHOULD_AMOUNT
                                            from ORDER_HEADER oh
                                            LEFT JOIN PAYMENT p on p.ORDER_ID = oh.ORDER_ID WHERE p.EXT_PAYMENT_ID 
                                            = '" + SqlQuote(textEdit_couponCode.Text) + @"' and oh.RETURN_APPLY_STATUS not in('1', '2')  and oh.POSTING_DATE = '" + posingData + "' and oh.PRODUCT_STORE_ID='" + UserLoginModel.PRODUCT_STORE_ID + "' ";
                DataBase db = new DataBase();
                List<Dictionary<string, Object>> dicList = db.getDictionaryList(sql);
                // An empty result shows the not-found message and clears the input.
                if (dicList.Count > 0)
                {
                    foreach (Dictionary<string, Object> dic in dicList)
                    {
                        CheckCouponCode.CouponInfo info = new CheckCouponCode.CouponInfo();
                        payMethod.textBox_payAmount.Text = Convert.ToDecimal(dic["MAX_AMOUNT"].ToString()).ToString("F2");
                        payMethod.textBox_payAmount.Enabled = false;
                        payMethod.couponCode = dic["EXT_PAYMENT_ID"].ToString();
                        payMethod.saleOrderId = pay.orderId;
                        payMethod.couponInfo = info;
                        payMethod.ShowDialog(pay);
                        this.Close();
                    }
                }
                else
                {
                    dialog.title.Text = "提示信息";
                    dialog.message.Text = "未找到当前券码核销记录，请确认券码正确性！";
                    dialog.dialogImg.Image = SystemIcons.Information.ToBitmap();
                    dialog.confirmBtn.Enabled = true;
                    ChangeDialog.second = 3;
                    ChangeDialog.dialog.timer1.Enabled = true;
                    dialog.StartPosition = FormStartPosition.CenterParent;
                    textEdit_couponCode.Text = "";
                    dialog.ShowDialog();
                    return;
                }

            }
            catch (Exception excep)
            {
                logger.Error("JHCheckCouponCode getDYRevokeCoupn:" + excep.Message + "获取导致当前异常的示例：" + excep.InnerException);
            }
            #endregion
        }
        #endregion
        #region 获取过账日期
        /// <summary>
        /// Returns the store's posting date as text in the current culture's default date-and-time
        /// format. The SQL lookups compare POSTING_DATE with this text.
        /// </summary>
        public String getPosingDate()
        {
            // The default DateTime value remains if getPostingData does not fill it through the
            // ref argument.
            DateTime date = new DateTime();

            ReturnBaseModel returnBase = DbBLL.getPostingData(UserLoginModel.PRODUCT_STORE_ID, ref date);
            // A null result or flag "F" counts as failure. The cashier is warned, but the default
            // date's text is still returned, so callers go on and query with it.
            if (returnBase == null || returnBase.flag == "F")
            {
                NewMessageDialog.showDialog("提示信息", NewMessageDialog.MessageDialogStyle.Error, "获取门店过账日期失败！");
                return date.ToString();
            }
            return date.ToString();
        }
        /// <summary>
        /// Reads the REGEXP_STR column of SYSTEM_PARAM for the given PARAM_NAME and returns the
        /// first row's non-empty value. Otherwise it returns "", in which case callers append their
        /// path to an empty host.
        /// </summary>
        public string getNetwork(string network)
        {
            #region MyRegion
            string wanghost = "";
            DataBase db = new DataBase();
            StringBuilder sqlStr = new StringBuilder();
            // The name is quoted with SqlQuote before being placed in the literal.
            sqlStr.Append(" select  REGEXP_STR  from SYSTEM_PARAM where PARAM_NAME=  '" + SqlQuote(network) + "' ");

            List<SystemParam> tables = db.GetDataSql<SystemParam>(sqlStr.ToString(), null);
            if (tables != null && tables.Count > 0)
            {
                if (!string.IsNullOrEmpty(tables[0].REGEXP_STR))
                {
                    wanghost = tables[0].REGEXP_STR;
                }
            }
            return wanghost;
            #endregion

        }

        #endregion
        /// <summary>
        /// Shared by the digit, "00" and "." buttons. Each sends its caption as keystrokes to the
        /// focused control; for example "00" types two zeros. The buttons have AllowFocus off, so
        /// focus stays in the input box.
        /// </summary>
        private void simpleButton9_Click(object sender, EventArgs e)
        {
            SendKeys.Send(((SimpleButton)sender).Text);
        }

        /// <summary>
        /// Sends a Backspace keystroke to the focused input rather than editing Text directly.
        /// </summary>
        private void simpleButtonBackSpace_Click(object sender, EventArgs e)
        {
            SendKeys.Send("{BACKSPACE}");
        }

        /// <summary>
        /// Clears the whole input in one step.
        /// </summary>
        private void simpleButtonClear_Click(object sender, EventArgs e)
        {
            this.textEdit_couponCode.Text = "";
        }

        /// <summary>
        /// Closes without touching payMethod or the sale.
        /// </summary>
        private void simpleButtonCancel_Click(object sender, EventArgs e)
        {
            this.Close();
        }

        /// <summary>
        /// Sets the OK caption before display. Return mode shows "reverse now" for DYLK_PAY and
        /// ALIPAY_PAY. Sale mode shows "redeem now" when pay.payType is null and "reverse now"
        /// otherwise. Other types keep the designer caption.
        /// </summary>
        private void JHCheckCouponCode_Load(object sender, EventArgs e)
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
                //第一次支付的是否为抖音券
                if (pay.payType == null && payMethod.payMethodTypeId == "DYLK_PAY")
                {
                    // The caption uses \n line breaks to stack the characters vertically on the
                    // tall button.
                    simpleButtonOK.Text = "立\n即\n核\n销";
                }
                else if (pay.payType != null && payMethod.payMethodTypeId == "DYLK_PAY")
                {
                    simpleButtonOK.Text = "立\n即\n撤\n销";
                }
                //第一次支付的是否为支付宝
                if (pay.payType == null && payMethod.payMethodTypeId == "ALIPAY_PAY")
                {
                    simpleButtonOK.Text = "立\n即\n核\n销";
                }
                else if (pay.payType != null && payMethod.payMethodTypeId == "ALIPAY_PAY")
                {
                    simpleButtonOK.Text = "立\n即\n撤\n销";
                }
            }

            // Turning the IME off lets scanner and keypad input reach the box unchanged.
            textEdit_couponCode.ImeMode = ImeMode.Disable;
        }

        /// <summary>
        /// Enter submits, as if OK were pressed. sender and e are passed as null, which the handler
        /// does not read.
        /// </summary>
        private void textEdit_couponCode_KeyDown(object sender, KeyEventArgs e)
        {
            try
            {
                if (e.KeyCode == Keys.Enter)
                {
                    simpleButtonOK_Click(null, null);
                }
            }
            catch (Exception excep)
            {
                logger.Error("PayMethod textEdit_couponCode_KeyDown:" + excep.Message + "获取导致当前异常的示例：" + excep.InnerException);
            }
        }

        /// <summary>
        /// Standard designer dispose: the components container is released only when disposing is
        /// true.
        /// </summary>
        protected override void Dispose(bool disposing)
        {
            if (disposing && (components != null))
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }

        #region 组建的代码
        /// <summary>
        /// Designer layout: a 364×448 borderless form with the title, prompt and input in the top
        /// panel. Below is a keypad of 88×60 keys, with backspace and clear on the right and a tall
        /// OK button spanning the bottom two rows. The "." key starts disabled and the input
        /// accepts up to 9999 characters.
        /// </summary>
        private void InitializeComponent()
        {
            this.simpleButtonOK = new DevExpress.XtraEditors.SimpleButton();
            this.simpleButtonCancel = new DevExpress.XtraEditors.SimpleButton();
            this.simpleButtonPoint = new DevExpress.XtraEditors.SimpleButton();
            this.simpleButton00 = new DevExpress.XtraEditors.SimpleButton();
            this.simpleButton0 = new DevExpress.XtraEditors.SimpleButton();
            this.simpleButton3 = new DevExpress.XtraEditors.SimpleButton();
            this.simpleButton2 = new DevExpress.XtraEditors.SimpleButton();
            this.simpleButton1 = new DevExpress.XtraEditors.SimpleButton();
            this.simpleButtonClear = new DevExpress.XtraEditors.SimpleButton();
            this.simpleButton6 = new DevExpress.XtraEditors.SimpleButton();
            this.simpleButton5 = new DevExpress.XtraEditors.SimpleButton();
            this.simpleButton4 = new DevExpress.XtraEditors.SimpleButton();
            this.simpleButtonBackSpace = new DevExpress.XtraEditors.SimpleButton();
            this.simpleButton9 = new DevExpress.XtraEditors.SimpleButton();
            this.simpleButton8 = new DevExpress.XtraEditors.SimpleButton();
            this.simpleButton7 = new DevExpress.XtraEditors.SimpleButton();
            this.panel2 = new System.Windows.Forms.Panel();
            this.label_pay = new System.Windows.Forms.Label();
            this.label2 = new System.Windows.Forms.Label();
            this.textEdit_couponCode = new DevExpress.XtraEditors.TextEdit();
            this.label1 = new System.Windows.Forms.Label();
            this.panel2.SuspendLayout();
            ((System.ComponentModel.ISupportInitialize)(this.textEdit_couponCode.Properties)).BeginInit();
            this.SuspendLayout();
            // 
            // simpleButtonOK
            // 
            this.simpleButtonOK.AllowFocus = false;
            this.simpleButtonOK.Appearance.Font = new System.Drawing.Font("微软雅黑", 16F, System.Drawing.FontStyle.Bold);
            this.simpleButtonOK.Appearance.Options.UseFont = true;
            this.simpleButtonOK.Location = new System.Drawing.Point(264, 255);
            this.simpleButtonOK.Margin = new System.Windows.Forms.Padding(0);
            this.simpleButtonOK.Name = "simpleButtonOK";
            this.simpleButtonOK.Size = new System.Drawing.Size(100, 193);
            this.simpleButtonOK.TabIndex = 34;
            this.simpleButtonOK.Text = "立\r\n即\r\n验\r\n证";
            this.simpleButtonOK.Click += new System.EventHandler(this.simpleButtonOK_Click);
            // 
            // simpleButtonCancel
            // 
            this.simpleButtonCancel.AllowFocus = false;
            this.simpleButtonCancel.Appearance.Font = new System.Drawing.Font("微软雅黑", 16F, System.Drawing.FontStyle.Bold);
            this.simpleButtonCancel.Appearance.Options.UseFont = true;
            this.simpleButtonCancel.Location = new System.Drawing.Point(0, 375);
            this.simpleButtonCancel.Margin = new System.Windows.Forms.Padding(0);
            this.simpleButtonCancel.Name = "simpleButtonCancel";
            this.simpleButtonCancel.Size = new System.Drawing.Size(264, 73);
            this.simpleButtonCancel.TabIndex = 33;
            this.simpleButtonCancel.Text = "返            回";
            this.simpleButtonCancel.Click += new System.EventHandler(this.simpleButtonCancel_Click);
            // 
            // simpleButtonPoint
            // 
            this.simpleButtonPoint.AllowFocus = false;
            this.simpleButtonPoint.Appearance.Font = new System.Drawing.Font("微软雅黑", 16F, System.Drawing.FontStyle.Bold);
            this.simpleButtonPoint.Appearance.Options.UseFont = true;
            this.simpleButtonPoint.Enabled = false;
            this.simpleButtonPoint.Location = new System.Drawing.Point(176, 315);
            this.simpleButtonPoint.Margin = new System.Windows.Forms.Padding(0);
            this.simpleButtonPoint.Name = "simpleButtonPoint";
            this.simpleButtonPoint.Size = new System.Drawing.Size(88, 60);
            this.simpleButtonPoint.TabIndex = 32;
            this.simpleButtonPoint.Text = ".";
            this.simpleButtonPoint.Click += new System.EventHandler(this.simpleButton9_Click);
            // 
            // simpleButton00
            // 
            this.simpleButton00.AllowFocus = false;
            this.simpleButton00.Appearance.Font = new System.Drawing.Font("微软雅黑", 16F, System.Drawing.FontStyle.Bold);
            this.simpleButton00.Appearance.Options.UseFont = true;
            this.simpleButton00.Location = new System.Drawing.Point(88, 315);
            this.simpleButton00.Margin = new System.Windows.Forms.Padding(0);
            this.simpleButton00.Name = "simpleButton00";
            this.simpleButton00.Size = new System.Drawing.Size(88, 60);
            this.simpleButton00.TabIndex = 31;
            this.simpleButton00.Text = "00";
            this.simpleButton00.Click += new System.EventHandler(this.simpleButton9_Click);
            // 
            // simpleButton0
            // 
            this.simpleButton0.AllowFocus = false;
            this.simpleButton0.Appearance.Font = new System.Drawing.Font("微软雅黑", 16F, System.Drawing.FontStyle.Bold);
            this.simpleButton0.Appearance.Options.UseFont = true;
            this.simpleButton0.Location = new System.Drawing.Point(0, 315);
            this.simpleButton0.Margin = new System.Windows.Forms.Padding(0);
            this.simpleButton0.Name = "simpleButton0";
            this.simpleButton0.Size = new System.Drawing.Size(88, 60);
            this.simpleButton0.TabIndex = 30;
            this.simpleButton0.Text = "0";
            this.simpleButton0.Click += new System.EventHandler(this.simpleButton9_Click);
            // 
            // simpleButton3
            // 
            this.simpleButton3.AllowFocus = false;
            this.simpleButton3.Appearance.Font = new System.Drawing.Font("微软雅黑", 16F, System.Drawing.FontStyle.Bold);
            this.simpleButton3.Appearance.Options.UseFont = true;
            this.simpleButton3.Location = new System.Drawing.Point(176, 255);
            this.simpleButton3.Margin = new System.Windows.Forms.Padding(0);
            this.simpleButton3.Name = "simpleButton3";
            this.simpleButton3.Size = new System.Drawing.Size(88, 60);
            this.simpleButton3.TabIndex = 29;
            this.simpleButton3.Text = "3";
            this.simpleButton3.Click += new System.EventHandler(this.simpleButton9_Click);
            // 
            // simpleButton2
            // 
            this.simpleButton2.AllowFocus = false;
            this.simpleButton2.Appearance.Font = new System.Drawing.Font("微软雅黑", 16F, System.Drawing.FontStyle.Bold);
            this.simpleButton2.Appearance.Options.UseFont = true;
            this.simpleButton2.Location = new System.Drawing.Point(88, 255);
            this.simpleButton2.Margin = new System.Windows.Forms.Padding(0);
            this.simpleButton2.Name = "simpleButton2";
            this.simpleButton2.Size = new System.Drawing.Size(88, 60);
            this.simpleButton2.TabIndex = 28;
            this.simpleButton2.Text = "2";
            this.simpleButton2.Click += new System.EventHandler(this.simpleButton9_Click);
            // 
            // simpleButton1
            // 
            this.simpleButton1.AllowFocus = false;
            this.simpleButton1.Appearance.Font = new System.Drawing.Font("微软雅黑", 16F, System.Drawing.FontStyle.Bold);
            this.simpleButton1.Appearance.Options.UseFont = true;
            this.simpleButton1.Location = new System.Drawing.Point(0, 255);
            this.simpleButton1.Margin = new System.Windows.Forms.Padding(0);
            this.simpleButton1.Name = "simpleButton1";
            this.simpleButton1.Size = new System.Drawing.Size(88, 60);
            this.simpleButton1.TabIndex = 27;
            this.simpleButton1.Text = "1";
            this.simpleButton1.Click += new System.EventHandler(this.simpleButton9_Click);
            // 
            // simpleButtonClear
            // 
            this.simpleButtonClear.AllowFocus = false;
            this.simpleButtonClear.Appearance.Font = new System.Drawing.Font("微软雅黑", 16F, System.Drawing.FontStyle.Bold);
            this.simpleButtonClear.Appearance.Options.UseFont = true;
            this.simpleButtonClear.Location = new System.Drawing.Point(264, 195);
            this.simpleButtonClear.Margin = new System.Windows.Forms.Padding(0);
            this.simpleButtonClear.Name = "simpleButtonClear";
            this.simpleButtonClear.Size = new System.Drawing.Size(100, 60);
            this.simpleButtonClear.TabIndex = 26;
            this.simpleButtonClear.Text = "清空";
            this.simpleButtonClear.Click += new System.EventHandler(this.simpleButtonClear_Click);
            // 
            // simpleButton6
            // 
            this.simpleButton6.AllowFocus = false;
            this.simpleButton6.Appearance.Font = new System.Drawing.Font("微软雅黑", 16F, System.Drawing.FontStyle.Bold);
            this.simpleButton6.Appearance.Options.UseFont = true;
            this.simpleButton6.Location = new System.Drawing.Point(176, 195);
            this.simpleButton6.Margin = new System.Windows.Forms.Padding(0);
            this.simpleButton6.Name = "simpleButton6";
            this.simpleButton6.Size = new System.Drawing.Size(88, 60);
            this.simpleButton6.TabIndex = 25;
            this.simpleButton6.Text = "6";
            this.simpleButton6.Click += new System.EventHandler(this.simpleButton9_Click);
            // 
            // simpleButton5
            // 
            this.simpleButton5.AllowFocus = false;
            this.simpleButton5.Appearance.Font = new System.Drawing.Font("微软雅黑", 16F, System.Drawing.FontStyle.Bold);
            this.simpleButton5.Appearance.Options.UseFont = true;
            this.simpleButton5.Location = new System.Drawing.Point(88, 195);
            this.simpleButton5.Margin = new System.Windows.Forms.Padding(0);
            this.simpleButton5.Name = "simpleButton5";
            this.simpleButton5.Size = new System.Drawing.Size(88, 60);
            this.simpleButton5.TabIndex = 24;
            this.simpleButton5.Text = "5";
            this.simpleButton5.Click += new System.EventHandler(this.simpleButton9_Click);
            // 
            // simpleButton4
            // 
            this.simpleButton4.AllowFocus = false;
            this.simpleButton4.Appearance.Font = new System.Drawing.Font("微软雅黑", 16F, System.Drawing.FontStyle.Bold);
            this.simpleButton4.Appearance.Options.UseFont = true;
            this.simpleButton4.Location = new System.Drawing.Point(0, 195);
            this.simpleButton4.Margin = new System.Windows.Forms.Padding(0);
            this.simpleButton4.Name = "simpleButton4";
            this.simpleButton4.Size = new System.Drawing.Size(88, 60);
            this.simpleButton4.TabIndex = 23;
            this.simpleButton4.Text = "4";
            this.simpleButton4.Click += new System.EventHandler(this.simpleButton9_Click);
            // 
            // simpleButtonBackSpace
            // 
            this.simpleButtonBackSpace.AllowFocus = false;
            this.simpleButtonBackSpace.Appearance.Font = new System.Drawing.Font("微软雅黑", 16F, System.Drawing.FontStyle.Bold);
            this.simpleButtonBackSpace.Appearance.Options.UseFont = true;
            this.simpleButtonBackSpace.Location = new System.Drawing.Point(264, 135);
            this.simpleButtonBackSpace.Margin = new System.Windows.Forms.Padding(0);
            this.simpleButtonBackSpace.Name = "simpleButtonBackSpace";
            this.simpleButtonBackSpace.Size = new System.Drawing.Size(100, 60);
            this.simpleButtonBackSpace.TabIndex = 22;
            this.simpleButtonBackSpace.Text = "退格";
            this.simpleButtonBackSpace.Click += new System.EventHandler(this.simpleButtonBackSpace_Click);
            // 
            // simpleButton9
            // 
            this.simpleButton9.AllowFocus = false;
            this.simpleButton9.Appearance.Font = new System.Drawing.Font("微软雅黑", 16F, System.Drawing.FontStyle.Bold);
            this.simpleButton9.Appearance.Options.UseFont = true;
            this.simpleButton9.Location = new System.Drawing.Point(176, 135);
            this.simpleButton9.Margin = new System.Windows.Forms.Padding(0);
            this.simpleButton9.Name = "simpleButton9";
            this.simpleButton9.Size = new System.Drawing.Size(88, 60);
            this.simpleButton9.TabIndex = 21;
            this.simpleButton9.Text = "9";
            this.simpleButton9.Click += new System.EventHandler(this.simpleButton9_Click);
            // 
            // simpleButton8
            // 
            this.simpleButton8.AllowFocus = false;
            this.simpleButton8.Appearance.Font = new System.Drawing.Font("微软雅黑", 16F, System.Drawing.FontStyle.Bold);
            this.simpleButton8.Appearance.Options.UseFont = true;
            this.simpleButton8.Location = new System.Drawing.Point(88, 135);
            this.simpleButton8.Margin = new System.Windows.Forms.Padding(0);
            this.simpleButton8.Name = "simpleButton8";
            this.simpleButton8.Size = new System.Drawing.Size(88, 60);
            this.simpleButton8.TabIndex = 20;
            this.simpleButton8.Text = "8";
            this.simpleButton8.Click += new System.EventHandler(this.simpleButton9_Click);
            // 
            // simpleButton7
            // 
            this.simpleButton7.AllowFocus = false;
            this.simpleButton7.Appearance.Font = new System.Drawing.Font("微软雅黑", 16F, System.Drawing.FontStyle.Bold);
            this.simpleButton7.Appearance.Options.UseFont = true;
            this.simpleButton7.Location = new System.Drawing.Point(0, 135);
            this.simpleButton7.Margin = new System.Windows.Forms.Padding(0);
            this.simpleButton7.Name = "simpleButton7";
            this.simpleButton7.Size = new System.Drawing.Size(88, 60);
            this.simpleButton7.TabIndex = 19;
            this.simpleButton7.Text = "7";
            this.simpleButton7.Click += new System.EventHandler(this.simpleButton9_Click);
            // 
            // panel2
            // 
            this.panel2.Controls.Add(this.label_pay);
            this.panel2.Controls.Add(this.label2);
            this.panel2.Controls.Add(this.textEdit_couponCode);
            this.panel2.Controls.Add(this.label1);
            this.panel2.Location = new System.Drawing.Point(0, 0);
            this.panel2.Margin = new System.Windows.Forms.Padding(0);
            this.panel2.Name = "panel2";
            this.panel2.Size = new System.Drawing.Size(364, 135);
            this.panel2.TabIndex = 35;
            // 
            // label_pay
            // 
            this.label_pay.AutoSize = true;
            this.label_pay.Font = new System.Drawing.Font("微软雅黑", 20F, System.Drawing.FontStyle.Bold);
            this.label_pay.Location = new System.Drawing.Point(12, 9);
            this.label_pay.Name = "label_pay";
            this.label_pay.Size = new System.Drawing.Size(123, 36);
            this.label_pay.TabIndex = 12;
            this.label_pay.Text = "聚合核销";
            
            // 
            // label2
            // 
            this.label2.AutoSize = true;
            this.label2.Font = new System.Drawing.Font("微软雅黑", 13F);
            this.label2.ForeColor = System.Drawing.Color.Red;
            this.label2.Location = new System.Drawing.Point(14, 63);
            this.label2.Name = "label2";
            this.label2.Size = new System.Drawing.Size(100, 24);
            this.label2.TabIndex = 11;
            this.label2.Text = "请扫描券码";
            // 
            // textEdit_couponCode
            // 
            this.textEdit_couponCode.EditValue = "";
            this.textEdit_couponCode.Location = new System.Drawing.Point(9, 88);
            this.textEdit_couponCode.Margin = new System.Windows.Forms.Padding(0);
            this.textEdit_couponCode.Name = "textEdit_couponCode";
            this.textEdit_couponCode.Properties.Appearance.Font = new System.Drawing.Font("微软雅黑", 20F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(134)));
            this.textEdit_couponCode.Properties.Appearance.Options.UseFont = true;
            this.textEdit_couponCode.Properties.AutoHeight = false;
            this.textEdit_couponCode.Properties.MaxLength = 9999;
            this.textEdit_couponCode.Size = new System.Drawing.Size(346, 39);
            this.textEdit_couponCode.TabIndex = 10;
            this.textEdit_couponCode.KeyDown += new System.Windows.Forms.KeyEventHandler(this.textEdit_couponCode_KeyDown);
            // 
            // label1
            // 
            this.label1.Font = new System.Drawing.Font("微软雅黑", 20F, System.Drawing.FontStyle.Bold);
            this.label1.Location = new System.Drawing.Point(194, 52);
            this.label1.Margin = new System.Windows.Forms.Padding(0);
            this.label1.Name = "label1";
            this.label1.Size = new System.Drawing.Size(161, 36);
            this.label1.TabIndex = 9;
            this.label1.TextAlign = System.Drawing.ContentAlignment.MiddleCenter;
            // 
            // JHCheckCouponCode
            // 
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.None;
            this.ClientSize = new System.Drawing.Size(364, 448);
            this.Controls.Add(this.panel2);
            this.Controls.Add(this.simpleButtonOK);
            this.Controls.Add(this.simpleButtonCancel);
            this.Controls.Add(this.simpleButtonPoint);
            this.Controls.Add(this.simpleButton00);
            this.Controls.Add(this.simpleButton0);
            this.Controls.Add(this.simpleButton3);
            this.Controls.Add(this.simpleButton2);
            this.Controls.Add(this.simpleButton1);
            this.Controls.Add(this.simpleButtonClear);
            this.Controls.Add(this.simpleButton6);
            this.Controls.Add(this.simpleButton5);
            this.Controls.Add(this.simpleButton4);
            this.Controls.Add(this.simpleButtonBackSpace);
            this.Controls.Add(this.simpleButton9);
            this.Controls.Add(this.simpleButton8);
            this.Controls.Add(this.simpleButton7);

            this.FormBorderStyle = System.Windows.Forms.FormBorderStyle.None;
            this.Name = "JHCheckCouponCode";
            this.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen;
            this.Text = "CouponNumber";
            this.Load += new System.EventHandler(this.JHCheckCouponCode_Load);
            this.panel2.ResumeLayout(false);
            this.panel2.PerformLayout();
            ((System.ComponentModel.ISupportInitialize)(this.textEdit_couponCode.Properties)).EndInit();
            this.ResumeLayout(false);
        }
        #endregion
        #region 退款使用到的json结构体

        /// <summary>
        /// JSON shape with an ItemRelations list, each item holding an amount1 object of type
        /// AmountInfo. The property names are used as the JSON keys.
        /// </summary>
        public class RootObject
        {
            public List<ItemRelation> ItemRelations { get; set; }
        }

        public class ItemRelation
        {
            public AmountInfo amount1 { get; set; }
        }

        /// <summary>
        /// Price fields held as strings, like the other coupon amounts that this class converts
        /// with Convert.ToDecimal.
        /// </summary>
        public class AmountInfo
        {
            /// <summary>
            /// 原价
            /// </summary>
            public string originalPrice { get; set; }
            /// <summary>
            /// 实际支付
            /// </summary>
            public string receiptAmount { get; set; }
            /// <summary>
            /// 1折价格
            /// </summary>
            public string salePrice { get; set; }
        }
        /// <summary>
        /// Pairs an integer id with a url string.
        /// </summary>
        public class Source
        {
            /// <summary>
            /// 套餐团购
            /// </summary>
            public int id { get; set; }
            /// <summary>
            /// 美团
            /// </summary>
            public string url { get; set; }
        }
        #endregion

    }
}
