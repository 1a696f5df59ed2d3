/*
 * Runs the keypad dialog in which a cashier enters the amount, or a card number or payment code,
 * for one payment method, either on a sale or on a refund. The OK handler first asks whether the
 * returns page's payType marks a refund, then branches on payMethodTypeId. Refund branches read
 * the original order's payment rows through DbBLL and rewrite returnsPay.payList. Sale branches
 * write into the Pay form that owns this dialog, through its payList, payItemListMethod, labels
 * and pay method, or hand off to the Payment and CyneNo dialogs or to remote coupon and
 * payment-code services. For PRE_CARD, Load opens a USB card reader and a one-second timer polls
 * it, feeding each read card number into the same OK handler; FormClosed releases the reader.
 */
namespace payment
{
    using DevExpress.Utils;
    using DevExpress.XtraEditors;
    using DevExpress.XtraEditors.Mask;
    using Newtonsoft.Json;
    using Newtonsoft.Json.Linq;
    using NLog;
    using PosCommons.CommonMethod;
    using PosCommons.Card;
    using PosCommons.Database;
    using PosCommons.Database.BLL;
    using PosCommons.Model;
    using PosCommons.Model.ProductModel;
    using PosCommons.Model.UserModel;
    using PosCommons.NetWork;
    using PosCommons.UI;
    using PosCommons.UUID;
    using System;
    using System.Collections.Generic;
    using System.ComponentModel;
    using System.Data;
    using System.Drawing;
    using System.Linq;
    using System.Windows.Forms;

    /// <summary>
    /// Keypad form derived from the project's BaseForm. Its public fields are the inputs a caller
    /// sets before showing it. The outcome of a refund or sale is written into returnsPay or into
    /// the owning Pay form; it is not returned from this form.
    /// </summary>
    public class PayMethod : PosCommons.Moudule.BaseForm
    {
        #region labelInforma
        /// <summary>
        /// Upper bound for a PREFERENT_PAY amount, checked while the amount text changes. While it
        /// is null, the comparison with a nullable decimal is false and no warning appears.
        /// </summary>
        public Decimal? preferentialRange { get; set; }
        private Panel panel1;
        private SimpleButton simpleButton7;
        private SimpleButton simpleButton8;
        private SimpleButton simpleButton9;
        private SimpleButton simpleButtonBackSpace;
        private SimpleButton simpleButtonClear;
        private SimpleButton simpleButton6;
        private SimpleButton simpleButton5;
        private SimpleButton simpleButton4;
        private SimpleButton simpleButton3;
        private SimpleButton simpleButton2;
        private SimpleButton simpleButton1;
        private SimpleButton simpleButtonPoint;
        /// <summary>
        /// InitializeComponent labels this key 00. The first two constructors relabel it '-' when
        /// stillPay parses below zero. Because keyboardNumClick types whatever a key's Text is, the
        /// key would then type a minus sign.
        /// </summary>
        private SimpleButton simpleButton00;
        private SimpleButton simpleButton0;
        /// <summary>
        /// Besides closing the dialog, this button's Enabled state is read by the OK handler. Load
        /// disables it for DYLK_PAY and ALIPAY_PAY, and from then on every OK press sets
        /// DialogResult.OK.
        /// </summary>
        private SimpleButton simpleButtonCancel;
        private SimpleButton simpleButtonOK;
        private Label label3;
        private Label label_payMethod;
        private Label label5;
        private Label label_stillPay;
        /// <summary>
        /// Method name shown on the amount panel. Many sale and refund branches copy its Text onto
        /// the new PayItem as payMethod, and the generic refund branch quotes it in its limit
        /// message.
        /// </summary>
        public Label labelText_payMethod;
        /// <summary>
        /// This dialog's own remaining-amount figure, set by the caller. Several refund branches
        /// and the MOBILEPAYMENTS and CRMMEMBERPAYMENTS sale branches refuse an entry above the
        /// value parsed from this label.
        /// </summary>
        public Label labelText_stillPay;
        /// <summary>
        /// Main amount field. InitializeComponent gives it a numeric n2 mask and a 7-character
        /// limit. Most branches read the amount from its Text through Convert, so text that does
        /// not parse raises an exception that the handler's catch reports.
        /// </summary>
        public TextEdit textBox_payAmount;
        /// <summary>
        /// Once Load starts it for PRE_CARD, this timer ticks every 1000 ms and drives card_query
        /// through timer1_Tick.
        /// </summary>
        private Timer timer1;
        /// <summary>
        /// Card-entry panel laid over panel1 at the same position and size. It starts hidden. Its
        /// Visible state decides which field gets focus, what Clear empties and whether the OK
        /// handler's opening amount check runs.
        /// </summary>
        public Panel panel2;
        private Label label7;
        /// <summary>
        /// Holds a card number or a payment code. PRE_CARD and CRM_PAYCODE read it, the reader poll
        /// fills it, and the Enter key trims it before calling the OK handler.
        /// </summary>
        public TextEdit textEdit_cardId;
        /// <summary>
        /// Disabled amount field on the card panel. The PRE_CARD sale and refund and the
        /// CRM_PAYCODE sale take their amount from here, not from textBox_payAmount.
        /// </summary>
        public TextEdit textEdit_stillPay;
        private Label label1;
        private Label label2;
        /// <summary>
        /// Method name on the card panel. PRE_CARD and CRM_PAYCODE sales pass its Text to CyneNo as
        /// payMethod.
        /// </summary>
        public Label label4;
        private Label label6;
        private Label label8;
        public Label label9;
        public Label label_payAmount;
        #endregion labelInfoma

        #region 变量

        /// <summary>
        /// Reader handle from CardHelper.rf_usbopen. A value above zero means the reader is open.
        /// The timer tick, card_query and the close in FormClosed all check this before touching
        /// the reader.
        /// </summary>
        public int icdev = 0;
        /// <summary>
        /// Status returned by the last reader call in card_query; zero means the call succeeded.
        /// </summary>
        private int st = 0;

        #endregion

        #region 业务属性
        /// <summary>
        /// Face value per gift coupon, kept as text. Multiplied by couponNum, it gives the coupon
        /// total that the isChange "A" sale branch compares against.
        /// </summary>
        public string couponAmount;                 //赠券金额
        public string couponNum;                    //赠券数量
        /// <summary>
        /// Only the exact value "A" selects the gift-coupon path in the default sale branch. Any
        /// other value, including null, falls to the plain remaining-amount check.
        /// </summary>
        public string isChange;                   //赠券是否可找零
        /// <summary>
        /// Upper limit for the entry in the isChange "A" branch. An entry above it is refused
        /// before the coupon total is compared.
        /// </summary>
        public string minAmount;
        /// <summary>
        /// Details of a validated coupon. The MEITUAN_PAY, ALIPAY_PAY and DYLK_PAY sale branches
        /// copy codes, prices and identifiers from it onto the new PayItem. The ALIPAY_PAY branch
        /// also reads it to build its request.
        /// </summary>
        public CheckCouponCode.CouponInfo couponInfo;//美团验券
        public string partyIntegral;
        public string integralConsumePercent;
        public string integralReturnPercent;
        #endregion

        #region 程序内部

        private byte[] snr = new byte[5];
        /// <summary>
        /// Gate for the reader poll. The timer calls card_query only while this is true, and
        /// card_query clears it before touching the reader so that a later tick cannot start a
        /// second read.
        /// </summary>
        private Boolean rs = false;

        #endregion

        #region 领域对象

        private NLog.Logger logger = NLog.LogManager.GetCurrentClassLogger();

        /// <summary>
        /// Chooses the branch taken by the OK handler, by Load and by the Enter key handler. When
        /// it is null or empty, the OK handler skips every method branch on both paths.
        /// </summary>
        public string payMethodTypeId = null;

        /// <summary>
        /// Sale items handed to the Payment dialog by the MOBILEPAYMENTS sale branch.
        /// </summary>
        public List<SaleItem> itemList = new List<SaleItem>();

        /// <summary>
        /// Remaining amount as text. The first two constructors parse it to decide whether the 00
        /// key becomes a minus key; Convert reads a null string as zero.
        /// </summary>
        public string stillPay = null;     //还需支付的金额

        private List<DTL> dtlList = new List<DTL>(); //预存卡分摊明细

        /// <summary>
        /// Amount of the original prepaid-card payment still refundable. The PRE_CARD refund treats
        /// 0 as already fully refunded and refuses entries above this amount.
        /// </summary>
        public decimal precardReturnAmount = 0;   //可退预存卡分摊金额

        public string yckCuLeft = string.Empty; //剩余紫燕卡金额

        /// <summary>
        /// Member id passed to the Payment dialog by the CRMMEMBERPAYMENTS sale branch.
        /// </summary>
        public string partyId = string.Empty;   //会员ID
        /// <summary>
        /// Coupon code. The MEITUAN_PAY and ALIPAY_PAY sales send it to the coupon services. The
        /// DYLK_PAY and ALIPAY_PAY refunds store it as the new line's extPaymentId and use it to
        /// pick the returnPayList entry to remove.
        /// </summary>
        public string couponCode = string.Empty;    //美团券退款的验券码

        /// <summary>
        /// External sale order number. MEITUAN_PAY, ALIPAY_PAY and DYLK_PAY sales refuse to proceed
        /// while it is empty. The two coupon requests send it as the order reference.
        /// </summary>
        public string saleOrderId = string.Empty;   //美团券交易单号
        public string orderId = string.Empty;

        /// <summary>
        /// Copied onto AUD_PAY and EFT_POS sale lines as their otherName.
        /// </summary>
        public string otherName = String.Empty;  //支付方式名称

        public Pay pay = new Pay(); //付款页面

        /// <summary>
        /// Returns page that the refund branches read limits from and write lines back to. The
        /// refund path runs only when this page's payType equals the returns marker tested in the
        /// OK handler. The second constructor replaces this default instance with the page passed
        /// in.
        /// </summary>
        public ReturnsPay returnsPay = new ReturnsPay(); //退款页面

        /// <summary>
        /// Filled by loadStoreCurrency before a card's currency is compared.
        /// </summary>
        public string currency = "";

        /// <summary>
        /// Set only by the third constructor.
        /// </summary>
        private String success = "";

        /// <summary>
        /// Component container created in InitializeComponent. It owns timer1 and is disposed in
        /// Dispose.
        /// </summary>
        private System.ComponentModel.IContainer components = null;

        #endregion

        #region 构造函数

        //支付
        public PayMethod()
        {
            // InitializeComponent leaves panel2 hidden, so when this constructor runs, the check
            // below always sends focus to the amount field.
            InitializeComponent();

            //设置焦点
            if (panel2.Visible)
            {
                textEdit_cardId.Select();
            }
            else
            {
                textBox_payAmount.Select();
            }

            if (Convert.ToDouble(stillPay) < 0)
            {
                simpleButton00.Text = "-";
            }
        }

        //退款
        public PayMethod(ReturnsPay returnPayCrm)
        {
            // Same setup as the sale constructor. The returns page passed in is stored last, and
            // every refund branch then reads from it and writes to it.
            InitializeComponent();

            //设置焦点
            if (panel2.Visible)
            {
                textEdit_cardId.Select();
            }
            else
            {
                textBox_payAmount.Select();
            }

            if (Convert.ToDouble(stillPay) < 0)
            {
                simpleButton00.Text = "-";
            }

            returnsPay = returnPayCrm;
        }

        /// <summary>
        /// Lighter constructor. It only builds the controls and stores the success text; it does
        /// not pick a focus field or check stillPay.
        /// </summary>
        public PayMethod(string success)
        {
            InitializeComponent();
            this.success = success;
        }
        #endregion

        #region 数字键盘单击事件

        /// <summary>
        /// Types the pressed key's caption into the focused editor through SendKeys. Every keypad
        /// button has AllowFocus turned off, so focus stays in the amount or card field and the
        /// keystroke lands there. The 00 key sends two zeros, the '.' key a decimal point, and a
        /// key relabelled '-' a minus sign.
        /// </summary>
        private void keyboardNumClick(object sender, System.EventArgs e)
        {
            SendKeys.Send(((SimpleButton)sender).Text);
        }

        #endregion

        #region 退格

        /// <summary>
        /// Sends a Backspace keystroke to whichever editor has focus, the same way the digit keys
        /// type into it.
        /// </summary>
        private void simpleButtonBackSpace_Click(object sender, System.EventArgs e)
        {
            SendKeys.Send("{BACKSPACE}");
        }

        #endregion

        #region 清除

        /// <summary>
        /// Clears whichever input is showing: the card field on the card panel, or the amount
        /// field. The amount is reset to 0.00 rather than emptied, which keeps it parseable for the
        /// TextChanged check.
        /// </summary>
        private void simpleButtonClear_Click(object sender, System.EventArgs e)
        {
            try
            {
                if (panel2.Visible)
                {
                    textEdit_cardId.Text = "";
                }
                else
                {
                    textBox_payAmount.Text = "0.00";
                }
            }
            catch (Exception ex)
            {
                logger.Error("PayMethod simpleButtonClear_Click exception:" + ex.Message);
                NewMessageDialog.showDialog("提示信息", NewMessageDialog.MessageDialogStyle.NO, "系统异常,请稍后再试!");
            }
        }

        #endregion

        #region 取消返回

        /// <summary>
        /// Sets DialogResult to Cancel before closing, so a caller that used ShowDialog receives
        /// Cancel. Any exception here is caught without a message.
        /// </summary>
        private void simpleButtonCancel_Click(object sender, System.EventArgs e)
        {
            try
            {
                DialogResult = DialogResult.Cancel;
                this.Close();
            }
            catch (Exception)
            {
            }
        }

        #endregion

        #region 确定
        /// <summary>
        /// Validates and records one payment or refund. It is called by the OK button, and also
        /// directly, with null arguments, by the Enter key handler and the reader poll, so it must
        /// not rely on sender or e. Each branch either returns after a message, leaving the dialog
        /// open unless DialogResult has been set, or updates the target page and closes the dialog.
        /// </summary>
        public void simpleButtonOK_Click(object sender, System.EventArgs e)
        {
            try
            {
                // Local database helper, used here only by the MOBILEPAYMENTS refund lookup.
                DataBase dataBase = new DataBase();

                // On the amount panel, an empty or zero amount is refused before any branch runs.
                // While the card panel is showing this check is skipped, and the card-based
                // branches test textEdit_stillPay themselves.
                if (!panel2.Visible)
                {
                    if (textBox_payAmount.Text == "" || Convert.ToDouble(textBox_payAmount.Text) == 0)
                    {
                        NewMessageDialog.showDialog("提示消息", "付款金额不能为空！");
                        return;
                    }
                }

                // DYLK_PAY and ALIPAY_PAY lock the cancel key on Load, so their dialog still
                // closes on every OK press; the others stay open on a refused entry.
                if (!simpleButtonCancel.Enabled)
                {
                    DialogResult = DialogResult.OK;
                }

                #region 退款

                // The returns page's payType text selects the refund path. Any other value takes
                // the sale path at the end, which casts this dialog's Owner to Pay.
                if (returnsPay.payType == "退 货")
                {
                    #region 移动支付退款
                    // With no payment method set, the refund path does nothing further.
                    if (!string.IsNullOrEmpty(payMethodTypeId))
                    {
                        if (payMethodTypeId == "MOBILEPAYMENTS")
                        {
                            // Stays 0 unless the order lookup below runs. In that case, if
                            // maxMoney is already set, the first limit check refuses any positive
                            // refund.
                            decimal maxAmount = 0;
                            // 退款操作--检查是否已作废
                            if (!string.IsNullOrEmpty(returnsPay.serialNum))
                            {
                                try
                                {
                                    //查询信息--MOBILEPAYMENTS 移动支付方式类型
                                    string findPaySql = "SELECT * FROM PAYMENT WHERE ORDER_ID = '" + returnsPay.serialNum.Replace("'", "''") + "' AND PAYMENT_METHOD_TYPE_ID = 'MOBILEPAYMENTS'";
                                    System.Data.DataTable findPayTable = dataBase.GetDataTable(findPaySql);
                                    // No matching row means the order was not paid this way, so
                                    // the dialog closes after a notice.
                                    if (findPayTable.Rows.Count > 0)
                                    {
                                        for (int i = 0; i < findPayTable.Rows.Count; i++)
                                        {
                                            // A row whose refunded total has reached its paid
                                            // total means the mobile part is already fully
                                            // refunded, and the dialog closes with a notice.
                                            if (Convert.ToDecimal(findPayTable.Rows[i]["MAX_AMOUNT"]) <= Convert.ToDecimal(findPayTable.Rows[i]["RETURN_AMOUNT"]))
                                            {
                                                NewMessageDialog.showDialog("提示信息", NewMessageDialog.MessageDialogStyle.YES, "该单已完成移动支付部分的退款操作");
                                                this.Close();
                                                return;
                                            }

                                            // Each row overwrites these values, so with several
                                            // rows the last row's figures remain. Example:
                                            // MAX_AMOUNT 50.00 and RETURN_AMOUNT 20.00 give a
                                            // refundable 30.00, maxMoney "50.00", and the row's
                                            // PAYMENT_ID as paymentId.
                                            maxAmount = Convert.ToDecimal(findPayTable.Rows[i]["MAX_AMOUNT"]) - Convert.ToDecimal(findPayTable.Rows[i]["RETURN_AMOUNT"]);
                                            returnsPay.maxMoney = Convert.ToDecimal(findPayTable.Rows[i]["MAX_AMOUNT"]).ToString("F2");
                                            returnsPay.paymentId = findPayTable.Rows[i]["PAYMENT_ID"].ToString();
                                        }
                                    }
                                    else
                                    {
                                        NewMessageDialog.showDialog("提示信息", NewMessageDialog.MessageDialogStyle.YES, "该订单没有使用此支付方式！");
                                        this.Close();
                                        return;
                                    }
                                }
                                catch (Exception ex)
                                {
                                    // A lookup failure shows the raw exception text and returns
                                    // with the dialog still open.
                                    MessageBox.Show(ex.Message);
                                    return;
                                }
                            }
                            // maxMoney is filled by the lookup above. When it is still empty, this
                            // branch does nothing more and the dialog stays open.
                            if (!string.IsNullOrEmpty(returnsPay.maxMoney))
                            {
                                #region//退款金额和可退金额比较
                                // Each refusal in this branch closes the dialog, so the cashier
                                // has to reopen it to try another amount.
                                if (Convert.ToDecimal(textBox_payAmount.Text) > maxAmount)
                                {
                                    NewMessageDialog.showDialog("提示信息", NewMessageDialog.MessageDialogStyle.YES, "退货金额不能超过原单支付金额" + maxAmount.ToString());
                                    this.Close();
                                    return;
                                }
                                #endregion

                                #region//退款金额和退款入口上的还需退款比较
                                if (Convert.ToDecimal(textBox_payAmount.Text) > Convert.ToDecimal(labelText_stillPay.Text))
                                {
                                    NewMessageDialog.showDialog("提示信息", NewMessageDialog.MessageDialogStyle.YES, "退货金额不能超过还需支付金额" + labelText_stillPay.Text);
                                    this.Close();
                                    return;
                                }
                                #endregion

                                #region//退款金额和本单应退的金额的比较
                                // The return's total due caps a single entry here. Further down,
                                // it also caps the entry plus every other refund line.
                                if (Convert.ToDecimal(textBox_payAmount.Text) > Convert.ToDecimal(returnsPay.label4.Text))
                                {
                                    MessageDialog.show("提示消息", "退货金额不能超过本单应退金额" + returnsPay.label4.Text);
                                    this.Close();
                                    return;
                                }

                                // Sums every non-mobile line so that the entry replaces, rather
                                // than adds to, the mobile amount. Example: due 100.00, a CASH
                                // line of 60.00 and an entry of 30.00 give 90.00, which passes; an
                                // entry of 45.00 gives 105.00, which closes the dialog.
                                double realmaxMoney = 0;
                                foreach (var item1 in returnsPay.payList)
                                {
                                    if (item1.payMethodTypeId == "MOBILEPAYMENTS") continue;
                                    realmaxMoney += Convert.ToDouble(item1.maxAmount);
                                }

                                if (Convert.ToDouble(textBox_payAmount.Text) + realmaxMoney > Convert.ToDouble(returnsPay.label4.Text))
                                {
                                    MessageDialog.show("提示消息", "退货金额不能超过本单应退金额" + returnsPay.label4.Text);
                                    this.Close();
                                    return;
                               }
                                #endregion

                                // Second pass: writes the entry into every MOBILEPAYMENTS line and
                                // totals all lines. With the example above, the mobile line
                                // becomes 30.00 and the total 90.00.
                                realmaxMoney = 0;
                                foreach (var entity in returnsPay.payList)
                                {
                                    if (entity.payMethodTypeId == "MOBILEPAYMENTS")
                                    {
                                        entity.maxAmount = Convert.ToDecimal(textBox_payAmount.Text);
                                    }
                                    realmaxMoney += Convert.ToDouble(entity.maxAmount);
                                }

                                //设置已付、实退款金额以及是否找零
                                var detail = Convert.ToDouble(returnsPay.label4.Text); //本单应退金额
                                // The paid label is rewritten before returnsPay.pay runs with the
                                // new total and the due amount. The grid is then refreshed and
                                // rebound to the same list.
                                returnsPay.label_paid.Text = realmaxMoney.ToString("F2");
                                returnsPay.pay(realmaxMoney, detail);
                                returnsPay.gridControl1.RefreshDataSource();
                                returnsPay.gridControl1.DataSource = returnsPay.payList;
                                this.Close();
                            }
                        }


                        //预存卡退款
                        else if (payMethodTypeId == "PRE_CARD")
                        {
                            // The prepaid-card refund takes its amount from the card panel's
                            // textEdit_stillPay, so it repeats the empty-or-zero check that the
                            // top of the handler skips while the card panel shows.
                            if (string.IsNullOrEmpty(textEdit_stillPay.Text) || Convert.ToDouble(textEdit_stillPay.Text) == 0)
                            {
                                NewMessageDialog.showDialog("提示信息", NewMessageDialog.MessageDialogStyle.NO, "付款金额不能为空！");
                                return;
                            }

                            if (precardReturnAmount == 0)
                            {
                                NewMessageDialog.showDialog("提示信息", NewMessageDialog.MessageDialogStyle.YES, "该单已完成预存卡支付条目的退款,无法再进行退款!");
                                this.Close();
                                return;
                            }
                            // The entry must fit both the card's refundable amount and the returns
                            // page's remaining amount. Unlike the checks that close the dialog,
                            // this one leaves it open so the cashier can enter a new amount.
                            if (Convert.ToDecimal(textEdit_stillPay.Text) > precardReturnAmount || Convert.ToDecimal(textEdit_stillPay.Text) > Convert.ToDecimal(returnsPay.label_stillPay.Text))
                            {
                                NewMessageDialog.showDialog("提示信息", NewMessageDialog.MessageDialogStyle.NO, "输入金额超过可退金额，请重新输入！");
                                return;
                            }

                            //判断支付列表中是否存在该卡号对应的条目信息
                            var payList = returnsPay.payList.Where(w => w.extPaymentId == textEdit_cardId.Text).ToList();
                            // A payList line whose extPaymentId equals the typed card number means
                            // this card is already on the returns page, so a second refund for it
                            // is refused.
                            if (payList.Count > 0)
                            {
                                NewMessageDialog.showDialog("提示信息", NewMessageDialog.MessageDialogStyle.NO, "该卡已退款，请勿重复操作");
                                return;
                            }

                            // Every PRE_CARD line takes the amount from textEdit_stillPay, and all
                            // lines are summed for the paid total.
                            double realmaxMoney = 0;
                            foreach (var entity in returnsPay.payList)
                            {
                                if (entity.payMethodTypeId == "PRE_CARD")
                                {
                                    entity.maxAmount = Convert.ToDecimal(textEdit_stillPay.Text);
                                }
                                realmaxMoney += Convert.ToDouble(entity.maxAmount);
                            }

                            //设置已付、实退款金额以及是否找零
                            var detail = Convert.ToDouble(returnsPay.label4.Text); //本单应退金额
                            returnsPay.label_paid.Text = realmaxMoney.ToString("F2");
                            returnsPay.pay(realmaxMoney, detail);
                            returnsPay.gridControl1.RefreshDataSource();
                            returnsPay.gridControl1.DataSource = returnsPay.payList;
                            this.Close();
                        }
                        
                        //优惠券支付--退款
                        else if (payMethodTypeId == "PREFERENT_PAY")
                        {
                            // Without the original order number the original coupon rows cannot be
                            // looked up, so the branch stops with the dialog open.
                            if (string.IsNullOrEmpty(returnsPay.serialNum))
                            {
                                NewMessageDialog.showDialog("提示信息", NewMessageDialog.MessageDialogStyle.NO, "获取原单号失败！");
                                return;
                            }
                            System.Data.DataTable dt = null;
                            decimal maxAmount = 0;
                            decimal shouldAmount = 0;
                            string payNote = string.Empty;
                            decimal changeAmount = 0;
                            // Fills dt with the original order's PREFERENT_PAY payment rows. A
                            // non-null result with flag "S" and at least one row is required;
                            // otherwise the dialog closes saying the order did not use this
                            // method.
                            ReturnBaseModel rmbase = DbBLL.queryPayMoneyByMethodType(returnsPay.serialNum, "PREFERENT_PAY", ref dt);

                            if (rmbase != null && rmbase.flag == "S" && dt.Rows.Count > 0)
                            {
                                // Across all rows, maxAmount sums paid minus refunded and
                                // shouldAmount sums due minus refunded. PAY_NOTE values are added
                                // up as change; empty notes and DBNull, which prints as an empty
                                // string, count as 0. Example: rows (MAX 10, SHOULD 10, RETURN 4)
                                // and (MAX 5, SHOULD 5, RETURN 0) give maxAmount 11 and
                                // shouldAmount 11.
                                for (int i = 0; i < dt.Rows.Count; i++)
                                {
                                    maxAmount += Convert.ToDecimal(dt.Rows[i]["MAX_AMOUNT"]) - Convert.ToDecimal(dt.Rows[i]["RETURN_AMOUNT"]);
                                    shouldAmount += Convert.ToDecimal(dt.Rows[i]["SHOULD_AMOUNT"]) - Convert.ToDecimal(dt.Rows[i]["RETURN_AMOUNT"]);
                                    changeAmount += Convert.ToDecimal(dt.Rows[i]["PAY_NOTE"] != null && dt.Rows[i]["PAY_NOTE"].ToString() != "" ? dt.Rows[i]["PAY_NOTE"] : 0);

                                }
                            }
                            else
                            {
                                NewMessageDialog.showDialog("提示信息", NewMessageDialog.MessageDialogStyle.YES, "该订单没有使用此支付方式！");
                                this.Close();
                                return;
                            }

                            // The returns page's remaining amount caps the entry only while its
                            // text is not exactly 0.00. At 0.00 this check is skipped.
                            if (returnsPay.label_stillPay.Text != "0.00")
                            {
                                decimal realmaxMoney = Convert.ToDecimal(returnsPay.label_stillPay.Text);
                                // Example: a remaining label of 12.50 refuses an entry of 13.00
                                // here, before the original-order limits are compared.
                                if (Convert.ToDecimal(textBox_payAmount.Text) > realmaxMoney)
                                {
                                    NewMessageDialog.showDialog("提示信息", NewMessageDialog.MessageDialogStyle.YES, "退货金额不能超过还需支付金额" + realmaxMoney.ToString() + "!");
                                    return;
                                }
                            }

                            #region//退款金额和退款入口上的还需退款比较
                            // These limits return without closing the dialog, so the cashier can
                            // correct the amount in place.
                            if (Convert.ToDecimal(textBox_payAmount.Text) > shouldAmount)
                            {
                                NewMessageDialog.showDialog("提示信息", NewMessageDialog.MessageDialogStyle.YES, "退货金额不能超过还需支付金额" + shouldAmount.ToString() + "!");
                                return;
                            }
                            // Example: with shouldAmount 11.00 and maxAmount 9.00, an entry of
                            // 10.00 passes the check above and fails this one, with a message
                            // quoting 9.00.
                            if (Convert.ToDecimal(textBox_payAmount.Text) > maxAmount)
                            {
                                NewMessageDialog.showDialog("提示信息", NewMessageDialog.MessageDialogStyle.YES, "请输入原单不超过" + maxAmount.ToString() + "的优惠券金额！");
                                return;
                            }
                            // Checked after the original-order limits: the entry also must not
                            // exceed this dialog's own remaining-amount label.
                            if (Convert.ToDecimal(textBox_payAmount.Text) > Convert.ToDecimal(labelText_stillPay.Text))
                            {
                                NewMessageDialog.showDialog("提示信息", NewMessageDialog.MessageDialogStyle.YES, "退货金额不能超过还需支付金额" + labelText_stillPay.Text);
                                return;
                            }
                            #endregion

                            // Change recorded on the original rows, when positive, is kept as text
                            // in payNote.
                            if (changeAmount > 0)
                            {
                                payNote = changeAmount.ToString();
                            }

                            #region//退款金额和本单应退的金额的比较
                            // Same replace-not-add total as the mobile refund: the entry plus all
                            // other methods' lines must not exceed the return's total due, and if
                            // it does the dialog closes.
                            double realmaxMoney2 = 0;
                            foreach (var item1 in returnsPay.payList)
                            {
                                if (item1.payMethodTypeId == "PREFERENT_PAY") continue;
                                realmaxMoney2 += Convert.ToDouble(item1.maxAmount);
                            }
                            // Example: due 40.00, other lines totalling 25.00 and an entry of
                            // 20.00 give 45.00, so the dialog closes; an entry of 15.00 gives
                            // exactly 40.00 and passes.
                            if (Convert.ToDouble(textBox_payAmount.Text) + realmaxMoney2 > Convert.ToDouble(returnsPay.label4.Text))
                            {
                                MessageDialog.show("提示消息", "退货金额不能超过本单应退金额" + returnsPay.label4.Text);
                                this.Close();
                                return;
                           }
                            #endregion

                            // Writes the entry into the PREFERENT_PAY lines and totals everything.
                            // If payList has no such line, the entry is written nowhere and the
                            // total is only the other lines.
                            realmaxMoney2 = 0;
                            foreach (var entity in returnsPay.payList)
                            {
                                if (entity.payMethodTypeId == "PREFERENT_PAY")
                                {
                                    entity.maxAmount = Convert.ToDecimal(textBox_payAmount.Text);
                                }
                                realmaxMoney2 += Convert.ToDouble(entity.maxAmount);
                            }

                            //设置已付、实退款金额以及是否找零
                            var detail2 = Convert.ToDouble(returnsPay.label4.Text); //本单应退金额
                            returnsPay.label_paid.Text = realmaxMoney2.ToString("F2");
                            returnsPay.pay(realmaxMoney2, detail2);
                            returnsPay.gridControl1.RefreshDataSource();
                            returnsPay.gridControl1.DataSource = returnsPay.payList;
                            this.Close();
                        }

                        //糯米券支付--退款
                        else if (payMethodTypeId == "COUPONS_PAY")
                        {
                            // The coupon refund follows the PREFERENT_PAY refund over the original
                            // COUPONS_PAY rows. It checks the return's total due directly instead
                            // of this dialog's remaining-amount label.
                            if (string.IsNullOrEmpty(returnsPay.serialNum))
                            {
                                NewMessageDialog.showDialog("提示信息", NewMessageDialog.MessageDialogStyle.NO, "获取原单号失败！");
                                return;
                            }
                            System.Data.DataTable dt = null;
                            decimal maxAmount = 0;
                            decimal shouldAmount = 0;
                            string payNote = string.Empty;
                            decimal changeAmount = 0;
                            ReturnBaseModel rmbase = DbBLL.queryPayMoneyByMethodType(returnsPay.serialNum, "COUPONS_PAY", ref dt);

                            if (rmbase != null && rmbase.flag == "S" && dt.Rows.Count > 0)
                            {
                                for (int i = 0; i < dt.Rows.Count; i++)
                                {
                                    // Example: one row with MAX 30, SHOULD 30 and RETURN 10 leaves
                                    // both maxAmount and shouldAmount at 20.
                                    maxAmount += Convert.ToDecimal(dt.Rows[i]["MAX_AMOUNT"]) - Convert.ToDecimal(dt.Rows[i]["RETURN_AMOUNT"]);
                                    shouldAmount += Convert.ToDecimal(dt.Rows[i]["SHOULD_AMOUNT"]) - Convert.ToDecimal(dt.Rows[i]["RETURN_AMOUNT"]);
                                    changeAmount += Convert.ToDecimal(dt.Rows[i]["PAY_NOTE"] != null && dt.Rows[i]["PAY_NOTE"].ToString() != "" ? dt.Rows[i]["PAY_NOTE"] : 0);

                                }
                            }
                            else
                            {
                                NewMessageDialog.showDialog("提示信息", NewMessageDialog.MessageDialogStyle.YES, "该订单没有使用此支付方式！");
                                this.Close();
                                return;
                            }

                            if (returnsPay.label_stillPay.Text != "0.00")
                            {
                                decimal stillMaxMoney = Convert.ToDecimal(returnsPay.label_stillPay.Text);
                                if (Convert.ToDecimal(textBox_payAmount.Text) > stillMaxMoney)
                                {
                                    NewMessageDialog.showDialog("提示信息", "退货金额不能超过还需支付金额" + stillMaxMoney.ToString() + "!");
                                    return;
                                }
                            }

                            #region//退款金额和退款入口上的还需退款比较
                            if (Convert.ToDecimal(textBox_payAmount.Text) > shouldAmount)
                            {
                                NewMessageDialog.showDialog("提示信息", "退货金额不能超过还需支付金额" + shouldAmount.ToString() + "!");
                                return;
                            }
                            if (Convert.ToDecimal(textBox_payAmount.Text) > maxAmount)
                            {
                                NewMessageDialog.showDialog("提示信息", "请输入原单不超过" + maxAmount.ToString() + "的糯米券金额！");
                                return;
                            }
                            #endregion
                            #region//退款金额和本单应退的金额的比较
                            // A single entry above the return's total due closes the dialog. The
                            // combined check below catches an entry that fits on its own but not
                            // together with the other lines.
                            if (Convert.ToDecimal(textBox_payAmount.Text) > Convert.ToDecimal(returnsPay.label4.Text))
                            {
                                MessageDialog.show("提示消息", "退货金额不能超过本单应退金额" + returnsPay.label4.Text);
                                this.Close();
                                return;
                            }

                            if (changeAmount > 0)
                            {
                                payNote = changeAmount.ToString();
                            }

                            // Example: due 50.00, a 20.00 cash line and an entry of 35.00 give
                            // 55.00. That closes the dialog even though 35.00 alone passed every
                            // earlier limit.
                            double realmaxMoney = 0;
                            foreach (var item1 in returnsPay.payList)
                            {
                                if (item1.payMethodTypeId == "COUPONS_PAY") continue;
                                realmaxMoney += Convert.ToDouble(item1.maxAmount);
                            }
                            if (Convert.ToDouble(textBox_payAmount.Text) + realmaxMoney > Convert.ToDouble(returnsPay.label4.Text))
                            {
                                MessageDialog.show("提示消息", "退货金额不能超过本单应退金额" + returnsPay.label4.Text);
                                this.Close();
                                return;
                           }
                            #endregion

                            // The entry replaces the COUPONS_PAY lines' amounts before all lines
                            // are totalled into the paid label.
                            realmaxMoney = 0;
                            foreach (var entity in returnsPay.payList)
                            {
                                if (entity.payMethodTypeId == "COUPONS_PAY")
                                {
                                    entity.maxAmount = Convert.ToDecimal(textBox_payAmount.Text);
                                }
                                realmaxMoney += Convert.ToDouble(entity.maxAmount);
                            }

                            //设置已付、实退款金额以及是否找零
                            var detail = Convert.ToDouble(returnsPay.label4.Text); //本单应退金额
                            returnsPay.label_paid.Text = realmaxMoney.ToString("F2");
                            returnsPay.pay(realmaxMoney, detail);
                            returnsPay.gridControl1.RefreshDataSource();
                            returnsPay.gridControl1.DataSource = returnsPay.payList;
                            this.Close();
                        }

                        //现金支付--退款
                        else if (payMethodTypeId == "CASH")
                        {
                            // The cash refund reads the original order's CASH, PRE_CARD and
                            // MOBILEPAYMENTS rows in turn. A lookup that fails or returns no rows
                            // adds nothing, and this branch never closes the dialog over a failed
                            // lookup.
                            if (string.IsNullOrEmpty(returnsPay.serialNum))
                            {
                                NewMessageDialog.showDialog("提示信息", "获取原单号失败!");
                                return;
                            }
                            System.Data.DataTable dt = null;
                            System.Data.DataTable dt2 = null;
                            System.Data.DataTable dt3 = null;
                            decimal maxAmount = 0;
                            decimal maxAmount2 = 0;
                            decimal maxAmount3 = 0;
                            string payNote = string.Empty;
                            decimal changeAmount = 0;
                            // Each lookup fills its own table. The three results are combined only
                            // after all three have been read.
                            ReturnBaseModel rmbase = DbBLL.queryPayMoneyByMethodType(returnsPay.serialNum, "CASH", ref dt);
                            ReturnBaseModel rmbase2 = DbBLL.queryPayMoneyByMethodType(returnsPay.serialNum, "PRE_CARD", ref dt2);
                            ReturnBaseModel rmbase3 = DbBLL.queryPayMoneyByMethodType(returnsPay.serialNum, "MOBILEPAYMENTS", ref dt3);
                            if (rmbase != null && rmbase.flag == "S")
                            {
                                if (dt.Rows.Count > 0)
                                {
                                    for (int i = 0; i < dt.Rows.Count; i++)
                                    {
                                        // Change given is deducted from each row together with
                                        // earlier refunds. Example: MAX 100.00, RETURN 0 and
                                        // CHANGE 3.50 leave 96.50 from that row.
                                        maxAmount += Convert.ToDecimal(dt.Rows[i]["MAX_AMOUNT"]) - Convert.ToDecimal(dt.Rows[i]["RETURN_AMOUNT"]) - Convert.ToDecimal(dt.Rows[i]["CHANGE_AMOUNT"]);
                                        changeAmount += Convert.ToDecimal(dt.Rows[i]["PAY_NOTE"] != null && dt.Rows[i]["PAY_NOTE"].ToString() != "" ? dt.Rows[i]["PAY_NOTE"] : 0);

                                    }
                                }
                            }
                            if (rmbase2 != null && rmbase2.flag == "S")
                            {
                                if (dt2.Rows.Count > 0)
                                {
                                    for (int i = 0; i < dt2.Rows.Count; i++)
                                    {
                                        // Prepaid-card rows are reduced the same way, and their
                                        // change notes go into the same changeAmount.
                                        maxAmount2 += Convert.ToDecimal(dt2.Rows[i]["MAX_AMOUNT"]) - Convert.ToDecimal(dt2.Rows[i]["RETURN_AMOUNT"]) - Convert.ToDecimal(dt2.Rows[i]["CHANGE_AMOUNT"]);
                                        changeAmount += Convert.ToDecimal(dt2.Rows[i]["PAY_NOTE"] != null && dt2.Rows[i]["PAY_NOTE"].ToString() != "" ? dt2.Rows[i]["PAY_NOTE"] : 0);

                                    }
                                }
                            }
                            if (rmbase3 != null && rmbase3.flag == "S")
                            {
                                if (dt3.Rows.Count > 0)
                                {
                                    for (int i = 0; i < dt3.Rows.Count; i++)
                                    {
                                        maxAmount3 += Convert.ToDecimal(dt3.Rows[i]["MAX_AMOUNT"]) - Convert.ToDecimal(dt3.Rows[i]["RETURN_AMOUNT"]) - Convert.ToDecimal(dt3.Rows[i]["CHANGE_AMOUNT"]);
                                        changeAmount += Convert.ToDecimal(dt3.Rows[i]["PAY_NOTE"] != null && dt3.Rows[i]["PAY_NOTE"].ToString() != "" ? dt3.Rows[i]["PAY_NOTE"] : 0);

                                    }
                                }
                            }

                            // Adds the three per-method remainders into one figure. The change
                            // notes from all three lookups have already been summed into
                            // changeAmount.
                            maxAmount = maxAmount + maxAmount2 + maxAmount3;

                            #region//退款金额和退款入口上的还需退款比较
                            // This limit returns with the dialog open, while the total-due limit
                            // below closes it.
                            if (Convert.ToDecimal(textBox_payAmount.Text) > Convert.ToDecimal(labelText_stillPay.Text))
                            {
                                NewMessageDialog.showDialog("提示消息", "退货金额不能超过还需支付金额" + labelText_stillPay.Text);
                                return;
                            }
                            #endregion
                            #region//退款金额和本单应退的金额的比较
                            if (Convert.ToDecimal(textBox_payAmount.Text) > Convert.ToDecimal(returnsPay.label4.Text))
                            {
                                MessageDialog.show("提示消息", "退货金额不能超过本单应退金额" + returnsPay.label4.Text);
                                this.Close();
                                return;
                            }

                            if (changeAmount > 0)
                            {
                                payNote = changeAmount.ToString();
                            }
                            #endregion

                            // When payList already has a CASH line, the entry replaces its amount.
                            // Otherwise a new cash line is built, and the return's paid and
                            // remaining amounts are advanced by the entry.
                            var paymentList = returnsPay.payList.FirstOrDefault(s => s.payMethodTypeId == "CASH");
                            if (paymentList != null)
                            {
                                double realmaxMoney1 = 0;
                                foreach (var item1 in returnsPay.payList)
                                {
                                    if (item1.payMethodTypeId == "CASH") continue;
                                    realmaxMoney1 += Convert.ToDouble(item1.maxAmount);
                                }
                                if (Convert.ToDouble(textBox_payAmount.Text) + realmaxMoney1 > Convert.ToDouble(returnsPay.label4.Text))
                                {
                                    MessageDialog.show("提示消息", "退货金额不能超过本单应退金额" + returnsPay.label4.Text);
                                    this.Close();
                                    return;
                               }

                                realmaxMoney1 = 0;
                                foreach (var entity in returnsPay.payList)
                                {
                                    if (entity.payMethodTypeId == "CASH")
                                    {
                                        // Every CASH line receives the entry, and the paid total
                                        // is recomputed over all lines before pay runs.
                                        entity.maxAmount = Convert.ToDecimal(textBox_payAmount.Text);
                                    }
                                    realmaxMoney1 += Convert.ToDouble(entity.maxAmount);
                                }

                                //设置已付、实退款金额以及是否找零
                                var detail = Convert.ToDouble(returnsPay.label4.Text); //本单应退金额
                                returnsPay.label_paid.Text = realmaxMoney1.ToString("F2");
                                returnsPay.pay(realmaxMoney1, detail);
                                returnsPay.gridControl1.RefreshDataSource();
                                returnsPay.gridControl1.DataSource = returnsPay.payList;
                            }
                            else
                            {
                                // Adds the entry to the returns page's current paid amount.
                                // Example: paid 40.00 and an entry of 25.00 give 65.00, which is
                                // passed to pay together with the total due.
                                var realmaxMoney1 = Convert.ToDouble(returnsPay.label_paid.Text); //已付
                                var detail = Convert.ToDouble(returnsPay.label4.Text); //本单应退金额
                                realmaxMoney1 += Convert.ToDouble(textBox_payAmount.Text); //已付 = 付款金额+已付
                                returnsPay.label_paid.Text = realmaxMoney1.ToString("F2");
                                returnsPay.pay(realmaxMoney1, detail);

                                //添加本次修改的支付方法
                                PayItem payItem = new PayItem();
                                // New lines are numbered after the existing ones and get a fresh
                                // payment id. Their shouldAmount records the return's total due.
                                payItem.payItemIndex = returnsPay.payList.Count + 1;
                                payItem.paymentId = SetUpUUID.getPaymentUUID();
                                payItem.payMethod = labelText_payMethod.Text;
                                payItem.shouldAmount = Convert.ToDecimal(detail);
                                payItem.maxAmount = Convert.ToDecimal(textBox_payAmount.Text);
                                payItem.payMethodTypeId = payMethodTypeId;
                                payItem.statusId = "PMNT_RECEIVED";
                                payItem.payNote = payNote;
                                // Formatting to seconds and parsing back drops the sub-second part
                                // of the timestamp.
                                payItem.createdStamp = Convert.ToDateTime(DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss"));

                                // payItemListMethod is tracked separately from payList. If it
                                // already lists CASH, the entry is added onto the first CASH line
                                // in payList instead of the new item being appended.
                                if (returnsPay.payItemListMethod.Contains("CASH"))
                                {
                                    foreach (var item in returnsPay.payList)
                                    {
                                        if (item.payMethodTypeId == "CASH")
                                        {
                                            item.maxAmount += payItem.maxAmount;
                                            break;
                                        }
                                    }
                                }
                                else
                                {
                                    returnsPay.payList.Add(payItem);
                                    returnsPay.payItemListMethod.Add(payItem.payMethodTypeId);
                                }

                                returnsPay.gridControl1.RefreshDataSource();
                                returnsPay.gridControl1.DataSource = returnsPay.payList;

                                // Removes the CASH entry from the methods still available to
                                // refund. FirstOrDefault yields null when there is none, and
                                // List.Remove then just returns false.
                                var returnList = returnsPay.returnPayList.FirstOrDefault(s => s.paymentMethodTypeId == "CASH");
                                returnsPay.returnPayList.Remove(returnList);

                                //更改序号
                                foreach (var item in returnsPay.returnPayList)
                                {
                                    // Renumbers the remaining entries from 1 in list order.
                                    // Example: removing the second of three entries leaves indexes
                                    // 1 and 2.
                                    item.payTypeIndex = returnsPay.returnPayList.IndexOf(item) + 1;
                                }

                                returnsPay.gridControl2.RefreshDataSource();
                                returnsPay.gridControl2.DataSource = returnsPay.returnPayList;
                            }
                            this.Close();
                        }

                        //美团团购核销--退款
                        else if (payMethodTypeId == "MEITUAN_TUANGOU")
                        {
                            // Same steps as the PREFERENT_PAY refund, over the original
                            // MEITUAN_TUANGOU rows, plus a check that closes the dialog when a
                            // single entry exceeds the return's total due.
                            if (string.IsNullOrEmpty(returnsPay.serialNum))
                            {
                                NewMessageDialog.showDialog("提示信息", "获取原单号失败!");
                                return;
                            }
                            System.Data.DataTable dt = null;
                            decimal maxAmount = 0;
                            decimal shouldAmount = 0;
                            string payNote = string.Empty;
                            decimal changeAmount = 0;
                            // A failed or empty lookup of MEITUAN_TUANGOU rows closes the dialog
                            // with the not-used notice, as in the other coupon refunds.
                            ReturnBaseModel rmbase = DbBLL.queryPayMoneyByMethodType(returnsPay.serialNum, "MEITUAN_TUANGOU", ref dt);

                            if (rmbase != null && rmbase.flag == "S" && dt.Rows.Count > 0)
                            {
                                for (int i = 0; i < dt.Rows.Count; i++)
                                {
                                    maxAmount += Convert.ToDecimal(dt.Rows[i]["MAX_AMOUNT"]) - Convert.ToDecimal(dt.Rows[i]["RETURN_AMOUNT"]);
                                    shouldAmount += Convert.ToDecimal(dt.Rows[i]["SHOULD_AMOUNT"]) - Convert.ToDecimal(dt.Rows[i]["RETURN_AMOUNT"]);
                                    changeAmount += Convert.ToDecimal(dt.Rows[i]["PAY_NOTE"] != null && dt.Rows[i]["PAY_NOTE"].ToString() != "" ? dt.Rows[i]["PAY_NOTE"] : 0);

                                }
                            }
                            else
                            {
                                NewMessageDialog.showDialog("提示信息", NewMessageDialog.MessageDialogStyle.YES, "该订单没有使用此支付方式！");
                                this.Close();
                                return;
                            }

                            if (returnsPay.label_stillPay.Text != "0.00")
                            {
                                decimal stillMaxMoney = Convert.ToDecimal(returnsPay.label_stillPay.Text);
                                if (Convert.ToDecimal(textBox_payAmount.Text) > stillMaxMoney)
                                {
                                    NewMessageDialog.showDialog("提示信息", "退货金额不能超过还需支付金额" + stillMaxMoney.ToString() + "!");
                                    return;
                                }
                            }

                            #region//退款金额和退款入口上的还需退款比较
                            if (Convert.ToDecimal(textBox_payAmount.Text) > shouldAmount)
                            {
                                NewMessageDialog.showDialog("提示信息", "退货金额不能超过还需支付金额" + shouldAmount.ToString() + "!");
                                return;
                            }
                            // Example: with maxAmount 8.00 and shouldAmount 10.00, an entry of
                            // 9.00 passes the due check and is refused here.
                            if (Convert.ToDecimal(textBox_payAmount.Text) > maxAmount)
                            {
                                NewMessageDialog.showDialog("提示信息", "请输入原单不超过" + maxAmount.ToString() + "的美团团购金额！");
                                return;
                            }
                            if (Convert.ToDecimal(textBox_payAmount.Text) > Convert.ToDecimal(labelText_stillPay.Text))
                            {
                                NewMessageDialog.showDialog("提示消息", "退货金额不能超过还需支付金额" + labelText_stillPay.Text);
                                return;
                            }
                            #endregion

                            #region//退款金额和本单应退的金额的比较
                            if (Convert.ToDecimal(textBox_payAmount.Text) > Convert.ToDecimal(returnsPay.label4.Text))
                            {
                                MessageDialog.show("提示消息", "退货金额不能超过本单应退金额" + returnsPay.label4.Text);
                                this.Close();
                                return;
                            }

                            if (changeAmount > 0)
                            {
                                payNote = changeAmount.ToString();
                            }

                            double realmaxMoney = 0;
                            foreach (var item1 in returnsPay.payList)
                            {
                                if (item1.payMethodTypeId == "MEITUAN_TUANGOU") continue;
                                realmaxMoney += Convert.ToDouble(item1.maxAmount);
                            }
                            // Example: due 60.00, other lines of 45.00 and an entry of 20.00 give
                            // 65.00 and close the dialog.
                            if (Convert.ToDouble(textBox_payAmount.Text) + realmaxMoney > Convert.ToDouble(returnsPay.label4.Text))
                            {
                                MessageDialog.show("提示消息", "退货金额不能超过本单应退金额" + returnsPay.label4.Text);
                                this.Close();
                                return;
                           }
                            #endregion

                            realmaxMoney = 0;
                            foreach (var entity in returnsPay.payList)
                            {
                                if (entity.payMethodTypeId == "MEITUAN_TUANGOU")
                                {
                                    entity.maxAmount = Convert.ToDecimal(textBox_payAmount.Text);
                                }
                                realmaxMoney += Convert.ToDouble(entity.maxAmount);
                            }

                            //设置已付、实退款金额以及是否找零
                            var detail = Convert.ToDouble(returnsPay.label4.Text); //本单应退金额
                            returnsPay.label_paid.Text = realmaxMoney.ToString("F2");
                            returnsPay.pay(realmaxMoney, detail);
                            returnsPay.gridControl1.RefreshDataSource();
                            returnsPay.gridControl1.DataSource = returnsPay.payList;
                            this.Close();
                        }

                        //团购美团HMT付款--退款
                        else if (payMethodTypeId == "GIFT_COUPON")
                        {
                            // Repeats the MEITUAN_TUANGOU refund steps for the original
                            // GIFT_COUPON rows; apart from the row type, only the message wording
                            // differs.
                            if (string.IsNullOrEmpty(returnsPay.serialNum))
                            {
                                NewMessageDialog.showDialog("提示信息", "获取原单号失败!");
                                return;
                            }
                            System.Data.DataTable dt = null;
                            decimal maxAmount = 0;
                            decimal shouldAmount = 0;
                            string payNote = string.Empty;
                            decimal changeAmount = 0;
                            // Queries the original order's GIFT_COUPON rows; the reductions and
                            // the change sum are the same as in the other coupon refunds.
                            ReturnBaseModel rmbase = DbBLL.queryPayMoneyByMethodType(returnsPay.serialNum, "GIFT_COUPON", ref dt);

                            if (rmbase != null && rmbase.flag == "S" && dt.Rows.Count > 0)
                            {
                                for (int i = 0; i < dt.Rows.Count; i++)
                                {
                                    maxAmount += Convert.ToDecimal(dt.Rows[i]["MAX_AMOUNT"]) - Convert.ToDecimal(dt.Rows[i]["RETURN_AMOUNT"]);
                                    shouldAmount += Convert.ToDecimal(dt.Rows[i]["SHOULD_AMOUNT"]) - Convert.ToDecimal(dt.Rows[i]["RETURN_AMOUNT"]);
                                    changeAmount += Convert.ToDecimal(dt.Rows[i]["PAY_NOTE"] != null && dt.Rows[i]["PAY_NOTE"].ToString() != "" ? dt.Rows[i]["PAY_NOTE"] : 0);

                                }
                            }
                            else
                            {
                                NewMessageDialog.showDialog("提示信息", NewMessageDialog.MessageDialogStyle.YES, "该订单没有使用此支付方式！");
                                this.Close();
                                return;
                            }

                            if (returnsPay.label_stillPay.Text != "0.00")
                            {
                                decimal stillMaxMoney = Convert.ToDecimal(returnsPay.label_stillPay.Text);
                                if (Convert.ToDecimal(textBox_payAmount.Text) > stillMaxMoney)
                                {
                                    NewMessageDialog.showDialog("提示信息", "退货金额不能超过还需支付金额" + stillMaxMoney.ToString() + "!");
                                    return;
                                }
                            }

                            #region//退款金额和退款入口上的还需退款比较
                            if (Convert.ToDecimal(textBox_payAmount.Text) > shouldAmount)
                            {
                                NewMessageDialog.showDialog("提示信息", "退货金额不能超过还需支付金额" + shouldAmount.ToString() + "!");
                                return;
                            }
                            // Example: two rows each leaving 5.00 make maxAmount 10.00, so an
                            // entry of 12.00 is refused here with the dialog left open.
                            if (Convert.ToDecimal(textBox_payAmount.Text) > maxAmount)
                            {
                                NewMessageDialog.showDialog("提示信息", "请输入原单不超过" + maxAmount.ToString() + "的优惠金额！");
                                return;
                            }
                            if (Convert.ToDecimal(textBox_payAmount.Text) > Convert.ToDecimal(labelText_stillPay.Text))
                            {
                                NewMessageDialog.showDialog("提示消息", "退货金额不能超过还需支付金额" + labelText_stillPay.Text);
                                return;
                            }
                            #endregion

                            #region//退款金额和本单应退的金额的比较
                            if (Convert.ToDecimal(textBox_payAmount.Text) > Convert.ToDecimal(returnsPay.label4.Text))
                            {
                                MessageDialog.show("提示消息", "退货金额不能超过本单应退金额" + returnsPay.label4.Text);
                                this.Close();
                                return;
                            }

                            if (changeAmount > 0)
                            {
                                payNote = changeAmount.ToString();
                            }

                            double realmaxMoney = 0;
                            foreach (var item1 in returnsPay.payList)
                            {
                                if (item1.payMethodTypeId == "GIFT_COUPON") continue;
                                realmaxMoney += Convert.ToDouble(item1.maxAmount);
                            }
                            // Each single-entry limit passed above can still fail here once the
                            // other methods' lines are added in.
                            if (Convert.ToDouble(textBox_payAmount.Text) + realmaxMoney > Convert.ToDouble(returnsPay.label4.Text))
                            {
                                MessageDialog.show("提示消息", "退货金额不能超过本单应退金额" + returnsPay.label4.Text);
                                this.Close();
                                return;
                           }
                            #endregion

                            realmaxMoney = 0;
                            foreach (var entity in returnsPay.payList)
                            {
                                if (entity.payMethodTypeId == "GIFT_COUPON")
                                {
                                    entity.maxAmount = Convert.ToDecimal(textBox_payAmount.Text);
                                }
                                realmaxMoney += Convert.ToDouble(entity.maxAmount);
                            }

                            //设置已付、实退款金额以及是否找零
                            var detail = Convert.ToDouble(returnsPay.label4.Text); //本单应退金额
                            returnsPay.label_paid.Text = realmaxMoney.ToString("F2");
                            returnsPay.pay(realmaxMoney, detail);
                            returnsPay.gridControl1.RefreshDataSource();
                            returnsPay.gridControl1.DataSource = returnsPay.payList;
                            this.Close();
                        }

                        //口碑点餐--退款
                        else if (payMethodTypeId == "KBDC_PAY")
                        {
                            // Repeats the same coupon refund steps for the original KBDC_PAY rows.
                            if (string.IsNullOrEmpty(returnsPay.serialNum))
                            {
                                NewMessageDialog.showDialog("提示信息", NewMessageDialog.MessageDialogStyle.NO, "获取原单号失败！");
                                return;
                            }
                            System.Data.DataTable dt = null;
                            decimal maxAmount = 0;
                            decimal shouldAmount = 0;
                            string payNote = string.Empty;
                            decimal changeAmount = 0;
                            // Reads the KBDC_PAY rows of the original order; a missing result, a
                            // flag other than "S" or no rows closes the dialog.
                            ReturnBaseModel rmbase = DbBLL.queryPayMoneyByMethodType(returnsPay.serialNum, "KBDC_PAY", ref dt);

                            if (rmbase != null && rmbase.flag == "S" && dt.Rows.Count > 0)
                            {
                                for (int i = 0; i < dt.Rows.Count; i++)
                                {
                                    maxAmount += Convert.ToDecimal(dt.Rows[i]["MAX_AMOUNT"]) - Convert.ToDecimal(dt.Rows[i]["RETURN_AMOUNT"]);
                                    shouldAmount += Convert.ToDecimal(dt.Rows[i]["SHOULD_AMOUNT"]) - Convert.ToDecimal(dt.Rows[i]["RETURN_AMOUNT"]);
                                    changeAmount += Convert.ToDecimal(dt.Rows[i]["PAY_NOTE"] != null && dt.Rows[i]["PAY_NOTE"].ToString() != "" ? dt.Rows[i]["PAY_NOTE"] : 0);

                                }
                            }
                            else
                            {
                                NewMessageDialog.showDialog("提示信息", NewMessageDialog.MessageDialogStyle.YES, "该订单没有使用此支付方式！");
                                this.Close();
                                return;
                            }

                            if (returnsPay.label_stillPay.Text != "0.00")
                            {
                                decimal stillMaxMoney = Convert.ToDecimal(returnsPay.label_stillPay.Text);
                                if (Convert.ToDecimal(textBox_payAmount.Text) > stillMaxMoney)
                                {
                                    NewMessageDialog.showDialog("提示信息", "退货金额不能超过还需支付金额" + stillMaxMoney.ToString() + "!");
                                    return;
                                }
                            }

                            #region//退款金额和退款入口上的还需退款比较
                            if (Convert.ToDecimal(textBox_payAmount.Text) > shouldAmount)
                            {
                                NewMessageDialog.showDialog("提示信息", "退货金额不能超过还需支付金额" + shouldAmount.ToString() + "!");
                                return;
                            }
                            if (Convert.ToDecimal(textBox_payAmount.Text) > maxAmount)
                            {
                                NewMessageDialog.showDialog("提示信息", "请输入原单不超过" + maxAmount.ToString() + "的口碑点餐金额！");
                                return;
                            }
                            if (Convert.ToDecimal(textBox_payAmount.Text) > Convert.ToDecimal(labelText_stillPay.Text))
                            {
                                NewMessageDialog.showDialog("提示消息", "退货金额不能超过还需支付金额" + labelText_stillPay.Text);
                                return;
                            }
                            #endregion

                            #region//退款金额和本单应退的金额的比较
                            if (Convert.ToDecimal(textBox_payAmount.Text) > Convert.ToDecimal(returnsPay.label4.Text))
                            {
                                MessageDialog.show("提示消息", "退货金额不能超过本单应退金额" + returnsPay.label4.Text);
                                this.Close();
                                return;
                            }

                            if (changeAmount > 0)
                            {
                                payNote = changeAmount.ToString();
                            }

                            double realmaxMoney = 0;
                            foreach (var item1 in returnsPay.payList)
                            {
                                if (item1.payMethodTypeId == "KBDC_PAY") continue;
                                realmaxMoney += Convert.ToDouble(item1.maxAmount);
                            }
                            // Example: due 30.00, no other lines and an entry of 30.00 give
                            // exactly 30.00, which passes, and the KBDC_PAY lines then take 30.00.
                            if (Convert.ToDouble(textBox_payAmount.Text) + realmaxMoney > Convert.ToDouble(returnsPay.label4.Text))
                            {
                                MessageDialog.show("提示消息", "退货金额不能超过本单应退金额" + returnsPay.label4.Text);
                                this.Close();
                                return;
                           }
                            #endregion

                            realmaxMoney = 0;
                            foreach (var entity in returnsPay.payList)
                            {
                                if (entity.payMethodTypeId == "KBDC_PAY")
                                {
                                    entity.maxAmount = Convert.ToDecimal(textBox_payAmount.Text);
                                }
                                realmaxMoney += Convert.ToDouble(entity.maxAmount);
                            }

                            //设置已付、实退款金额以及是否找零
                            var detail = Convert.ToDouble(returnsPay.label4.Text); //本单应退金额
                            returnsPay.label_paid.Text = realmaxMoney.ToString("F2");
                            returnsPay.pay(realmaxMoney, detail);
                            returnsPay.gridControl1.RefreshDataSource();
                            returnsPay.gridControl1.DataSource = returnsPay.payList;
                            this.Close();
                        }

                        //自助点餐--退款
                        else if (payMethodTypeId == "ZZDC_PAY")
                        {
                            // Repeats the same coupon refund steps for the original ZZDC_PAY rows.
                            if (string.IsNullOrEmpty(returnsPay.serialNum))
                            {
                                NewMessageDialog.showDialog("提示信息", NewMessageDialog.MessageDialogStyle.NO, "获取原单号失败！");
                                return;
                            }
                            System.Data.DataTable dt = null;
                            decimal maxAmount = 0;
                            decimal shouldAmount = 0;
                            string payNote = string.Empty;
                            decimal changeAmount = 0;
                            // Reads the ZZDC_PAY rows of the original order; a missing result, a
                            // flag other than "S" or no rows closes the dialog.
                            ReturnBaseModel rmbase = DbBLL.queryPayMoneyByMethodType(returnsPay.serialNum, "ZZDC_PAY", ref dt);

                            if (rmbase != null && rmbase.flag == "S" && dt.Rows.Count > 0)
                            {
                                for (int i = 0; i < dt.Rows.Count; i++)
                                {
                                    maxAmount += Convert.ToDecimal(dt.Rows[i]["MAX_AMOUNT"]) - Convert.ToDecimal(dt.Rows[i]["RETURN_AMOUNT"]);
                                    shouldAmount += Convert.ToDecimal(dt.Rows[i]["SHOULD_AMOUNT"]) - Convert.ToDecimal(dt.Rows[i]["RETURN_AMOUNT"]);
                                    changeAmount += Convert.ToDecimal(dt.Rows[i]["PAY_NOTE"] != null && dt.Rows[i]["PAY_NOTE"].ToString() != "" ? dt.Rows[i]["PAY_NOTE"] : 0);

                                }
                            }
                            else
                            {
                                NewMessageDialog.showDialog("提示信息", NewMessageDialog.MessageDialogStyle.YES, "该订单没有使用此支付方式！");
                                this.Close();
                                return;
                            }

                            if (returnsPay.label_stillPay.Text != "0.00")
                            {
                                decimal stillMaxMoney = Convert.ToDecimal(returnsPay.label_stillPay.Text);
                                if (Convert.ToDecimal(textBox_payAmount.Text) > stillMaxMoney)
                                {
                                    NewMessageDialog.showDialog("提示信息", "退货金额不能超过还需支付金额" + stillMaxMoney.ToString() + "!");
                                    return;
                                }
                            }

                            #region//退款金额和退款入口上的还需退款比较
                            if (Convert.ToDecimal(textBox_payAmount.Text) > shouldAmount)
                            {
                                NewMessageDialog.showDialog("提示信息", "退货金额不能超过还需支付金额" + shouldAmount.ToString() + "!");
                                return;
                            }
                            if (Convert.ToDecimal(textBox_payAmount.Text) > maxAmount)
                            {
                                NewMessageDialog.showDialog("提示信息", "请输入原单不超过" + maxAmount.ToString() + "的自助点餐金额！");
                                return;
                            }
                            if (Convert.ToDecimal(textBox_payAmount.Text) > Convert.ToDecimal(labelText_stillPay.Text))
                            {
                                NewMessageDialog.showDialog("提示消息", "退货金额不能超过还需支付金额" + labelText_stillPay.Text);
                                return;
                            }
                            #endregion

                            #region//退款金额和本单应退的金额的比较
                            if (Convert.ToDecimal(textBox_payAmount.Text) > Convert.ToDecimal(returnsPay.label4.Text))
                            {
                                MessageDialog.show("提示消息", "退货金额不能超过本单应退金额" + returnsPay.label4.Text);
                                this.Close();
                                return;
                            }

                            if (changeAmount > 0)
                            {
                                payNote = changeAmount.ToString();
                            }

                            double realmaxMoney = 0;
                            foreach (var item1 in returnsPay.payList)
                            {
                                if (item1.payMethodTypeId == "ZZDC_PAY") continue;
                                realmaxMoney += Convert.ToDouble(item1.maxAmount);
                            }
                            // The entry replaces rather than adds to the ZZDC_PAY lines, so only
                            // the other methods' lines are summed with it here.
                            if (Convert.ToDouble(textBox_payAmount.Text) + realmaxMoney > Convert.ToDouble(returnsPay.label4.Text))
                            {
                                MessageDialog.show("提示消息", "退货金额不能超过本单应退金额" + returnsPay.label4.Text);
                                this.Close();
                                return;
                           }
                            #endregion

                            realmaxMoney = 0;
                            foreach (var entity in returnsPay.payList)
                            {
                                if (entity.payMethodTypeId == "ZZDC_PAY")
                                {
                                    entity.maxAmount = Convert.ToDecimal(textBox_payAmount.Text);
                                }
                                realmaxMoney += Convert.ToDouble(entity.maxAmount);
                            }

                            //设置已付、实退款金额以及是否找零
                            var detail = Convert.ToDouble(returnsPay.label4.Text); //本单应退金额
                            returnsPay.label_paid.Text = realmaxMoney.ToString("F2");
                            returnsPay.pay(realmaxMoney, detail);
                            returnsPay.gridControl1.RefreshDataSource();
                            returnsPay.gridControl1.DataSource = returnsPay.payList;
                            this.Close();
                        }

                        //AUD_PAY海外澳币支付--退款
                        else if (payMethodTypeId == "AUD_PAY")
                        {
                            // The AUD_PAY refund mirrors the cash refund's three lookups, with
                            // AUD_PAY rows in place of CASH rows. It always writes into the
                            // existing AUD_PAY lines and never appends a new one.
                            if (string.IsNullOrEmpty(returnsPay.serialNum))
                            {
                                NewMessageDialog.showDialog("提示信息", "获取原单号失败!");
                                return;
                            }
                            System.Data.DataTable dt = null;
                            System.Data.DataTable dt2 = null;
                            System.Data.DataTable dt3 = null;
                            decimal maxAmount = 0;
                            decimal maxAmount2 = 0;
                            decimal maxAmount3 = 0;
                            string payNote = string.Empty;
                            decimal changeAmount = 0;
                            // AUD_PAY, PRE_CARD and MOBILEPAYMENTS rows are read into separate
                            // tables and reduced by refunds and change.
                            ReturnBaseModel rmbase = DbBLL.queryPayMoneyByMethodType(returnsPay.serialNum, "AUD_PAY", ref dt);
                            ReturnBaseModel rmbase2 = DbBLL.queryPayMoneyByMethodType(returnsPay.serialNum, "PRE_CARD", ref dt2);
                            ReturnBaseModel rmbase3 = DbBLL.queryPayMoneyByMethodType(returnsPay.serialNum, "MOBILEPAYMENTS", ref dt3);
                            if (rmbase != null && rmbase.flag == "S")
                            {
                                if (dt.Rows.Count > 0)
                                {
                                    for (int i = 0; i < dt.Rows.Count; i++)
                                    {
                                        // Example: MAX 200.00, RETURN 50.00 and CHANGE 0 leave
                                        // 150.00 from that row.
                                        maxAmount += Convert.ToDecimal(dt.Rows[i]["MAX_AMOUNT"]) - Convert.ToDecimal(dt.Rows[i]["RETURN_AMOUNT"]) - Convert.ToDecimal(dt.Rows[i]["CHANGE_AMOUNT"]);
                                        changeAmount += Convert.ToDecimal(dt.Rows[i]["PAY_NOTE"] != null && dt.Rows[i]["PAY_NOTE"].ToString() != "" ? dt.Rows[i]["PAY_NOTE"] : 0);

                                    }
                                }
                            }
                            if (rmbase2 != null && rmbase2.flag == "S")
                            {
                                if (dt2.Rows.Count > 0)
                                {
                                    for (int i = 0; i < dt2.Rows.Count; i++)
                                    {
                                        maxAmount2 += Convert.ToDecimal(dt2.Rows[i]["MAX_AMOUNT"]) - Convert.ToDecimal(dt2.Rows[i]["RETURN_AMOUNT"]) - Convert.ToDecimal(dt2.Rows[i]["CHANGE_AMOUNT"]);
                                        changeAmount += Convert.ToDecimal(dt2.Rows[i]["PAY_NOTE"] != null && dt2.Rows[i]["PAY_NOTE"].ToString() != "" ? dt2.Rows[i]["PAY_NOTE"] : 0);

                                    }
                                }
                            }
                            if (rmbase3 != null && rmbase3.flag == "S")
                            {
                                if (dt3.Rows.Count > 0)
                                {
                                    for (int i = 0; i < dt3.Rows.Count; i++)
                                    {
                                        maxAmount3 += Convert.ToDecimal(dt3.Rows[i]["MAX_AMOUNT"]) - Convert.ToDecimal(dt3.Rows[i]["RETURN_AMOUNT"]) - Convert.ToDecimal(dt3.Rows[i]["CHANGE_AMOUNT"]);
                                        changeAmount += Convert.ToDecimal(dt3.Rows[i]["PAY_NOTE"] != null && dt3.Rows[i]["PAY_NOTE"].ToString() != "" ? dt3.Rows[i]["PAY_NOTE"] : 0);

                                    }
                                }
                            }

                            maxAmount = maxAmount + maxAmount2 + maxAmount3;

                            #region//退款金额和退款入口上的还需退款比较
                            // Here an entry above this dialog's remaining label closes the dialog,
                            // whereas the cash refund leaves it open.
                            if (Convert.ToDecimal(textBox_payAmount.Text) > Convert.ToDecimal(labelText_stillPay.Text))
                            {
                                NewMessageDialog.showDialog("提示消息", "退货金额不能超过还需支付金额" + labelText_stillPay.Text);
                                this.Close();
                                return;
                            }
                            #endregion
                            #region//退款金额和本单应退的金额的比较
                            if (Convert.ToDecimal(textBox_payAmount.Text) > Convert.ToDecimal(returnsPay.label4.Text))
                            {
                                MessageDialog.show("提示消息", "退货金额不能超过本单应退金额" + returnsPay.label4.Text);
                                this.Close();
                                return;
                            }

                            if (changeAmount > 0)
                            {
                                payNote = changeAmount.ToString();
                            }
                            #endregion

                            double realmaxMoney1 = 0;
                            foreach (var item1 in returnsPay.payList)
                            {
                                if (item1.payMethodTypeId == "AUD_PAY") continue;
                                realmaxMoney1 += Convert.ToDouble(item1.maxAmount);
                            }
                            // If payList has no AUD_PAY line, the replace pass below writes the
                            // entry nowhere, and the paid total is the other lines' sum.
                            if (Convert.ToDouble(textBox_payAmount.Text) + realmaxMoney1 > Convert.ToDouble(returnsPay.label4.Text))
                            {
                                MessageDialog.show("提示消息", "退货金额不能超过本单应退金额" + returnsPay.label4.Text);
                                this.Close();
                                return;
                           }

                            realmaxMoney1 = 0;
                            foreach (var entity in returnsPay.payList)
                            {
                                if (entity.payMethodTypeId == "AUD_PAY")
                                {
                                    entity.maxAmount = Convert.ToDecimal(textBox_payAmount.Text);
                                }
                                realmaxMoney1 += Convert.ToDouble(entity.maxAmount);
                            }

                            //设置已付、实退款金额以及是否找零
                            var detail = Convert.ToDouble(returnsPay.label4.Text); //本单应退金额
                            returnsPay.label_paid.Text = realmaxMoney1.ToString("F2");
                            returnsPay.pay(realmaxMoney1, detail);
                            returnsPay.gridControl1.RefreshDataSource();
                            returnsPay.gridControl1.DataSource = returnsPay.payList;
                            this.Close();
                        }

                        //[EFT_POS刷卡]海外项目催收处退款开始
                        //确定EFT_POS退款金额
                        else if (payMethodTypeId == "EFT_POS")
                        {
                            // The EFT_POS refund looks up the original order's CASH, PRE_CARD and
                            // MOBILEPAYMENTS rows, the same three lookups as the cash refund, and
                            // then writes the entry into the EFT_POS lines of payList.
                            if (string.IsNullOrEmpty(returnsPay.serialNum))
                            {
                                NewMessageDialog.showDialog("提示信息", "获取原单号失败!");
                                return;
                            }
                            System.Data.DataTable dt = null;
                            System.Data.DataTable dt2 = null;
                            System.Data.DataTable dt3 = null;
                            decimal maxAmount = 0;
                            decimal maxAmount2 = 0;
                            decimal maxAmount3 = 0;
                            string payNote = string.Empty;
                            decimal changeAmount = 0;
                            // These three lookups use the type ids CASH, PRE_CARD and
                            // MOBILEPAYMENTS, not EFT_POS.
                            ReturnBaseModel rmbase = DbBLL.queryPayMoneyByMethodType(returnsPay.serialNum, "CASH", ref dt);
                            ReturnBaseModel rmbase2 = DbBLL.queryPayMoneyByMethodType(returnsPay.serialNum, "PRE_CARD", ref dt2);
                            ReturnBaseModel rmbase3 = DbBLL.queryPayMoneyByMethodType(returnsPay.serialNum, "MOBILEPAYMENTS", ref dt3);
                            if (rmbase != null && rmbase.flag == "S")
                            {
                                if (dt.Rows.Count > 0)
                                {
                                    for (int i = 0; i < dt.Rows.Count; i++)
                                    {
                                        maxAmount += Convert.ToDecimal(dt.Rows[i]["MAX_AMOUNT"]) - Convert.ToDecimal(dt.Rows[i]["RETURN_AMOUNT"]) - Convert.ToDecimal(dt.Rows[i]["CHANGE_AMOUNT"]);
                                        changeAmount += Convert.ToDecimal(dt.Rows[i]["PAY_NOTE"] != null && dt.Rows[i]["PAY_NOTE"].ToString() != "" ? dt.Rows[i]["PAY_NOTE"] : 0);

                                    }
                                }
                            }
                            if (rmbase2 != null && rmbase2.flag == "S")
                            {
                                if (dt2.Rows.Count > 0)
                                {
                                    for (int i = 0; i < dt2.Rows.Count; i++)
                                    {
                                        maxAmount2 += Convert.ToDecimal(dt2.Rows[i]["MAX_AMOUNT"]) - Convert.ToDecimal(dt2.Rows[i]["RETURN_AMOUNT"]) - Convert.ToDecimal(dt2.Rows[i]["CHANGE_AMOUNT"]);
                                        changeAmount += Convert.ToDecimal(dt2.Rows[i]["PAY_NOTE"] != null && dt2.Rows[i]["PAY_NOTE"].ToString() != "" ? dt2.Rows[i]["PAY_NOTE"] : 0);

                                    }
                                }
                            }
                            if (rmbase3 != null && rmbase3.flag == "S")
                            {
                                if (dt3.Rows.Count > 0)
                                {
                                    for (int i = 0; i < dt3.Rows.Count; i++)
                                    {
                                        maxAmount3 += Convert.ToDecimal(dt3.Rows[i]["MAX_AMOUNT"]) - Convert.ToDecimal(dt3.Rows[i]["RETURN_AMOUNT"]) - Convert.ToDecimal(dt3.Rows[i]["CHANGE_AMOUNT"]);
                                        changeAmount += Convert.ToDecimal(dt3.Rows[i]["PAY_NOTE"] != null && dt3.Rows[i]["PAY_NOTE"].ToString() != "" ? dt3.Rows[i]["PAY_NOTE"] : 0);

                                    }
                                }
                            }

                            maxAmount = maxAmount + maxAmount2 + maxAmount3;

                            #region//退款金额和退款入口上的还需退款比较
                            // Exceeding this dialog's remaining label closes the dialog here, as
                            // in the AUD_PAY refund.
                            if (Convert.ToDecimal(textBox_payAmount.Text) > Convert.ToDecimal(labelText_stillPay.Text))
                            {
                                NewMessageDialog.showDialog("提示消息", "退货金额不能超过还需支付金额" + labelText_stillPay.Text);
                                this.Close();
                                return;
                            }
                            #endregion
                            #region//退款金额和本单应退的金额的比较
                            if (Convert.ToDecimal(textBox_payAmount.Text) > Convert.ToDecimal(returnsPay.label4.Text))
                            {
                                MessageDialog.show("提示消息", "退货金额不能超过本单应退金额" + returnsPay.label4.Text);
                                this.Close();
                                return;
                            }

                            if (changeAmount > 0)
                            {
                                payNote = changeAmount.ToString();
                            }
                            #endregion

                            double realmaxMoney1 = 0;
                            foreach (var item1 in returnsPay.payList)
                            {
                                if (item1.payMethodTypeId == "EFT_POS") continue;
                                realmaxMoney1 += Convert.ToDouble(item1.maxAmount);
                            }
                            // Example: due 80.00, other lines of 50.00 and an entry of 35.00 give
                            // 85.00, so the dialog closes.
                            if (Convert.ToDouble(textBox_payAmount.Text) + realmaxMoney1 > Convert.ToDouble(returnsPay.label4.Text))
                            {
                                MessageDialog.show("提示消息", "退货金额不能超过本单应退金额" + returnsPay.label4.Text);
                                this.Close();
                                return;
                           }

                            realmaxMoney1 = 0;
                            foreach (var entity in returnsPay.payList)
                            {
                                if (entity.payMethodTypeId == "EFT_POS")
                                {
                                    entity.maxAmount = Convert.ToDecimal(textBox_payAmount.Text);
                                }
                                realmaxMoney1 += Convert.ToDouble(entity.maxAmount);
                            }

                            //设置已付、实退款金额以及是否找零
                            var detail = Convert.ToDouble(returnsPay.label4.Text); //本单应退金额
                            returnsPay.label_paid.Text = realmaxMoney1.ToString("F2");
                            returnsPay.pay(realmaxMoney1, detail);
                            returnsPay.gridControl1.RefreshDataSource();
                            returnsPay.gridControl1.DataSource = returnsPay.payList;
                            this.Close();
                        }                                               
                                           
                        //[EFT_POS刷卡]海外项目催收处退款结束
                        //抖音来客
                        else if (payMethodTypeId == "DYLK_PAY")
                        {
                            // Refunds one DYLK_PAY coupon per press. The entry is always appended
                            // as a new line tagged with couponCode, never merged, and the matching
                            // coupon entry leaves returnPayList.
                            if (string.IsNullOrEmpty(returnsPay.serialNum))
                            {
                                NewMessageDialog.showDialog("提示信息", NewMessageDialog.MessageDialogStyle.NO, "获取原单号失败！");
                                return;
                            }
                            System.Data.DataTable dt = null;
                            decimal maxAmount = 0;
                            decimal shouldAmount = 0;
                            string payNote = string.Empty;
                            decimal changeAmount = 0;
                            // Reads the DYLK_PAY rows of the original order; a missing result, a
                            // flag other than "S" or no rows closes the dialog.
                            ReturnBaseModel rmbase = DbBLL.queryPayMoneyByMethodType(returnsPay.serialNum, "DYLK_PAY", ref dt);

                            if (rmbase != null && rmbase.flag == "S" && dt.Rows.Count > 0)
                            {
                                for (int i = 0; i < dt.Rows.Count; i++)
                                {
                                    maxAmount += Convert.ToDecimal(dt.Rows[i]["MAX_AMOUNT"]) - Convert.ToDecimal(dt.Rows[i]["RETURN_AMOUNT"]);
                                    shouldAmount += Convert.ToDecimal(dt.Rows[i]["SHOULD_AMOUNT"]) - Convert.ToDecimal(dt.Rows[i]["RETURN_AMOUNT"]);
                                    changeAmount += Convert.ToDecimal(dt.Rows[i]["PAY_NOTE"] != null && dt.Rows[i]["PAY_NOTE"].ToString() != "" ? dt.Rows[i]["PAY_NOTE"] : 0);

                                }
                            }
                            else
                            {
                                NewMessageDialog.showDialog("提示信息", NewMessageDialog.MessageDialogStyle.YES, "该订单没有使用此支付方式！");
                                this.Close();
                                return;
                            }

                            // Running total of the DYLK_PAY lines already on the page. After each
                            // one, the total plus the entry is checked against the original
                            // remainder and the return's total due. With no DYLK_PAY line yet,
                            // neither check runs. Example: maxAmount 50.00, one existing 20.00
                            // line and an entry of 40.00 give 60.00, so the dialog closes.
                            var maxRefund = 0M;
                            foreach (var entity in returnsPay.payList)
                            {
                                if (entity.payMethodTypeId == "DYLK_PAY")
                                {
                                    maxRefund += entity.maxAmount;
                                    if (maxRefund + Convert.ToDecimal(textBox_payAmount.Text) > maxAmount)
                                    {
                                        NewMessageDialog.showDialog("提示信息", NewMessageDialog.MessageDialogStyle.NO, "请输入总计小于" + maxAmount.ToString() + "的抖音来客金额！");
                                        this.Close();
                                        return;
                                    }
                                    // The same running total must also stay within the return's
                                    // total due.
                                    if (maxRefund + Convert.ToDecimal(textBox_payAmount.Text) > Convert.ToDecimal(returnsPay.label4.Text))
                                    {
                                        MessageDialog.show("提示消息", "退货金额不能超过本单应退金额" + returnsPay.label4.Text);
                                        this.Close();
                                        return;
                                    }
                                }
                            }

                            if (returnsPay.label_stillPay.Text != "0.00")
                            {
                                decimal realmaxMoney = Convert.ToDecimal(returnsPay.label_stillPay.Text);
                                if (Convert.ToDecimal(textBox_payAmount.Text) > realmaxMoney)
                                {
                                    NewMessageDialog.showDialog("提示信息", NewMessageDialog.MessageDialogStyle.NO, "退货金额不能超过还需支付金额" + realmaxMoney.ToString() + "!");
                                    return;
                                }
                            }

                            #region//退款金额和退款入口上的还需退款比较
                            // Example: shouldAmount 25.00 and an entry of 30.00 stop here with a
                            // message quoting 25.00.
                            if (Convert.ToDecimal(textBox_payAmount.Text) > shouldAmount)
                            {
                                NewMessageDialog.showDialog("提示信息", NewMessageDialog.MessageDialogStyle.NO, "退货金额不能超过还需支付金额" + shouldAmount.ToString() + "!");
                                return;
                            }
                            if (Convert.ToDecimal(textBox_payAmount.Text) > maxAmount)
                            {
                                NewMessageDialog.showDialog("提示信息", NewMessageDialog.MessageDialogStyle.NO, "请输入原单不超过" + maxAmount.ToString() + "的抖音来客金额！");
                                return;
                            }
                            if (Convert.ToDecimal(textBox_payAmount.Text) > Convert.ToDecimal(returnsPay.label4.Text))
                            {
                                MessageDialog.show("提示消息", "退货金额不能超过本单应退金额" + returnsPay.label4.Text);
                                this.Close();
                                return;
                            }
                            #endregion

                            if (changeAmount > 0)
                            {
                                payNote = changeAmount.ToString();
                            }
                            // Paid and due are read as doubles from the returns page's labels. The
                            // paid label is advanced by the entry before the remaining label is
                            // recomputed.
                            var paidReturn = Convert.ToDouble(returnsPay.label_paid.Text);
                            var detailReturn = Convert.ToDouble(returnsPay.label4.Text);

                            //添加本次修改的支付方法
                            var payItem1 = new PayItem();
                            payItem1.payItemIndex = returnsPay.payList.Count + 1;
                            payItem1.paymentId = SetUpUUID.getPaymentUUID();
                            payItem1.payMethod = labelText_payMethod.Text;
                            payItem1.shouldAmount = Convert.ToDecimal(detailReturn);
                            payItem1.maxAmount = Convert.ToDecimal(textBox_payAmount.Text);
                            payItem1.payMethodTypeId = payMethodTypeId;
                            payItem1.statusId = "PMNT_RECEIVED";
                            // couponCode ties this line to the returnPayList entry removed below.
                            payItem1.extPaymentId = couponCode;   //抖音来客的编码

                            // Example: paid 30.00, an entry of 20.00 and due 45.00 make paid
                            // 50.00. Because that exceeds the due, the remaining label shows 0.00;
                            // the change label is 0.00 in both cases.
                            paidReturn += Convert.ToDouble(textBox_payAmount.Text);
                            returnsPay.label_paid.Text = paidReturn.ToString("F2");
                            payItem1.createdStamp = Convert.ToDateTime(DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss"));

                            //计算已付和仍需支付方式
                            if (paidReturn > detailReturn)
                            {
                                returnsPay.label_stillPay.Text = "0.00";
                                returnsPay.label1_change.Text = "0.00";
                            }
                            else
                            {
                                returnsPay.label_stillPay.Text = (detailReturn - paidReturn).ToString("F2");
                                returnsPay.label1_change.Text = "0.00";
                            }
                            // The refund line is marked successful here; this branch makes no
                            // remote call.
                            payItem1.isSuccess = true;
                            payItem1.payNote = payNote;
                            returnsPay.payList.Add(payItem1);
                            returnsPay.payItemListMethod.Add(payItem1.payMethodTypeId);
                            returnsPay.gridControl1.DataSource = returnsPay.payList;
                            returnsPay.gridControl1.RefreshDataSource();

                            // Removes only the entry whose type is DYLK_PAY and whose extPaymentId
                            // equals couponCode, so other coupons of the same type stay
                            // refundable.
                            var entityRemove = returnsPay.returnPayList.Where(s => s.paymentMethodTypeId == "DYLK_PAY" && s.extPaymentId == couponCode).FirstOrDefault();
                            returnsPay.returnPayList.Remove(entityRemove);
                            //更改序号
                            foreach (var item in returnsPay.returnPayList)
                            {
                                item.payTypeIndex = returnsPay.returnPayList.IndexOf(item) + 1;
                            }
                            returnsPay.gridControl2.RefreshDataSource();
                            returnsPay.gridControl2.DataSource = returnsPay.returnPayList;
                            this.Close();
                        }
                        //支付宝团购券
                        else if (payMethodTypeId == "ALIPAY_PAY")
                        {
                            // Follows the DYLK_PAY refund, appending one line per coupon and
                            // removing the matching ALIPAY_PAY entry. It applies only the
                            // running-total checks before adding the line.
                            if (string.IsNullOrEmpty(returnsPay.serialNum))
                            {
                                NewMessageDialog.showDialog("提示信息", NewMessageDialog.MessageDialogStyle.NO, "获取原单号失败！");
                                return;
                            }
                            System.Data.DataTable dt = null;
                            decimal maxAmount = 0;
                            decimal shouldAmount = 0;
                            string payNote = string.Empty;
                            decimal changeAmount = 0;
                            ReturnBaseModel rmbase = DbBLL.queryPayMoneyByMethodType(returnsPay.serialNum, "ALIPAY_PAY", ref dt);

                            if (rmbase != null && rmbase.flag == "S" && dt.Rows.Count > 0)
                            {
                                for (int i = 0; i < dt.Rows.Count; i++)
                                {
                                    maxAmount += Convert.ToDecimal(dt.Rows[i]["MAX_AMOUNT"]) - Convert.ToDecimal(dt.Rows[i]["RETURN_AMOUNT"]);
                                    shouldAmount += Convert.ToDecimal(dt.Rows[i]["SHOULD_AMOUNT"]) - Convert.ToDecimal(dt.Rows[i]["RETURN_AMOUNT"]);
                                    changeAmount += Convert.ToDecimal(dt.Rows[i]["PAY_NOTE"] != null && dt.Rows[i]["PAY_NOTE"].ToString() != "" ? dt.Rows[i]["PAY_NOTE"] : 0);

                                }
                            }
                            else
                            {
                                NewMessageDialog.showDialog("提示信息", NewMessageDialog.MessageDialogStyle.YES, "该订单没有使用此支付方式！");
                                this.Close();
                                return;
                            }

                            // The checks run only inside matching lines. With no ALIPAY_PAY line
                            // on the page yet, the entry is added without any limit check.
                            // Example: an existing 10.00 line, an entry of 25.00 and maxAmount
                            // 30.00 give 35.00, so the dialog closes.
                            var maxRefund = 0M;
                            foreach (var entity in returnsPay.payList)
                            {
                                if (entity.payMethodTypeId == "ALIPAY_PAY")
                                {
                                    maxRefund += entity.maxAmount;
                                    if (maxRefund + Convert.ToDecimal(textBox_payAmount.Text) > maxAmount)
                                    {
                                        NewMessageDialog.showDialog("提示信息", NewMessageDialog.MessageDialogStyle.NO, "请输入总计小于" + maxAmount.ToString() + "的支付宝团购券金额！");
                                        this.Close();
                                        return;
                                    }
                                    if (maxRefund + Convert.ToDecimal(textBox_payAmount.Text) > Convert.ToDecimal(returnsPay.label4.Text))
                                    {
                                        MessageDialog.show("提示消息", "退货金额不能超过本单应退金额" + returnsPay.label4.Text);
                                        this.Close();
                                        return;
                                    }
                                }
                            }

                            if (changeAmount > 0)
                            {
                                payNote = changeAmount.ToString();
                            }
                            var paidReturn = Convert.ToDouble(returnsPay.label_paid.Text);
                            var detailReturn = Convert.ToDouble(returnsPay.label4.Text);

                            //添加本次修改的支付方法
                            var payItem1 = new PayItem();
                            payItem1.payItemIndex = returnsPay.payList.Count + 1;
                            payItem1.paymentId = SetUpUUID.getPaymentUUID();
                            payItem1.payMethod = labelText_payMethod.Text;
                            payItem1.shouldAmount = Convert.ToDecimal(detailReturn);
                            payItem1.maxAmount = Convert.ToDecimal(textBox_payAmount.Text);
                            payItem1.payMethodTypeId = payMethodTypeId;
                            payItem1.statusId = "PMNT_RECEIVED";
                            payItem1.extPaymentId = couponCode;   //支付宝团购券的编码

                            paidReturn += Convert.ToDouble(textBox_payAmount.Text);
                            returnsPay.label_paid.Text = paidReturn.ToString("F2");
                            payItem1.createdStamp = Convert.ToDateTime(DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss"));

                            //计算已付和仍需支付方式
                            if (paidReturn > detailReturn)
                            {
                                returnsPay.label_stillPay.Text = "0.00";
                                returnsPay.label1_change.Text = "0.00";
                            }
                            else
                            {
                                returnsPay.label_stillPay.Text = (detailReturn - paidReturn).ToString("F2");
                                returnsPay.label1_change.Text = "0.00";
                            }
                            payItem1.isSuccess = true;
                            payItem1.payNote = payNote;
                            returnsPay.payList.Add(payItem1);
                            returnsPay.payItemListMethod.Add(payItem1.payMethodTypeId);
                            returnsPay.gridControl1.DataSource = returnsPay.payList;
                            returnsPay.gridControl1.RefreshDataSource();

                            var entityRemove = returnsPay.returnPayList.Where(s => s.paymentMethodTypeId == "ALIPAY_PAY" && s.extPaymentId == couponCode).FirstOrDefault();
                            returnsPay.returnPayList.Remove(entityRemove);
                            //更改序号
                            foreach (var item in returnsPay.returnPayList)
                            {
                                item.payTypeIndex = returnsPay.returnPayList.IndexOf(item) + 1;
                            }
                            returnsPay.gridControl2.RefreshDataSource();
                            returnsPay.gridControl2.DataSource = returnsPay.returnPayList;
                            this.Close();
                        }
                        //退货补款
                        else
                        {
                            // Covers every other method type. The entry either replaces an
                            // existing line of that type or is appended as a new line, which also
                            // removes the type from returnPayList.
                            if (string.IsNullOrEmpty(returnsPay.serialNum))
                            {
                                NewMessageDialog.showDialog("提示信息", NewMessageDialog.MessageDialogStyle.NO, "获取原单号失败！");
                                return;
                            }
                            System.Data.DataTable dt = null;
                            decimal maxAmount = 0;
                            decimal shouldAmount = 0;
                            string payNote = string.Empty;
                            decimal changeAmount = 0;
                            // The original rows are queried by payMethodTypeId itself, so any type
                            // without its own branch is handled here.
                            ReturnBaseModel rmbase = DbBLL.queryPayMoneyByMethodType(returnsPay.serialNum, payMethodTypeId, ref dt);

                            if (rmbase != null && rmbase.flag == "S" && dt.Rows.Count > 0)
                            {
                                for (int i = 0; i < dt.Rows.Count; i++)
                                {
                                    maxAmount += Convert.ToDecimal(dt.Rows[i]["MAX_AMOUNT"]) - Convert.ToDecimal(dt.Rows[i]["RETURN_AMOUNT"]);
                                    shouldAmount += Convert.ToDecimal(dt.Rows[i]["SHOULD_AMOUNT"]) - Convert.ToDecimal(dt.Rows[i]["RETURN_AMOUNT"]);
                                    changeAmount += Convert.ToDecimal(dt.Rows[i]["PAY_NOTE"] != null && dt.Rows[i]["PAY_NOTE"].ToString() != "" ? dt.Rows[i]["PAY_NOTE"] : 0);

                                }
                            }
                            else
                            {
                                NewMessageDialog.showDialog("提示信息", NewMessageDialog.MessageDialogStyle.YES, "该订单没有使用此支付方式！");
                                this.Close();
                                return;
                            }

                            #region//退款金额和退款入口上的还需退款比较
                            // Exceeding the original remainder closes the dialog here, while
                            // exceeding this dialog's remaining label leaves it open.
                            if (Convert.ToDecimal(textBox_payAmount.Text) > maxAmount)
                            {
                                NewMessageDialog.showDialog("提示信息", NewMessageDialog.MessageDialogStyle.NO, "请输入总计小于" + maxAmount.ToString() + "的" + labelText_payMethod.Text + "金额！");
                                this.Close();
                                return;
                            }
                            if (Convert.ToDecimal(textBox_payAmount.Text) > Convert.ToDecimal(labelText_stillPay.Text))
                            {
                                NewMessageDialog.showDialog("提示信息", NewMessageDialog.MessageDialogStyle.NO, "退货金额不能超过还需支付金额" + labelText_stillPay.Text);
                                return;
                            }
                            #endregion
                            #region//退款金额和本单应退的金额的比较
                            if (Convert.ToDecimal(textBox_payAmount.Text) > Convert.ToDecimal(returnsPay.label4.Text))
                            {
                                MessageDialog.show("提示消息", "退货金额不能超过本单应退金额" + returnsPay.label4.Text);
                                this.Close();
                                return;
                            }
                            #endregion

                            if (changeAmount > 0)
                            {
                                payNote = changeAmount.ToString();
                            }

                            //移除非当前修改的方式，求出本次可退的总金额
                            var paymentList = returnsPay.payList.FirstOrDefault(s => s.payMethodTypeId == payMethodTypeId);
                            if (paymentList != null)
                            {
                                double realmaxMoney = 0;
                                foreach (var item1 in returnsPay.payList)
                                {
                                    if (item1.payMethodTypeId == payMethodTypeId) continue;
                                    realmaxMoney += Convert.ToDouble(item1.maxAmount);
                                }
                                // Example: due 100.00, other lines of 70.00 and an entry of 40.00
                                // give 110.00, so the dialog closes.
                                if (Convert.ToDouble(textBox_payAmount.Text) + realmaxMoney > Convert.ToDouble(returnsPay.label4.Text))
                                {
                                    MessageDialog.show("提示消息", "退货金额不能超过本单应退金额" + returnsPay.label4.Text);
                                    this.Close();
                                    return;
                               }

                                realmaxMoney = 0;
                                foreach (var entity in returnsPay.payList)
                                {
                                    if (entity.payMethodTypeId == payMethodTypeId)
                                    {
                                        entity.maxAmount = Convert.ToDecimal(textBox_payAmount.Text);
                                    }
                                    realmaxMoney += Convert.ToDouble(entity.maxAmount);
                                }

                                //设置已付、实退款金额以及是否找零
                                var detail = Convert.ToDouble(returnsPay.label4.Text); //本单应退金额
                                returnsPay.label_paid.Text = realmaxMoney.ToString("F2");
                                returnsPay.pay(realmaxMoney, detail);
                                returnsPay.gridControl1.RefreshDataSource();
                                returnsPay.gridControl1.DataSource = returnsPay.payList;
                            }
                            else
                            {
                                // Appends a new line without consulting payItemListMethod, then
                                // updates the paid and remaining labels directly.
                                var paidReturn = Convert.ToDouble(returnsPay.label_paid.Text); //已付
                                var detailReturn = Convert.ToDouble(returnsPay.label4.Text); //本单应退金额

                                //添加本次修改的支付方法
                                var payItem1 = new PayItem();
                                payItem1.payItemIndex = returnsPay.payList.Count + 1;
                                payItem1.paymentId = SetUpUUID.getPaymentUUID();
                                payItem1.payMethod = labelText_payMethod.Text;
                                payItem1.shouldAmount = Convert.ToDecimal(detailReturn);
                                payItem1.maxAmount = Convert.ToDecimal(textBox_payAmount.Text);
                                payItem1.payMethodTypeId = payMethodTypeId;
                                payItem1.statusId = "PMNT_RECEIVED";

                                // Example: paid 20.00 plus an entry of 15.00 gives 35.00; with due
                                // 50.00, the remaining label becomes 15.00.
                                paidReturn += Convert.ToDouble(textBox_payAmount.Text); //已付 = 付款金额+已付
                                returnsPay.label_paid.Text = paidReturn.ToString("F2");
                                payItem1.createdStamp = Convert.ToDateTime(DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss"));

                                //计算已付和仍需支付方式
                                if (paidReturn > detailReturn)
                                {
                                    returnsPay.label_stillPay.Text = "0.00";
                                    returnsPay.label1_change.Text = "0.00";
                                }
                                else
                                {
                                    returnsPay.label_stillPay.Text = (detailReturn - paidReturn).ToString("F2");
                                    returnsPay.label1_change.Text = "0.00";
                                }
                                payItem1.payNote = payNote;
                                returnsPay.payList.Add(payItem1);
                                returnsPay.payItemListMethod.Add(payItem1.payMethodTypeId);
                                returnsPay.gridControl1.DataSource = returnsPay.payList;
                                returnsPay.gridControl1.RefreshDataSource();

                                //修改退货可退的集合
                                var returnList = returnsPay.returnPayList.FirstOrDefault(s => s.paymentMethodTypeId == payMethodTypeId);
                                // Removes the first returnPayList entry of this type; when there
                                // is none, Remove receives null and the list is unchanged.
                                returnsPay.returnPayList.Remove(returnList);
                                //更改序号
                                foreach (var item in returnsPay.returnPayList)
                                {
                                    item.payTypeIndex = returnsPay.returnPayList.IndexOf(item) + 1;
                                }
                                returnsPay.gridControl2.RefreshDataSource();
                                returnsPay.gridControl2.DataSource = returnsPay.returnPayList;
                            }
                            this.Close();
                        }
                    }

                    #endregion
                }

                #endregion
                #region 支付
                else
                {
                    // The sale path expects this dialog to have been shown with a Pay form as
                    // owner. A missing or different owner raises an exception that the outer catch
                    // reports.
                    Pay addPayItem = (Pay)this.Owner; //主页面
                    // Sale branches run only while the Pay form's payType is empty.
                    if (!string.IsNullOrEmpty(payMethodTypeId) && string.IsNullOrEmpty(addPayItem.payType))
                    {
                        if (payMethodTypeId == "MOBILEPAYMENTS")
                        {
                            // Example: remaining 50.00 and an entry of 60.00 are refused with the
                            // dialog open; 50.00 or less opens the mobile payment dialog.
                            if (Convert.ToDouble(textBox_payAmount.Text) > Convert.ToDouble(labelText_stillPay.Text))
                            {
                                NewMessageDialog.showDialog("提示信息", "移动支付金额不能超过仍需支付金额!");
                                return;
                            }
                            // Hands off to the Payment dialog instead of recording a line here.
                            // The entered amount goes over as amountStr, the payment-code box is
                            // shown, and the dialog runs modally over the Pay form; this dialog
                            // closes after it returns.
                            Payment payment = new Payment();
                            payment.label_pay.Text = "移动支付<->支付";
                            payment.amountStr = textBox_payAmount.Text;
                            payment.payMethodTypeId = payMethodTypeId;
                            payment.payMethod = labelText_payMethod.Text;
                            payment.itemList = itemList;
                            payment.textBox_payCode.Visible = true;
                            payment.textBox_payCode.Enabled = true;
                            payment.textBox_MemberPayCode.Visible = false;
                            payment.textBox_MemberPayCode.Enabled = false;
                            payment.textBox_payCode.Focus();
                            payment.ShowDialog(addPayItem); //弹出移动支付
                            this.Close();
                        }
                        else if (payMethodTypeId == "CRMMEMBERPAYMENTS")
                        {
                            if (Convert.ToDouble(textBox_payAmount.Text) > Convert.ToDouble(labelText_stillPay.Text))
                            {
                                NewMessageDialog.showDialog("提示信息", "会员支付金额不能超过仍需支付金额!");
                                return;
                            }
                            // Member payment also goes through Payment, here built with the Pay
                            // form and shown without an owner. Only the member-code box is shown
                            // and enabled.
                            Payment payment = new Payment(addPayItem);
                            payment.label_pay.Text = "会员支付<->支付";
                            payment.amountStr = textBox_payAmount.Text;
                            payment.payMethodTypeId = payMethodTypeId;
                            payment.payMethod = labelText_payMethod.Text;
                            payment.partyId = partyId;
                            payment.textBox_payCode.Visible = false;
                            payment.textBox_payCode.Enabled = false;
                            payment.textBox_MemberPayCode.Visible = true;
                            payment.textBox_MemberPayCode.Enabled = true;
                            payment.textBox_payCode.Focus();
                            payment.ShowDialog();
                            this.Close();
                        }
                        else if (payMethodTypeId == "CASH")
                        {
                            // Cash of 1000 or more needs a yes/no confirmation. Declining returns
                            // with the dialog open; confirming records the cash through the same
                            // steps used for smaller amounts and then returns.
                            if (Convert.ToDecimal(textBox_payAmount.Text) >= 1000)
                            {
                                if (NewMessageDialog.showDialog("提示消息", NewMessageDialog.MessageDialogStyle.YES_OR_NO, "请确认是否现金收款“" + textBox_payAmount.Text + "”元！") == DialogResult.OK)
                                {
                                    var realmaxMoney = Convert.ToDouble(addPayItem.label_paid.Text); //已付
                                    var detail = Convert.ToDouble(addPayItem.label4.Text); //本单应收金额
                                    //添加本次修改的支付方法
                                    var payItem = new PayItem();
                                    payItem.payItemIndex = addPayItem.payList.Count + 1;
                                    payItem.paymentId = SetUpUUID.getPaymentUUID();
                                    payItem.payMethod = labelText_payMethod.Text;
                                    payItem.shouldAmount = Convert.ToDecimal(detail);
                                    payItem.maxAmount = Convert.ToDecimal(textBox_payAmount.Text);
                                    payItem.payMethodTypeId = payMethodTypeId;
                                    payItem.statusId = "PMNT_RECEIVED";
                                    payItem.createdStamp = Convert.ToDateTime(DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss"));

                                    // Only one CASH line is kept. A second cash entry replaces the
                                    // first line's amount and moves the paid total by the
                                    // difference. Example: paid 150.00 including a 100.00 cash
                                    // line and a new entry of 120.00 give paid 150 + 120 − 100 =
                                    // 170.00 and a cash line of 120.00.
                                    if (addPayItem.payItemListMethod.Contains("CASH"))
                                    {
                                        foreach (var item in addPayItem.payList)
                                        {
                                            if (item.payMethodTypeId == "CASH")
                                            {
                                                // pay receives the new paid total before the label
                                                // is rewritten; both are computed from the label's
                                                // old value. The freshly built payItem contributes
                                                // only its amount here.
                                                addPayItem.pay(Convert.ToDouble(Convert.ToDecimal(addPayItem.label_paid.Text) + payItem.maxAmount - item.maxAmount), detail);
                                                addPayItem.label_paid.Text = (Convert.ToDecimal(addPayItem.label_paid.Text) + payItem.maxAmount - item.maxAmount).ToString("F2");
                                                item.maxAmount = payItem.maxAmount;
                                                break;
                                            }
                                        }
                                    }
                                    else
                                    {
                                        // Without an earlier cash line, the entry is added to the
                                        // paid total, and the new line is appended and registered
                                        // in payItemListMethod.
                                        realmaxMoney += Convert.ToDouble(textBox_payAmount.Text);
                                        addPayItem.label_paid.Text = realmaxMoney.ToString("F2");
                                        addPayItem.pay(realmaxMoney, detail);
                                        addPayItem.payList.Add(payItem);
                                        addPayItem.payItemListMethod.Add(payItem.payMethodTypeId);
                                    }
                                    addPayItem.gridControl1.DataSource = addPayItem.payList;
                                    addPayItem.gridControl1.RefreshDataSource();
                                    this.Close();
                                }
                                return;
                            }

                            var realmaxMoney1 = Convert.ToDouble(addPayItem.label_paid.Text); //已付
                            var detail1 = Convert.ToDouble(addPayItem.label4.Text); //本单应收金额
                            //添加本次修改的支付方法
                            var payItem1 = new PayItem();
                            payItem1.payItemIndex = addPayItem.payList.Count + 1;
                            payItem1.paymentId = SetUpUUID.getPaymentUUID();
                            payItem1.payMethod = labelText_payMethod.Text;
                            payItem1.shouldAmount = Convert.ToDecimal(detail1);
                            payItem1.maxAmount = Convert.ToDecimal(textBox_payAmount.Text);
                            payItem1.payMethodTypeId = payMethodTypeId;
                            payItem1.statusId = "PMNT_RECEIVED";
                            payItem1.createdStamp = Convert.ToDateTime(DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss"));

                            // Below 1000 the same single-cash-line rule applies without a prompt.
                            if (addPayItem.payItemListMethod.Contains("CASH"))
                            {
                                foreach (var item in addPayItem.payList)
                                {
                                    if (item.payMethodTypeId == "CASH")
                                    {
                                        addPayItem.pay(Convert.ToDouble(Convert.ToDecimal(addPayItem.label_paid.Text) + payItem1.maxAmount - item.maxAmount), detail1);
                                        addPayItem.label_paid.Text = (Convert.ToDecimal(addPayItem.label_paid.Text) + payItem1.maxAmount - item.maxAmount).ToString("F2");
                                        item.maxAmount = payItem1.maxAmount;
                                        break;
                                    }
                                }
                            }
                            else
                            {
                                realmaxMoney1 += Convert.ToDouble(textBox_payAmount.Text);
                                addPayItem.label_paid.Text = realmaxMoney1.ToString("F2");
                                addPayItem.pay(realmaxMoney1, detail1);
                                addPayItem.payList.Add(payItem1);
                                addPayItem.payItemListMethod.Add(payItem1.payMethodTypeId);
                            }
                            addPayItem.gridControl1.DataSource = addPayItem.payList;
                            addPayItem.gridControl1.RefreshDataSource();
                            this.Close();
                        }
                        else if (payMethodTypeId == "PRE_CARD")
                        {
                            // Prepaid-card sale: the amount comes from the card panel's disabled
                            // textEdit_stillPay, and a card number must be present.
                            if (string.IsNullOrEmpty(textEdit_stillPay.Text) || Convert.ToDouble(textEdit_stillPay.Text) == 0)
                            {
                                NewMessageDialog.showDialog("提示消息", "付款金额不能为空!");
                                return;
                            }
                            if (string.IsNullOrEmpty(textEdit_cardId.Text))
                            {
                                NewMessageDialog.showDialog("提示信息", "请输入卡号!");
                                textEdit_cardId.Focus();
                                return;
                            }

                            //判断支付列表中是否存在该卡号对应的条目信息
                            var payList = addPayItem.payList.Where(w => w.extPaymentId == textEdit_cardId.Text.TrimEnd()).ToList();
                            // A card already on the Pay form's list, compared after trimming
                            // trailing spaces, is refused, so one card pays at most once per sale.
                            if (payList.Count > 0)
                            {
                                NewMessageDialog.showDialog("提示信息", "该卡号已经支付过!");
                                textEdit_cardId.Focus();
                                return;
                            }
                            loadStoreCurrency();
                            // The card number is sent as entered, without the trim used for the
                            // duplicate check.
                            CardsParam cp = new CardsParam();
                            cp.cardId = textEdit_cardId.Text;
                            //查卡接口
                            ResponseModel rm = GetCardData.queryCardStatus(cp);
                            logger.Error("rm.status："+ rm+rm.status);
                            // A status of "0" means the card query succeeded. Any other status is
                            // reported as a network failure, and an empty data list as an unknown
                            // card.
                            if (rm.status == "0")
                            {
                                if (rm.jsonOut.data != null && rm.jsonOut.data.Count > 0)
                                {
                                    //获取卡的币种
                                    string currency1 = rm.jsonOut.data[0].currency;
                                    // A card whose currency differs from the store's is refused.
                                    // When the store row is missing, currency is empty, so any
                                    // card that carries a currency is refused.
                                    if (currency1!= currency)
                                    {
                                        NewMessageDialog.showDialog("提示信息", "该卡不能在当前门店使用，请确认卡片使用范围！");
                                        textEdit_cardId.Focus();
                                        return;
                                    }
                                    //检查脱敏类型和控制标志，卡中第三个属性为控制标志
                                    string attrName3 = rm.jsonOut.data[0].attrName3;
                                    //脱敏后应该显示的字符串
                                    string password = rm.jsonOut.data[0].password;
                                    // A Y anywhere in attrName3 requires the GuestCard check,
                                    // which is given the card's password field. Cancelling that
                                    // check aborts with this dialog still open.
                                    if (attrName3 != null)
                                    {
                                        //检查控制标志是否需要动态密码
                                        if (attrName3.Contains("Y"))
                                        { 
                                            GuestCard guestCard = new GuestCard(password);
                                            if (guestCard.ShowDialog() == DialogResult.Cancel) {
                                                return;
                                            }
                                        }
                                    }
                                    // Only a card with statusId Y is treated as active; any other
                                    // card is refused as not activated.
                                    if (rm.jsonOut.data[0].statusId == "Y")
                                    {
                                        // Passes the method id, the card panel's method label and
                                        // the card number to CyneNo. CyneNo is filled with the
                                        // balance, the amount due and the amount offered before it
                                        // is shown.
                                        CyneNo zyc = new CyneNo();
                                        zyc.payMethodTypeId = payMethodTypeId;
                                        zyc.payMethod = label4.Text;
                                        zyc.cardId = textEdit_cardId.Text;
                                        //显示卡号可用金额和分摊金额
                                        zyc.textEdit1_cardAmount.Text = (Convert.ToDecimal(rm.jsonOut.data[0].cashAmount) + Convert.ToDecimal(rm.jsonOut.data[0].rebateAmount)).ToString("F2");
                                        // The balance is cash plus rebate amount, and the amount
                                        // offered is the smaller of balance and amount due.
                                        // Example: a balance of 80.00 against 100.00 due offers
                                        // 80.00; a balance of 150.00 offers 100.00.
                                        zyc.textEdit1_stillAmount.Text = textEdit_stillPay.Text;
                                        if (Convert.ToDouble(zyc.textEdit1_cardAmount.Text) > Convert.ToDouble(zyc.textEdit1_stillAmount.Text))
                                        {
                                            zyc.textEdit1_payAmount.Text = zyc.textEdit1_stillAmount.Text;
                                        }
                                        else
                                            zyc.textEdit1_payAmount.Text = zyc.textEdit1_cardAmount.Text;
                                        // CyneNo receives the Pay form's orderId.
                                        zyc.orderId = addPayItem.orderId;
                                        // CyneNo runs modally over the Pay form. This dialog
                                        // closes only after it returns.
                                        zyc.ShowDialog(addPayItem);
                                        this.Close();
                                    }
                                    else
                                    {
                                        NewMessageDialog.showDialog("提示信息", "该卡未激活不能使用!");
                                        return;
                                    }
                                }
                                else
                                {
                                    NewMessageDialog.showDialog("提示信息", "该卡不存在!");
                                    return;
                                }
                            }
                            else
                            {
                                NewMessageDialog.showDialog("提示信息", "网络异常，查询卡信息失败!");
                                return;
                            }
                        }
                        else if (payMethodTypeId == "CRM_PAYCODE")
                        {
                            //判断付款金额是否为空
                            if (string.IsNullOrEmpty(textEdit_stillPay.Text) || Convert.ToDouble(textEdit_stillPay.Text) == 0)
                            {
                                NewMessageDialog.showDialog("提示消息", "付款金额不能为空!");
                                return;
                            }
                            //判断卡号是否为空
                            if (string.IsNullOrEmpty(textEdit_cardId.Text))
                            {
                                NewMessageDialog.showDialog("提示信息", "请输入卡号!");
                                textEdit_cardId.Focus();
                                return;
                            }

                            //请求报文
                            string queryPayCode = string.Format("paymentCode={0}", textEdit_cardId.Text.Trim());
                            // The trimmed payment code goes to the validation endpoint whose base
                            // URL comes from the system parameter CRM_PAYCODE_RESTFUL_URL, sent as
                            // a form-style body.
                            logger.Info("支付码发送数据为" + queryPayCode);

                            string url = SystemCommon.getStringSystemParam("CRM_PAYCODE_RESTFUL_URL");

                            string payMethodString = PosCommons.NetWork.RestClient.post(url + "payment/isPaymentCodeValid", queryPayCode);

                            // The reply must parse to a JSON object. A code of "200" means the
                            // payment code is valid; any other reply shows its msg text with the
                            // dialog left open.
                            JObject payDataMethods = (JObject)JsonConvert.DeserializeObject(payMethodString);

                            logger.Info("支付码查询  返回数据：" + payDataMethods.ToString());

                            //判断节点是否为空
                            if (payDataMethods["code"] != null && "200".Equals(payDataMethods["code"].ToString()))
                            {
                                // result arrives as nested JSON text and is parsed a second time.
                                JObject result = (JObject)JsonConvert.DeserializeObject(payDataMethods["result"].ToString());

                                // memberCard links the payment code to a member card and is passed
                                // to CyneNo as memberCode.
                                string memberCode = result["memberCard"].ToString();  //对应的会员卡号
                                // CyneNo receives the same fields as for a prepaid card, plus the
                                // member card number.
                                CyneNo zyc = new CyneNo();
                                zyc.payMethodTypeId = payMethodTypeId;
                                zyc.payMethod = label4.Text;
                                zyc.cardId = textEdit_cardId.Text;
                                zyc.memberCode = memberCode;
                                //显示卡号可用金额和分摊金额
                                zyc.textEdit1_cardAmount.Text = Convert.ToDecimal(result["totalAmount"]).ToString("F2");
                                // totalAmount is the available balance. The offered amount is the
                                // smaller of that balance and the amount due, as for prepaid
                                // cards.
                                zyc.textEdit1_stillAmount.Text = textEdit_stillPay.Text;
                                if (Convert.ToDouble(zyc.textEdit1_cardAmount.Text) > Convert.ToDouble(zyc.textEdit1_stillAmount.Text))
                                {
                                    zyc.textEdit1_payAmount.Text = zyc.textEdit1_stillAmount.Text;
                                }
                                else
                                    zyc.textEdit1_payAmount.Text = zyc.textEdit1_cardAmount.Text;

                                // Show, not ShowDialog: CyneNo stays open modelessly while this
                                // dialog closes at once.
                                zyc.Show(addPayItem);
                                this.Close();
                            }
                            else
                            {
                                NewMessageDialog.showDialog("提示信息", payDataMethods["msg"].ToString());
                                return;
                            }
                        }
                        else if (payMethodTypeId == "PREFERENT_PAY")
                        {
                            // The discount must not be exactly 0.00. The allowed values are then
                            // derived from the cents of the Pay form's remaining amount.
                            if (textBox_payAmount.Text == "0.00")
                            {
                                NewMessageDialog.showDialog("提示信息", "请输入大于0.1的优惠金额！");
                                return;
                            }
                            // Splits the remaining amount at the decimal point and reads the
                            // fraction back as 0.xx. If the text has no '.', there is no second
                            // part, and the resulting exception is caught and reported.
                            String[] result = addPayItem.label_stillPay.Text.Split('.');
                            Decimal discountAmount = Convert.ToDecimal("0." + result[1]);
                            // discountAmountZero keeps only the fraction's last digit, as
                            // hundredths, and discountAmountLast keeps the tenths. Example:
                            // remaining 12.34 gives discountAmount 0.34, discountAmountZero 0.04
                            // and discountAmountLast 0.30.
                            Decimal discountAmountZero = Convert.ToDecimal("0.0" + discountAmount.ToString().Substring(discountAmount.ToString().Length - 1, 1));
                            Decimal discountAmountLast = discountAmount - discountAmountZero; //算出后两位最后一位一五维抹零时的优惠金额
                                                                                              //优惠大于0.3分直接取值，小于0.3分进行“一五维抹零”的处理
                                                                                              //优惠小于0.3分取值优惠0.1元和优惠全部
                            if (discountAmount < Convert.ToDecimal(0.3))
                            {
                                // Fractions under 0.30 allow either the last digit alone or the
                                // whole fraction. Example: remaining 12.25 allows 0.05 or 0.25;
                                // anything else is replaced by 0.25 and refused. The entry is
                                // compared as text, so it must match the decimal's string form
                                // exactly.
                                if (textBox_payAmount.Text != discountAmountZero.ToString() && textBox_payAmount.Text != discountAmount.ToString())
                                {
                                    NewMessageDialog.showDialog("提示信息", "优惠金额只能是" + discountAmountZero.ToString() + "或" + discountAmount.ToString() + "！");
                                    textBox_payAmount.Text = discountAmount.ToString();
                                    return;
                                }
                            }
                            //优惠等于0.3分,0.4分,0.5分,0.8分,0.9分时
                            else if (discountAmount == Convert.ToDecimal(0.3)
                                || discountAmount == Convert.ToDecimal(0.4)
                                || discountAmount == Convert.ToDecimal(0.5)
                                || discountAmount == Convert.ToDecimal(0.8)
                                || discountAmount == Convert.ToDecimal(0.9))
                            {
                                // Fractions of exactly 0.30, 0.40, 0.50, 0.80 or 0.90 force the
                                // discount to 0.00, and a line of 0.00 is then recorded.
                                textBox_payAmount.Text = "0.00";
                            }
                            //优惠大于0.3分,直接取值
                            else if (discountAmount > Convert.ToDecimal(0.3))
                            {
                                //优惠在0.6分和0.7分,0.6分和0.7分优惠默认一分钱成功
                                if (discountAmount >= Convert.ToDecimal(0.6) && discountAmount <= Convert.ToDecimal(0.79))
                                {
                                    // Fractions from 0.60 to 0.79 allow the last digit alone, or
                                    // that digit plus 0.10 when the tenths are 6, or plus 0.20
                                    // when they are 7. Example: remaining 12.63 allows 0.03 or
                                    // 0.13; 12.74 allows 0.04 or 0.24. A wrong entry is replaced
                                    // by the larger value and refused.
                                    Decimal discountAmountZeroSeven = 0.0m;
                                    if (discountAmountLast == Convert.ToDecimal(0.6))
                                    {
                                        discountAmountZeroSeven = discountAmountLast - (discountAmountLast - Convert.ToDecimal(0.1)) + discountAmountZero;
                                    }
                                    else if (discountAmountLast == Convert.ToDecimal(0.7))
                                    {
                                        discountAmountZeroSeven = discountAmountLast - (discountAmountLast - Convert.ToDecimal(0.2)) + discountAmountZero;
                                    }
                                    if (textBox_payAmount.Text != discountAmountZero.ToString() && textBox_payAmount.Text != discountAmountZeroSeven.ToString())
                                    {
                                        NewMessageDialog.showDialog("提示信息", "优惠金额只能是" + discountAmountZero.ToString() + "或" + discountAmountZeroSeven.ToString() + "！");
                                        textBox_payAmount.Text = discountAmountZeroSeven.ToString();
                                        return;
                                    }
                                }
                                //0.1~0.5分；0.8~0.9分都为一五维抹零
                                else
                                {
                                    // Other fractions above 0.30 allow only the last digit.
                                    // Example: remaining 12.47 or 12.87 allows only 0.07; a wrong
                                    // entry is replaced by it and refused.
                                    if (textBox_payAmount.Text != discountAmountZero.ToString())
                                    {
                                        NewMessageDialog.showDialog("提示信息", "优惠金额只能是" + discountAmountZero.ToString() + "！");
                                        textBox_payAmount.Text = discountAmountZero.ToString();
                                        return;
                                    }
                                }
                            }
                            else
                            {
                                textBox_payAmount.Text = "0.00";
                            }

                            var realmaxMoney = Convert.ToDouble(addPayItem.label_paid.Text); //已付
                            var detail = Convert.ToDouble(addPayItem.label4.Text); //本单应收金额
                            //添加本次修改的支付方法
                            var payItem = new PayItem();
                            payItem.payItemIndex = addPayItem.payList.Count + 1;
                            payItem.paymentId = SetUpUUID.getPaymentUUID();
                            payItem.payMethod = labelText_payMethod.Text;
                            payItem.shouldAmount = Convert.ToDecimal(detail);
                            payItem.maxAmount = Convert.ToDecimal(textBox_payAmount.Text);
                            payItem.payMethodTypeId = payMethodTypeId;
                            payItem.statusId = "PMNT_RECEIVED";
                            payItem.createdStamp = Convert.ToDateTime(DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss"));

                            // A second discount replaces the existing PREFERENT_PAY line's amount
                            // and moves the paid total by the difference, as for cash.
                            if (addPayItem.payItemListMethod.Contains("PREFERENT_PAY"))
                            {
                                foreach (var item in addPayItem.payList)
                                {
                                    if (item.payMethodTypeId == "PREFERENT_PAY")
                                    {
                                        addPayItem.pay(Convert.ToDouble(Convert.ToDecimal(addPayItem.label_paid.Text) + payItem.maxAmount - item.maxAmount), detail);
                                        addPayItem.label_paid.Text = (Convert.ToDecimal(addPayItem.label_paid.Text) + payItem.maxAmount - item.maxAmount).ToString("F2");
                                        item.maxAmount = payItem.maxAmount;
                                        break;
                                    }
                                }
                            }
                            else
                            {
                                realmaxMoney += Convert.ToDouble(textBox_payAmount.Text);
                                addPayItem.label_paid.Text = realmaxMoney.ToString("F2");
                                addPayItem.pay(realmaxMoney, detail);
                                addPayItem.payList.Add(payItem);
                                addPayItem.payItemListMethod.Add(payItem.payMethodTypeId);
                            }
                            addPayItem.gridControl1.DataSource = addPayItem.payList;
                            addPayItem.gridControl1.RefreshDataSource();
                            this.Close();
                        }

                        //糯米券支付
                        else if (payMethodTypeId == "COUPONS_PAY")
                        {
                            // Each coupon is appended as its own line, with a count of 1 and the
                            // entry as its face amount; no existing line is replaced.
                            var realmaxMoney = Convert.ToDouble(addPayItem.label_paid.Text); //已付
                            var detail = Convert.ToDouble(addPayItem.label4.Text); //本单应收金额
                            //添加本次修改的支付方法
                            var payItem = new PayItem();
                            payItem.payItemIndex = addPayItem.payList.Count + 1;
                            payItem.paymentId = SetUpUUID.getPaymentUUID();
                            payItem.payMethod = labelText_payMethod.Text;
                            payItem.shouldAmount = Convert.ToDecimal(detail);
                            payItem.maxAmount = Convert.ToDecimal(textBox_payAmount.Text);
                            payItem.payMethodTypeId = payMethodTypeId;
                            payItem.statusId = "PMNT_RECEIVED";
                            payItem.couponNum = ("1");
                            payItem.couponAmount = textBox_payAmount.Text;

                            // The labels are updated directly here instead of through Pay.pay.
                            // Overpayment is stored on the line as changeAmount while the change
                            // label stays 0.00. Example: paid 90.00, due 100.00 and a 20.00 coupon
                            // give paid 110.00, remaining 0.00 and changeAmount 10.00.
                            realmaxMoney += Convert.ToDouble(textBox_payAmount.Text);
                            addPayItem.label_paid.Text = realmaxMoney.ToString("F2");

                            //计算已付和仍需支付方式
                            if (realmaxMoney > detail)
                            {
                                addPayItem.label_stillPay.Text = "0.00";
                                addPayItem.label1_change.Text = "0.00";
                                payItem.changeAmount = Convert.ToDecimal(realmaxMoney - detail);
                            }
                            else
                            {
                                addPayItem.label_stillPay.Text = (detail - realmaxMoney).ToString("F2");
                                addPayItem.label1_change.Text = "0.00";
                            }
                            payItem.createdStamp = Convert.ToDateTime(DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss"));

                            //添加本次修改的支付方法和金额
                            addPayItem.payList.Add(payItem);
                            addPayItem.payItemListMethod.Add(payItem.payMethodTypeId);
                            addPayItem.gridControl1.DataSource = addPayItem.payList;
                            addPayItem.gridControl1.RefreshDataSource();
                            this.Close();
                        }
                        //美团点评的券
                        else if (payMethodTypeId == "MEITUAN_PAY")
                        {
                            //检查输入销售单号,券码
                            if (string.IsNullOrEmpty(saleOrderId))
                            {
                                NewMessageDialog.showDialog("提示消息", "销售单号不能为空！");
                                return;
                            }
                            if (string.IsNullOrEmpty(couponCode))
                            {
                                NewMessageDialog.showDialog("提示消息", "券码不能为空！");
                                return;
                            }
                            //调用支付核销接口
                            var payItem = new PayItem();
                            var realmaxMoney = Convert.ToDouble(addPayItem.label_paid.Text); //已付
                            var detail = Convert.ToDouble(addPayItem.label4.Text); //本单应收金额
                            // The consume request carries the coupon code, the store id, a count
                            // of 1 and the sale order number. It is posted to the MTCOUPON_URL
                            // base followed by the coupon-consume path.
                            string consumeJson = "{\"couponCode\":\"" + couponCode + "\",\"ePoiId\":\"" + UserLoginModel.PRODUCT_STORE_ID + "\",\"count\":\"1\",\"eOrderId\":\"" + saleOrderId + "\"}";
                            string url = SystemCommon.getStringSystemParam("MTCOUPON_URL") + "mark/tuangou/coupon/couponConsume";
                            string consumeReply = PosCommons.NetWork.RestClient.post(url, consumeJson);
                            logger.Info("MEITUAN_PAY 支付方式核销接口返回 "+consumeReply);
                            Pay.CheckMeituanInfo ckMethod = new Pay.CheckMeituanInfo();
                            ckMethod = PosCommons.NetWork.JsonTools.DeserializeObject<Pay.CheckMeituanInfo>(consumeReply);
                            // Three replies stop the payment with the dialog open: a msg
                            // containing the network-error text, a code other than "0", and a
                            // status of "1". Each is logged and the Pay grid is refreshed.
                            if (ckMethod.msg != null && ckMethod.msg.Contains("网络异常！"))
                            {
                                if (NewMessageDialog.showDialog("提示消息", NewMessageDialog.MessageDialogStyle.YES, "美团券 支付失败，" + ckMethod.remark) == DialogResult.OK)
                                    payItem.isSuccess = false;
                                logger.Error("美团券网络异常返回Code值：" + ckMethod.code + "美团券错误提示remark：" + ckMethod.remark + "支付状态：" + payItem.isSuccess + "美团劵返回信息" + ckMethod.msg);
                                addPayItem.gridControl1.RefreshDataSource();
                                return;
                            }
                            if (ckMethod.code == "0")
                            {
                                payItem.statusId = "PMNT_RECEIVED";
                                payItem.isSuccess = true;
                            }
                            else
                            {
                                if (NewMessageDialog.showDialog("提示消息", NewMessageDialog.MessageDialogStyle.YES, "美团券 支付失败，" + ckMethod.remark) == DialogResult.OK)
                                    payItem.isSuccess = false;
                                logger.Error("美团券Code值：" + ckMethod.code + "美团券错误提示remark：" + ckMethod.remark + "支付状态：" + payItem.isSuccess);
                                addPayItem.gridControl1.RefreshDataSource();
                                return;
                            }

                            if (ckMethod.status == "1")
                            {
                                if (NewMessageDialog.showDialog("提示消息", NewMessageDialog.MessageDialogStyle.YES, "美团券 支付失败，" + ckMethod.msg) == DialogResult.OK)
                                    payItem.isSuccess = false;
                                logger.Error("美团券状态：" + ckMethod.code + "美团券错误提示msg：" + ckMethod.msg + "支付状态：" + payItem.isSuccess);
                                addPayItem.gridControl1.RefreshDataSource();
                                return;
                            }
                            //添加本次修改的支付方法

                            payItem.payItemIndex = addPayItem.payList.Count + 1;
                            payItem.paymentId = SetUpUUID.getPaymentUUID();
                            // The line's method name is read from PAYMENT_METHOD_TYPE through
                            // getpaymentName, not from the on-screen label.
                            string paymentName = getpaymentName(payMethodTypeId);
                            payItem.payMethod = paymentName;
                            payItem.shouldAmount = Convert.ToDecimal(detail);
                            payItem.maxAmount = Convert.ToDecimal(textBox_payAmount.Text);
                            payItem.payMethodTypeId = payMethodTypeId;
                            // When couponInfo is set, its coupon code becomes the line's
                            // extPaymentId and its deal price the payNote.
                            if (couponInfo != null)
                            {
                                payItem.extPaymentId = couponInfo.couponCode;  //将券码写入到外部系统支付编号
                                payItem.payNote = couponInfo.dealPrice;
                            }
                            realmaxMoney += Convert.ToDouble(textBox_payAmount.Text);
                            addPayItem.label_paid.Text = realmaxMoney.ToString("F2");

                            //计算已付和仍需支付方式
                            if (realmaxMoney > detail)
                            {
                                addPayItem.label_stillPay.Text = "0.00";
                                addPayItem.label1_change.Text = "0.00";
                                payItem.changeAmount = Convert.ToDecimal(realmaxMoney - detail);
                            }
                            else
                            {
                                addPayItem.label_stillPay.Text = (detail - realmaxMoney).ToString("F2");
                                addPayItem.label1_change.Text = "0.00";
                            }
                            payItem.createdStamp = Convert.ToDateTime(DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss"));

                            //添加本次修改的支付方法和金额
                            addPayItem.payList.Add(payItem);
                            addPayItem.payItemListMethod.Add(payItem.payMethodTypeId);
                            addPayItem.gridControl1.DataSource = addPayItem.payList;
                            addPayItem.gridControl1.RefreshDataSource();
                            this.Close();
                        }
                        else if (payMethodTypeId == "ALIPAY_PAY")
                        {
                            //检查输入销售单号,券码
                            if (string.IsNullOrEmpty(saleOrderId))
                            {
                                NewMessageDialog.showDialog("提示消息", "销售单号不能为空！");
                                return;
                            }
                            if (string.IsNullOrEmpty(couponCode))
                            {
                                NewMessageDialog.showDialog("提示消息", "券码不能为空！");
                                return;
                            }
                            //调用支付核销接口
                            var payItem = new PayItem();
                            var realmaxMoney = Convert.ToDouble(addPayItem.label_paid.Text); //已付
                            var detail = Convert.ToDouble(addPayItem.label4.Text); //本单应收金额
                            // Builds the nested request. useModel carries the store id, the
                            // coupon's user and order ids, a timestamp, the sale order number as
                            // outBizNo and a one-element certificateUseInfoList holding
                            // couponCode; the outer object adds the brand code.
                            JObject jsonObject = new JObject();
                            JArray array = new JArray();
                            JObject jsonArray = new JObject();
                            jsonArray.Add("encryptedCode", couponCode);
                            array.Add(jsonArray);
                            jsonObject.Add("shopId", UserLoginModel.PRODUCT_STORE_ID);
                            // couponInfo is read here before any null check, so this branch needs
                            // it to be set.
                            jsonObject.Add("userId", couponInfo.userId);
                            jsonObject.Add("orderId", couponInfo.orderId);
                            jsonObject.Add("bizDt", DateTime.Now.ToString("yyy-MM-dd HH:mm:ss"));
                            jsonObject.Add("outBizNo", saleOrderId);
                            jsonObject.Add("certificateUseInfoList", array);
                            JObject jsonAll = new JObject();
                            jsonAll.Add("brandCode", SystemCommon.flCode);
                            jsonAll.Add("useModel", jsonObject);
                            string consumeJson = jsonAll.ToString(Newtonsoft.Json.Formatting.None);
                            string url = SystemCommon.getStringSystemParam("MTCOUPON_URL") + "mark/alipayTG/certificationUses";
                            string consumeReply = PosCommons.NetWork.RestClient.AlipayPostRequest(url, consumeJson);
                            logger.Debug("ALIPAY_PAY 团购券核销接口返回 " + consumeReply);

                            // Three outcomes show a three-second tip and stop with the dialog
                            // open: a reply containing the network-error text, a reply that parses
                            // to null, and a code other than "200".
                            if (consumeReply.Contains("网络异常"))
                            {
                                TipsDialog.show("提示信息", "网络异常，请稍后再试！");
                                TipsDialog.second = 3;
                                TipsDialog.dialog.timer1.Enabled = true;
                                return;
                            }
                            JObject jsonResult = (JObject)JsonConvert.DeserializeObject(consumeReply);
                            if (jsonResult == null)
                            {
                                TipsDialog.show("提示信息", "网络异常，请稍后再试！");
                                TipsDialog.second = 3;
                                TipsDialog.dialog.timer1.Enabled = true;
                                return;
                            }
                            if (jsonResult != null)
                            {
                                // On a non-200 code, data holds the detailed message shown to the
                                // cashier. On 200 it holds JSON text that is parsed again.
                                string code = jsonResult["code"].ToString();
                                string data = jsonResult["data"].ToString();
                                //如果支付宝code返回是300 data是返回的详细信息
                                if (code != "200")
                                {
                                    TipsDialog.show("提示信息", data);
                                    TipsDialog.second = 3;
                                    TipsDialog.dialog.timer1.Enabled = true;
                                    return;
                                }
                                JObject jsonResult2 = (JObject)JsonConvert.DeserializeObject(data);
                                string certificateUse = jsonResult2["certificateUseResultList"].ToString();
                                string certificateUseString = certificateUse.ToString();
                                // certificateUseResultList is parsed as a JSON array of
                                // per-certificate results.
                                List<JToken> certificateUseList = JToken.Parse(certificateUseString).ToList();
                                string add = "";
                                string re = "";
                                string msg = "";
                                // Each result overwrites re, add and msg, so only the last entry
                                // decides success; its result must contain SUCCESS.
                                if (certificateUseList.Count > 0)
                                {
                                    for (var i = 0; i < certificateUseList.Count; i++)
                                    {
                                        re = certificateUseList[i]["result"].ToString();
                                        add = certificateUseList[i]["useOrderNo"].ToString();
                                        msg = certificateUseList[i]["msg"].ToString();
                                    }
                                }
                                if (jsonResult["code"] != null && jsonResult["code"].ToString() == "200" && jsonResult2 != null && re.Contains("SUCCESS"))
                                {
                                    // On success, the use order number becomes extPaymentId and
                                    // the coupon's code message becomes sysTransactionId.
                                    payItem.extPaymentId = add;
                                    payItem.sysTransactionId = couponInfo.couponCodeMsg;
                                    payItem.statusId = "PMNT_RECEIVED";
                                    payItem.isSuccess = true;
                                }
                                else
                                {
                                    if (NewMessageDialog.showDialog("提示消息", NewMessageDialog.MessageDialogStyle.YES, msg) == DialogResult.OK)
                                        payItem.isSuccess = false;
                                    addPayItem.gridControl1.RefreshDataSource();
                                    return;
                                }
                            }
                            //添加本次修改的支付方法
                            payItem.payItemIndex = addPayItem.payList.Count + 1;
                            payItem.paymentId = SetUpUUID.getPaymentUUID();
                            string paymentName = getpaymentName(payMethodTypeId);
                            payItem.payMethod = paymentName;
                            payItem.shouldAmount = Convert.ToDecimal(detail);
                            payItem.maxAmount = Convert.ToDecimal(textBox_payAmount.Text);
                            payItem.payMethodTypeId = payMethodTypeId;
                            // With couponInfo set, the coupon's user id, deal price, certificate
                            // id and order id are copied onto the line.
                            if (couponInfo != null)
                            {
                                payItem.userLoginId = couponInfo.userId;  //支付宝的用户编码
                                payItem.payNote = couponInfo.dealPrice;
                                payItem.certificateId = couponInfo.certificateId;
                                payItem.cerOrderId = couponInfo.orderId;
                            }
                            realmaxMoney += Convert.ToDouble(textBox_payAmount.Text);
                            addPayItem.label_paid.Text = realmaxMoney.ToString("F2");

                            //计算已付和仍需支付方式
                            if (realmaxMoney > detail)
                            {
                                addPayItem.label_stillPay.Text = "0.00";
                                addPayItem.label1_change.Text = "0.00";
                                payItem.changeAmount = Convert.ToDecimal(realmaxMoney - detail);
                            }
                            else
                            {
                                addPayItem.label_stillPay.Text = (detail - realmaxMoney).ToString("F2");
                                addPayItem.label1_change.Text = "0.00";
                            }
                            payItem.createdStamp = Convert.ToDateTime(DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss"));

                            //添加本次修改的支付方法和金额
                            addPayItem.payList.Add(payItem);
                            addPayItem.payItemListMethod.Add(payItem.payMethodTypeId);
                            addPayItem.gridControl1.DataSource = addPayItem.payList;
                            addPayItem.gridControl1.RefreshDataSource();
                            this.Close();
                        }
                        //抖音
                        else if (payMethodTypeId == "DYLK_PAY")
                        {
                            //检查输入销售单号
                            if (string.IsNullOrEmpty(saleOrderId))
                            {
                                NewMessageDialog.showDialog("提示消息", "销售单号不能为空！");
                                return;
                            }

                            // This branch makes no remote call; the line is marked received and
                            // successful at once.
                            var payItem = new PayItem();
                            var realmaxMoney = Convert.ToDouble(addPayItem.label_paid.Text); //已付
                            var detail = Convert.ToDouble(addPayItem.label4.Text); //本单应收金额

                            payItem.statusId = "PMNT_RECEIVED";
                            payItem.isSuccess = true;

                            //添加本次修改的支付方法
                            payItem.payItemIndex = addPayItem.payList.Count + 1;
                            payItem.paymentId = SetUpUUID.getPaymentUUID();
                            string paymentName = getpaymentName(payMethodTypeId);
                            payItem.payMethod = paymentName;
                            payItem.shouldAmount = Convert.ToDecimal(detail);
                            payItem.maxAmount = Convert.ToDecimal(textBox_payAmount.Text);
                            payItem.payMethodTypeId = payMethodTypeId;
                            if (couponInfo != null)
                            {
                                payItem.extPaymentId = couponInfo.code;
                                // originalAmount is divided by 100 and formatted with two decimals
                                // for payNote. Example: 2990 becomes "29.90".
                                payItem.payNote = (Convert.ToDecimal(couponInfo.originalAmount) / 100).ToString("F2");
                            }
                            realmaxMoney += Convert.ToDouble(textBox_payAmount.Text);
                            addPayItem.label_paid.Text = realmaxMoney.ToString("F2");

                            //计算已付和仍需支付方式
                            if (realmaxMoney > detail)
                            {
                                addPayItem.label_stillPay.Text = "0.00";
                                addPayItem.label1_change.Text = "0.00";
                                payItem.changeAmount = Convert.ToDecimal(realmaxMoney - detail);
                            }
                            else
                            {
                                addPayItem.label_stillPay.Text = (detail - realmaxMoney).ToString("F2");
                                addPayItem.label1_change.Text = "0.00";
                            }
                            payItem.createdStamp = Convert.ToDateTime(DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss"));

                            //添加本次修改的支付方法和金额
                            addPayItem.payList.Add(payItem);
                            addPayItem.payItemListMethod.Add(payItem.payMethodTypeId);
                            addPayItem.gridControl1.DataSource = addPayItem.payList;
                            addPayItem.gridControl1.RefreshDataSource();
                            this.Close();
                        }
                        else if (payMethodTypeId == "AUD_PAY")
                        {
                            // Same confirmation and single-line rules as cash, keyed on AUD_PAY,
                            // with otherName copied onto the line. Declining the confirmation
                            // skips the else branch, and the dialog stays open.
                            if (Convert.ToDecimal(textBox_payAmount.Text) >= 1000)
                            {
                                if (NewMessageDialog.showDialog("提示消息", NewMessageDialog.MessageDialogStyle.YES_OR_NO, "请确认是否澳币收款“" + textBox_payAmount.Text + "”！") == DialogResult.OK)
                                {
                                    var realmaxMoney = Convert.ToDouble(addPayItem.label_paid.Text); //已付
                                    var detail = Convert.ToDouble(addPayItem.label4.Text); //本单应收金额
                                    //添加本次修改的支付方法
                                    var payItem = new PayItem();
                                    payItem.payItemIndex = addPayItem.payList.Count + 1;
                                    payItem.paymentId = SetUpUUID.getPaymentUUID();
                                    payItem.payMethod = labelText_payMethod.Text;
                                    payItem.shouldAmount = Convert.ToDecimal(detail);
                                    payItem.otherName = otherName;
                                    payItem.maxAmount = Convert.ToDecimal(textBox_payAmount.Text);
                                    payItem.payMethodTypeId = payMethodTypeId;
                                    payItem.statusId = "PMNT_RECEIVED";
                                    payItem.createdStamp = Convert.ToDateTime(DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss"));

                                    if (addPayItem.payItemListMethod.Contains("AUD_PAY"))
                                    {
                                        foreach (var item in addPayItem.payList)
                                        {
                                            if (item.payMethodTypeId == "AUD_PAY")
                                            {
                                                addPayItem.pay(Convert.ToDouble(Convert.ToDecimal(addPayItem.label_paid.Text) + payItem.maxAmount - item.maxAmount), detail);
                                                addPayItem.label_paid.Text = (Convert.ToDecimal(addPayItem.label_paid.Text) + payItem.maxAmount - item.maxAmount).ToString("F2");
                                                item.maxAmount = payItem.maxAmount;
                                                break;
                                            }
                                        }
                                    }
                                    else
                                    {
                                        realmaxMoney += Convert.ToDouble(textBox_payAmount.Text);
                                        addPayItem.label_paid.Text = realmaxMoney.ToString("F2");
                                        addPayItem.pay(realmaxMoney, detail);
                                        addPayItem.payList.Add(payItem);
                                        addPayItem.payItemListMethod.Add(payItem.payMethodTypeId);
                                    }
                                    addPayItem.gridControl1.DataSource = addPayItem.payList;
                                    addPayItem.gridControl1.RefreshDataSource();
                                    this.Close();
                                }
                            }
                            else
                            {
                                var realmaxMoney1 = Convert.ToDouble(addPayItem.label_paid.Text); //已付
                                var detail1 = Convert.ToDouble(addPayItem.label4.Text); //本单应收金额
                                //添加本次修改的支付方法
                                var payItem1 = new PayItem();
                                payItem1.payItemIndex = addPayItem.payList.Count + 1;
                                payItem1.paymentId = SetUpUUID.getPaymentUUID();
                                payItem1.payMethod = labelText_payMethod.Text;
                                payItem1.shouldAmount = Convert.ToDecimal(detail1);
                                payItem1.otherName = otherName;
                                payItem1.maxAmount = Convert.ToDecimal(textBox_payAmount.Text);
                                payItem1.payMethodTypeId = payMethodTypeId;
                                payItem1.statusId = "PMNT_RECEIVED";
                                payItem1.createdStamp = Convert.ToDateTime(DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss"));
                                if (addPayItem.payItemListMethod.Contains("AUD_PAY"))
                                {
                                    foreach (var item in addPayItem.payList)
                                    {
                                        if (item.payMethodTypeId == "AUD_PAY")
                                        {
                                            addPayItem.pay(Convert.ToDouble(Convert.ToDecimal(addPayItem.label_paid.Text) + payItem1.maxAmount - item.maxAmount), detail1);
                                            addPayItem.label_paid.Text = (Convert.ToDecimal(addPayItem.label_paid.Text) + payItem1.maxAmount - item.maxAmount).ToString("F2");
                                            item.maxAmount = payItem1.maxAmount;
                                            break;
                                        }
                                    }
                                }
                                else
                                {
                                    realmaxMoney1 += Convert.ToDouble(textBox_payAmount.Text);
                                    addPayItem.label_paid.Text = realmaxMoney1.ToString("F2");
                                    addPayItem.pay(realmaxMoney1, detail1);
                                    addPayItem.payList.Add(payItem1);
                                    addPayItem.payItemListMethod.Add(payItem1.payMethodTypeId);
                                }
                                addPayItem.gridControl1.DataSource = addPayItem.payList;
                                addPayItem.gridControl1.RefreshDataSource();
                                this.Close();
                            }
                        }
                        else if (payMethodTypeId == "EFT_POS")
                        {
                            //最大金额判断
                            if (Convert.ToDecimal(textBox_payAmount.Text) >= 1000)
                            {
                                // EFT_POS repeats the AUD_PAY flow: confirmation at 1000 or more,
                                // and a single EFT_POS line whose amount a later entry replaces.
                                if (NewMessageDialog.showDialog("提示消息", NewMessageDialog.MessageDialogStyle.YES_OR_NO, "请确认是否EFT_POS收款“" + textBox_payAmount.Text + "”！") == DialogResult.OK)
                                {
                                    var realmaxMoney = Convert.ToDouble(addPayItem.label_paid.Text); //已付
                                    var detail = Convert.ToDouble(addPayItem.label4.Text); //本单应收金额
                                    //添加本次修改的支付方法
                                    var payItem = new PayItem();
                                    payItem.payItemIndex = addPayItem.payList.Count + 1;
                                    payItem.paymentId = SetUpUUID.getPaymentUUID();
                                    payItem.payMethod = labelText_payMethod.Text;
                                    payItem.shouldAmount = Convert.ToDecimal(detail);
                                    payItem.otherName = otherName;
                                    payItem.maxAmount = Convert.ToDecimal(textBox_payAmount.Text);
                                    payItem.payMethodTypeId = payMethodTypeId;
                                    payItem.statusId = "PMNT_RECEIVED";
                                    payItem.createdStamp = Convert.ToDateTime(DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss"));

                                    if (addPayItem.payItemListMethod.Contains("EFT_POS"))
                                    {
                                        foreach (var item in addPayItem.payList)
                                        {
                                            if (item.payMethodTypeId == "EFT_POS")
                                            {
                                                addPayItem.pay(Convert.ToDouble(Convert.ToDecimal(addPayItem.label_paid.Text) + payItem.maxAmount - item.maxAmount), detail);
                                                addPayItem.label_paid.Text = (Convert.ToDecimal(addPayItem.label_paid.Text) + payItem.maxAmount - item.maxAmount).ToString("F2");
                                                item.maxAmount = payItem.maxAmount;
                                                break;
                                            }
                                        }
                                    }
                                    else
                                    {
                                        realmaxMoney += Convert.ToDouble(textBox_payAmount.Text);
                                        addPayItem.label_paid.Text = realmaxMoney.ToString("F2");
                                        addPayItem.pay(realmaxMoney, detail);
                                        addPayItem.payList.Add(payItem);
                                        addPayItem.payItemListMethod.Add(payItem.payMethodTypeId);
                                    }
                                    addPayItem.gridControl1.DataSource = addPayItem.payList;
                                    addPayItem.gridControl1.RefreshDataSource();
                                    this.Close();
                                }
                            }
                            else
                            {
                                var realmaxMoney1 = Convert.ToDouble(addPayItem.label_paid.Text); //已付
                                var detail1 = Convert.ToDouble(addPayItem.label4.Text); //本单应收金额
                                //添加本次修改的支付方法
                                var payItem1 = new PayItem();
                                payItem1.payItemIndex = addPayItem.payList.Count + 1;
                                payItem1.paymentId = SetUpUUID.getPaymentUUID();
                                payItem1.payMethod = labelText_payMethod.Text;
                                payItem1.shouldAmount = Convert.ToDecimal(detail1);
                                payItem1.otherName = otherName;
                                payItem1.maxAmount = Convert.ToDecimal(textBox_payAmount.Text);
                                payItem1.payMethodTypeId = payMethodTypeId;
                                payItem1.statusId = "PMNT_RECEIVED";
                                payItem1.createdStamp = Convert.ToDateTime(DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss"));
                                if (addPayItem.payItemListMethod.Contains("EFT_POS"))
                                {
                                    foreach (var item in addPayItem.payList)
                                    {
                                        if (item.payMethodTypeId == "EFT_POS")
                                        {
                                            addPayItem.pay(Convert.ToDouble(Convert.ToDecimal(addPayItem.label_paid.Text) + payItem1.maxAmount - item.maxAmount), detail1);
                                            addPayItem.label_paid.Text = (Convert.ToDecimal(addPayItem.label_paid.Text) + payItem1.maxAmount - item.maxAmount).ToString("F2");
                                            item.maxAmount = payItem1.maxAmount;
                                            break;
                                        }
                                    }
                                }
                                else
                                {
                                    realmaxMoney1 += Convert.ToDouble(textBox_payAmount.Text);
                                    addPayItem.label_paid.Text = realmaxMoney1.ToString("F2");
                                    addPayItem.pay(realmaxMoney1, detail1);
                                    addPayItem.payList.Add(payItem1);
                                    addPayItem.payItemListMethod.Add(payItem1.payMethodTypeId);
                                }
                                addPayItem.gridControl1.DataSource = addPayItem.payList;
                                addPayItem.gridControl1.RefreshDataSource();
                                this.Close();
                            }
                        }
                        else
                        {
                            // Remaining method types. isChange "A" marks a gift-coupon payment
                            // whose total is couponAmount times couponNum. Any other value uses
                            // the plain remaining-amount check and keeps one line per method.
                            if (isChange == "A")
                            {
                                double realmaxMoney = Convert.ToDouble(addPayItem.label_paid.Text); //已付
                                double detail = Convert.ToDouble(addPayItem.label4.Text); //本单应收金额
                                // Example: couponAmount "20" and couponNum "3" give 60. With
                                // minAmount 50, an entry of 55 is refused by the minAmount check,
                                // and 45 is accepted.
                                double maxMoney = Convert.ToDouble(couponAmount) * Convert.ToDouble(couponNum);
                                if (Convert.ToDouble(textBox_payAmount.Text) > Convert.ToDouble(minAmount))
                                {
                                    NewMessageDialog.showDialog("提示信息", "输入金额不能大于券面总额或仍需支付金额!");
                                    return;
                                }
                                if (maxMoney >= Convert.ToDouble(textBox_payAmount.Text))
                                {
                                    //添加本次修改的支付方法
                                    PayItem payItem = new PayItem();
                                    payItem.payItemIndex = addPayItem.payList.Count + 1;
                                    payItem.paymentId = SetUpUUID.getPaymentUUID();
                                    payItem.payMethod = labelText_payMethod.Text;
                                    payItem.shouldAmount = Convert.ToDecimal(detail);
                                    payItem.maxAmount = Convert.ToDecimal(textBox_payAmount.Text);
                                    payItem.payMethodTypeId = payMethodTypeId;
                                    payItem.statusId = "PMNT_RECEIVED";
                                    payItem.couponAmount = (couponAmount);
                                    payItem.couponNum = (couponNum);
                                    payItem.isChange = "A";
                                    realmaxMoney += Convert.ToDouble(textBox_payAmount.Text);
                                    addPayItem.label_paid.Text = realmaxMoney.ToString("F2");
                                    payItem.createdStamp = Convert.ToDateTime(DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss"));

                                    //计算已付和仍需支付方式
                                    if (realmaxMoney > detail)
                                    {
                                        addPayItem.label_stillPay.Text = "0.00";
                                        addPayItem.label1_change.Text = "0.00";
                                        payItem.changeAmount = Convert.ToDecimal(realmaxMoney - detail);
                                    }
                                    else
                                    {
                                        addPayItem.label_stillPay.Text = (detail - realmaxMoney).ToString("F2");
                                        addPayItem.label1_change.Text = "0.00";
                                    }

                                    addPayItem.payList.Add(payItem);
                                    addPayItem.payItemListMethod.Add(payItem.payMethodTypeId);
                                    addPayItem.gridControl1.DataSource = addPayItem.payList;
                                    addPayItem.gridControl1.RefreshDataSource();
                                    this.Close();
                                }
                                else
                                {
                                    NewMessageDialog.showDialog("提示信息", "赠券总金额不足以支付所需金额!");
                                    return;
                                }
                            }
                            else
                            {
                                var realmaxMoney = Convert.ToDouble(addPayItem.label_paid.Text);
                                //获取剩余金额
                                var detail = Convert.ToDouble(addPayItem.label4.Text);
                                // The remaining amount is computed from the Pay form's due and
                                // paid labels, not from labelText_stillPay. Example: due 100.00
                                // and paid 70.00 allow at most 30.00.
                                Decimal stillmaxMoney = Convert.ToDecimal(detail) - Convert.ToDecimal(realmaxMoney);
                                Decimal textMaxMoney = Convert.ToDecimal(textBox_payAmount.Text);
                                if (textMaxMoney > stillmaxMoney)
                                {
                                    NewMessageDialog.showDialog("提示信息", "付款金额不能超过还需支付金额！");
                                    return;
                                }

                                //添加本次修改的支付方法
                                var payItem = new PayItem();
                                payItem.payItemIndex = addPayItem.payList.Count + 1;
                                payItem.paymentId = SetUpUUID.getPaymentUUID();
                                payItem.payMethod = labelText_payMethod.Text;
                                payItem.shouldAmount = Convert.ToDecimal(detail);
                                payItem.maxAmount = Convert.ToDecimal(textBox_payAmount.Text);
                                payItem.payMethodTypeId = payMethodTypeId;
                                payItem.createdStamp = Convert.ToDateTime(DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss"));
                                payItem.statusId = "PMNT_RECEIVED";

                                // An existing line of the same type has its amount replaced, and
                                // the paid total moves by the difference.
                                if (addPayItem.payItemListMethod.Contains(payMethodTypeId))
                                {
                                    foreach (var item in addPayItem.payList)
                                    {
                                        if (item.payMethodTypeId == payMethodTypeId)
                                        {
                                            addPayItem.pay(Convert.ToDouble(Convert.ToDecimal(addPayItem.label_paid.Text) + payItem.maxAmount - item.maxAmount), detail);
                                            addPayItem.label_paid.Text = (Convert.ToDecimal(addPayItem.label_paid.Text) + payItem.maxAmount - item.maxAmount).ToString("F2");
                                            item.maxAmount = payItem.maxAmount;
                                            break;
                                        }
                                    }
                                }
                                else
                                {
                                    realmaxMoney += Convert.ToDouble(textBox_payAmount.Text);
                                    addPayItem.label_paid.Text = realmaxMoney.ToString("F2");
                                    addPayItem.pay(realmaxMoney, detail);
                                    addPayItem.payList.Add(payItem);
                                    addPayItem.payItemListMethod.Add(payItem.payMethodTypeId);
                                }
                                addPayItem.gridControl1.DataSource = addPayItem.payList;
                                addPayItem.gridControl1.RefreshDataSource();
                                this.Close();
                            }
                        }
                    }
                }

                #endregion
            }
            catch (Exception ex)
            {
                // Every exception in the branches, including Convert failures on non-numeric text,
                // is logged and reported to the cashier.
                logger.Error("PayMethod simpleButtonOK_Click:" + ex.Message + "获取导致当前异常的示例："+ex.InnerException);
                NewMessageDialog.showDialog("提示信息", NewMessageDialog.MessageDialogStyle.NO, "系统异常,请稍后再试!");
            }
        }
        #endregion

        /// <summary>
        /// Returns the first PAYMENT_METHOD_TYPE row's DESCRIPTION for the given type id. A null id
        /// becomes empty, and quotes are doubled before the id goes into the SQL literal. The
        /// fallback name 聚合支付 is returned when no row matches or the description is empty.
        /// </summary>
        public string getpaymentName(string paymentTypeId)
        {
            DataBase dataBase = new DataBase();
            string sql = "SELECT * from PAYMENT_METHOD_TYPE where PAYMENT_METHOD_TYPE_ID= '" + (paymentTypeId ?? string.Empty).Replace("'", "''") + "' ";
            List<Dictionary<String, Object>> payTypeList = dataBase.getDictionaryList(sql);
            if (payTypeList.Count > 0)
            {
                return PosCommons.CommonMethod.UtilValidate.isNotEmpty(payTypeList[0]["DESCRIPTION"]) ? payTypeList[0]["DESCRIPTION"].ToString() : "聚合支付";
            }
            else
                return "聚合支付";
        }
        /// <summary>
        /// Sets currency from the CURRENCY column of the current store's PRODUCT_STORE row. It uses
        /// CNY when the column is empty and an empty string when no store row is found.
        /// </summary>
        public void loadStoreCurrency()
        {
            DataBase dataBase = new DataBase();
            string sql = "SELECT * from PRODUCT_STORE where PRODUCT_STORE_ID= '" + (UserLoginModel.PRODUCT_STORE_ID ?? string.Empty).Replace("'", "''") + "' ";
            List<Dictionary<String, Object>> storeRows = dataBase.getDictionaryList(sql);
            if (storeRows.Count > 0)
            {
               currency= PosCommons.CommonMethod.UtilValidate.isNotEmpty(storeRows[0]["CURRENCY"]) ? storeRows[0]["CURRENCY"].ToString() : "CNY";
            }
            else
                currency = "";
        }
        #region 输入值后，百分比计算


        /// <summary>
        /// While typing a PREFERENT_PAY amount, warns when it exceeds preferentialRange. It only
        /// shows a message and leaves the text as entered, so the OK handler still sees the value.
        /// </summary>
        private void textBox_payAmount_TextChanged(object sender, EventArgs e)
        {
            if (payMethodTypeId == "PREFERENT_PAY")
            {
                if (Convert.ToDecimal(textBox_payAmount.Text) > this.preferentialRange)
                {
                    NewMessageDialog.showDialog("提示信息", "优惠金额不能超过" + preferentialRange.ToString() + "!");
                }
            }
        }

        #endregion

        /// <summary>
        /// Runs once a second after Load starts the timer. It polls only while the reader is open
        /// and no read is in progress.
        /// </summary>
        private void timer1_Tick(object sender, EventArgs e)
        {
            if (icdev > 0 && rs)
            {
                card_query();
            }
        }

        #region 预存卡支付

        /// <summary>
        /// Reads a card number through CardOperation.ReadCard and stops the poll timer in every
        /// outcome. The failed-search text 寻卡失败 offers a retry that restarts the timer; null asks
        /// for manual entry; any other text is put in the card field.
        /// </summary>
        private void queryCardInfo()
        {
            try
            {
                string cardInfo = CardOperation.ReadCard();
                if (cardInfo == "寻卡失败")
                {
                    timer1.Enabled = false;

                    if (NewMessageDialog.showDialog("提示信息", NewMessageDialog.MessageDialogStyle.YES, "寻卡失败,请将卡放在读卡器上!") == DialogResult.OK)
                        confirmBtn_Click(null, null);
                }
                else if (cardInfo == null)
                {
                    timer1.Enabled = false;
                    NewMessageDialog.showDialog("提示信息", "获取卡片信息失败,请输入卡号!");
                }
                else
                {
                    timer1.Enabled = false;
                    textEdit_cardId.Text = cardInfo;
                }
            }
            catch (Exception ex)
            {
                logger.Error("PayMethod queryCardInfo:" + ex.Message + "获取导致当前异常的示例：" + ex.InnerException);
            }
        }

        #endregion

        /// <summary>
        /// Restarts the poll timer; queryCardInfo calls it with null arguments to retry.
        /// </summary>
        private void confirmBtn_Click(object sender, EventArgs e)
        {
            timer1.Enabled = true;
        }

        #region keyDown

        /// <summary>
        /// On Enter, normalises the card field and submits through the OK handler. CRM_PAYCODE
        /// codes are left as they are; other input keeps 13 characters, skipping a leading ';'.
        /// Example: ";1234567890123?" becomes "1234567890123". Shorter input raises an exception
        /// that is logged, and OK is not called.
        /// </summary>
        private void textEdit_cardId_KeyDown(object sender, KeyEventArgs e)
        {
            try
            {
                if (e.KeyCode == Keys.Enter)
                {
                    if (payMethodTypeId == "CRM_PAYCODE")
                    {
                        textEdit_cardId.Text = textEdit_cardId.Text;
                    }
                    else
                    {
                        if(textEdit_cardId.Text[0].ToString().Equals(";"))
                        {
                            textEdit_cardId.Text = textEdit_cardId.Text.Substring(1, 13);
                        }
                        else
                            textEdit_cardId.Text = textEdit_cardId.Text.Substring(0, 13);
                    }
                    simpleButtonOK_Click(null, null);
                }
            }
            catch (Exception ex)
            {
                logger.Error("PayMethod textEdit_cardId_KeyDown:" + ex.Message + "获取导致当前异常的示例：" + ex.InnerException);
            }
        }

        #endregion

        /// <summary>
        /// For PRE_CARD, opens the USB reader, beeps and starts polling when the open returns a
        /// positive handle; a failed open leaves only manual entry. For DYLK_PAY and ALIPAY_PAY,
        /// disables Cancel, Backspace and Clear.
        /// </summary>
        private void PayMethod_Load(object sender, EventArgs e)
        {
            try
            {
                if (!string.IsNullOrEmpty(payMethodTypeId) && payMethodTypeId.Equals("PRE_CARD"))
                {
                    icdev = CardHelper.rf_usbopen();
                    if (icdev > 0)
                    {
                        rs = true;
                        CardHelper.rf_beep(icdev, 50);
                        timer1.Start();
                    }
                }
                if (!string.IsNullOrEmpty(payMethodTypeId) && payMethodTypeId.Equals("DYLK_PAY"))
                {
                    simpleButtonCancel.Enabled = false;
                    simpleButtonBackSpace.Enabled = false;
                    simpleButtonClear.Enabled = false;
                }
                if (!string.IsNullOrEmpty(payMethodTypeId) && payMethodTypeId.Equals("ALIPAY_PAY"))
                {
                    simpleButtonCancel.Enabled = false;
                    simpleButtonBackSpace.Enabled = false;
                    simpleButtonClear.Enabled = false;
                }
            }
            catch (Exception ex)
            {
                logger.Error("PayMethod PayMethod_Load:" + ex.Message + "获取导致当前异常的示例：" + ex.InnerException);
            }

        }

        #region 预存卡支付,一次卡号

        /// <summary>
        /// One poll of the reader: card search, authentication, then a 16-byte read. The bytes
        /// become hex digits, and the first 13 are submitted as the card number through the OK
        /// handler.
        /// </summary>
        private void card_query()
        {
            try
            {
                if (icdev > 0 && rs)
                {
                    // Cleared before the reader is touched. Only a failed card search sets it
                    // back, so polling stops after an authentication or read failure and after a
                    // successful read.
                    rs = false;
                    int pwd = 0;
                    byte[] snr = new byte[5];
                    //寻卡
                    st = CardHelper.rf_card(icdev, 1, snr);
                    if (st != 0)
                    {
                        rs = true;
                        return;
                    }
                    //寻卡后密钥校验
                    st = CardHelper.rf_authentication(icdev, 1, pwd);
                    if (st != 0)
                    {
                        NewMessageDialog.showDialog("提示信息", NewMessageDialog.MessageDialogStyle.NO, "验证密码失败！");
                        return;
                    }
                    byte[] card = new byte[16];
                    //读卡
                    st = CardHelper.rf_read(icdev, 1, card);
                    if (st != 0)
                    {
                        return;
                    }
                    byte[] test = new byte[16];   //发送的数据（16字节）16*2
                    byte[] sendData = new byte[8]; //转换发送的字节(16进制)  
                    string msg = "";
                    //16进制
                    if (card != null)
                    {
                        // Each byte adds two uppercase hex digits. Example: bytes 0x12 and 0x3A
                        // give "123A".
                        for (var k = 0; k < card.Length; k++)
                        {
                            msg = msg + card[k].ToString("X2");
                        }
                    }
                    string sPath = null;
                    if (string.IsNullOrEmpty(msg))
                    {
                        return;
                    }
                    // Keeps at most the first 13 hex digits as the card number.
                    if (!(msg.Length < 13))
                    {
                        sPath = msg.Substring(0, 13);
                    }
                    else
                    {
                        sPath = msg.Substring(0, msg.Length);
                    }
                    textEdit_cardId.Text = sPath;
                    simpleButtonOK_Click(null, null);
                }
            }
            catch (Exception ex)
            {
                logger.Error("PayMethod card_query:" + ex.Message + "获取导致当前异常的示例：" + ex.InnerException);
            }
        }

        #endregion

        /// <summary>
        /// Releases the reader and stops polling when the dialog closes. The catch repeats the same
        /// release before logging.
        /// </summary>
        private void PayMethod_FormClosed(object sender, FormClosedEventArgs e)
        {
            try
            {
                if (icdev > 0)
                {
                    CardHelper.rf_usbclose(icdev);
                    timer1.Stop();
                    rs = false;
                }
            }
            catch (Exception ex)
            {
                if (icdev > 0)
                {
                    CardHelper.rf_usbclose(icdev);
                    timer1.Stop();
                    rs = false;
                }
                logger.Error("PayMethod PayMethod_FormClosed:" + ex.Message + "获取导致当前异常的示例：" + ex.InnerException);
            }
        }

        /// <summary>
        /// Disposes the component container, which holds timer1, before the base form cleans up.
        /// </summary>
        protected override void Dispose(bool disposing)
        {
            if (disposing && (components != null))
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }

        /// <summary>
        /// Builds the borderless, centred 339×474 dialog. panel1 (method, remaining amount and
        /// amount field) and the hidden card panel panel2 share the same top area, with a keypad
        /// below. Keypad buttons have AllowFocus off and share keyboardNumClick. Both amount
        /// editors use a numeric n2 mask with a 7-character limit, the card field allows 20
        /// characters, textEdit_stillPay is disabled, and timer1 ticks every 1000 ms. Load,
        /// FormClosed, the card field's KeyDown and the button handlers are wired here.
        /// </summary>
        private void InitializeComponent()
        {
            this.components = new System.ComponentModel.Container();
            this.panel1 = new System.Windows.Forms.Panel();
            this.textBox_payAmount = new DevExpress.XtraEditors.TextEdit();
            this.label_payAmount = new System.Windows.Forms.Label();
            this.labelText_stillPay = new System.Windows.Forms.Label();
            this.label5 = new System.Windows.Forms.Label();
            this.label_stillPay = new System.Windows.Forms.Label();
            this.labelText_payMethod = new System.Windows.Forms.Label();
            this.label3 = new System.Windows.Forms.Label();
            this.label_payMethod = new System.Windows.Forms.Label();
            this.panel2 = new System.Windows.Forms.Panel();
            this.label7 = new System.Windows.Forms.Label();
            this.textEdit_cardId = new DevExpress.XtraEditors.TextEdit();
            this.textEdit_stillPay = new DevExpress.XtraEditors.TextEdit();
            this.label1 = new System.Windows.Forms.Label();
            this.label2 = new System.Windows.Forms.Label();
            this.label4 = new System.Windows.Forms.Label();
            this.label6 = new System.Windows.Forms.Label();
            this.label8 = new System.Windows.Forms.Label();
            this.label9 = new System.Windows.Forms.Label();
            this.simpleButton7 = new DevExpress.XtraEditors.SimpleButton();
            this.simpleButton8 = new DevExpress.XtraEditors.SimpleButton();
            this.simpleButton9 = new DevExpress.XtraEditors.SimpleButton();
            this.simpleButtonBackSpace = new DevExpress.XtraEditors.SimpleButton();
            this.simpleButtonClear = new DevExpress.XtraEditors.SimpleButton();
            this.simpleButton6 = new DevExpress.XtraEditors.SimpleButton();
            this.simpleButton5 = new DevExpress.XtraEditors.SimpleButton();
            this.simpleButton4 = new DevExpress.XtraEditors.SimpleButton();
            this.simpleButton3 = new DevExpress.XtraEditors.SimpleButton();
            this.simpleButton2 = new DevExpress.XtraEditors.SimpleButton();
            this.simpleButton1 = new DevExpress.XtraEditors.SimpleButton();
            this.simpleButtonPoint = new DevExpress.XtraEditors.SimpleButton();
            this.simpleButton00 = new DevExpress.XtraEditors.SimpleButton();
            this.simpleButton0 = new DevExpress.XtraEditors.SimpleButton();
            this.simpleButtonCancel = new DevExpress.XtraEditors.SimpleButton();
            this.simpleButtonOK = new DevExpress.XtraEditors.SimpleButton();
            this.timer1 = new System.Windows.Forms.Timer(this.components);
            this.panel1.SuspendLayout();
            ((System.ComponentModel.ISupportInitialize)(this.textBox_payAmount.Properties)).BeginInit();
            this.panel2.SuspendLayout();
            ((System.ComponentModel.ISupportInitialize)(this.textEdit_cardId.Properties)).BeginInit();
            ((System.ComponentModel.ISupportInitialize)(this.textEdit_stillPay.Properties)).BeginInit();
            this.SuspendLayout();
            // 
            // panel1
            // 
            this.panel1.Controls.Add(this.textBox_payAmount);
            this.panel1.Controls.Add(this.label_payAmount);
            this.panel1.Controls.Add(this.labelText_stillPay);
            this.panel1.Controls.Add(this.label5);
            this.panel1.Controls.Add(this.label_stillPay);
            this.panel1.Controls.Add(this.labelText_payMethod);
            this.panel1.Controls.Add(this.label3);
            this.panel1.Controls.Add(this.label_payMethod);
            this.panel1.Location = new System.Drawing.Point(0, 0);
            this.panel1.Margin = new System.Windows.Forms.Padding(0);
            this.panel1.Name = "panel1";
            this.panel1.Size = new System.Drawing.Size(339, 135);
            this.panel1.TabIndex = 0;
            // 
            // textBox_payAmount
            // 
            this.textBox_payAmount.Location = new System.Drawing.Point(188, 85);
            this.textBox_payAmount.Name = "textBox_payAmount";
            this.textBox_payAmount.Properties.Appearance.Font = new System.Drawing.Font("微软雅黑", 18F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(134)));
            this.textBox_payAmount.Properties.Appearance.Options.UseFont = true;
            this.textBox_payAmount.Properties.AutoHeight = false;
            this.textBox_payAmount.Properties.Mask.EditMask = "n2";
            this.textBox_payAmount.Properties.Mask.MaskType = DevExpress.XtraEditors.Mask.MaskType.Numeric;
            this.textBox_payAmount.Properties.MaxLength = 7;
            this.textBox_payAmount.Size = new System.Drawing.Size(150, 39);
            this.textBox_payAmount.TabIndex = 10;
            // 
            // label_payAmount
            // 
            this.label_payAmount.AutoSize = true;
            this.label_payAmount.Font = new System.Drawing.Font("微软雅黑", 16F, System.Drawing.FontStyle.Bold);
            this.label_payAmount.Location = new System.Drawing.Point(53, 89);
            this.label_payAmount.Margin = new System.Windows.Forms.Padding(0);
            this.label_payAmount.Name = "label_payAmount";
            this.label_payAmount.Size = new System.Drawing.Size(123, 30);
            this.label_payAmount.TabIndex = 9;
            this.label_payAmount.Text = "付款金额：";
            // 
            // labelText_stillPay
            // 
            this.labelText_stillPay.Font = new System.Drawing.Font("微软雅黑", 16F, System.Drawing.FontStyle.Bold);
            this.labelText_stillPay.Location = new System.Drawing.Point(192, 48);
            this.labelText_stillPay.Name = "labelText_stillPay";
            this.labelText_stillPay.Size = new System.Drawing.Size(146, 26);
            this.labelText_stillPay.TabIndex = 8;
            this.labelText_stillPay.Text = "0.30";
            // 
            // label5
            // 
            this.label5.Location = new System.Drawing.Point(192, 69);
            this.label5.Margin = new System.Windows.Forms.Padding(0);
            this.label5.Name = "label5";
            this.label5.Size = new System.Drawing.Size(146, 9);
            this.label5.TabIndex = 7;
            this.label5.Text = "——————————————";
            // 
            // label_stillPay
            // 
            this.label_stillPay.AutoSize = true;
            this.label_stillPay.Font = new System.Drawing.Font("微软雅黑", 16F, System.Drawing.FontStyle.Bold);
            this.label_stillPay.Location = new System.Drawing.Point(54, 48);
            this.label_stillPay.Margin = new System.Windows.Forms.Padding(0);
            this.label_stillPay.Name = "label_stillPay";
            this.label_stillPay.Size = new System.Drawing.Size(123, 30);
            this.label_stillPay.TabIndex = 6;
            this.label_stillPay.Text = "还需支付：";
            // 
            // labelText_payMethod
            // 
            this.labelText_payMethod.Font = new System.Drawing.Font("微软雅黑", 16F, System.Drawing.FontStyle.Bold);
            this.labelText_payMethod.Location = new System.Drawing.Point(192, 10);
            this.labelText_payMethod.Name = "labelText_payMethod";
            this.labelText_payMethod.Size = new System.Drawing.Size(146, 26);
            this.labelText_payMethod.TabIndex = 5;
            // 
            // label3
            // 
            this.label3.Location = new System.Drawing.Point(192, 31);
            this.label3.Margin = new System.Windows.Forms.Padding(0);
            this.label3.Name = "label3";
            this.label3.Size = new System.Drawing.Size(146, 9);
            this.label3.TabIndex = 4;
            this.label3.Text = "——————————————";
            // 
            // label_payMethod
            // 
            this.label_payMethod.AutoSize = true;
            this.label_payMethod.Font = new System.Drawing.Font("微软雅黑", 16F, System.Drawing.FontStyle.Bold);
            this.label_payMethod.Location = new System.Drawing.Point(54, 10);
            this.label_payMethod.Margin = new System.Windows.Forms.Padding(0);
            this.label_payMethod.Name = "label_payMethod";
            this.label_payMethod.Size = new System.Drawing.Size(123, 30);
            this.label_payMethod.TabIndex = 3;
            this.label_payMethod.Text = "支付方式：";
            // 
            // panel2
            // 
            this.panel2.Controls.Add(this.label7);
            this.panel2.Controls.Add(this.textEdit_cardId);
            this.panel2.Controls.Add(this.textEdit_stillPay);
            this.panel2.Controls.Add(this.label1);
            this.panel2.Controls.Add(this.label2);
            this.panel2.Controls.Add(this.label4);
            this.panel2.Controls.Add(this.label6);
            this.panel2.Controls.Add(this.label8);
            this.panel2.Location = new System.Drawing.Point(0, 0);
            this.panel2.Margin = new System.Windows.Forms.Padding(0);
            this.panel2.Name = "panel2";
            this.panel2.Size = new System.Drawing.Size(339, 135);
            this.panel2.TabIndex = 19;
            this.panel2.Visible = false;
            // 
            // label7
            // 
            this.label7.Font = new System.Drawing.Font("微软雅黑", 15.75F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, ((byte)(134)));
            this.label7.ForeColor = System.Drawing.Color.Red;
            this.label7.Location = new System.Drawing.Point(3, 30);
            this.label7.Name = "label7";
            this.label7.Size = new System.Drawing.Size(38, 88);
            this.label7.TabIndex = 12;
            this.label7.Text = "请\r\n刷\r\n卡";
            // 
            // textEdit_cardId
            // 
            this.textEdit_cardId.Location = new System.Drawing.Point(159, 44);
            this.textEdit_cardId.Name = "textEdit_cardId";
            this.textEdit_cardId.Properties.Appearance.Font = new System.Drawing.Font("微软雅黑", 18F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(134)));
            this.textEdit_cardId.Properties.Appearance.Options.UseFont = true;
            this.textEdit_cardId.Properties.AutoHeight = false;
            this.textEdit_cardId.Properties.LookAndFeel.TouchUIMode = DevExpress.LookAndFeel.TouchUIMode.False;
            this.textEdit_cardId.Properties.MaxLength = 20;
            this.textEdit_cardId.Size = new System.Drawing.Size(166, 39);
            this.textEdit_cardId.TabIndex = 11;
            this.textEdit_cardId.KeyDown += new System.Windows.Forms.KeyEventHandler(this.textEdit_cardId_KeyDown);
            // 
            // textEdit_stillPay
            // 
            this.textEdit_stillPay.Enabled = false;
            this.textEdit_stillPay.Location = new System.Drawing.Point(159, 87);
            this.textEdit_stillPay.Name = "textEdit_stillPay";
            this.textEdit_stillPay.Properties.Appearance.Font = new System.Drawing.Font("微软雅黑", 18F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(134)));
            this.textEdit_stillPay.Properties.Appearance.Options.UseFont = true;
            this.textEdit_stillPay.Properties.AutoHeight = false;
            this.textEdit_stillPay.Properties.LookAndFeel.TouchUIMode = DevExpress.LookAndFeel.TouchUIMode.False;
            this.textEdit_stillPay.Properties.Mask.EditMask = "n2";
            this.textEdit_stillPay.Properties.Mask.MaskType = DevExpress.XtraEditors.Mask.MaskType.Numeric;
            this.textEdit_stillPay.Properties.MaxLength = 7;
            this.textEdit_stillPay.Size = new System.Drawing.Size(166, 39);
            this.textEdit_stillPay.TabIndex = 10;
            // 
            // label1
            // 
            this.label1.AutoSize = true;
            this.label1.Font = new System.Drawing.Font("微软雅黑", 16F, System.Drawing.FontStyle.Bold);
            this.label1.Location = new System.Drawing.Point(44, 93);
            this.label1.Margin = new System.Windows.Forms.Padding(0);
            this.label1.Name = "label1";
            this.label1.Size = new System.Drawing.Size(123, 30);
            this.label1.TabIndex = 9;
            this.label1.Text = "还需支付：";
            // 
            // label2
            // 
            this.label2.AutoSize = true;
            this.label2.Font = new System.Drawing.Font("微软雅黑", 16F, System.Drawing.FontStyle.Bold);
            this.label2.Location = new System.Drawing.Point(44, 50);
            this.label2.Margin = new System.Windows.Forms.Padding(0);
            this.label2.Name = "label2";
            this.label2.Size = new System.Drawing.Size(123, 30);
            this.label2.TabIndex = 6;
            this.label2.Text = "紫燕卡号：";
            // 
            // label4
            // 
            this.label4.Font = new System.Drawing.Font("微软雅黑", 16F, System.Drawing.FontStyle.Bold);
            this.label4.Location = new System.Drawing.Point(155, 7);
            this.label4.Name = "label4";
            this.label4.Size = new System.Drawing.Size(170, 29);
            this.label4.TabIndex = 5;
            // 
            // label6
            // 
            this.label6.Location = new System.Drawing.Point(157, 31);
            this.label6.Margin = new System.Windows.Forms.Padding(0);
            this.label6.Name = "label6";
            this.label6.Size = new System.Drawing.Size(164, 10);
            this.label6.TabIndex = 4;
            this.label6.Text = "——————————————";
            // 
            // label8
            // 
            this.label8.AutoSize = true;
            this.label8.Font = new System.Drawing.Font("微软雅黑", 16F, System.Drawing.FontStyle.Bold);
            this.label8.Location = new System.Drawing.Point(44, 11);
            this.label8.Margin = new System.Windows.Forms.Padding(0);
            this.label8.Name = "label8";
            this.label8.Size = new System.Drawing.Size(123, 30);
            this.label8.TabIndex = 3;
            this.label8.Text = "支付方式：";
            // 
            // label9
            // 
            this.label9.AutoSize = true;
            this.label9.Font = new System.Drawing.Font("微软雅黑", 13F);
            this.label9.ForeColor = System.Drawing.Color.Red;
            this.label9.Location = new System.Drawing.Point(4, 138);
            this.label9.Name = "label9";
            this.label9.Size = new System.Drawing.Size(0, 24);
            this.label9.TabIndex = 13;
            // 
            // simpleButton7
            // 
            this.simpleButton7.AllowFocus = false;
            this.simpleButton7.Appearance.Font = new System.Drawing.Font("微软雅黑", 16F, System.Drawing.FontStyle.Bold);
            this.simpleButton7.Appearance.Options.UseFont = true;
            this.simpleButton7.Location = new System.Drawing.Point(0, 163);
            this.simpleButton7.Margin = new System.Windows.Forms.Padding(0);
            this.simpleButton7.Name = "simpleButton7";
            this.simpleButton7.Size = new System.Drawing.Size(82, 60);
            this.simpleButton7.TabIndex = 1;
            this.simpleButton7.Text = "7";
            this.simpleButton7.Click += new System.EventHandler(this.keyboardNumClick);
            // 
            // simpleButton8
            // 
            this.simpleButton8.AllowFocus = false;
            this.simpleButton8.Appearance.Font = new System.Drawing.Font("微软雅黑", 16F, System.Drawing.FontStyle.Bold);
            this.simpleButton8.Appearance.Options.UseFont = true;
            this.simpleButton8.Location = new System.Drawing.Point(82, 163);
            this.simpleButton8.Margin = new System.Windows.Forms.Padding(0);
            this.simpleButton8.Name = "simpleButton8";
            this.simpleButton8.Size = new System.Drawing.Size(82, 60);
            this.simpleButton8.TabIndex = 2;
            this.simpleButton8.Text = "8";
            this.simpleButton8.Click += new System.EventHandler(this.keyboardNumClick);
            // 
            // simpleButton9
            // 
            this.simpleButton9.AllowFocus = false;
            this.simpleButton9.Appearance.Font = new System.Drawing.Font("微软雅黑", 16F, System.Drawing.FontStyle.Bold);
            this.simpleButton9.Appearance.Options.UseFont = true;
            this.simpleButton9.Location = new System.Drawing.Point(164, 163);
            this.simpleButton9.Margin = new System.Windows.Forms.Padding(0);
            this.simpleButton9.Name = "simpleButton9";
            this.simpleButton9.Size = new System.Drawing.Size(82, 60);
            this.simpleButton9.TabIndex = 3;
            this.simpleButton9.Text = "9";
            this.simpleButton9.Click += new System.EventHandler(this.keyboardNumClick);
            // 
            // simpleButtonBackSpace
            // 
            this.simpleButtonBackSpace.AllowFocus = false;
            this.simpleButtonBackSpace.Appearance.Font = new System.Drawing.Font("微软雅黑", 16F, System.Drawing.FontStyle.Bold);
            this.simpleButtonBackSpace.Appearance.Options.UseFont = true;
            this.simpleButtonBackSpace.Location = new System.Drawing.Point(246, 163);
            this.simpleButtonBackSpace.Margin = new System.Windows.Forms.Padding(0);
            this.simpleButtonBackSpace.Name = "simpleButtonBackSpace";
            this.simpleButtonBackSpace.Size = new System.Drawing.Size(93, 60);
            this.simpleButtonBackSpace.TabIndex = 4;
            this.simpleButtonBackSpace.Text = "退格";
            this.simpleButtonBackSpace.Click += new System.EventHandler(this.simpleButtonBackSpace_Click);
            // 
            // simpleButtonClear
            // 
            this.simpleButtonClear.AllowFocus = false;
            this.simpleButtonClear.Appearance.Font = new System.Drawing.Font("微软雅黑", 16F, System.Drawing.FontStyle.Bold);
            this.simpleButtonClear.Appearance.Options.UseFont = true;
            this.simpleButtonClear.Location = new System.Drawing.Point(246, 223);
            this.simpleButtonClear.Margin = new System.Windows.Forms.Padding(0);
            this.simpleButtonClear.Name = "simpleButtonClear";
            this.simpleButtonClear.Size = new System.Drawing.Size(93, 60);
            this.simpleButtonClear.TabIndex = 8;
            this.simpleButtonClear.Text = "清空";
            this.simpleButtonClear.Click += new System.EventHandler(this.simpleButtonClear_Click);
            // 
            // simpleButton6
            // 
            this.simpleButton6.AllowFocus = false;
            this.simpleButton6.Appearance.Font = new System.Drawing.Font("微软雅黑", 16F, System.Drawing.FontStyle.Bold);
            this.simpleButton6.Appearance.Options.UseFont = true;
            this.simpleButton6.Location = new System.Drawing.Point(164, 223);
            this.simpleButton6.Margin = new System.Windows.Forms.Padding(0);
            this.simpleButton6.Name = "simpleButton6";
            this.simpleButton6.Size = new System.Drawing.Size(82, 60);
            this.simpleButton6.TabIndex = 7;
            this.simpleButton6.Text = "6";
            this.simpleButton6.Click += new System.EventHandler(this.keyboardNumClick);
            // 
            // simpleButton5
            // 
            this.simpleButton5.AllowFocus = false;
            this.simpleButton5.Appearance.Font = new System.Drawing.Font("微软雅黑", 16F, System.Drawing.FontStyle.Bold);
            this.simpleButton5.Appearance.Options.UseFont = true;
            this.simpleButton5.Location = new System.Drawing.Point(82, 223);
            this.simpleButton5.Margin = new System.Windows.Forms.Padding(0);
            this.simpleButton5.Name = "simpleButton5";
            this.simpleButton5.Size = new System.Drawing.Size(82, 60);
            this.simpleButton5.TabIndex = 6;
            this.simpleButton5.Text = "5";
            this.simpleButton5.Click += new System.EventHandler(this.keyboardNumClick);
            // 
            // simpleButton4
            // 
            this.simpleButton4.AllowFocus = false;
            this.simpleButton4.Appearance.Font = new System.Drawing.Font("微软雅黑", 16F, System.Drawing.FontStyle.Bold);
            this.simpleButton4.Appearance.Options.UseFont = true;
            this.simpleButton4.Location = new System.Drawing.Point(0, 223);
            this.simpleButton4.Margin = new System.Windows.Forms.Padding(0);
            this.simpleButton4.Name = "simpleButton4";
            this.simpleButton4.Size = new System.Drawing.Size(82, 60);
            this.simpleButton4.TabIndex = 5;
            this.simpleButton4.Text = "4";
            this.simpleButton4.Click += new System.EventHandler(this.keyboardNumClick);
            // 
            // simpleButton3
            // 
            this.simpleButton3.AllowFocus = false;
            this.simpleButton3.Appearance.Font = new System.Drawing.Font("微软雅黑", 16F, System.Drawing.FontStyle.Bold);
            this.simpleButton3.Appearance.Options.UseFont = true;
            this.simpleButton3.Location = new System.Drawing.Point(164, 283);
            this.simpleButton3.Margin = new System.Windows.Forms.Padding(0);
            this.simpleButton3.Name = "simpleButton3";
            this.simpleButton3.Size = new System.Drawing.Size(82, 60);
            this.simpleButton3.TabIndex = 11;
            this.simpleButton3.Text = "3";
            this.simpleButton3.Click += new System.EventHandler(this.keyboardNumClick);
            // 
            // simpleButton2
            // 
            this.simpleButton2.AllowFocus = false;
            this.simpleButton2.Appearance.Font = new System.Drawing.Font("微软雅黑", 16F, System.Drawing.FontStyle.Bold);
            this.simpleButton2.Appearance.Options.UseFont = true;
            this.simpleButton2.Location = new System.Drawing.Point(82, 283);
            this.simpleButton2.Margin = new System.Windows.Forms.Padding(0);
            this.simpleButton2.Name = "simpleButton2";
            this.simpleButton2.Size = new System.Drawing.Size(82, 60);
            this.simpleButton2.TabIndex = 10;
            this.simpleButton2.Text = "2";
            this.simpleButton2.Click += new System.EventHandler(this.keyboardNumClick);
            // 
            // simpleButton1
            // 
            this.simpleButton1.AllowFocus = false;
            this.simpleButton1.Appearance.Font = new System.Drawing.Font("微软雅黑", 16F, System.Drawing.FontStyle.Bold);
            this.simpleButton1.Appearance.Options.UseFont = true;
            this.simpleButton1.Location = new System.Drawing.Point(0, 283);
            this.simpleButton1.Margin = new System.Windows.Forms.Padding(0);
            this.simpleButton1.Name = "simpleButton1";
            this.simpleButton1.Size = new System.Drawing.Size(82, 60);
            this.simpleButton1.TabIndex = 9;
            this.simpleButton1.Text = "1";
            this.simpleButton1.Click += new System.EventHandler(this.keyboardNumClick);
            // 
            // simpleButtonPoint
            // 
            this.simpleButtonPoint.AllowFocus = false;
            this.simpleButtonPoint.Appearance.Font = new System.Drawing.Font("微软雅黑", 16F, System.Drawing.FontStyle.Bold);
            this.simpleButtonPoint.Appearance.Options.UseFont = true;
            this.simpleButtonPoint.Location = new System.Drawing.Point(164, 343);
            this.simpleButtonPoint.Margin = new System.Windows.Forms.Padding(0);
            this.simpleButtonPoint.Name = "simpleButtonPoint";
            this.simpleButtonPoint.Size = new System.Drawing.Size(82, 60);
            this.simpleButtonPoint.TabIndex = 15;
            this.simpleButtonPoint.Text = ".";
            this.simpleButtonPoint.Click += new System.EventHandler(this.keyboardNumClick);
            // 
            // simpleButton00
            // 
            this.simpleButton00.AllowFocus = false;
            this.simpleButton00.Appearance.Font = new System.Drawing.Font("微软雅黑", 16F, System.Drawing.FontStyle.Bold);
            this.simpleButton00.Appearance.Options.UseFont = true;
            this.simpleButton00.Location = new System.Drawing.Point(82, 343);
            this.simpleButton00.Margin = new System.Windows.Forms.Padding(0);
            this.simpleButton00.Name = "simpleButton00";
            this.simpleButton00.Size = new System.Drawing.Size(82, 60);
            this.simpleButton00.TabIndex = 14;
            this.simpleButton00.Text = "00";
            this.simpleButton00.Click += new System.EventHandler(this.keyboardNumClick);
            // 
            // simpleButton0
            // 
            this.simpleButton0.AllowFocus = false;
            this.simpleButton0.Appearance.Font = new System.Drawing.Font("微软雅黑", 16F, System.Drawing.FontStyle.Bold);
            this.simpleButton0.Appearance.Options.UseFont = true;
            this.simpleButton0.Location = new System.Drawing.Point(0, 343);
            this.simpleButton0.Margin = new System.Windows.Forms.Padding(0);
            this.simpleButton0.Name = "simpleButton0";
            this.simpleButton0.Size = new System.Drawing.Size(82, 60);
            this.simpleButton0.TabIndex = 13;
            this.simpleButton0.Text = "0";
            this.simpleButton0.Click += new System.EventHandler(this.keyboardNumClick);
            // 
            // simpleButtonCancel
            // 
            this.simpleButtonCancel.AllowFocus = false;
            this.simpleButtonCancel.Appearance.Font = new System.Drawing.Font("微软雅黑", 16F, System.Drawing.FontStyle.Bold);
            this.simpleButtonCancel.Appearance.Options.UseFont = true;
            this.simpleButtonCancel.Location = new System.Drawing.Point(0, 403);
            this.simpleButtonCancel.Margin = new System.Windows.Forms.Padding(0);
            this.simpleButtonCancel.Name = "simpleButtonCancel";
            this.simpleButtonCancel.Size = new System.Drawing.Size(246, 70);
            this.simpleButtonCancel.TabIndex = 17;
            this.simpleButtonCancel.Text = "返            回";
            this.simpleButtonCancel.Click += new System.EventHandler(this.simpleButtonCancel_Click);
            // 
            // simpleButtonOK
            // 
            this.simpleButtonOK.AllowFocus = false;
            this.simpleButtonOK.Appearance.Font = new System.Drawing.Font("微软雅黑", 16F, System.Drawing.FontStyle.Bold);
            this.simpleButtonOK.Appearance.Options.UseFont = true;
            this.simpleButtonOK.Location = new System.Drawing.Point(246, 283);
            this.simpleButtonOK.Margin = new System.Windows.Forms.Padding(0);
            this.simpleButtonOK.Name = "simpleButtonOK";
            this.simpleButtonOK.Size = new System.Drawing.Size(93, 190);
            this.simpleButtonOK.TabIndex = 18;
            this.simpleButtonOK.Text = "确定";
            this.simpleButtonOK.Click += new System.EventHandler(this.simpleButtonOK_Click);
            // 
            // timer1
            // 
            this.timer1.Interval = 1000;
            this.timer1.Tick += new System.EventHandler(this.timer1_Tick);
            // 
            // PayMethod
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 12F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.ClientSize = new System.Drawing.Size(339, 474);
            this.Controls.Add(this.label9);
            this.Controls.Add(this.panel2);
            this.Controls.Add(this.simpleButtonCancel);
            this.Controls.Add(this.simpleButtonOK);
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
            this.Controls.Add(this.panel1);
            this.FormBorderStyle = System.Windows.Forms.FormBorderStyle.None;
            this.Name = "PayMethod";
            this.ShowInTaskbar = false;
            this.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen;
            this.Text = "PayMethod";
            this.FormClosed += new System.Windows.Forms.FormClosedEventHandler(this.PayMethod_FormClosed);
            this.Load += new System.EventHandler(this.PayMethod_Load);
            this.panel1.ResumeLayout(false);
            this.panel1.PerformLayout();
            ((System.ComponentModel.ISupportInitialize)(this.textBox_payAmount.Properties)).EndInit();
            this.panel2.ResumeLayout(false);
            this.panel2.PerformLayout();
            ((System.ComponentModel.ISupportInitialize)(this.textEdit_cardId.Properties)).EndInit();
            ((System.ComponentModel.ISupportInitialize)(this.textEdit_stillPay.Properties)).EndInit();
            this.ResumeLayout(false);
            this.PerformLayout();
        }
    }
}
