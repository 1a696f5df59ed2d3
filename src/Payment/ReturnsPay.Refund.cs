/*
 * Handles the refund button in the grid of the original order's refundable payment methods on the
 * returns form, turning the selected row into a refund entry. It reads the selected gridView2 row
 * and caps the amount at the smaller of that row's returnAmount and the amount still to refund in
 * label_stillPay. It then branches on paymentMethodTypeId. Some branches open a child dialog
 * (PayMethod, CouponNumber or CheckCouponCode) to finish the entry; others query the original
 * order's payment records through DbBLL, check limits and append a PayItem to payList themselves.
 * All branches share form state: payList and payItemListMethod back gridControl1, returnPayList
 * backs gridControl2, and label_paid, label_stillPay, label1_change and the total in label4 hold
 * the running amounts.
 */
using DevExpress.XtraGrid.Columns;
using DevExpress.XtraGrid.Views.Base;
using NLog;
using PosCommons;
using PosCommons.Calculate;
using PosCommons.Collector;
using PosCommons.DateUtil;
using PosCommons.Gateway;
using PosCommons.Gateway.Request;
using PosCommons.Gateway.Response;
using PosCommons.Model;
using PosCommons.Model.ProductModel;
using PosCommons.Moudule;
using PosCommons.SiteHelper;
using PosCommons.UI;
using PosCommons.UUID;
using PosCommons.Util;
using System;
using System.Collections.Generic;
using System.Data;
using System.Linq;
using System.Windows.Forms;

namespace payment
{
public partial class ReturnsPay : BaseForm
{
/// <summary>
/// Runs only for the button captioned "退款" (refund). The outer try catches failures while reading
/// the selected row, such as having no selected row. The inner try covers every branch and logs the
/// exception plus its inner exception before showing a timed tip. Every branch either returns early
/// after a message or finishes by updating payList, the labels and both grids.
/// </summary>
private void repositoryItemButtonEdit2_ButtonClick(object sender, DevExpress.XtraEditors.Controls.ButtonPressedEventArgs e)
{
try
{
if (e.Button.Caption == "退款")
{
// Uses the first selected row handle only. With no selection, indexing the empty array throws, and
// the outer catch handles it.
int rows = gridView2.GetSelectedRows()[0];
// These four reads call ToString directly, so a null cell throws and ends in the outer catch. The
// branch choice uses the type id; the description is only display text, apart from the
// member-coupon check below.
string payMethodTypeId = this.gridView2.GetRowCellValue(rows, "paymentMethodTypeId").ToString();
string payMethod = this.gridView2.GetRowCellValue(rows, "description").ToString();
string maxAmount = this.gridView2.GetRowCellValue(rows, "maxAmount").ToString();
string returnAmount = this.gridView2.GetRowCellValue(rows, "returnAmount").ToString();
// The following reads use "as string", so a missing or non-string cell gives null instead of
// throwing.
string otherName = this.gridView2.GetRowCellValue(rows, "otherName") as string;
string mnemonicCode = this.gridView2.GetRowCellValue(rows, "mnemonicCode") as string;
string mark = this.gridView2.GetRowCellValue(rows, "mark") as string;
object preferentialRange = this.gridView2.GetRowCellValue(rows, "preferentialRange");
string incomeRule = this.gridView2.GetRowCellValue(rows, "incomeRule") as string;
string isChange = this.gridView2.GetRowCellValue(rows, "isChange") as string;
// extPaymentId identifies the specific original payment. Later branches use it to remove exactly
// this row from returnPayList and to tag or prefill the refund entry.
string extPaymentId = this.gridView2.GetRowCellValue(rows, "extPaymentId") as string;
string sysTransactionId = this.gridView2.GetRowCellValue(rows, "sysTransactionId") as string;
try
{
// label_stillPay holds what is still to be refunded. At zero the refund total is already met, so
// no entry is added. A non-numeric label throws here, and the inner catch handles it.
if (Convert.ToDouble(label_stillPay.Text) == 0)
{
NewMessageDialog.showDialog("提示信息", NewMessageDialog.MessageDialogStyle.Warning, "金额已满足!");
return;
}
// The PayMethod form is built for every branch, but only some show it. The CASH, DYLK_PAY and
// ALIPAY_PAY branches and the useCash calls hand it on, so its fields are filled in before the
// branch selection.
PayMethod payMethodFrm = new PayMethod(this);
payMethodFrm.payMethodTypeId = payMethodTypeId;
payMethodFrm.labelText_payMethod.Text = payMethod;
#region 设置退款金额
payMethodFrm.otherName = otherName;
string inputPayAmount = "";
// The entry amount is the smaller of the row's refundable amount and the amount still to refund.
// For example, returnAmount 80 with still-pay 50 gives 50. returnAmount 30 with still-pay 50 gives
// 30. Most branches record this inputPayAmount rather than reading the dialog's textbox.
if (Convert.ToDecimal(returnAmount) > Convert.ToDecimal(label_stillPay.Text))
{
payMethodFrm.labelText_stillPay.Text = payMethodFrm.stillPay = this.label_stillPay.Text;
inputPayAmount = this.label_stillPay.Text;
}
else
{
payMethodFrm.labelText_stillPay.Text = payMethodFrm.stillPay = returnAmount;
inputPayAmount = returnAmount;
}
// The dialog's amount box starts with the same capped value shown as its still-to-pay label.
payMethodFrm.textBox_payAmount.Text = payMethodFrm.labelText_stillPay.Text;
payMethodFrm.payMethodTypeId = payMethodTypeId;
payMethodFrm.label9.Text = mnemonicCode;
// Ids containing "_PLATFORM" go to getWaiMaiPayType before any branch is chosen. This puts its
// call ahead of the comparison with waimaiTypeStr further down.
if (payMethodTypeId.Contains("_PLATFORM"))
{
//判断当前订单类型
getWaiMaiPayType(payMethodTypeId);
}
#endregion
#region 参数判断是否需要继续弹出其他选项
// This guard runs only after the zero check above has already returned, so label_stillPay is
// nonzero here. For that exact description, the handler therefore stops without adding anything.
if (payMethod == "会员优惠券" && Convert.ToDouble(label_stillPay.Text) != 0)
{
return;
}
// An empty id or description stops the handler. Clearing the local id has no effect outside this
// method.
if (payMethodTypeId == "" || payMethod == "")
{
payMethodTypeId = "";
return;
}
#endregion
// The isChange flag "A" takes priority over every type-id branch, so such a row always goes to the
// coupon-number dialog. The row's mark must not be an empty string.
if (isChange == "A")
{
if (mark == "")
{
NewMessageDialog.showDialog("提示信息", "优惠券金额不能为空!");
return;
}
// This overrides the cap set above, so the coupon dialog starts from the full amount still to
// refund rather than the row's returnAmount.
payMethodFrm.labelText_stillPay.Text = payMethodFrm.stillPay = this.label_stillPay.Text;
payMethodFrm.textBox_payAmount.Text = payMethodFrm.labelText_stillPay.Text;
// CouponNumber receives this form, the PayMethod form, the mark and the flag "A". ShowDialog
// blocks until it closes, and the entry, if any, is made by that dialog.
CouponNumber coupon = new CouponNumber(this, payMethodFrm, mark, "A");
coupon.textEdit_couponNum.Select();
coupon.ShowDialog();
}
else if (payMethodTypeId == this.waimaiTypeStr)
{
// Where never returns null, so only the counts matter. Together the two checks allow the takeaway
// refund only when payList holds no entry of any method. A non-takeaway entry trips the first
// check; an earlier takeaway entry trips the second.
List<PosCommons.Model.ProductModel.PayItem> queryListDH = payList.Where(w => w.payMethodTypeId != waimaiTypeStr).ToList();
List<PosCommons.Model.ProductModel.PayItem> queryListWM = payList.Where(w => w.payMethodTypeId == waimaiTypeStr).ToList();
if (queryListDH != null && queryListDH.Count > 0)
{
NewMessageDialog.showDialog("提示信息", "存在支付方式不允许使用外卖补单!");
return;
}
if (queryListWM != null && queryListWM.Count > 0)
{
NewMessageDialog.showDialog("提示信息", "外卖支付只能使用一次!");
return;
}
#region 第三方补打小票时选用外卖代码
// Stays null when the lookup fails or returns no rows. Convert.ToDateTime(null) then yields
// DateTime.MinValue for takeawayDate.
string takeawayDateText = null;
//先查询是否当前是哪个第三方的单子
var query = new PosCommons.Model.ReturnBaseModel();
DataTable dtPayMethod = null;
query = PosCommons.Database.BLL.DbBLL.queryTakeByMethodType(serialNum, payMethodTypeId, ref dtPayMethod);
if (query != null && query.flag == "S" && dtPayMethod.Rows.Count > 0)
{
// Each pass overwrites the text, so the TAKEAWAY_DATE of the last returned row is the one kept.
for (int i = 0; i < dtPayMethod.Rows.Count; i++)
{
takeawayDateText = dtPayMethod.Rows[i]["TAKEAWAY_DATE"].ToString();
}
}
#endregion
// This first value is replaced below. The takeaway entry sets label_paid to the entry amount
// itself instead of adding it to the previous paid total.
double paid = Convert.ToDouble(label_stillPay.Text);
double shouldAmount = Convert.ToDouble(this.label4.Text);
PosCommons.Model.ProductModel.PayItem sinPayItem = new PosCommons.Model.ProductModel.PayItem();
sinPayItem.payItemIndex = payList.Count + 1;
sinPayItem.paymentId = SetUpUUID.getPaymentUUID();
sinPayItem.payMethod = payMethod;
sinPayItem.shouldAmount = Convert.ToDecimal(shouldAmount);
// With still-pay 50 and returnAmount 80, the entry amount is 50. Below, label_paid shows "50.00"
// and still-pay and change become "0.00", so the takeaway entry always closes the remaining
// amount.
sinPayItem.maxAmount = Convert.ToDecimal(inputPayAmount);
sinPayItem.payMethodTypeId = payMethodTypeId;
// Takeaway, coupon-style and ordinary entries use "PMNT_RECEIVED". The mobile and pre-card
// branches use "PMNT_NOT_PAID".
sinPayItem.statusId = "PMNT_RECEIVED";
paid = Convert.ToDouble(inputPayAmount);
label_paid.Text = paid.ToString("F2");
label_stillPay.Text = "0.00";
label1_change.Text = "0.00";
takeawayDate = Convert.ToDateTime(takeawayDateText);
// Formatting the current time and parsing it back drops the sub-second part of the timestamp.
sinPayItem.createdStamp = Convert.ToDateTime(DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss"));
payList.Add(sinPayItem);
payItemListMethod.Add(sinPayItem.payMethodTypeId);
this.gridControl1.DataSource = payList;
this.gridControl1.RefreshDataSource();
// This removal matches on the type id alone, takes the first such row, and leaves payTypeIndex
// unchanged. Other branches renumber the remaining rows after removal.
PosCommons.Model.ProductModel.PayMethods pmdelete = returnPayList.Where(s => s.paymentMethodTypeId == payMethodTypeId).FirstOrDefault();
returnPayList.Remove(pmdelete);
gridControl2.RefreshDataSource();
gridControl2.DataSource = returnPayList;
}
else if (payMethodTypeId == "MOBILEPAYMENTS")
{
// The MOBILEPAYMENTS branch reads the PAYMENT table directly, doubling single quotes in the order
// number before putting it into the SQL text.
decimal canReturnMoney = 0;
// With an empty serialNum the query is skipped, and whether an entry is added depends on whatever
// the form field maxMoney already holds.
if (!string.IsNullOrEmpty(serialNum))
{
try
{
string querySql = "SELECT * FROM PAYMENT WHERE ORDER_ID = '" + serialNum.Replace("'", "''") + "' AND PAYMENT_METHOD_TYPE_ID = 'MOBILEPAYMENTS'";
DataTable sealTable = this.db.GetDataTable(querySql);
if (sealTable.Rows.Count > 0)
{
for (int i = 0; i < sealTable.Rows.Count; i++)
{
// Any row whose returned amount has reached its maximum aborts the branch, even if other rows
// still have a remainder.
if (Convert.ToDecimal(sealTable.Rows[i]["MAX_AMOUNT"]) <= Convert.ToDecimal(sealTable.Rows[i]["RETURN_AMOUNT"]))
{
NewMessageDialog.showDialog("提示信息", NewMessageDialog.MessageDialogStyle.Warning, "该单已完成移动支付部分的退款操作！");
return;
}
// Each row overwrites the remainder, maxMoney and paymentId, so the last row decides them. For
// MAX_AMOUNT 100 and RETURN_AMOUNT 30, the remainder is 70 and maxMoney is "100.00".
canReturnMoney = Convert.ToDecimal(sealTable.Rows[i]["MAX_AMOUNT"]) - Convert.ToDecimal(sealTable.Rows[i]["RETURN_AMOUNT"]);
maxMoney = Convert.ToDecimal(sealTable.Rows[i]["MAX_AMOUNT"]).ToString("F2");
paymentId = sealTable.Rows[i]["PAYMENT_ID"].ToString();
}
}
else
{
NewMessageDialog.showDialog("提示信息", NewMessageDialog.MessageDialogStyle.Warning, "该订单没有使用此支付方式！");
return;
}
}
catch (Exception ee)
{
// A query or conversion failure shows the raw exception message in a plain message box and stops
// the branch.
MessageBox.Show(ee.Message);
return;
}
}
if (!string.IsNullOrEmpty(maxMoney))
{
// The capped amount is added to the paid total already shown. For example, 20.00 paid plus 15
// gives 35.00. pay receives the new total and the label4 total, and it updates the remaining
// labels instead of the inline code used in other branches.
double paid = Convert.ToDouble(label_paid.Text);
double shouldAmount = Convert.ToDouble(this.label4.Text);
paid = paid + Convert.ToDouble(inputPayAmount);
label_paid.Text = paid.ToString("F2");
pay(paid, shouldAmount);
PosCommons.Model.ProductModel.PayItem sinPayItem = new PosCommons.Model.ProductModel.PayItem();
sinPayItem.payItemIndex = payList.Count + 1;
// The entry keeps the original PAYMENT_ID from the query instead of a new UUID, and it carries the
// row's extPaymentId.
sinPayItem.paymentId = paymentId;
sinPayItem.payMethod = payMethod;
sinPayItem.shouldAmount = Convert.ToDecimal(shouldAmount);
sinPayItem.maxAmount = Convert.ToDecimal(inputPayAmount);
sinPayItem.payMethodTypeId = payMethodTypeId;
sinPayItem.statusId = "PMNT_NOT_PAID";
sinPayItem.extPaymentId = extPaymentId;
sinPayItem.createdStamp = Convert.ToDateTime(DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss"));
// Mobile refunds are merged: if a MOBILEPAYMENTS entry already exists, its amount grows by the new
// one. Existing 20 plus new 15 gives 35, and no second row is added. Only the first matching entry
// is updated.
if (payItemListMethod.Contains("MOBILEPAYMENTS"))
{
foreach (PosCommons.Model.ProductModel.PayItem item in payList)
{
if (item.payMethodTypeId == "MOBILEPAYMENTS")
{
item.maxAmount += sinPayItem.maxAmount;
break;
}
}
}
else
{
payList.Add(sinPayItem);
payItemListMethod.Add(sinPayItem.payMethodTypeId);
}
this.gridControl1.RefreshDataSource();
this.gridControl1.DataSource = payList;
// The returnPayList row is removed by type and extPaymentId together, so other mobile payments of
// the same order stay listed. The loop then renumbers payTypeIndex from 1 in list order.
PosCommons.Model.ProductModel.PayMethods pmdelete = returnPayList.Where(s => s.paymentMethodTypeId == "MOBILEPAYMENTS" && s.extPaymentId == extPaymentId).FirstOrDefault();
returnPayList.Remove(pmdelete);
foreach (var item in returnPayList)
{
item.payTypeIndex = returnPayList.IndexOf(item) + 1;
}
gridControl2.RefreshDataSource();
gridControl2.DataSource = returnPayList;
}
}
else if (payMethodTypeId == "PRE_CARD")
{
string cardId = "";
string returnCardId = "";
decimal maxMony = 0;
string voucherCode = "";
//预存卡退款优化查询为原订单下的预存卡信息
System.Data.DataTable dtPRE_CARD = null;
// The PRE_CARD query result is accepted unless its flag is "F", while most other branches require
// "S". An empty table still falls to the not-used message.
PosCommons.Model.ReturnBaseModel query = PosCommons.Database.BLL.DbBLL.queryPayMoneyByMethodType(serialNum, "PRE_CARD", ref dtPRE_CARD);
if ((query != null && query.flag != "F" && dtPRE_CARD.Rows.Count > 0))
{
// The first card row whose EXT_PAYMENT_ID is not already in payList is chosen. Rows for cards
// already refunded in this session are skipped.
foreach (DataRow payItem in dtPRE_CARD.Rows)
{
var queryPayItems = payList.Where(w => w.extPaymentId == payItem["EXT_PAYMENT_ID"].ToString()).ToList();
if(queryPayItems.Count > 0)
{
continue;
}
// cardId holds the card's remaining refundable amount as text, not an id. For MAX_AMOUNT 200 and
// RETURN_AMOUNT 50, it is "150" and maxMony is 150.
cardId = (Convert.ToDecimal(payItem["MAX_AMOUNT"].ToString()) - Convert.ToDecimal(payItem["RETURN_AMOUNT"])).ToString();
returnCardId = payItem["EXT_PAYMENT_ID"].ToString();
maxMony = Convert.ToDecimal(payItem["MAX_AMOUNT"].ToString()) - Convert.ToDecimal(payItem["RETURN_AMOUNT"]);
voucherCode = payItem["PAY_NOTE"].ToString();
break;
}
}
else
{
NewMessageDialog.showDialog("提示信息", NewMessageDialog.MessageDialogStyle.Warning, "该订单没有使用此支付方式！");
return;
}
// maxMony stays 0 when every card row was skipped or the chosen card has nothing left. Both cases
// stop with the fully-refunded message.
if (maxMony == 0)
{
NewMessageDialog.showDialog("提示信息", NewMessageDialog.MessageDialogStyle.Warning, "该单已完成预存卡支付条目的退款,无法再进行退款！");
return;
}
// cardId and maxMony hold the same value, so the still-pay limit is what can reject here. A
// remainder of 150 against still-pay 100 is refused, because a pre-card refund always takes the
// whole remaining card amount, never the capped input.
if (Convert.ToDecimal(cardId) > maxMony || Convert.ToDecimal(cardId) > Convert.ToDecimal(label_stillPay.Text))
{
NewMessageDialog.showDialog("提示信息", NewMessageDialog.MessageDialogStyle.Warning, "输入金额超过可退金额，请重新输入！");
return;
}
#region
// This guards against a second entry for the same card number within this refund.
var query1 = payList.Where(w => w.extPaymentId == returnCardId).ToList();
if (query1.Count > 0)
{
NewMessageDialog.showDialog("提示信息", NewMessageDialog.MessageDialogStyle.Warning, "该卡已退款，请勿重复操作！");
return;
}
#endregion
double paid = Convert.ToDouble(label_paid.Text);
double shouldAmount = Convert.ToDouble(this.label4.Text);
PosCommons.Model.ProductModel.PayItem sinPayItem = new PosCommons.Model.ProductModel.PayItem();
sinPayItem.extPaymentId = returnCardId;
sinPayItem.payItemIndex = payList.Count + 1;
sinPayItem.paymentId = SetUpUUID.getPaymentUUID();
sinPayItem.payMethod = payMethod;
sinPayItem.shouldAmount = Convert.ToDecimal(shouldAmount);
// The entry amount is the card remainder, not inputPayAmount. The same figure is added to
// label_paid before pay recalculates the labels.
sinPayItem.maxAmount = Convert.ToDecimal(cardId);
sinPayItem.payMethodTypeId = payMethodTypeId;
// PAY_NOTE of the original card row goes onto the entry unchanged.
sinPayItem.payNote = voucherCode;//原单信息
sinPayItem.statusId = "PMNT_NOT_PAID";
paid = paid + Convert.ToDouble(cardId);
label_paid.Text = paid.ToString("F2");
sinPayItem.createdStamp = Convert.ToDateTime(DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss"));
pay(paid, shouldAmount);
// Pre-card entries are always appended, never merged. Unlike most branches, they are not added to
// payItemListMethod.
payList.Add(sinPayItem);
this.gridControl1.DataSource = payList;
this.gridControl1.RefreshDataSource();
// The row is removed using the grid row's extPaymentId, which may differ from returnCardId picked
// from the query.
PosCommons.Model.ProductModel.PayMethods pmdelete = returnPayList.Where(s => s.paymentMethodTypeId == "PRE_CARD" && s.extPaymentId == extPaymentId).FirstOrDefault();
returnPayList.Remove(pmdelete);
foreach (var item in returnPayList)
{
item.payTypeIndex = returnPayList.IndexOf(item) + 1;
}
gridControl2.RefreshDataSource();
gridControl2.DataSource = returnPayList;
}
else if (payMethodTypeId == "PREFERENT_PAY")
{
if (String.IsNullOrEmpty(serialNum))
{
NewMessageDialog.showDialog("提示信息", NewMessageDialog.MessageDialogStyle.Error, "获取原单号失败！");
return;
}
var queryMoney = inputPayAmount;
var query = new PosCommons.Model.ReturnBaseModel();
System.Data.DataTable dtPREFERENT_PAY = null;
decimal maxMoneyPreferent = 0;
decimal realMoneyPreferent = 0;
string payNote = string.Empty;
decimal orginYouHui = 0;
//查询
query = PosCommons.Database.BLL.DbBLL.queryPayMoneyByMethodType(serialNum, "PREFERENT_PAY", ref dtPREFERENT_PAY);
if ((query != null && query.flag == "S" && dtPREFERENT_PAY.Rows.Count > 0))
{
#region
for (int i = 0; i < dtPREFERENT_PAY.Rows.Count; i++)
{
// Three sums over all rows: MAX_AMOUNT minus RETURN_AMOUNT, SHOULD_AMOUNT minus RETURN_AMOUNT, and
// PAY_NOTE. Rows MAX 50/RETURN 10 and MAX 30/RETURN 0 give 70 for the first sum.
maxMoneyPreferent += Convert.ToDecimal(dtPREFERENT_PAY.Rows[i]["MAX_AMOUNT"]) - Convert.ToDecimal(dtPREFERENT_PAY.Rows[i]["RETURN_AMOUNT"]);
realMoneyPreferent += Convert.ToDecimal(dtPREFERENT_PAY.Rows[i]["SHOULD_AMOUNT"]) - Convert.ToDecimal(dtPREFERENT_PAY.Rows[i]["RETURN_AMOUNT"]);
// A database null comes back as DBNull, whose ToString is empty, so it counts as 0. A non-numeric
// PAY_NOTE throws, and the inner catch handles it.
orginYouHui += Convert.ToDecimal(dtPREFERENT_PAY.Rows[i]["PAY_NOTE"] == null || dtPREFERENT_PAY.Rows[i]["PAY_NOTE"].ToString() == "" ? 0 : dtPREFERENT_PAY.Rows[i]["PAY_NOTE"]);
}
#endregion
}
else
{
NewMessageDialog.showDialog("提示信息", NewMessageDialog.MessageDialogStyle.Warning, "该订单没有使用此支付方式！");
return;
}
#region
decimal payMoneyPreferent = 0;
foreach (PosCommons.Model.ProductModel.PayItem item in payList)
{
if (item.payMethodTypeId == "PREFERENT_PAY")
{
payMoneyPreferent += item.maxAmount;
}
}
// The amount must pass three ceilings in turn: the amount still to refund, the summed
// SHOULD_AMOUNT remainder and the summed MAX_AMOUNT remainder. Input 40 against still-pay 35 fails
// the first.
if (label_stillPay.Text != "0.00")
{
decimal stillPay3 = Convert.ToDecimal(label_stillPay.Text);
if (Convert.ToDecimal(queryMoney) > stillPay3)
{
NewMessageDialog.showDialog("提示信息", NewMessageDialog.MessageDialogStyle.Warning, "退货金额不能超过还需支付金额" + stillPay3.ToString() + "!");
return;
}
}
if (Convert.ToDecimal(queryMoney) > realMoneyPreferent)
{
NewMessageDialog.showDialog("提示信息", NewMessageDialog.MessageDialogStyle.Warning, "退货金额不能超过还需支付金额" + realMoneyPreferent.ToString() + "!");
return;
}
if (Convert.ToDecimal(queryMoney) > maxMoneyPreferent)
{
NewMessageDialog.showDialog("提示信息", NewMessageDialog.MessageDialogStyle.Warning, "请输入原单不超过" + maxMoneyPreferent.ToString() + "的优惠券金额！");
return;
}
// payNote is filled only when the summed PAY_NOTE values are positive. Otherwise it stays empty on
// the entry.
if (orginYouHui > 0)
{
payNote = orginYouHui.ToString();
}
#endregion
double paid = Convert.ToDouble(label_paid.Text);
double shouldAmount = Convert.ToDouble(this.label4.Text);
// The amount is added to the shown paid total, and pay recalculates the remaining labels from the
// new total and label4.
paid = paid + Convert.ToDouble(queryMoney);
label_paid.Text = paid.ToString("F2");
pay(paid, shouldAmount);
PosCommons.Model.ProductModel.PayItem sinPayItem = new PosCommons.Model.ProductModel.PayItem();
sinPayItem.payItemIndex = payList.Count + 1;
sinPayItem.paymentId = SetUpUUID.getPaymentUUID();
sinPayItem.payMethod = payMethod;
// shouldAmount is taken from label4 directly as decimal here; other branches convert the double
// read earlier.
sinPayItem.shouldAmount = Convert.ToDecimal(label4.Text);
sinPayItem.maxAmount = Convert.ToDecimal(queryMoney);
sinPayItem.payMethodTypeId = payMethodTypeId;
// The grid row's sysTransactionId is copied onto PREFERENT_PAY entries and ordinary entries only.
sinPayItem.sysTransactionId = sysTransactionId;
sinPayItem.statusId = "PMNT_RECEIVED";
sinPayItem.createdStamp = Convert.ToDateTime(DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss"));
sinPayItem.payNote = payNote;
payList.Add(sinPayItem);
payItemListMethod.Add(sinPayItem.payMethodTypeId);
this.gridControl1.DataSource = payList;
this.gridControl1.RefreshDataSource();
PosCommons.Model.ProductModel.PayMethods pmdelete = returnPayList.Where(s => s.paymentMethodTypeId == "PREFERENT_PAY" && s.extPaymentId == extPaymentId).FirstOrDefault();
returnPayList.Remove(pmdelete);
foreach (var item in returnPayList)
{
item.payTypeIndex = returnPayList.IndexOf(item) + 1;
}
gridControl2.RefreshDataSource();
gridControl2.DataSource = returnPayList;
}
else if (payMethodTypeId == "COUPONS_PAY")
{
if (String.IsNullOrEmpty(serialNum))
{
NewMessageDialog.showDialog("提示信息", NewMessageDialog.MessageDialogStyle.Error, "获取原单号失败！");
return;
}
var query = new PosCommons.Model.ReturnBaseModel();
System.Data.DataTable dtCOUPONS_PAY = null;
decimal maxMoneyCoupon = 0;
decimal realMoneyCoupon = 0;
string payNote = string.Empty;
decimal orginYouHui = 0;
query = PosCommons.Database.BLL.DbBLL.queryPayMoneyByMethodType(serialNum, "COUPONS_PAY", ref dtCOUPONS_PAY);
if ((query != null && query.flag == "S" && dtCOUPONS_PAY.Rows.Count > 0))
{
#region
// COUPONS_PAY sums its rows in the same three ways as the PREFERENT_PAY branch.
for (int i = 0; i < dtCOUPONS_PAY.Rows.Count; i++)
{
maxMoneyCoupon += Convert.ToDecimal(dtCOUPONS_PAY.Rows[i]["MAX_AMOUNT"]) - Convert.ToDecimal(dtCOUPONS_PAY.Rows[i]["RETURN_AMOUNT"]);
realMoneyCoupon += Convert.ToDecimal(dtCOUPONS_PAY.Rows[i]["SHOULD_AMOUNT"]) - Convert.ToDecimal(dtCOUPONS_PAY.Rows[i]["RETURN_AMOUNT"]);
orginYouHui += Convert.ToDecimal(dtCOUPONS_PAY.Rows[i]["PAY_NOTE"] == null || dtCOUPONS_PAY.Rows[i]["PAY_NOTE"].ToString() == "" ? 0 : dtCOUPONS_PAY.Rows[i]["PAY_NOTE"]);
}
#endregion
}
else
{
NewMessageDialog.showDialog("提示信息", NewMessageDialog.MessageDialogStyle.Warning, "该订单没有使用此支付方式！");
return;
}
#region
decimal payMoneyCoupon = 0;
// This is a cumulative ceiling checked after each existing COUPONS_PAY entry is added to the
// running total. With maximum 60, existing entries 25 and 20, and input 20, the first check gives
// 45 and passes. The second gives 65 and rejects.
foreach (PosCommons.Model.ProductModel.PayItem item in payList)
{
if (item.payMethodTypeId == "COUPONS_PAY")
{
payMoneyCoupon += item.maxAmount;
if (payMoneyCoupon + Convert.ToDecimal(inputPayAmount) > maxMoneyCoupon)
{
NewMessageDialog.showDialog("提示信息", NewMessageDialog.MessageDialogStyle.Warning, "请输入总计小于" + maxMoneyCoupon.ToString() + "的糯米券金额！");
return;
}
}
}
// The same three single-amount ceilings as the PREFERENT_PAY branch follow the cumulative check.
if (label_stillPay.Text != "0.00")
{
decimal stillPay3 = Convert.ToDecimal(label_stillPay.Text);
if (Convert.ToDecimal(inputPayAmount) > stillPay3)
{
NewMessageDialog.showDialog("提示信息", NewMessageDialog.MessageDialogStyle.Warning, "退货金额不能超过还需支付金额" + stillPay3.ToString() + "!");
return;
}
}
if (Convert.ToDecimal(inputPayAmount) > realMoneyCoupon)
{
NewMessageDialog.showDialog("提示信息", NewMessageDialog.MessageDialogStyle.Warning, "退货金额不能超过还需支付金额" + realMoneyCoupon.ToString() + "!");
return;
}
if (Convert.ToDecimal(inputPayAmount) > maxMoneyCoupon)
{
NewMessageDialog.showDialog("提示信息", NewMessageDialog.MessageDialogStyle.Warning, "请输入原单不超过" + maxMoneyCoupon.ToString() + "的糯米券金额！");
return;
}
if (orginYouHui > 0)
{
payNote = orginYouHui.ToString();
}
#endregion
double paid = Convert.ToDouble(label_paid.Text);
double shouldAmount = Convert.ToDouble(this.label4.Text);
PosCommons.Model.ProductModel.PayItem sinPayItem = new PosCommons.Model.ProductModel.PayItem();
sinPayItem.payItemIndex = payList.Count + 1;
sinPayItem.paymentId = SetUpUUID.getPaymentUUID();
sinPayItem.payMethod = payMethod;
sinPayItem.shouldAmount = Convert.ToDecimal(shouldAmount);
sinPayItem.maxAmount = Convert.ToDecimal(inputPayAmount);
sinPayItem.payMethodTypeId = payMethodTypeId;
sinPayItem.statusId = "PMNT_RECEIVED";
paid = paid + Convert.ToDouble(inputPayAmount);
label_paid.Text = paid.ToString("F2");
sinPayItem.createdStamp = Convert.ToDateTime(DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss"));
// The labels are recalculated inline instead of through pay. For total 100 and paid 70, still-pay
// becomes "30.00". Overpaying sets it to "0.00", and change is always "0.00".
if (paid > shouldAmount)
{
label_stillPay.Text = "0.00";
label1_change.Text = "0.00";
}
else
{
label_stillPay.Text = (shouldAmount - paid).ToString("F2");
label1_change.Text = "0.00";
}
sinPayItem.payNote = payNote;
payList.Add(sinPayItem);
payItemListMethod.Add(sinPayItem.payMethodTypeId);
this.gridControl1.DataSource = payList;
this.gridControl1.RefreshDataSource();
PosCommons.Model.ProductModel.PayMethods pmdelete = returnPayList.Where(s => s.paymentMethodTypeId == "COUPONS_PAY" && s.extPaymentId == extPaymentId).FirstOrDefault();
returnPayList.Remove(pmdelete);
foreach (var item in returnPayList)
{
item.payTypeIndex = returnPayList.IndexOf(item) + 1;
}
gridControl2.RefreshDataSource();
gridControl2.DataSource = returnPayList;
}
else if (payMethodTypeId == "CASH")
{
// CASH opens the PayMethod dialog with the full amount still to refund, replacing the capped
// amount set earlier. The dialog completes the entry.
payMethodFrm.labelText_payMethod.Text = payMethod;
#region 设置退款金额
payMethodFrm.otherName = otherName;
payMethodFrm.labelText_stillPay.Text = payMethodFrm.stillPay = this.label_stillPay.Text;
payMethodFrm.textBox_payAmount.Text = payMethodFrm.labelText_stillPay.Text;
#endregion
payMethodFrm.payMethodTypeId = payMethodTypeId;
payMethodFrm.label9.Text = mnemonicCode;
payMethodFrm.ShowDialog();
}
else if (payMethodTypeId == "MEITUAN_TUANGOU")
{
if (String.IsNullOrEmpty(serialNum))
{
NewMessageDialog.showDialog("提示信息", "获取原单号失败!");
return;
}
var query = new PosCommons.Model.ReturnBaseModel();
System.Data.DataTable dtPayMethod = null;
decimal maxMoney = 0;
decimal realPayMoney = 0;
string payNote = string.Empty;
decimal orginYouHui = 0;
// MEITUAN_TUANGOU follows the COUPONS_PAY steps without the cumulative check: three sums, three
// ceilings, an inline label update and removal by type and extPaymentId.
query = PosCommons.Database.BLL.DbBLL.queryPayMoneyByMethodType(serialNum, "MEITUAN_TUANGOU", ref dtPayMethod);
if ((query != null && query.flag == "S" && dtPayMethod.Rows.Count > 0))
{
for (int i = 0; i < dtPayMethod.Rows.Count; i++)
{
maxMoney += Convert.ToDecimal(dtPayMethod.Rows[i]["MAX_AMOUNT"]) - Convert.ToDecimal(dtPayMethod.Rows[i]["RETURN_AMOUNT"]);
// The SHOULD_AMOUNT remainder is the second ceiling. For a row with SHOULD_AMOUNT 45 and
// RETURN_AMOUNT 15, input above 30 is refused.
realPayMoney += Convert.ToDecimal(dtPayMethod.Rows[i]["SHOULD_AMOUNT"]) - Convert.ToDecimal(dtPayMethod.Rows[i]["RETURN_AMOUNT"]);
orginYouHui += Convert.ToDecimal(dtPayMethod.Rows[i]["PAY_NOTE"] == null || dtPayMethod.Rows[i]["PAY_NOTE"].ToString() == "" ? 0 : dtPayMethod.Rows[i]["PAY_NOTE"]);
}
}
else
{
NewMessageDialog.showDialog("提示信息", NewMessageDialog.MessageDialogStyle.Warning, "该订单没有使用此支付方式！");
return;
}
#region
decimal payMoney = 0;
foreach (PosCommons.Model.ProductModel.PayItem item in payList)
{
if (item.payMethodTypeId == "MEITUAN_TUANGOU")
{
payMoney += item.maxAmount;
}
}
if (label_stillPay.Text != "0.00")
{
decimal stillPay3 = Convert.ToDecimal(label_stillPay.Text);
if (Convert.ToDecimal(inputPayAmount) > stillPay3)
{
NewMessageDialog.showDialog("提示信息", "退货金额不能超过还需退款金额" + stillPay3.ToString() + "!");
return;
}
}
if (Convert.ToDecimal(inputPayAmount) > realPayMoney)
{
NewMessageDialog.showDialog("提示信息", "退货金额不能超过还需退款金额" + realPayMoney.ToString() + "!");
return;
}
if (Convert.ToDecimal(inputPayAmount) > maxMoney)
{
NewMessageDialog.showDialog("提示信息", "请输入原单不超过" + maxMoney.ToString() + "的美团团购金额！");
return;
}
if (orginYouHui > 0)
{
payNote = orginYouHui.ToString();
}
#endregion
double paid = Convert.ToDouble(label_paid.Text);
double shouldAmount = Convert.ToDouble(this.label4.Text);
PosCommons.Model.ProductModel.PayItem sinPayItem = new PosCommons.Model.ProductModel.PayItem();
sinPayItem.payItemIndex = payList.Count + 1;
sinPayItem.paymentId = SetUpUUID.getPaymentUUID();
sinPayItem.payMethod = payMethod;
sinPayItem.shouldAmount = Convert.ToDecimal(shouldAmount);
sinPayItem.maxAmount = Convert.ToDecimal(inputPayAmount);
sinPayItem.payMethodTypeId = payMethodTypeId;
sinPayItem.statusId = "PMNT_RECEIVED";
paid = paid + Convert.ToDouble(inputPayAmount);
label_paid.Text = paid.ToString("F2");
sinPayItem.createdStamp = Convert.ToDateTime(DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss"));
// Same inline recalculation as the coupon branch: still-pay is the total minus paid, floored at
// "0.00", and change is always "0.00".
if (paid > shouldAmount)
{
label_stillPay.Text = "0.00";
label1_change.Text = "0.00";
}
else
{
label_stillPay.Text = (shouldAmount - paid).ToString("F2");
label1_change.Text = "0.00";
}
sinPayItem.payNote = payNote;
payList.Add(sinPayItem);
payItemListMethod.Add(sinPayItem.payMethodTypeId);
this.gridControl1.DataSource = payList;
this.gridControl1.RefreshDataSource();
PosCommons.Model.ProductModel.PayMethods pmdelete = returnPayList.Where(s => s.paymentMethodTypeId == "MEITUAN_TUANGOU" && s.extPaymentId == extPaymentId).FirstOrDefault();
returnPayList.Remove(pmdelete);
foreach (var item in returnPayList)
{
item.payTypeIndex = returnPayList.IndexOf(item) + 1;
}
gridControl2.RefreshDataSource();
gridControl2.DataSource = returnPayList;
}
else if (payMethodTypeId == "GIFT_COUPON")
{
if (String.IsNullOrEmpty(serialNum))
{
NewMessageDialog.showDialog("提示信息", "获取原单号失败!");
return;
}
var query = new PosCommons.Model.ReturnBaseModel();
System.Data.DataTable dtPayMethod = null;
decimal maxMoney = 0;
decimal realPayMoney = 0;
string payNote = string.Empty;
decimal orginYouHui = 0;
// GIFT_COUPON uses the same three sums and ceilings as MEITUAN_TUANGOU, with its own not-used
// message when no rows or a non-"S" flag come back.
query = PosCommons.Database.BLL.DbBLL.queryPayMoneyByMethodType(serialNum, "GIFT_COUPON", ref dtPayMethod);
if ((query != null && query.flag == "S" && dtPayMethod.Rows.Count > 0))
{
for (int i = 0; i < dtPayMethod.Rows.Count; i++)
{
maxMoney += Convert.ToDecimal(dtPayMethod.Rows[i]["MAX_AMOUNT"]) - Convert.ToDecimal(dtPayMethod.Rows[i]["RETURN_AMOUNT"]);
realPayMoney += Convert.ToDecimal(dtPayMethod.Rows[i]["SHOULD_AMOUNT"]) - Convert.ToDecimal(dtPayMethod.Rows[i]["RETURN_AMOUNT"]);
orginYouHui += Convert.ToDecimal(dtPayMethod.Rows[i]["PAY_NOTE"] == null || dtPayMethod.Rows[i]["PAY_NOTE"].ToString() == "" ? 0 : dtPayMethod.Rows[i]["PAY_NOTE"]);
}
}
else
{
NewMessageDialog.showDialog("提示信息", NewMessageDialog.MessageDialogStyle.Warning, "该订单没有使用此支付方式！");
return;
}
#region
decimal payMoney = 0;
foreach (PosCommons.Model.ProductModel.PayItem item in payList)
{
if (item.payMethodTypeId == "GIFT_COUPON")
{
payMoney += item.maxAmount;
}
}
if (label_stillPay.Text != "0.00")
{
decimal stillPay3 = Convert.ToDecimal(label_stillPay.Text);
if (Convert.ToDecimal(inputPayAmount) > stillPay3)
{
NewMessageDialog.showDialog("提示信息", "退货金额不能超过还需支付金额" + stillPay3.ToString() + "!");
return;
}
}
if (Convert.ToDecimal(inputPayAmount) > realPayMoney)
{
NewMessageDialog.showDialog("提示信息", "退货金额不能超过还需支付金额" + realPayMoney.ToString() + "!");
return;
}
// The last ceiling is the summed MAX_AMOUNT remainder. Input 25 against a remainder of 20 is
// refused even if still-pay allows it.
if (Convert.ToDecimal(inputPayAmount) > maxMoney)
{
NewMessageDialog.showDialog("提示信息", "请输入原单不超过" + maxMoney.ToString() + "的优惠金额！");
return;
}
if (orginYouHui > 0)
{
payNote = orginYouHui.ToString();
}
#endregion
double paid = Convert.ToDouble(label_paid.Text);
double shouldAmount = Convert.ToDouble(this.label4.Text);
PosCommons.Model.ProductModel.PayItem sinPayItem = new PosCommons.Model.ProductModel.PayItem();
sinPayItem.payItemIndex = payList.Count + 1;
sinPayItem.paymentId = SetUpUUID.getPaymentUUID();
sinPayItem.payMethod = payMethod;
sinPayItem.shouldAmount = Convert.ToDecimal(shouldAmount);
sinPayItem.maxAmount = Convert.ToDecimal(inputPayAmount);
sinPayItem.payMethodTypeId = payMethodTypeId;
sinPayItem.statusId = "PMNT_RECEIVED";
paid = paid + Convert.ToDouble(inputPayAmount);
label_paid.Text = paid.ToString("F2");
sinPayItem.createdStamp = Convert.ToDateTime(DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss"));
if (paid > shouldAmount)
{
label_stillPay.Text = "0.00";
label1_change.Text = "0.00";
}
else
{
label_stillPay.Text = (shouldAmount - paid).ToString("F2");
label1_change.Text = "0.00";
}
sinPayItem.payNote = payNote;
// Each accepted GIFT_COUPON refund becomes its own entry. Entries of this type are not merged.
payList.Add(sinPayItem);
payItemListMethod.Add(sinPayItem.payMethodTypeId);
this.gridControl1.DataSource = payList;
this.gridControl1.RefreshDataSource();
PosCommons.Model.ProductModel.PayMethods pmdelete = returnPayList.Where(s => s.paymentMethodTypeId == "GIFT_COUPON" && s.extPaymentId == extPaymentId).FirstOrDefault();
returnPayList.Remove(pmdelete);
foreach (var item in returnPayList)
{
item.payTypeIndex = returnPayList.IndexOf(item) + 1;
}
gridControl2.RefreshDataSource();
gridControl2.DataSource = returnPayList;
}
else if (payMethodTypeId == "KBDC_PAY")
{
//口碑点餐退款
if (String.IsNullOrEmpty(serialNum))
{
NewMessageDialog.showDialog("提示信息", NewMessageDialog.MessageDialogStyle.Error, "获取原单号失败！");
return;
}
var query = new PosCommons.Model.ReturnBaseModel();
System.Data.DataTable dtPayMethod = null;
decimal maxMoney = 0;
decimal realPayMoney = 0;
string payNote = string.Empty;
decimal orginYouHui = 0;
// KBDC_PAY repeats the same three sums and ceilings with its own not-used and over-limit messages.
query = PosCommons.Database.BLL.DbBLL.queryPayMoneyByMethodType(serialNum, "KBDC_PAY", ref dtPayMethod);
if ((query != null && query.flag == "S" && dtPayMethod.Rows.Count > 0))
{
for (int i = 0; i < dtPayMethod.Rows.Count; i++)
{
maxMoney += Convert.ToDecimal(dtPayMethod.Rows[i]["MAX_AMOUNT"]) - Convert.ToDecimal(dtPayMethod.Rows[i]["RETURN_AMOUNT"]);
realPayMoney += Convert.ToDecimal(dtPayMethod.Rows[i]["SHOULD_AMOUNT"]) - Convert.ToDecimal(dtPayMethod.Rows[i]["RETURN_AMOUNT"]);
orginYouHui += Convert.ToDecimal(dtPayMethod.Rows[i]["PAY_NOTE"] == null || dtPayMethod.Rows[i]["PAY_NOTE"].ToString() == "" ? 0 : dtPayMethod.Rows[i]["PAY_NOTE"]);
}
}
else
{
NewMessageDialog.showDialog("提示信息", NewMessageDialog.MessageDialogStyle.Warning, "该订单没有使用此支付方式！");
return;
}
#region
decimal payMoney = 0;
foreach (PosCommons.Model.ProductModel.PayItem item in payList)
{
if (item.payMethodTypeId == "KBDC_PAY")
{
payMoney += item.maxAmount;
}
}
if (label_stillPay.Text != "0.00")
{
decimal stillPay3 = Convert.ToDecimal(label_stillPay.Text);
if (Convert.ToDecimal(inputPayAmount) > stillPay3)
{
NewMessageDialog.showDialog("提示信息", "退货金额不能超过还需支付金额" + stillPay3.ToString() + "!");
return;
}
}
if (Convert.ToDecimal(inputPayAmount) > realPayMoney)
{
NewMessageDialog.showDialog("提示信息", "退货金额不能超过还需支付金额" + realPayMoney.ToString() + "!");
return;
}
if (Convert.ToDecimal(inputPayAmount) > maxMoney)
{
NewMessageDialog.showDialog("提示信息", "请输入原单不超过" + maxMoney.ToString() + "的口碑点餐金额！");
return;
}
if (orginYouHui > 0)
{
payNote = orginYouHui.ToString();
}
#endregion
double paid = Convert.ToDouble(label_paid.Text);
double shouldAmount = Convert.ToDouble(this.label4.Text);
PosCommons.Model.ProductModel.PayItem sinPayItem = new PosCommons.Model.ProductModel.PayItem();
sinPayItem.payItemIndex = payList.Count + 1;
sinPayItem.paymentId = SetUpUUID.getPaymentUUID();
sinPayItem.payMethod = payMethod;
sinPayItem.shouldAmount = Convert.ToDecimal(shouldAmount);
sinPayItem.maxAmount = Convert.ToDecimal(inputPayAmount);
sinPayItem.payMethodTypeId = payMethodTypeId;
sinPayItem.statusId = "PMNT_RECEIVED";
paid = paid + Convert.ToDouble(inputPayAmount);
label_paid.Text = paid.ToString("F2");
sinPayItem.createdStamp = Convert.ToDateTime(DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss"));
if (paid > shouldAmount)
{
label_stillPay.Text = "0.00";
label1_change.Text = "0.00";
}
else
{
label_stillPay.Text = (shouldAmount - paid).ToString("F2");
label1_change.Text = "0.00";
}
sinPayItem.payNote = payNote;
payList.Add(sinPayItem);
payItemListMethod.Add(sinPayItem.payMethodTypeId);
this.gridControl1.DataSource = payList;
this.gridControl1.RefreshDataSource();
// This removal compares with the local type id, which equals "KBDC_PAY" in this branch.
PosCommons.Model.ProductModel.PayMethods pmdelete = returnPayList.Where(s => s.paymentMethodTypeId == payMethodTypeId && s.extPaymentId == extPaymentId).FirstOrDefault();
returnPayList.Remove(pmdelete);
foreach (var item in returnPayList)
{
item.payTypeIndex = returnPayList.IndexOf(item) + 1;
}
gridControl2.RefreshDataSource();
gridControl2.DataSource = returnPayList;
}
else if (payMethodTypeId == "ZZDC_PAY")
{
//与口碑点餐退款一样
if (String.IsNullOrEmpty(serialNum))
{
NewMessageDialog.showDialog("提示信息", NewMessageDialog.MessageDialogStyle.Error, "获取原单号失败！");
return;
}
var query = new PosCommons.Model.ReturnBaseModel();
System.Data.DataTable dtPayMethod = null;
decimal maxMoney = 0;
decimal realPayMoney = 0;
string payNote = string.Empty;
decimal orginYouHui = 0;
// ZZDC_PAY repeats the KBDC_PAY steps exactly, differing only in the type id and the over-limit
// message.
query = PosCommons.Database.BLL.DbBLL.queryPayMoneyByMethodType(serialNum, "ZZDC_PAY", ref dtPayMethod);
if ((query != null && query.flag == "S" && dtPayMethod.Rows.Count > 0))
{
for (int i = 0; i < dtPayMethod.Rows.Count; i++)
{
maxMoney += Convert.ToDecimal(dtPayMethod.Rows[i]["MAX_AMOUNT"]) - Convert.ToDecimal(dtPayMethod.Rows[i]["RETURN_AMOUNT"]);
realPayMoney += Convert.ToDecimal(dtPayMethod.Rows[i]["SHOULD_AMOUNT"]) - Convert.ToDecimal(dtPayMethod.Rows[i]["RETURN_AMOUNT"]);
orginYouHui += Convert.ToDecimal(dtPayMethod.Rows[i]["PAY_NOTE"] == null || dtPayMethod.Rows[i]["PAY_NOTE"].ToString() == "" ? 0 : dtPayMethod.Rows[i]["PAY_NOTE"]);
}
}
else
{
NewMessageDialog.showDialog("提示信息", NewMessageDialog.MessageDialogStyle.Warning, "该订单没有使用此支付方式！");
return;
}
#region
decimal payMoney = 0;
foreach (PosCommons.Model.ProductModel.PayItem item in payList)
{
if (item.payMethodTypeId == "ZZDC_PAY")
{
payMoney += item.maxAmount;
}
}
if (label_stillPay.Text != "0.00")
{
decimal stillPay3 = Convert.ToDecimal(label_stillPay.Text);
if (Convert.ToDecimal(inputPayAmount) > stillPay3)
{
NewMessageDialog.showDialog("提示信息", "退货金额不能超过还需支付金额" + stillPay3.ToString() + "!");
return;
}
}
if (Convert.ToDecimal(inputPayAmount) > realPayMoney)
{
NewMessageDialog.showDialog("提示信息", "退货金额不能超过还需支付金额" + realPayMoney.ToString() + "!");
return;
}
if (Convert.ToDecimal(inputPayAmount) > maxMoney)
{
NewMessageDialog.showDialog("提示信息", "请输入原单不超过" + maxMoney.ToString() + "的自助点餐金额！");
return;
}
if (orginYouHui > 0)
{
payNote = orginYouHui.ToString();
}
#endregion
double paid = Convert.ToDouble(label_paid.Text);
double shouldAmount = Convert.ToDouble(this.label4.Text);
PosCommons.Model.ProductModel.PayItem sinPayItem = new PosCommons.Model.ProductModel.PayItem();
sinPayItem.payItemIndex = payList.Count + 1;
sinPayItem.paymentId = SetUpUUID.getPaymentUUID();
sinPayItem.payMethod = payMethod;
sinPayItem.shouldAmount = Convert.ToDecimal(shouldAmount);
sinPayItem.maxAmount = Convert.ToDecimal(inputPayAmount);
sinPayItem.payMethodTypeId = payMethodTypeId;
sinPayItem.statusId = "PMNT_RECEIVED";
paid = paid + Convert.ToDouble(inputPayAmount);
label_paid.Text = paid.ToString("F2");
sinPayItem.createdStamp = Convert.ToDateTime(DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss"));
// Same inline recalculation: paid above the total clears still-pay, otherwise it becomes the
// difference in two decimals.
if (paid > shouldAmount)
{
label_stillPay.Text = "0.00";
label1_change.Text = "0.00";
}
else
{
label_stillPay.Text = (shouldAmount - paid).ToString("F2");
label1_change.Text = "0.00";
}
sinPayItem.payNote = payNote;
payList.Add(sinPayItem);
payItemListMethod.Add(sinPayItem.payMethodTypeId);
this.gridControl1.DataSource = payList;
this.gridControl1.RefreshDataSource();
PosCommons.Model.ProductModel.PayMethods pmdelete = returnPayList.Where(s => s.paymentMethodTypeId == "ZZDC_PAY" && s.extPaymentId == extPaymentId).FirstOrDefault();
returnPayList.Remove(pmdelete);
foreach (var item in returnPayList)
{
item.payTypeIndex = returnPayList.IndexOf(item) + 1;
}
gridControl2.RefreshDataSource();
gridControl2.DataSource = returnPayList;
}
else if (payMethodTypeId == "AUD_PAY")
{
if (String.IsNullOrEmpty(serialNum))
{
NewMessageDialog.showDialog("提示信息", "获取原单号失败!");
return;
}
System.Data.DataTable dtAUD = null;
System.Data.DataTable dtPreCard = null;
System.Data.DataTable dtMOBILE = null;
decimal audMaxpay = 0;
decimal precardMaxpay = 0;
decimal mobileMaxpay = 0;
string payNote1 = string.Empty;
decimal orginYouHui = 0;
// AUD_PAY queries three types of the original order. A failed query or an empty table only
// contributes nothing; it does not stop the branch.
var query1 = PosCommons.Database.BLL.DbBLL.queryPayMoneyByMethodType(serialNum, "AUD_PAY", ref dtAUD);
var query2 = PosCommons.Database.BLL.DbBLL.queryPayMoneyByMethodType(serialNum, "PRE_CARD", ref dtPreCard);
var query3 = PosCommons.Database.BLL.DbBLL.queryPayMoneyByMethodType(serialNum, "MOBILEPAYMENTS", ref dtMOBILE);
if (query1 != null && query1.flag == "S")
{
if (dtAUD.Rows.Count > 0)
{
for (int i = 0; i < dtAUD.Rows.Count; i++)
{
audMaxpay += Convert.ToDecimal(dtAUD.Rows[i]["MAX_AMOUNT"]) - Convert.ToDecimal(dtAUD.Rows[i]["RETURN_AMOUNT"]) - Convert.ToDecimal(dtAUD.Rows[i]["CHANGE_AMOUNT"]);
// PAY_NOTE is summed across the AUD_PAY, PRE_CARD and MOBILEPAYMENTS rows together, and that sum
// becomes the entry's payNote when positive.
orginYouHui += Convert.ToDecimal(dtAUD.Rows[i]["PAY_NOTE"] == null || dtAUD.Rows[i]["PAY_NOTE"].ToString() == "" ? 0 : dtAUD.Rows[i]["PAY_NOTE"]);
}
}
}
if (query2 != null && query2.flag == "S")
{
if (dtPreCard.Rows.Count > 0)
{
for (int i = 0; i < dtPreCard.Rows.Count; i++)
{
precardMaxpay += Convert.ToDecimal(dtPreCard.Rows[i]["MAX_AMOUNT"]) - Convert.ToDecimal(dtPreCard.Rows[i]["RETURN_AMOUNT"]) - Convert.ToDecimal(dtPreCard.Rows[i]["CHANGE_AMOUNT"]);
orginYouHui += Convert.ToDecimal(dtPreCard.Rows[i]["PAY_NOTE"] == null || dtPreCard.Rows[i]["PAY_NOTE"].ToString() == "" ? 0 : dtPreCard.Rows[i]["PAY_NOTE"]);
}
}
}
if (query3 != null && query3.flag == "S")
{
if (dtMOBILE.Rows.Count > 0)
{
for (int i = 0; i < dtMOBILE.Rows.Count; i++)
{
mobileMaxpay += Convert.ToDecimal(dtMOBILE.Rows[i]["MAX_AMOUNT"]) - Convert.ToDecimal(dtMOBILE.Rows[i]["RETURN_AMOUNT"]) - Convert.ToDecimal(dtMOBILE.Rows[i]["CHANGE_AMOUNT"]);
orginYouHui += Convert.ToDecimal(dtMOBILE.Rows[i]["PAY_NOTE"] == null || dtMOBILE.Rows[i]["PAY_NOTE"].ToString() == "" ? 0 : dtMOBILE.Rows[i]["PAY_NOTE"]);
}
}
}
audMaxpay += precardMaxpay + mobileMaxpay;
#region
// The ceiling here is the label4 total. The amounts of all existing entries of every method plus
// this input must not exceed it. With total 100, entries 60 and input 50, the sum is 110 and the
// branch stops.
if (payList.Count > 0)
{
decimal payMoneyMobilePay1 = 0;
foreach (PosCommons.Model.ProductModel.PayItem item in payList)
{
payMoneyMobilePay1 += item.maxAmount;
if (item.payMethodTypeId == "MOBILEPAYMENTS")
{
audMaxpay -= item.maxAmount;
}
}
if (payMoneyMobilePay1 + Convert.ToDecimal(inputPayAmount) > Convert.ToDecimal(this.label4.Text))
{
NewMessageDialog.showDialog("提示消息", "退货金额不能超过退款金额" + label4.Text);
return;
}
}
if (orginYouHui > 0)
{
payNote1 = orginYouHui.ToString();
}
#endregion
double paid = Convert.ToDouble(label_paid.Text);
double shouldAmount = Convert.ToDouble(this.label4.Text);
paid = paid + Convert.ToDouble(inputPayAmount);
label_paid.Text = paid.ToString("F2");
pay(paid, shouldAmount);
PosCommons.Model.ProductModel.PayItem sinPayItem = new PosCommons.Model.ProductModel.PayItem();
sinPayItem.payItemIndex = payList.Count + 1;
sinPayItem.paymentId = SetUpUUID.getPaymentUUID();
sinPayItem.payMethod = payMethod;
sinPayItem.shouldAmount = Convert.ToDecimal(shouldAmount);
sinPayItem.maxAmount = Convert.ToDecimal(inputPayAmount);
sinPayItem.payMethodTypeId = payMethodTypeId;
sinPayItem.statusId = "PMNT_RECEIVED";
sinPayItem.createdStamp = Convert.ToDateTime(DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss"));
sinPayItem.payNote = payNote1;
// AUD_PAY refunds are merged into the first existing AUD_PAY entry when one is recorded, like the
// mobile branch.
if (payItemListMethod.Contains("AUD_PAY"))
{
foreach (PosCommons.Model.ProductModel.PayItem item in payList)
{
if (item.payMethodTypeId == "AUD_PAY")
{
item.maxAmount += sinPayItem.maxAmount;
break;
}
}
}
else
{
payList.Add(sinPayItem);
payItemListMethod.Add(sinPayItem.payMethodTypeId);
}
this.gridControl1.RefreshDataSource();
this.gridControl1.DataSource = payList;
PosCommons.Model.ProductModel.PayMethods pmdelete = returnPayList.Where(s => s.paymentMethodTypeId == "AUD_PAY" && s.extPaymentId == extPaymentId).FirstOrDefault();
returnPayList.Remove(pmdelete);
foreach (var item in returnPayList)
{
item.payTypeIndex = returnPayList.IndexOf(item) + 1;
}
gridControl2.RefreshDataSource();
gridControl2.DataSource = returnPayList;
}
else if (payMethodTypeId == "EFT_POS")
{
if (String.IsNullOrEmpty(serialNum))
{
NewMessageDialog.showDialog("提示信息", "获取原单号失败!");
return;
}
System.Data.DataTable dtCASH = null;
System.Data.DataTable dtPreCard = null;
System.Data.DataTable dtMOBILE = null;
decimal cashMaxpay = 0;
decimal precardMaxpay = 0;
decimal mobileMaxpay = 0;
string payNote1 = string.Empty;
decimal orginYouHui = 0;
// EFT_POS reads CASH, PRE_CARD and MOBILEPAYMENTS rows of the original order, not EFT_POS rows.
// Their PAY_NOTE values form the payNote.
var query1 = PosCommons.Database.BLL.DbBLL.queryPayMoneyByMethodType(serialNum, "CASH", ref dtCASH);
var query2 = PosCommons.Database.BLL.DbBLL.queryPayMoneyByMethodType(serialNum, "PRE_CARD", ref dtPreCard);
var query3 = PosCommons.Database.BLL.DbBLL.queryPayMoneyByMethodType(serialNum, "MOBILEPAYMENTS", ref dtMOBILE);
if (query1 != null && query1.flag == "S")
{
if (dtCASH.Rows.Count > 0)
{
for (int i = 0; i < dtCASH.Rows.Count; i++)
{
cashMaxpay += Convert.ToDecimal(dtCASH.Rows[i]["MAX_AMOUNT"]) - Convert.ToDecimal(dtCASH.Rows[i]["RETURN_AMOUNT"]) - Convert.ToDecimal(dtCASH.Rows[i]["CHANGE_AMOUNT"]);
orginYouHui += Convert.ToDecimal(dtCASH.Rows[i]["PAY_NOTE"] == null || dtCASH.Rows[i]["PAY_NOTE"].ToString() == "" ? 0 : dtCASH.Rows[i]["PAY_NOTE"]);
}
}
}
if (query2 != null && query2.flag == "S")
{
if (dtPreCard.Rows.Count > 0)
{
for (int i = 0; i < dtPreCard.Rows.Count; i++)
{
precardMaxpay += Convert.ToDecimal(dtPreCard.Rows[i]["MAX_AMOUNT"]) - Convert.ToDecimal(dtPreCard.Rows[i]["RETURN_AMOUNT"]) - Convert.ToDecimal(dtPreCard.Rows[i]["CHANGE_AMOUNT"]);
orginYouHui += Convert.ToDecimal(dtPreCard.Rows[i]["PAY_NOTE"] == null || dtPreCard.Rows[i]["PAY_NOTE"].ToString() == "" ? 0 : dtPreCard.Rows[i]["PAY_NOTE"]);
}
}
}
if (query3 != null && query3.flag == "S")
{
if (dtMOBILE.Rows.Count > 0)
{
for (int i = 0; i < dtMOBILE.Rows.Count; i++)
{
mobileMaxpay += Convert.ToDecimal(dtMOBILE.Rows[i]["MAX_AMOUNT"]) - Convert.ToDecimal(dtMOBILE.Rows[i]["RETURN_AMOUNT"]) - Convert.ToDecimal(dtMOBILE.Rows[i]["CHANGE_AMOUNT"]);
orginYouHui += Convert.ToDecimal(dtMOBILE.Rows[i]["PAY_NOTE"] == null || dtMOBILE.Rows[i]["PAY_NOTE"].ToString() == "" ? 0 : dtMOBILE.Rows[i]["PAY_NOTE"]);
}
}
}
cashMaxpay += precardMaxpay + mobileMaxpay;
#region
if (payList.Count > 0)
{
decimal payMoneyMobilePay1 = 0;
foreach (PosCommons.Model.ProductModel.PayItem item in payList)
{
payMoneyMobilePay1 += item.maxAmount;
if (item.payMethodTypeId == "MOBILEPAYMENTS")
{
cashMaxpay -= item.maxAmount;
}
}
// Same total ceiling as AUD_PAY, but going over it also closes this form before returning.
if (payMoneyMobilePay1 + Convert.ToDecimal(inputPayAmount) > Convert.ToDecimal(this.label4.Text))
{
NewMessageDialog.showDialog("提示消息", "退货金额不能超过退款金额" + label4.Text);
this.Close();
return;
}
}
if (orginYouHui > 0)
{
payNote1 = orginYouHui.ToString();
}
#endregion
double paid = Convert.ToDouble(label_paid.Text);
double shouldAmount = Convert.ToDouble(this.label4.Text);
paid = paid + Convert.ToDouble(inputPayAmount);
label_paid.Text = paid.ToString("F2");
pay(paid, shouldAmount);
PosCommons.Model.ProductModel.PayItem sinPayItem = new PosCommons.Model.ProductModel.PayItem();
sinPayItem.payItemIndex = payList.Count + 1;
sinPayItem.paymentId = SetUpUUID.getPaymentUUID();
sinPayItem.payMethod = payMethod;
sinPayItem.shouldAmount = Convert.ToDecimal(shouldAmount);
sinPayItem.maxAmount = Convert.ToDecimal(inputPayAmount);
sinPayItem.payMethodTypeId = payMethodTypeId;
sinPayItem.statusId = "PMNT_RECEIVED";
sinPayItem.createdStamp = Convert.ToDateTime(DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss"));
sinPayItem.payNote = payNote1;
// EFT_POS refunds are merged into the first existing EFT_POS entry, so at most one such entry is
// created by this branch.
if (payItemListMethod.Contains("EFT_POS"))
{
foreach (PosCommons.Model.ProductModel.PayItem item in payList)
{
if (item.payMethodTypeId == "EFT_POS")
{
item.maxAmount += sinPayItem.maxAmount;
break;
}
}
}
else
{
payList.Add(sinPayItem);
payItemListMethod.Add(sinPayItem.payMethodTypeId);
}
this.gridControl1.RefreshDataSource();
this.gridControl1.DataSource = payList;
PosCommons.Model.ProductModel.PayMethods pmdelete = returnPayList.Where(s => s.paymentMethodTypeId == "EFT_POS" && s.extPaymentId == extPaymentId).FirstOrDefault();
returnPayList.Remove(pmdelete);
foreach (var item in returnPayList)
{
item.payTypeIndex = returnPayList.IndexOf(item) + 1;
}
gridControl2.RefreshDataSource();
gridControl2.DataSource = returnPayList;
}
else if (payMethodTypeId == "DYLK_PAY")
{
// DYLK_PAY allows only a full refund of the row. If the row's refundable amount is larger than
// what is still to refund, the branch stops.
if (Convert.ToDecimal(returnAmount) > Convert.ToDecimal(label_stillPay.Text))
{
MessageDialog.show("提示消息", "该订单此支付方式不支持部分退款！");
return;
}
DataTable queryPayItem = null;
PosCommons.Model.ReturnBaseModel query = PosCommons.Database.BLL.DbBLL.queryPayMoneyByMethodType(serialNum, "DYLK_PAY", ref queryPayItem);
if ((query != null && query.flag == "S" && queryPayItem.Rows.Count > 0))
{
// CheckCouponCode receives this form and the PayMethod form. The code box is filled with the row's
// extPaymentId and disabled, so the dialog works on the original payment's code.
CheckCouponCode checkCoupon = new CheckCouponCode(this, payMethodFrm);
if (mnemonicCode == null || mnemonicCode == "")
{
// The label text uses the mnemonic code when present. Otherwise it prompts to scan the named
// method.
checkCoupon.label_pay.Text = payMethod + "<->" + "请扫码";
checkCoupon.label2.Text = "请扫描" + payMethod;
}
else
{
checkCoupon.label_pay.Text = payMethod + "<->" + "请扫码";
checkCoupon.label2.Text = mnemonicCode;
}
checkCoupon.textEdit_couponCode.Enabled = false;
checkCoupon.textEdit_couponCode.Text = extPaymentId.ToString();
checkCoupon.ShowDialog();
}
else
{
NewMessageDialog.showDialog("提示信息", NewMessageDialog.MessageDialogStyle.Warning, "该订单没有使用此支付方式！");
return;
}
}
else if (payMethodTypeId == "ALIPAY_PAY")
{
// ALIPAY_PAY has the same full-refund-only rule as DYLK_PAY.
if (Convert.ToDecimal(returnAmount) > Convert.ToDecimal(label_stillPay.Text))
{
MessageDialog.show("提示消息", "该订单此支付方式不支持部分退款！");
return;
}
DataTable queryPayItem = null;
PosCommons.Model.ReturnBaseModel query = PosCommons.Database.BLL.DbBLL.queryPayMoneyByMethodType(serialNum, "ALIPAY_PAY", ref queryPayItem);
if ((query != null && query.flag == "S" && queryPayItem.Rows.Count > 0))
{
string cipherTextNumber = "";
for (int i = 0; i < queryPayItem.Rows.Count; i++)
{
cipherTextNumber = queryPayItem.Rows[i]["EXT_PAYMENT_ID"].ToString();
}
// The value handed to the dialog is the grid row's extPaymentId, together with the type id
// "ALIPAY_PAY".
cipherTextNumber = extPaymentId.ToString();
CheckCouponCode checkCoupon = new CheckCouponCode(this, payMethodFrm, cipherTextNumber, "ALIPAY_PAY");
if (mnemonicCode == null || mnemonicCode == "")
{
checkCoupon.label_pay.Text = payMethod + "<->" + "请扫码";
checkCoupon.label2.Text = "请扫描" + payMethod;
}
else
{
checkCoupon.label_pay.Text = payMethod + "<->" + "请扫码";
checkCoupon.label2.Text = mnemonicCode;
}
checkCoupon.textEdit_couponCode.Enabled = false;
checkCoupon.textEdit_couponCode.Focus();
checkCoupon.ShowDialog();
}
else
{
NewMessageDialog.showDialog("提示信息", NewMessageDialog.MessageDialogStyle.Warning, "该订单没有使用此支付方式！");
return;
}
}
else if (payMethodTypeId == "MEITUAN_PAY")
{
// These five types ask before refunding by cash instead. Cancel stops the branch. Otherwise
// useCash receives the PayMethod form by ref, so it may replace the form reference.
if (NewMessageDialog.showDialog("提示消息", NewMessageDialog.MessageDialogStyle.Information, "该支付方式不支持原路退回\r\n是否使用 现金 退款") == DialogResult.Cancel)
{
return;
}
useCash(ref payMethodFrm);
}
else if (payMethodTypeId == "MIYA_COUPON_PAY")
{
if (NewMessageDialog.showDialog("提示消息", NewMessageDialog.MessageDialogStyle.Information, "该支付方式不支持原路退回\r\n是否使用 现金 退款") == DialogResult.Cancel)
{
return;
}
useCash(ref payMethodFrm);
}
else if (payMethodTypeId == "KB_COUPON")
{
if (NewMessageDialog.showDialog("提示消息", NewMessageDialog.MessageDialogStyle.Information, "该支付方式不支持原路退回\r\n是否使用 现金 退款") == DialogResult.Cancel)
{
return;
}
useCash(ref payMethodFrm);
}
else if (payMethodTypeId == "HDYH_PAY")
{
if (NewMessageDialog.showDialog("提示消息", NewMessageDialog.MessageDialogStyle.Information, "该支付方式不支持原路退回\r\n是否使用 现金 退款") == DialogResult.Cancel)
{
return;
}
useCash(ref payMethodFrm);
}
else if (payMethodTypeId == "CRMQUAN_PAY_YY")
{
if (NewMessageDialog.showDialog("提示消息", NewMessageDialog.MessageDialogStyle.Information, "该支付方式不支持原路退回\r\n是否使用 现金 退款") == DialogResult.Cancel)
{
return;
}
useCash(ref payMethodFrm);
}
else //普通退款流程
{
#region 普通退款
// Every type without its own branch takes this path. It needs the original order number and at
// least one matching payment row with an "S" result.
if (String.IsNullOrEmpty(serialNum))
{
NewMessageDialog.showDialog("提示信息", NewMessageDialog.MessageDialogStyle.Error, "获取原单号失败！");
return;
}
var query = new PosCommons.Model.ReturnBaseModel();
DataTable dtPayMethod = null;
decimal payBackMoney = 0;
decimal maxRealMoney = 0;
string payNote1 = string.Empty;
decimal orginYouHui = 0;
query = PosCommons.Database.BLL.DbBLL.queryPayMoneyByMethodType(serialNum, payMethodTypeId, ref dtPayMethod);
if ((query != null && query.flag == "S" && dtPayMethod.Rows.Count > 0))
{
for (int i = 0; i < dtPayMethod.Rows.Count; i++)
{
// These sums follow the same per-row rules as the coupon branches. PAY_NOTE alone feeds the entry,
// through payNote.
payBackMoney += Convert.ToDecimal(dtPayMethod.Rows[i]["MAX_AMOUNT"]) - Convert.ToDecimal(dtPayMethod.Rows[i]["RETURN_AMOUNT"]);
maxRealMoney += Convert.ToDecimal(dtPayMethod.Rows[i]["SHOULD_AMOUNT"]) - Convert.ToDecimal(dtPayMethod.Rows[i]["RETURN_AMOUNT"]);
orginYouHui += Convert.ToDecimal(dtPayMethod.Rows[i]["PAY_NOTE"] == null || dtPayMethod.Rows[i]["PAY_NOTE"].ToString() == "" ? 0 : dtPayMethod.Rows[i]["PAY_NOTE"]);
}
}
else
{
NewMessageDialog.showDialog("提示信息", NewMessageDialog.MessageDialogStyle.Warning, "该订单没有使用此支付方式！");
return;
}
#region
decimal payMoney = 0;
foreach (PosCommons.Model.ProductModel.PayItem item in payList)
{
if (item.payMethodTypeId == payMethodTypeId)
{
payMoney += item.maxAmount;
}
}
if (orginYouHui > 0)
{
payNote1 = orginYouHui.ToString();
}
#endregion
double paid = Convert.ToDouble(label_paid.Text);
double shouldAmount = Convert.ToDouble(this.label4.Text);
PosCommons.Model.ProductModel.PayItem sinPayItem = new PosCommons.Model.ProductModel.PayItem();
sinPayItem.payItemIndex = payList.Count + 1;
sinPayItem.paymentId = SetUpUUID.getPaymentUUID();
sinPayItem.payMethod = payMethod;
sinPayItem.shouldAmount = Convert.ToDecimal(shouldAmount);
// The recorded amount is the capped inputPayAmount from the start of the handler. The grid row's
// sysTransactionId is copied as well.
sinPayItem.maxAmount = Convert.ToDecimal(inputPayAmount);
sinPayItem.payMethodTypeId = payMethodTypeId;
sinPayItem.statusId = "PMNT_RECEIVED";
sinPayItem.createdStamp = Convert.ToDateTime(DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss"));
sinPayItem.sysTransactionId = sysTransactionId;
paid = paid + Convert.ToDouble(inputPayAmount);
label_paid.Text = paid.ToString("F2");
// Inline recalculation as in the coupon branches: total 100 and paid 100 leaves still-pay at
// "0.00".
if (paid > shouldAmount)
{
label_stillPay.Text = "0.00";
label1_change.Text = "0.00";
}
else
{
label_stillPay.Text = (shouldAmount - paid).ToString("F2");
label1_change.Text = "0.00";
}
sinPayItem.payNote = payNote1;
payList.Add(sinPayItem);
payItemListMethod.Add(sinPayItem.payMethodTypeId);
this.gridControl1.DataSource = payList;
this.gridControl1.RefreshDataSource();
// Removes the row matching both the type id and extPaymentId, so other original payments of the
// same type stay available, then renumbers payTypeIndex from 1.
PosCommons.Model.ProductModel.PayMethods pmdelete = returnPayList.Where(s => s.paymentMethodTypeId == payMethodTypeId && s.extPaymentId == extPaymentId).FirstOrDefault();
returnPayList.Remove(pmdelete);
foreach (var item in returnPayList)
{
item.payTypeIndex = returnPayList.IndexOf(item) + 1;
}
gridControl2.RefreshDataSource();
gridControl2.DataSource = returnPayList;
#endregion
}
}
catch (Exception ex)
{
// The log line carries the exception message and its inner exception. The tip then gets a 3 second
// count and its timer is started.
logger.Error("ReturnsPay repositoryItemButtonEdit2_ButtonClick:" + ex.Message + "获取导致当前异常的示例：" + ex.InnerException);
TipsDialog.show("提示信息", "支付方式按钮点击事件异常，请联系管理员处理！");
TipsDialog.second = 3;
TipsDialog.dialog.timer1.Enabled = true;
return;
}
}
}
catch (Exception ee)
{
// Logs under a different method name than this handler and shows a retry tip with the same 3
// second timer setup.
logger.Error("Pay delePayConfirmBtn_Click:" + ee.Message + "获取导致当前异常的示例：" + ee.InnerException);
TipsDialog.show("提示信息", "单项删除失败，请再试一次！");
TipsDialog.second = 3;
TipsDialog.dialog.timer1.Enabled = true;
}
}
}
}
