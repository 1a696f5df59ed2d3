/*
 * Handles a click on any of the Pay form's payment-method buttons, choosing by the button's
 * paymentMethodTypeId what happens next. The method equal to waimaiTypeStr, the CRMQUAN_PAY coupon
 * and IDs containing PLATFORM are handled before any amount check. Every other method runs only
 * while label_stillPay is non-zero: it first fills a PayMethod instance with captions and a
 * suggested amount, then a second chain picks which dialog to open. With no payType the click is
 * treated as a sale; with one set it is treated as a return, where several coupon methods are
 * refused and others must appear among the order's stored payments, looked up by serialNum.
 * Several coupon methods share one promotion guard built from res's saleItemsOut, the promoList
 * field and orderPromoId.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Linq;
using System.Windows.Forms;
using DevExpress.XtraEditors;
using PosCommons.UI;
using PosCommons.Model.UserModel;
using PosCommons.UUID;
using PosCommons.Database.BLL;
using PosCommons.POSEnum;
using PosCommons.Model.ChangeCouponModel;
using PosCommons.Database.DAL;
using PosCommons.Tools;
using PosCommons.Moudule;
using PosCommons.Model;
using PosCommons.Logging;
using PosCommons.Model.ProductModel;
using PosCommons.Person;
using Model.Product;
using PosCommons.Global;
using PosCommons.Serial.Driver;
using PosCommons.Serial;
using PosCommons.Model.Login;
using PosCommons.Model.PrintBill;
using Newtonsoft.Json;
using PosCommons.Model.MemberModel;
using PosCommons.Model.CouponModel;
using PosCommons.Model.NetModel;
using PosCommons.Model.WaiMailModel;
using PosCommons.Model.MGRModel;
using System.Web;
using System.IO.Ports;
using lklPad;
using System.Management;
using ZMIPALD;
using ZMIPALD.message;
using PosCommons.Tool;

namespace payment
{
    public partial class Pay : BaseForm
    {

        /// <summary>
        /// Shared Click handler for the payment buttons. The sender is cast to PayMethodBtn, so
        /// attaching it to another kind of control throws inside the try and ends in the catch at
        /// the bottom. After two preliminary checks, the body is one if/else-if chain, so at most
        /// one branch acts per click. Every refusal shows a message and returns without touching
        /// payList, except where noted.
        /// </summary>
        private void btn_Click(object sender, EventArgs e)
        {
                try
                {
                PayMethodBtn pmBtn = (PayMethodBtn)sender;
                // This test is not part of the chain below. getWaiMaiPayType runs first and the
                // click then carries on, so such an ID can still reach the waimaiTypeStr branch or
                // the PLATFORM branch further down.
                if (pmBtn.paymentMethodTypeId.Contains("_PLATFORM"))
                {
                    this.getWaiMaiPayType(pmBtn.paymentMethodTypeId);
                }

                // A button with this caption is ignored, with no message, while any amount is
                // still owed. Only when label_stillPay reads 0 does it go on into the chain.
                if (pmBtn.Text == "会员优惠券" && Convert.ToDouble(label_stillPay.Text) != 0)
                {
                    return;
                }


                // An empty type ID or an empty caption ends the click here. Clearing the ID is the
                // only effect, and no dialog opens.
                if (pmBtn.paymentMethodTypeId == "" || pmBtn.Text == "")
                {
                    // not defined type
                    pmBtn.paymentMethodTypeId = "";
                }
                else if (pmBtn.paymentMethodTypeId == this.waimaiTypeStr)
                {
                    // payList is split into entries of any other method and earlier entries of
                    // this same method. The first list must be empty, because this method cannot
                    // be mixed with others. The second must be empty, because it may be used once
                    // per order. For example, a single entry of another method already in the grid
                    // blocks the click at the first check.
                    List<PayItem> payss = this.payList.Where(w => w.payMethodTypeId != this.waimaiTypeStr).ToList();
                    List<PayItem> waimaiPays = this.payList.Where(w => w.payMethodTypeId == this.waimaiTypeStr).ToList();
                    if (payss != null && payss.Count > 0)
                    {
                        NewMessageDialog.showDialog("提示信息", "存在支付方式不允许使用外卖补单!");
                        return;
                    }
                    if (waimaiPays != null && waimaiPays.Count > 0)
                    {
                        NewMessageDialog.showDialog("提示信息", "外卖支付只能使用一次!");
                        return;
                    }
                    // PayTakeOut is built with this form as its argument and as its Owner. It
                    // receives the caption, the remaining amount in two labels, the type ID and
                    // the mnemonic code before anything is shown.
                    PayTakeOut payCRM = new PayTakeOut((Pay)this);
                    payCRM.label4.Text = pmBtn.Text;
                    payCRM.label10.Text = label_stillPay.Text;
                    payCRM.label7.Text = label_stillPay.Text;
                    payCRM.payMethodTypeId = pmBtn.paymentMethodTypeId;
                    payCRM.label13.Text = pmBtn.mnemonicCode;
                    payCRM.textEditTake.Focus();
                    payCRM.Owner = this;
                    // getOldTime is asked before ShowDialog. A true result refuses the click with
                    // the message that the order did not use this method, and the dialog is never
                    // shown.
                    if (payCRM.getOldTime())
                    {
                        NewMessageDialog.showDialog("提示信息", default(NewMessageDialog.MessageDialogStyle), "该订单没有使用此支付方式！");
                        return;
                    }
                    payCRM.ShowDialog();
                }
                else if (pmBtn.paymentMethodTypeId.Trim().Equals("CRMQUAN_PAY"))
                {
                    if (payType == null)
                    {
                        // Both coupon IDs count as one family, so an existing CRMQUAN_PAY_YY or
                        // CRMQUAN_PAY entry blocks a second coupon of either kind. The checks run
                        // in order: nothing owed, coupon already used, member not verified (isHy
                        // empty), then the promotion guard.
                        List<PayItem> payss = payList.Where(w => w.payMethodTypeId == "CRMQUAN_PAY_YY"||w.payMethodTypeId == "CRMQUAN_PAY").ToList();
                        if (Convert.ToDouble(label_stillPay.Text) == 0)
                        {
                            NewMessageDialog.showDialog("提示消息", "金额已满足!");
                            return;
                        }
                        if (payss != null && payss.Count > 0)
                        {
                            NewMessageDialog.showDialog("提示信息", "同笔订单只容许使用一次优惠券!");
                            return;
                        }
                        if (string.IsNullOrEmpty(isHy))
                        {
                            NewMessageDialog.showDialog("提示消息", default(NewMessageDialog.MessageDialogStyle), "请先验证会员!");
                            return;
                        }
                        string promoIdStr = "";
                        // Every non-empty promoPlanId, the noPromo marker included, is appended to
                        // the promoList field before any promotion check can return. The field
                        // therefore keeps these IDs even when the click is refused. promoIdStr
                        // ends up holding the last such ID.
                        foreach (SaleItem sl in ((OutRes)res).saleItemsOut)
                        {
                            if (!String.IsNullOrEmpty(sl.promoPlanId))
                            {
                                this.promoList.Add(sl.promoPlanId);
                                promoIdStr = sl.promoPlanId; //记录促销活动ID
                            }
                        }
                        // These are items carrying a real item-level promotion. An empty ID and
                        // the "noPromo" marker both count as none, and so does a null
                        // promoPlanId.
                        var itemPromoList = ((OutRes)res).saleItemsOut.Where(w => !string.IsNullOrEmpty(w.promoPlanId) && w.promoPlanId != "noPromo" ).ToList();
                        // orderPromoId is recorded in promoList. The next check refuses the coupon
                        // whenever orderPromoId is set, so a whole-order promotion always blocks
                        // it.
                        if (!string.IsNullOrEmpty(orderPromoId))
                        {
                            this.promoList.Add(orderPromoId); //记录全单促销活动ID
                        }

                        if (!string.IsNullOrEmpty(orderPromoId))
                        {
                            NewMessageDialog.showDialog("提示信息", "已存在线下促销活动，不可重复使用!");
                            return;
                        }


                        // Every entry of itemPromoList was also added to promoList above, so this
                        // test is true exactly when some item carries a promotion other than
                        // noPromo. For example, two items marked noPromo give promoList two
                        // entries but an empty itemPromoList, and the coupon is allowed.
                        if (promoList.Count > 0 && itemPromoList.Count > 0)
                        {
                            NewMessageDialog.showDialog("提示信息", "已存在线下促销活动，不可重复使用!");
                            return;
                        }
                        if (Convert.ToDouble(label_stillPay.Text) == 0)
                        {
                            NewMessageDialog.showDialog("提示消息", "金额已满足!");
                            return;
                        }
                        // personFunction receives the button by ref, so it may replace pmBtn. The
                        // handler does nothing more with it after the call.
                        personFunction(ref pmBtn);
                    }
                    else
                    {
                        NewMessageDialog.showDialog("提示信息", "暂不支持电子券退款!");
                        return;
                    }
                }
                else if (pmBtn.paymentMethodTypeId.Contains("PLATFORM"))
                {
                    // The list is cleared, not appended to. A platform method therefore replaces
                    // every earlier entry with one item whose index is 1 and whose maxAmount is
                    // the paid total read from label_paid.
                    payList.Clear();
                    PayItem pay = new PayItem();
                    pay.payItemIndex = 1;
                    // Each payment gets a fresh ID from SetUpUUID and is stored as already
                    // received.
                    pay.paymentId = SetUpUUID.getPaymentUUID();
                    pay.payMethod = pmBtn.Text;
                    pay.maxAmount = Convert.ToDecimal(label_paid.Text);
                    pay.payMethodTypeId = pmBtn.paymentMethodTypeId;
                    pay.statusId = "PMNT_RECEIVED";
                    // Formatting to whole seconds and parsing back drops the fractional seconds of
                    // DateTime.Now, so 10:15:30.742 is stored as 10:15:30.
                    pay.createdStamp = Convert.ToDateTime(DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss"));
                    payList.Add(pay);
                    // Reassigning DataSource and calling RefreshDataSource makes the grid show the
                    // new one-entry list.
                    this.gridControl1.DataSource = payList;
                    this.gridControl1.RefreshDataSource();
                }
                else if (pmBtn.Text != "" && Convert.ToDouble(label_stillPay.Text) != 0)
                {
                    PayMethod pm = new PayMethod();
                    if (pmBtn.paymentMethodTypeId == "PRE_CARD")
                    {
                        pm.panel2.Visible = true;
                        pm.label4.Text = pmBtn.Text;
                        pm.payMethodTypeId = pmBtn.paymentMethodTypeId;
                        pm.label9.Text = pmBtn.mnemonicCode;
                        // A set payType (a return) pre-fills the card from the order's stored
                        // PRE_CARD payments. Both fields are locked, so the operator cannot change
                        // the card or the amount.
                        if (!string.IsNullOrEmpty(payType))
                        {
                            pm.textEdit_cardId.Enabled = false;
                            pm.textEdit_stillPay.Enabled = false;

                            DataTable dt = null;
                            // queryPayMoneyByMethodType fills the DataTable through the ref
                            // parameter with the order's payments of one method, keyed by
                            // serialNum. rbm reports the outcome in its flag.
                            ReturnBaseModel rbm = DbBLL.queryPayMoneyByMethodType(serialNum, "PRE_CARD", ref dt);
                            // A missing result, an F flag or no rows means the order never paid by
                            // this method, and the click ends after the message.
                            if (rbm == null || rbm.flag == "F" || dt.Rows.Count == 0)
                            {
                                NewMessageDialog.showDialog("提示信息", default(NewMessageDialog.MessageDialogStyle), "该订单没有使用此支付方式！");
                                NewMessageDialog.showDialog("提示信息", default(NewMessageDialog.MessageDialogStyle), "该订单没有使用此支付方式！");
                                return;
                            }
                            foreach (DataRow item in dt.Rows)
                            {
                                // Rows whose EXT_PAYMENT_ID is already in payList are skipped, so
                                // repeated clicks walk through the order's prepaid cards one at a
                                // time. The first unused row is loaded and the loop breaks. If
                                // every row is already in payList, the fields stay empty.
                                if ((payList.Where(w => w.extPaymentId == item["EXT_PAYMENT_ID"].ToString())).ToList().Count > 0)
                                {
                                    continue;
                                }
                                // The refundable amount is MAX_AMOUNT minus RETURN_AMOUNT. A card
                                // that paid 100.00 and already had 30.00 returned offers 70.00,
                                // and the same value goes to precardReturnAmount.
                                pm.textEdit_stillPay.Text = (Convert.ToDecimal(item["MAX_AMOUNT"].ToString()) - Convert.ToDecimal(item["RETURN_AMOUNT"])).ToString();
                                pm.textEdit_cardId.Text = item["EXT_PAYMENT_ID"].ToString();
                                pm.precardReturnAmount = Convert.ToDecimal(item["MAX_AMOUNT"].ToString())
                                    - Convert.ToDecimal(item["RETURN_AMOUNT"]);
                                // PAY_NOTE and the form's orderId are handed over with the card,
                                // so the PayMethod instance has the row's note and the order
                                // reference.
                                pm.yckCuLeft = item["PAY_NOTE"].ToString();
                                pm.orderId = this.orderId;

                                break;
                            }

                        }
                        else
                        {
                            // For a sale, the whole remaining amount is offered and the card field
                            // receives the cursor.
                            pm.textEdit_stillPay.Text = pm.stillPay = label_stillPay.Text;
                            pm.textEdit_cardId.Select();
                        }
                    }
                    else if (pmBtn.paymentMethodTypeId == "CRM_PAYCODE")
                    {
                        pm.panel2.Visible = true;
                        pm.label4.Text = pmBtn.Text;
                        pm.payMethodTypeId = pmBtn.paymentMethodTypeId;
                        // Unlike PRE_CARD, a return here leaves both fields editable and simply
                        // offers the remaining amount. No stored payment is looked up.
                        if (!string.IsNullOrEmpty(payType))
                        {
                            pm.textEdit_stillPay.Enabled = true;
                            pm.textEdit_stillPay.Text = pm.stillPay = label_stillPay.Text;
                            pm.textEdit_cardId.Enabled = true;
                        }
                        else
                        {
                            pm.textEdit_stillPay.Text = pm.stillPay = label_stillPay.Text;
                            pm.textEdit_cardId.Select();
                        }
                        pm.label9.Text = pmBtn.mnemonicCode;
                    }
                    else if (pmBtn.paymentMethodTypeId == "PREFERENT_PAY")
                    {
                        pm.labelText_payMethod.Text = pmBtn.Text;
                        pm.labelText_stillPay.Text = pm.stillPay = label_stillPay.Text;
                        pm.payMethodTypeId = pmBtn.paymentMethodTypeId;
                        //优惠券 代金券
                        string stillPay = pm.labelText_stillPay.Text;
                        decimal tempValue;
                        if (decimal.TryParse(stillPay, out tempValue))
                        {
                            // The split needs a decimal point in label_stillPay. Text without one
                            // makes index 1 throw, and the click ends in the catch. overStillPay
                            // is the fractional part, so 12.37 gives 0.37.
                            string[] tempStillPays = label_stillPay.Text.Split('.');
                            decimal overStillPay = Convert.ToDecimal("0." + tempStillPays[1]);
                            // This is a string comparison. 12.00 gives 0.00 and is refused, so an
                            // amount with no cents never gets this discount.
                            if (overStillPay.ToString() == "0.00")
                            {
                                NewMessageDialog.showDialog("提示信息", "不满足优惠条件！");
                                return;
                            }
                            // With two decimals, the last digit of the fractional text becomes
                            // hundredths. For example, 0.37 gives 0.07 as discountAmount, and
                            // showAmount is 0.30.
                            decimal discountAmount = Convert.ToDecimal("0.0" + overStillPay.ToString().Substring(overStillPay.ToString().Length - 1, 1));//需要抹掉的金额
                            decimal showAmount = overStillPay - discountAmount;//页面需要显示的金额.

                            // Below 0.30 the whole fraction is offered and stays editable, so
                            // 12.25 offers 0.25.
                            if (overStillPay < 0.3M)
                            {
                                pm.textBox_payAmount.Text = overStillPay.ToString();
                                pm.textBox_payAmount.Enabled = true;
                            }
                            else if (overStillPay == 0.3M || overStillPay == 0.4M || overStillPay == 0.5M || overStillPay == 0.8M || overStillPay == 0.9M)
                            {
                                // A fraction of exactly 0.30, 0.40, 0.50, 0.80 or 0.90 gets
                                // nothing off and a locked 0.00. Decimal equality ignores trailing
                                // zeros, so 0.30M matches 0.3M.
                                pm.textBox_payAmount.Enabled = false;
                                pm.textBox_payAmount.Text = "0.00";
                            }
                            else if (overStillPay > 0.3M)
                            {
                                // Between 0.60 and 0.79 the tenths are handled on their own. A
                                // showAmount of 0.60 yields 0.10 plus the last digit, and 0.70
                                // yields 0.20 plus it. For example, 0.67 gives 0.60 - 0.50 + 0.07
                                // = 0.17, and 0.74 gives 0.24. The result stays editable.
                                if (overStillPay >= 0.6M && overStillPay <= 0.79M)
                                {
                                    // pay keeps 0.0 unless showAmount is 0.6 or 0.7, the only two
                                    // values a two-decimal fraction in this range produces.
                                    decimal pay = 0.0M;
                                    if (showAmount == 0.6M)
                                    {
                                        pay = showAmount - (showAmount - 0.1M) + discountAmount;
                                    }
                                    else if (showAmount == 0.7M)
                                    {
                                        pay = showAmount - (showAmount - 0.2M) + discountAmount;
                                    }
                                    pm.textBox_payAmount.Enabled = true;
                                    pm.textBox_payAmount.Text = pay.ToString();
                                }
                                else
                                {
                                    // Other fractions above 0.30, such as 0.37, 0.56 or 0.95,
                                    // offer only the last cent digit, locked. For example, 0.95
                                    // gives 0.05.
                                    pm.textBox_payAmount.Enabled = false;
                                    pm.textBox_payAmount.Text = discountAmount.ToString();
                                }
                            }
                            else
                            {
                                //理论上不会执行这条语句
                                pm.textBox_payAmount.Enabled = false;
                                pm.textBox_payAmount.Text = "0.00";
                            }
                        }
                        else
                        {
                            // A remaining amount that does not parse as a decimal offers 0.00 and
                            // skips the write-off rules.
                            pm.textBox_payAmount.Text = "0.00";
                        }
                        // incomeRule 2 only swaps the amount caption for a discount-amount
                        // caption. The amount logic above is unchanged.
                        if (pmBtn.incomeRule == "2")
                        {
                            pm.label_payAmount.Text = "优惠金额：";
                        }
                        pm.label9.Text = pmBtn.mnemonicCode;

                    }
                    else if (pmBtn.paymentMethodTypeId == "XPJQ_PAY") {
                        pm.labelText_payMethod.Text = pmBtn.Text;
                        pm.labelText_stillPay.Text = pm.stillPay = label_stillPay.Text;
                        pm.payMethodTypeId = pmBtn.paymentMethodTypeId;
                        // preferentialRange is nullable. A null range is written back on the
                        // button as 0, so later clicks on the same button also see 0.
                        if (pmBtn.preferentialRange == null)
                        {
                            pmBtn.preferentialRange = 0M;
                        }
                        // The offered amount is the smaller of the button's range and what is
                        // still owed. A 50.00 range with 30.00 owed offers 30.00, while a 20.00
                        // range offers 20.00. A 0 range offers 0.
                        if (pmBtn.preferentialRange > Convert.ToDecimal(this.label_stillPay.Text))
                        {
                            pm.textBox_payAmount.Text = this.label_stillPay.Text;
                            pm.preferentialRange = Convert.ToDecimal(this.label_stillPay.Text);
                        }
                        else
                        {
                            pm.textBox_payAmount.Text = pmBtn.preferentialRange.ToString();
                            pm.preferentialRange = pmBtn.preferentialRange;
                        }

                        if (pmBtn.incomeRule == "2")
                        {
                            pm.label_payAmount.Text = "优惠金额：";
                        }
                        pm.label9.Text = pmBtn.mnemonicCode;
                    }
                    else if (pmBtn.paymentMethodTypeId == "MOBILEPAYMENTS")
                    {
                         // A MOBILEPAYMENTS entry already present in payItemListMethod refuses the
                         // click, allowing one mobile payment per order. For a sale, the sale
                         // items from res also go to the PayMethod instance.
                         if (payItemListMethod.Contains("MOBILEPAYMENTS"))
                        {
                            NewMessageDialog.showDialog("提示信息", "同一笔订单只能使用一次移动支付!");
                            return;
                        }
                        pm.labelText_payMethod.Text = pmBtn.Text;
                        pm.labelText_stillPay.Text = pm.stillPay = label_stillPay.Text;
                        pm.textBox_payAmount.Text = pm.labelText_stillPay.Text;
                        pm.payMethodTypeId = pmBtn.paymentMethodTypeId;     
                        if (string.IsNullOrEmpty(payType))
                        {
                            pm.itemList = ((OutRes)res).saleItemsOut;
                        }                 
                        if (pmBtn.incomeRule == "2")
                        {
                            pm.label_payAmount.Text = "优惠金额：";
                        }
                        pm.label9.Text = pmBtn.mnemonicCode;

                    }
                    else if (pmBtn.paymentMethodTypeId == "CRMMEMBERPAYMENTS")
                    {
                        //会员储值付
                        if (payType == null)
                        {
                            // Only a null payType counts as a sale here. An empty string takes the
                            // return branch and is refused, unlike the IsNullOrEmpty tests used
                            // for PRE_CARD and MOBILEPAYMENTS. A second stored-value payment in
                            // one order is refused.
                            if (payItemListMethod.Contains("CRMMEMBERPAYMENTS"))
                            {
                                NewMessageDialog.showDialog("提示信息", "同一笔订单只能使用一次会员支付!");
                                return;
                            }

                            pm.labelText_payMethod.Text = pmBtn.Text;
                            pm.labelText_stillPay.Text = pm.stillPay = label_stillPay.Text;
                            pm.textBox_payAmount.Text = pm.labelText_stillPay.Text;
                            pm.payMethodTypeId = pmBtn.paymentMethodTypeId;
                            // phoneCrm is passed as partyId. This is the only branch of the first
                            // chain that sets it.
                            pm.partyId = phoneCrm;
                            pm.label9.Text = pmBtn.mnemonicCode;
                            if (pmBtn.incomeRule == "2")
                            {
                                pm.label_payAmount.Text = "优惠金额：";
                            }
                        }
                        else
                        {
                            NewMessageDialog.showDialog("提示信息", "暂不支持会员储值付退款!");
                            return;
                        }

                    }
                    else
                    {
                        // Every other type gets the generic setup: the full remaining amount is
                        // offered, and otherName is copied over, which only this branch does.
                        pm.labelText_payMethod.Text = pmBtn.Text;
                        pm.otherName = pmBtn.otherName;
                        pm.labelText_stillPay.Text = pm.stillPay = label_stillPay.Text;
                        pm.textBox_payAmount.Text = pm.labelText_stillPay.Text;
                        pm.payMethodTypeId = pmBtn.paymentMethodTypeId;
                        pm.label9.Text = pmBtn.mnemonicCode;
                        if (pmBtn.incomeRule == "2")
                        {
                            pm.label_payAmount.Text = "优惠金额：";
                        }
                    }
                    // This return check sits outside the dispatch chain below. It compares payType
                    // with the exact return text, so other non-null payType values still pass.
                    if (pmBtn.paymentMethodTypeId == "HDYH_PAY")
                    {
                        if (payType == "退 货")
                        {
                            NewMessageDialog.showDialog("提示信息", "暂不支持活动优惠券退款!");
                            return;
                        }
                    }
                    // isChange A is tested before any type ID, so such a button opens CouponNumber
                    // whatever method it carries. An empty mark refuses the click. Otherwise the
                    // mark and the PayMethod instance are handed to the dialog.
                    if (pmBtn.isChange == "A")
                    {
                        //判断代金券的金额
                        if (pmBtn.mark == "")
                        {
                            NewMessageDialog.showDialog("提示信息", "优惠券金额不能为空!");
                            return;
                        }
                        CouponNumber cn = new CouponNumber(this, pm, pmBtn.mark, "A");
                        cn.textEdit_couponNum.Select();
                        cn.ShowDialog();
                    }
                    else if (pmBtn.paymentMethodTypeId == "ZXJH_PAY") //机会
                    {
                        // ZXJH_PAY has no payType test, so it runs for returns as well as sales.
                        string promoIdStr = "";
                        var payss = payList.Where(w => w.payMethodTypeId == "CRMQUAN_PAY_YY" || w.payMethodTypeId== "CRMQUAN_PAY"||w.payMethodTypeId== "DYLK_PAY" || w.payMethodTypeId== "ALIPAY_PAY" ||w.payMethodTypeId== "MEITUAN_PAY").ToList();
                        // The amount check and promotion guard match the coupon branches above.
                        if (Convert.ToDouble(label_stillPay.Text) == 0)
                        {
                            NewMessageDialog.showDialog("提示消息", "金额已满足!");
                            return;
                        }
                        foreach (SaleItem sl in ((OutRes)res).saleItemsOut)
                        {
                            if (!String.IsNullOrEmpty(sl.promoPlanId))
                            {
                                this.promoList.Add(sl.promoPlanId);
                                promoIdStr = sl.promoPlanId; //记录促销活动ID
                            }
                        }
                        var itemPromoList = ((OutRes)res).saleItemsOut.Where(w => !string.IsNullOrEmpty(w.promoPlanId) && w.promoPlanId != "noPromo" ).ToList();
                        if (!string.IsNullOrEmpty(orderPromoId))
                        {
                            this.promoList.Add(orderPromoId); //记录全单促销活动ID
                        }

                        if (!string.IsNullOrEmpty(orderPromoId))
                        {
                            NewMessageDialog.showDialog("提示信息", "已存在线下促销活动，不可重复使用!");
                            return;
                        }
                        if (promoList.Count > 0 && itemPromoList.Count > 0)
                        {
                            NewMessageDialog.showDialog("提示信息", "已存在线下促销活动，不可重复使用!");
                            return;
                        }
                        // JHCheckCouponCode receives this form, the PayMethod instance, the
                        // partyId field and res's sale items.
                        JHCheckCouponCode check = new JHCheckCouponCode(this, pm, partyId, ((OutRes)res).saleItemsOut);
                        check.textEdit_couponCode.Focus();
                        check.ShowDialog();
                    }
                    else if (pmBtn.paymentMethodTypeId == "DYLK_PAY")
                    {
                        string promoIdStr = "";
                        // For a sale, the promotion guard runs and CheckCouponCode receives the
                        // sale items. For a return, the order's stored DYLK_PAY records are
                        // required.
                        if (payType == null)
                        {
                            foreach (SaleItem sl in ((OutRes)res).saleItemsOut)
                            {
                                if (!String.IsNullOrEmpty(sl.promoPlanId))
                                {
                                    this.promoList.Add(sl.promoPlanId);
                                    promoIdStr = sl.promoPlanId; //记录促销活动ID
                                }
                            }
                            var itemPromoList = ((OutRes)res).saleItemsOut.Where(w => !string.IsNullOrEmpty(w.promoPlanId) && w.promoPlanId != "noPromo" ).ToList();
                            if (!string.IsNullOrEmpty(orderPromoId))
                            {
                                this.promoList.Add(orderPromoId); //记录全单促销活动ID
                            }

                            if (!string.IsNullOrEmpty(orderPromoId))
                            {
                                NewMessageDialog.showDialog("提示信息", "已存在线下促销活动，不可重复使用!");
                                return;
                            }
                            if (promoList.Count > 0 && itemPromoList.Count > 0)
                            {
                                NewMessageDialog.showDialog("提示信息", "已存在线下促销活动，不可重复使用!");
                                return;
                            }

                            CheckCouponCode check = new CheckCouponCode(this, pm, ((OutRes)res).saleItemsOut);
                            // A null or empty mnemonicCode falls back to a prompt built from the
                            // button caption. label_pay reads the same either way.
                            if (pmBtn.mnemonicCode == null || pmBtn.mnemonicCode == "")
                            {
                                check.label_pay.Text = pmBtn.Text + "<->请扫码";
                                check.label2.Text = "请扫描" + pmBtn.Text;
                            }
                            else
                            {
                                check.label_pay.Text = pmBtn.Text + "<->请扫码";
                                check.label2.Text = pmBtn.mnemonicCode;
                            }
                            check.textEdit_couponCode.Focus();
                            check.ShowDialog();
                        }
                        else
                        {
                            DataTable dt = null;
                            ReturnBaseModel rbm = DbBLL.queryPayMoneyByMethodType(serialNum, "DYLK_PAY", ref dt);
                            // The flag must be exactly S here, so any other flag value refuses the
                            // return, as do a missing result or an empty table.
                            if (rbm == null || rbm.flag != "S" || dt.Rows.Count == 0)
                            {
                                NewMessageDialog.showDialog("提示信息", default(NewMessageDialog.MessageDialogStyle), "该订单没有使用此支付方式！");
                                return;
                            }
                            if (rbm != null && rbm.flag == "S" && dt.Rows.Count > 0)
                            {
                                // This constructor takes no sale items, unlike the sale path.
                                CheckCouponCode check = new CheckCouponCode(this, pm);
                                if (pmBtn.mnemonicCode == null || pmBtn.mnemonicCode == "")
                                {
                                    check.label_pay.Text = pmBtn.Text + "<->请扫码";
                                    check.label2.Text = "请扫描" + pmBtn.Text;
                                }
                                else
                                {
                                    check.label_pay.Text = pmBtn.Text + "<->请扫码";
                                    check.label2.Text = pmBtn.mnemonicCode;
                                }
                                // The first stored row's EXT_PAYMENT_ID is placed in the code
                                // field, which is disabled, so the return uses the recorded code
                                // instead of a new scan.
                                check.textEdit_couponCode.Enabled = false;
                                check.textEdit_couponCode.Text = dt.Rows[0]["EXT_PAYMENT_ID"].ToString();
                                check.ShowDialog();
                            }
                        }
                    }
                    else if (pmBtn.paymentMethodTypeId == "ALIPAY_PAY")
                    {
                        string promoIdStr = "";
                        // Sales follow the same promotion guard and CheckCouponCode setup as
                        // DYLK_PAY. Returns need stored ALIPAY_PAY records with flag S.
                        if (payType == null)
                        {
                            foreach (SaleItem sl in ((OutRes)res).saleItemsOut)
                            {
                                if (!String.IsNullOrEmpty(sl.promoPlanId))
                                {
                                    this.promoList.Add(sl.promoPlanId);
                                    promoIdStr = sl.promoPlanId; //记录促销活动ID
                                }
                            }
                            var itemPromoList = ((OutRes)res).saleItemsOut.Where(w => !string.IsNullOrEmpty(w.promoPlanId) && w.promoPlanId != "noPromo" ).ToList();
                            if (!string.IsNullOrEmpty(orderPromoId))
                            {
                                this.promoList.Add(orderPromoId); //记录全单促销活动ID
                            }

                            if (!string.IsNullOrEmpty(orderPromoId))
                            {
                                NewMessageDialog.showDialog("提示信息", "已存在线下促销活动，不可重复使用!");
                                return;
                            }
                            if (promoList.Count > 0 && itemPromoList.Count > 0)
                            {
                                NewMessageDialog.showDialog("提示信息", "已存在线下促销活动，不可重复使用!");
                                return;
                            }
                            CheckCouponCode check = new CheckCouponCode(this, pm, ((OutRes)res).saleItemsOut);
                            if (pmBtn.mnemonicCode == null || pmBtn.mnemonicCode == "")
                            {
                                check.label_pay.Text = pmBtn.Text + "<->请扫码";
                                check.label2.Text = "请扫描" + pmBtn.Text;
                            }
                            else
                            {
                                check.label_pay.Text = pmBtn.Text + "<->请扫码";
                                check.label2.Text = pmBtn.mnemonicCode;
                            }
                            check.textEdit_couponCode.Focus();
                            check.ShowDialog();
                        }
                        else
                        {
                            DataTable dt = null;
                            ReturnBaseModel rbm = DbBLL.queryPayMoneyByMethodType(serialNum, "ALIPAY_PAY", ref dt);
                            if (rbm == null || rbm.flag != "S" || dt.Rows.Count == 0)
                            {
                                NewMessageDialog.showDialog("提示信息", default(NewMessageDialog.MessageDialogStyle), "该订单没有使用此支付方式！");
                                return;
                            }
                            if (rbm != null && rbm.flag == "S" && dt.Rows.Count > 0)
                            {
                                string extPaymentId = "";
                                // The loop overwrites extPaymentId on every row, so when the order
                                // has several stored rows, the last one's EXT_PAYMENT_ID is used.
                                for (int i = 0; i < dt.Rows.Count; i++)
                                {
                                    extPaymentId = dt.Rows[i]["EXT_PAYMENT_ID"].ToString(); //以前的功能是通过支付宝支付时支付中心返回的新的支付id  
                                }
                                // The ID and the method type go to CheckCouponCode through its
                                // constructor, not through the code field, which is left disabled.
                                CheckCouponCode check = new CheckCouponCode(this, pm, extPaymentId, "ALIPAY_PAY");
                                if (pmBtn.mnemonicCode == null || pmBtn.mnemonicCode == "")
                                {
                                    check.label_pay.Text = pmBtn.Text + "<->请扫码";
                                    check.label2.Text = "请扫描" + pmBtn.Text;
                                }
                                else
                                {
                                    check.label_pay.Text = pmBtn.Text + "<->请扫码";
                                    check.label2.Text = pmBtn.mnemonicCode;
                                }
                                check.textEdit_couponCode.Enabled = false;
                                check.textEdit_couponCode.Focus();
                                check.ShowDialog();
                            }
                        }
                    }
                    else if (pmBtn.paymentMethodTypeId == "MEITUAN_PAY")
                    {
                        string promoIdStr = "";
                        // Sales get the same guard and code dialog as the branches above. Returns
                        // are refused with a message.
                        if (payType == null)
                        {
                            foreach (SaleItem sl in ((OutRes)res).saleItemsOut)
                            {
                                if (!String.IsNullOrEmpty(sl.promoPlanId))
                                {
                                    this.promoList.Add(sl.promoPlanId);
                                    promoIdStr = sl.promoPlanId; //记录促销活动ID
                                }
                            }
                            var itemPromoList = ((OutRes)res).saleItemsOut.Where(w => !string.IsNullOrEmpty(w.promoPlanId) && w.promoPlanId != "noPromo" ).ToList();
                            if (!string.IsNullOrEmpty(orderPromoId))
                            {
                                this.promoList.Add(orderPromoId); //记录全单促销活动ID
                            }

                            if (!string.IsNullOrEmpty(orderPromoId))
                            {
                                NewMessageDialog.showDialog("提示信息", "已存在线下促销活动，不可重复使用!");
                                return;
                            }
                            if (promoList.Count > 0 && itemPromoList.Count > 0)
                            {
                                NewMessageDialog.showDialog("提示信息", "已存在线下促销活动，不可重复使用!");
                                return;
                            }
                            CheckCouponCode check = new CheckCouponCode(this, pm, ((OutRes)res).saleItemsOut);
                            if (pmBtn.mnemonicCode == null || pmBtn.mnemonicCode == "")
                            {
                                check.label_pay.Text = pmBtn.Text + "<->请扫码";
                                check.label2.Text = "请扫描" + pmBtn.Text;
                            }
                            else
                            {
                                check.label_pay.Text = pmBtn.Text + "<->请扫码";
                                check.label2.Text = pmBtn.mnemonicCode;
                            }
                            check.textEdit_couponCode.Focus();
                            check.ShowDialog();
                        }
                        else
                        {
                            NewMessageDialog.showDialog("提示信息", "暂不支持美团券退款!");
                            return;
                        }
                    }
                    else if (pmBtn.paymentMethodTypeId == "MIYA_COUPON_PAY")
                    {
                        // MiyaCoupon opens only when payType is null or empty. During a return the
                        // click ends with no message.
                        if (string.IsNullOrEmpty(payType))
                        {
                            MiyaCoupon miyaCoupon = new MiyaCoupon(this, pm);
                            miyaCoupon.textBox_payCode.Focus();
                            miyaCoupon.ShowDialog();
                        }
                    }
                    else if (pmBtn.paymentMethodTypeId == "MEITUAN_TUANGOU")
                    {
                        // A sale opens the PayMethod instance modally, with this form as owner. A
                        // return opens it only if the order has stored MEITUAN_TUANGOU payments
                        // with flag S and at least one row.
                        if (payType == null)
                        {
                            pm.ShowDialog(this);
                        }
                        else
                        {
                            DataTable dt = null;
                            ReturnBaseModel rbm = DbBLL.queryPayMoneyByMethodType(serialNum, "MEITUAN_TUANGOU", ref dt);
                            if (rbm != null && rbm.flag == "S" && dt.Rows.Count > 0)
                            {
                                pm.ShowDialog(this);
                            }
                            else
                            {
                                NewMessageDialog.showDialog("提示信息", default(NewMessageDialog.MessageDialogStyle), "该订单没有使用此支付方式！");
                                return;
                            }
                        }
                    }
                    else if (pmBtn.paymentMethodTypeId == "KB_COUPON")
                    {
                        string promoIdStr = "";
                        if (payType == null)
                        {
                            // A KB_COUPON entry already in payList blocks a second one in the same
                            // order.
                            List<PayItem> payss = payList.Where(w => w.payMethodTypeId == "KB_COUPON" || w.payMethodTypeId== "KB_COUPON").ToList();
                            if (payss != null && payss.Count > 0)
                            {
                                NewMessageDialog.showDialog("提示信息", "同笔订单只容许使用一次口碑单品券!");
                                return;
                            }
                            foreach (SaleItem sl in ((OutRes)res).saleItemsOut)
                            {
                                if (!String.IsNullOrEmpty(sl.promoPlanId))
                                {
                                    this.promoList.Add(sl.promoPlanId);
                                    promoIdStr = sl.promoPlanId; //记录促销活动ID
                                }
                            }
                            var itemPromoList = ((OutRes)res).saleItemsOut.Where(w => !string.IsNullOrEmpty(w.promoPlanId) && w.promoPlanId != "noPromo" ).ToList();
                            if (!string.IsNullOrEmpty(orderPromoId))
                            {
                                this.promoList.Add(orderPromoId); //记录全单促销活动ID
                            }

                            if (!string.IsNullOrEmpty(orderPromoId))
                            {
                                NewMessageDialog.showDialog("提示信息", "已存在线下促销活动，不可重复使用!");
                                return;
                            }
                            if (promoList.Count > 0 && itemPromoList.Count > 0)
                            {
                                NewMessageDialog.showDialog("提示信息", "已存在线下促销活动，不可重复使用!");
                                return;
                            }
                            // Here the amount check comes after the promotion guard, and no member
                            // verification is asked for, unlike CRMQUAN_PAY.
                            if (Convert.ToDouble(label_stillPay.Text) == 0)
                            {
                                NewMessageDialog.showDialog("提示消息", "金额已满足!");
                                return;
                            }
                            // personFunction receives the button by ref, as in the CRMQUAN_PAY
                            // branch.
                            personFunction(ref pmBtn);
                        }
                        else
                        {
                            NewMessageDialog.showDialog("提示信息", "暂不支持口碑券退款!");
                            return;
                        }
                    }
                    else if (pmBtn.paymentMethodTypeId == "CRMQUAN_PAY_YY") 
                    {
                        string promoIdStr = "";
                        if (payType == null)
                        {
                            // This branch shares the once-per-order coupon family and the
                            // promotion guard with CRMQUAN_PAY, but it has no isHy member check.
                            List<PayItem> payss = payList.Where(w => w.payMethodTypeId == "CRMQUAN_PAY_YY" || w.payMethodTypeId == "CRMQUAN_PAY").ToList();
                            if (Convert.ToDouble(label_stillPay.Text) == 0)
                            {
                                NewMessageDialog.showDialog("提示消息", "金额已满足!");
                                return;
                            }
                            if (payss != null && payss.Count > 0)
                            {
                                NewMessageDialog.showDialog("提示信息", "同笔订单只容许使用一次优惠券!");
                                return;
                            }
                            foreach (SaleItem sl in ((OutRes)res).saleItemsOut)
                            {
                                if (!String.IsNullOrEmpty(sl.promoPlanId))
                                {
                                    this.promoList.Add(sl.promoPlanId);
                                    promoIdStr = sl.promoPlanId; //记录促销活动ID
                                }
                            }
                            var itemPromoList = ((OutRes)res).saleItemsOut.Where(w => !string.IsNullOrEmpty(w.promoPlanId) && w.promoPlanId != "noPromo" ).ToList();
                            if (!string.IsNullOrEmpty(orderPromoId))
                            {
                                this.promoList.Add(orderPromoId); //记录全单促销活动ID
                            }

                            if (!string.IsNullOrEmpty(orderPromoId))
                            {
                                NewMessageDialog.showDialog("提示信息", "已存在线下促销活动，不可重复使用!");
                                return;
                            }
                            if (promoList.Count > 0 && itemPromoList.Count > 0)
                            {
                                NewMessageDialog.showDialog("提示信息", "已存在线下促销活动，不可重复使用!");
                                return;
                            }
                            personFunction(ref pmBtn);
                        }
                        else
                        {
                            NewMessageDialog.showDialog("提示信息", "暂不支持异业券退款!");
                            return;
                        }
                    }
                    else if (pmBtn.paymentMethodTypeId == "MEITUAN_DD_PAY")
                    {
                        string promoIdStr = "";
                        // A sale passes the promotion guard and then opens the PayMethod instance
                        // itself rather than a code dialog. A return needs stored MEITUAN_DD_PAY
                        // records with flag S.
                        if (payType == null)
                        {
                            foreach (SaleItem sl in ((OutRes)res).saleItemsOut)
                            {
                                if (!String.IsNullOrEmpty(sl.promoPlanId))
                                {
                                    this.promoList.Add(sl.promoPlanId);
                                    promoIdStr = sl.promoPlanId; //记录促销活动ID
                                }
                            }
                            var itemPromoList = ((OutRes)res).saleItemsOut.Where(w => !string.IsNullOrEmpty(w.promoPlanId) && w.promoPlanId != "noPromo" ).ToList();
                            if (!string.IsNullOrEmpty(orderPromoId))
                            {
                                this.promoList.Add(orderPromoId); //记录全单促销活动ID
                            }

                            if (!string.IsNullOrEmpty(orderPromoId))
                            {
                                NewMessageDialog.showDialog("提示信息", "已存在线下促销活动，不可重复使用!");
                                return;
                            }
                            if (promoList.Count > 0 && itemPromoList.Count > 0)
                            {
                                NewMessageDialog.showDialog("提示信息", "已存在线下促销活动，不可重复使用!");
                                return;
                            }
                            pm.ShowDialog(this);
                        }
                        else
                        {
                            DataTable dt = null;
                            ReturnBaseModel rbm = DbBLL.queryPayMoneyByMethodType(serialNum, "MEITUAN_DD_PAY", ref dt);
                            if (rbm != null && rbm.flag == "S" && dt.Rows.Count > 0)
                            {
                                pm.ShowDialog(this);
                            }
                            else
                            {
                                NewMessageDialog.showDialog("提示信息", default(NewMessageDialog.MessageDialogStyle), "该订单没有使用此支付方式！");
                                return;
                            }
                        }
                    }
                    else
                    {
                        // For any method not named above, a sale opens the PayMethod instance
                        // directly.
                        if (payType == null)
                        {
                            pm.ShowDialog(this);
                        }
                        else
                        {
                            
                            DataTable dt = null;
                            // The query runs on every return, CASH included. CASH ignores its
                            // result, so cash is offered even when the order had no stored cash
                            // payment. Every other method needs a stored record with flag S and at
                            // least one row.
                            ReturnBaseModel rbm = DbBLL.queryPayMoneyByMethodType(serialNum, pmBtn.paymentMethodTypeId, ref dt);
                            if (pmBtn.paymentMethodTypeId == "CASH")
                            {
                                pm.ShowDialog(this);
                            }
                            else
                            {
                                if (rbm != null && rbm.flag == "S" && dt.Rows.Count > 0)
                                {
                                    pm.ShowDialog(this);
                                }
                                else
                                {
                                    NewMessageDialog.showDialog("提示信息", default(NewMessageDialog.MessageDialogStyle), "该订单没有使用此支付方式！");
                                    return;
                                }
                            }
                        }
                    }
                }
                else if (Convert.ToDouble(label_stillPay.Text) == 0)
                {
                    // Empty captions were handled by the first branch, so this is reached when
                    // label_stillPay reads 0 and a method needing an amount was clicked.
                    NewMessageDialog.showDialog("提示信息", default(NewMessageDialog.MessageDialogStyle), "金额已满足!");
                }

            }
            catch (Exception ex)
            {
                // The log line holds the outer exception's message and the inner exception's text,
                // so the outer stack trace is not included.
                logger.Error("Pay btn_Click:" + ex.Message + "获取导致当前异常的示例：" + ex.InnerException);
                // The operator sees a generic message asking to contact an administrator. The two
                // lines below set TipsDialog.second to 3 and enable timer1 on the static dialog
                // instance.
                TipsDialog.show("提示信息", "支付方式按钮点击事件异常，请联系管理员处理！");
                TipsDialog.second = 3;
                TipsDialog.dialog.timer1.Enabled = true; 
            }

        }
    }
}
