/*
 * Handles the payment form's amount display, clearing of payment entries, going back to the sale
 * or return screen, and final confirmation. Amounts are kept as text in labels. label4 holds the
 * amount due, label_paid the amount paid, label_stillPay the remainder and label1_change the
 * change. Handlers read these labels, adjust them, and pass the numbers to pay() to set the
 * remainder and change. Entries in payList marked isSuccess block every clearing path and going
 * back. Entries are removed from payList and payItemListMethod together. Return mode is recognised
 * by payType being "退 货"; a null payType means a sale.
 */
using System.Collections.Generic;
using System.Windows.Forms;
using DevExpress.XtraEditors;
using PosCommons.Model.ProductModel;
using PosCommons.Moudule;
using PosCommons.UI;
using PosCommons.Database;
using System;
using System.Drawing;
using System.Linq;
using NLog;
using PosCommons.Utility;
using System.Data;
using PosCommons.Moudule.DLL;
using System.IO;
using PosCommons.Model.ReturnModel;
using PosCommons.Model.CrmOrderModel;
using Newtonsoft.Json;

namespace payment
{
    public partial class Pay : BaseForm
    {
        /// <summary>
        /// 获取外卖的支付方式
        /// </summary>
        /// <returns></returns>
        private string getWaiMaiPayType(string waimaiType)
        {
            // Uses the shared parmDictionary and clears it both before and after the query, so
            // leftover parameters from other queries cannot leak in. On an exception, or when no
            // row matches, the previous value of the waimaiTypeStr field is returned unchanged.
            try
            {
                parmDictionary.Clear();
                parmDictionary.Add("storeId", storeId);
                parmDictionary.Add("waimaiType", waimaiType);

                //获取支付方式
                string paySql = @"SELECT PMT.PAYMENT_METHOD_TYPE_ID,PMT.DESCRIPTION,PMT.DEFAULT_GL_ACCOUNT_ID ,zpc.FX_NAME,
                PMT.SEQNUM,PMT.IS_CHANGE,PMT.MARK,PSPS.PREFERENTIAL_RANGE FROM PAYMENT_METHOD_TYPE
                PMT, PRODUCT_STORE_PAYMENT_SETTING PSPS,ZDEV_PARAM_CONTENT zpc WHERE PSPS.PRODUCT_STORE_ID = @storeId   
                and zpc.FX_CODE = PMT.DEFAULT_GL_ACCOUNT_ID and zpc.FL_CODE = '1010'  AND PMT.SEQNUM IS NOT NULL
                AND PMT.PAYMENT_METHOD_TYPE_ID = PSPS.PAYMENT_METHOD_TYPE_ID   AND PMT.PAYMENT_METHOD_TYPE_ID=@waimaiType ";
                // Only the first row is used below, so this ordering decides which row wins if
                // several match.
                paySql += " ORDER BY \tPMT.DEFAULT_GL_ACCOUNT_ID,PMT.SEQNUM  ";
                // Overwrites the form-wide payMethodList with at most the rows for this one method
                // type.
                this.payMethodList = db.getModelList<PayMethods>(paySql, parmDictionary);

                parmDictionary.Clear();
                if (this.payMethodList.Count > 0)
                {
                    // The query filters on PAYMENT_METHOD_TYPE_ID equal to waimaiType, so a match
                    // returns that same id; it confirms the method is set up for this store in the
                    // 1010 parameter group.
                    waimaiTypeStr = payMethodList[0].paymentMethodTypeId;
                }
            }
            catch (Exception ex)
            {
                logger.Error("Pay getWaiMaiPayType:" + ex.Message + "获取导致当前异常的示例：" + ex.InnerException);
            }
            return waimaiTypeStr;
        }
        /// <summary>
        /// 计算应收收和仍需支付方法
        /// </summary>
        /// <param name="paidMoney"> 已支付金额</param>
        /// <param name="shouldPay">应收金额</param>
        public void pay(double paidMoney, double shouldPay)
        {
            try
            {
                // Exactly one of the two labels is nonzero. For example, due 100 and paid 120
                // gives change 20.00 and remainder 0.00. Due 100 and paid 80 gives remainder 20.00
                // and change 0.00. Equal amounts fall into the else branch and show 0.00 for both.
                if (shouldPay > paidMoney)
                {
                    label_stillPay.Text = (shouldPay - paidMoney).ToString("F2");
                    label1_change.Text = "0.00";
                }
                else
                {
                    label1_change.Text = (paidMoney - shouldPay).ToString("F2");
                    label_stillPay.Text = "0.00";
                }
            }
            catch (Exception e)
            {
                logger.Error("Pay pay:" + e.Message + "获取导致当前异常的示例：" + e.InnerException);
                TipsDialog.show("提示信息", "更新找零和仍需支付金额失败，请再试一次！");
                TipsDialog.second = 3;
                TipsDialog.dialog.timer1.Enabled = true;
            }
        }
        /// <summary>
        /// 修改订单退货状态
        /// </summary>
        /// <param name="serialNum"></param>
        /// <param name="num">退货状态</param>
        void updateReturnStatus(string serialNum, int num)
        {
            try
            {
                // num is an int and is put in without quotes. A null serialNum becomes an empty
                // id, and single quotes in it are doubled so they stay inside the string literal.
                string exitSql = @"UPDATE ORDER_HEADER SET RETURN_APPLY_STATUS = " + num + " WHERE " +
                        "ORDER_ID = '" + (serialNum ?? string.Empty).Replace("'", "''") + "'";
                int resCount = db.update(exitSql);
                // Anything other than exactly one updated order is treated as a failure, including
                // zero matching rows.
                if (resCount != 1)
                {
                    NewMessageDialog.showDialog("提示", NewMessageDialog.MessageDialogStyle.OneButton, "修改订单退货状态失败");
                    return;
                }

            }
            catch (Exception e)
            {
                logger.Error("Pay updateReturnStatus:" + e.Message + "获取导致当前异常的示例：" + e.InnerException);
                TipsDialog.show("提示信息", "修改订单退货状态失败，请再试一次！");
                TipsDialog.second = 3;
                TipsDialog.dialog.timer1.Enabled = true;
            }
        }

        #region 各项所需金额paint事件
        private void label4_Paint(object sender, PaintEventArgs e)
        {
            // Draws a one-pixel black underline along the label's bottom edge, from x = 1 to its
            // full width; the three handlers below do the same for their own labels.
            e.Graphics.DrawLine(Pens.Black, new Point(1, this.label4.Height - 1), new Point(this.label4.Width, this.label4.Height - 1));
        }

        private void label_paid_Paint(object sender, PaintEventArgs e)
        {
            e.Graphics.DrawLine(Pens.Black, new Point(1, this.label_paid.Height - 1), new Point(this.label_paid.Width, this.label_paid.Height - 1));
        }

        private void label_stillPay_Paint(object sender, PaintEventArgs e)
        {
            e.Graphics.DrawLine(Pens.Black, new Point(1, this.label_stillPay.Height - 1), new Point(this.label_stillPay.Width, this.label_stillPay.Height - 1));
        }

        private void label1_change_Paint(object sender, PaintEventArgs e)
        {
            e.Graphics.DrawLine(Pens.Black, new Point(1, this.label1_change.Height - 1), new Point(this.label1_change.Width, this.label1_change.Height - 1));
        }
        #endregion

        #region 退货删商品时需要一起删掉配件
        /// <summary>
        /// Removes every return item whose productId matches any component's productId. It also
        /// removes every RAW_MATERIAL item, but only if productComponents is not empty, because the
        /// test sits inside the component loop. The same list instance is changed and returned.
        /// </summary>
        public List<ReturnItem> DeleteList(List<ReturnItem> list, List<ProductComponent> productComponents)
        {
            foreach (var item in list)
            {
                foreach (var proCom in productComponents)
                {
                    if (item.productId == proCom.productId || item.typeId == "RAW_MATERIAL")
                    {
                        // Changing a list inside its own foreach would throw on the next step, so
                        // after each removal the scan restarts from the start by recursion. Items
                        // [A, B(raw), C] with a component for A take two restarts and leave [C].
                        list.Remove(item);
                        return DeleteList(list, productComponents);
                    }
                }
            }
            return list;
        }
        #endregion

        #region 清楚按钮事件
        private void simpleButton_oneClear_Click(object sender, EventArgs e)
        {
            // A negative handle means no data row is focused, for example on an empty grid.
            if (this.gridView1.FocusedRowHandle < 0)
            {
                NewMessageDialog.showDialog("提示消息", NewMessageDialog.MessageDialogStyle.OneButton, "请至少选中一行进行操作!");
                return;
            }
            if (this.payList[this.gridView1.FocusedRowHandle] != null)
            {
                // Return mode skips the whole-order balance promotion check; every other mode
                // blocks clearing once lblmemberLeftMoneyWin contains "Yes".
                if (this.payType != null && this.payType == "退 货")
                {

                }
                else
                {
                    if (this.lblmemberLeftMoneyWin.Contains("Yes"))
                    {
                        NewMessageDialog.showDialog("提示消息", NewMessageDialog.MessageDialogStyle.OneButton, "不允许清除，已参与整单余额支付促销活动！");
                        return;
                    }
                }
                bool bs = this.payList[this.gridView1.FocusedRowHandle].isSuccess;
                logger.Info("单项清除选中行核销状态:" + bs);
                // Entries already verified with the payment provider cannot be removed here; only
                // unverified ones can.
                if (bs == true)
                {
                    NewMessageDialog.showDialog("提示消息", NewMessageDialog.MessageDialogStyle.OneButton, "该条目已核销成功,无法删除,仅能清除未核销条目");
                    return;
                }
                else
                {
                    if (NewMessageDialog.showDialog("提示消息", NewMessageDialog.MessageDialogStyle.TwoButton, "确认删除该支付条目?") == DialogResult.OK)
                        this.delePayConfirmBtn_Click(null, null);
                }
            }
        }

        private void delePayConfirmBtn_Click(object sender, EventArgs e)
        {
            try
            {
                // The remaining steps assume a focused row exists and read its payList entry and
                // amount.
                if (this.gridView1.DataRowCount < 1)
                {
                    return;
                }
                if (this.payList[this.gridView1.FocusedRowHandle].payMethodTypeId == "CASH")
                {
                    this.payItemListMethod.Remove("CASH");
                }

                if (this.payList[this.gridView1.FocusedRowHandle].payMethodTypeId == "PREFERENT_PAY")
                {
                    this.payItemListMethod.Remove("PREFERENT_PAY");
                }

                if (this.payList[this.gridView1.FocusedRowHandle].payMethodTypeId == "MOBILEPAYMENTS")
                {
                    this.payItemListMethod.Remove("MOBILEPAYMENTS");
                }

                if (this.payList[this.gridView1.FocusedRowHandle].payMethodTypeId == "CRMMEMBERPAYMENTS")
                {
                    this.payItemListMethod.Remove("CRMMEMBERPAYMENTS");
                }
                else
                {
                    // Every non-CRM item, CASH and PREFERENT_PAY included, has its own method id
                    // removed from payItemListMethod here.
                    this.payItemListMethod.Remove(this.payList[this.gridView1.FocusedRowHandle].payMethodTypeId);
                }

                // The focused row's amount (gridColumn3) has to be read before DeleteSelectedRows,
                // because afterwards focus moves to another row. For example, paid 150 minus a 50
                // row gives 100.
                double paidMoney = (Convert.ToDouble(this.label_paid.Text) - Convert.ToDouble(gridView1.GetFocusedRowCellDisplayText(gridColumn3)));
                double shouldPay = Convert.ToDouble(this.label4.Text);

                this.label_paid.Text = paidMoney.ToString("F2");
                this.label_stillPay.Text = (shouldPay - paidMoney).ToString();
                // pay() sets label_stillPay and label1_change from the new paid amount, replacing
                // the text written just above.
                pay(paidMoney, shouldPay);

                this.gridView1.DeleteSelectedRows();

                // Renumbers the entries left in payList as 1, 2, 3… by their position, so the
                // displayed indexes have no gaps.
                foreach (PayItem item in this.payList)
                {
                    item.payItemIndex = this.payList.IndexOf(item) + 1;
                }
            }
            catch (Exception ex)
            {
                logger.Error("Pay delePayConfirmBtn_Click:" + ex.Message + "获取导致当前异常的示例：" + ex.InnerException);
                TipsDialog.show("提示信息", "单项删除失败，请再试一次！");
                TipsDialog.second = 3;
                TipsDialog.dialog.timer1.Enabled = true;
            }
        }

        private void simpleButton_allClear_Click(object sender, EventArgs e)
        {
            if (this.payType != null && this.payType == "退 货")
            {

            }
            else
            {
                // The promotion lock only applies when there are entries to clear; with an empty
                // payList the clear may go ahead.
                if (this.lblmemberLeftMoneyWin.Contains("Yes") && payList != null && payList.Count > 0)
                {
                    NewMessageDialog.showDialog("提示消息", NewMessageDialog.MessageDialogStyle.OneButton, "不允许清除，已参与整单余额支付促销活动！");
                    return;
                }
            }
            var productList = this.payList.Where(w => w.isSuccess == true).ToList();
            if (productList != null && productList.Count > 0)
            {
                NewMessageDialog.showDialog("提示消息", NewMessageDialog.MessageDialogStyle.OneButton, "存在已核销成功条目，无法全部清除，请用单项清除未核销条目");
                return;
            }
            else
            {
                if (NewMessageDialog.showDialog("提示消息", NewMessageDialog.MessageDialogStyle.TwoButton, "确定清除所有支付条目?") == DialogResult.OK)
                    this.deleAllPayConfirmBtn_Click(null, null);
            }
        }

        private void deleAllPayConfirmBtn_Click(object sender, EventArgs e)
        {
            try
            {
                this.payList.Clear();
                this.payItemListMethod.Clear();
                this.gridView1.RefreshData();
                this.label_paid.Text = this.label1_change.Text = "0.00";
                // After clearing, the whole amount due becomes outstanding again, and paid and
                // change both return to 0.00.
                this.label_stillPay.Text = this.label4.Text;
            }
            catch (Exception ex)
            {
                logger.Error("Pay deleAllPayConfirmBtn_Click:" + ex.Message + "获取导致当前异常的示例：" + ex.InnerException);
                TipsDialog.show("提示信息", "在线获取上下架商品信息失败，请再试一次！");
                TipsDialog.second = 3;
                TipsDialog.dialog.timer1.Enabled = true;
            }
        }

        #endregion

        #region 返回交易
        private void simpleButton_return_Click(object sender, EventArgs e)
        {
            // Leaving the form is refused while any entry has been verified, because clearing
            // those entries would lose verified payments.
            var productList = this.payList.Where(w => w.isSuccess == true).ToList();
            if (productList != null && productList.Count > 0)
            {
                NewMessageDialog.showDialog("提示消息", NewMessageDialog.MessageDialogStyle.OneButton, "存在已核销成功条目,无法返回交易");
                return;
            }
            else
            {
                if (NewMessageDialog.showDialog("提示信息", NewMessageDialog.MessageDialogStyle.TwoButton, "确认返回交易?\r\n返回交易后当前支付条目将被清除！") == DialogResult.OK)
                    returnSaleBtn_Click(null, null);
                // The dialog field is closed and disposed whether or not the user confirmed going
                // back.
                if (this.dialog != null)
                {
                    dialog.Close();
                    dialog.Dispose();
                }
            }
        }
        private void returnSaleBtn_Click(object sender, EventArgs e)
        {
            try
            {
                // Removes the goods request file before handing control back, so the next screen
                // does not pick up a leftover request.
                string TXTPath = @"D:\BridaVik\DLLS\goodsRequest.txt";
                this.fileFullPath(TXTPath);
                // A null payType means a sale, which goes back to the sale module through
                // Sale.dll. Any other value goes back through Return.dll. Both pass obj and then
                // close this form.
                if (this.payType == null)//销售
                {
                    // Promotions gathered for this payment are dropped before the sale screen is
                    // reopened.
                    promoList.Clear();
                    DllInvoke.Invoke("Sale.dll", "Sale.Run", "returnSale", new object[] { obj }, out _);
                    this.Close();
                }
                else//退货
                {
                    DllInvoke.Invoke("Return.dll", "Return.Run", "payToReturn", new object[] { obj }, out _);
                    this.Close();
                }
            }
            catch (Exception ex)
            {
                logger.Error("Pay returnSaleBtn_Click:" + ex.Message + "获取导致当前异常的示例：" + ex.InnerException);
                TipsDialog.show("提示信息", "支付返回异常，请再试一次！");
                TipsDialog.second = 3;
                TipsDialog.dialog.timer1.Enabled = true;
            }
        }

        /// <summary>
        /// 文件删除
        /// </summary>
        /// <param name="fileFullPath"></param>
        public void fileFullPath(string fileFullPath)
        {
            if (File.Exists(fileFullPath))//判断该文件路径下是否存在文件
            {
                //如果存在，则完整路径下存在文件,则删除
                FileAttributes attr = File.GetAttributes(fileFullPath);
                // A path that is a directory is deleted with all its contents; a file is deleted
                // directly.
                if (attr == FileAttributes.Directory)//判断完整路径是否为文件夹
                {
                    Directory.Delete(fileFullPath, true);
                }
                else
                {
                    File.Delete(fileFullPath);
                }
                File.Delete(fileFullPath);
            }

        }
        #endregion

        #region
        private void simpleButton_confirm_Click(object sender, EventArgs e)
        {
            try
            {
                // Payment is confirmed only when the remaining amount label reads exactly zero.
                // Any shortfall is logged with the sum of the entries' maxAmount, the amount due
                // and the remainder so the mismatch can be traced.
                if (Convert.ToDouble(this.label_stillPay.Text) == 0)
                {
                    if (Convert.ToDecimal(this.label_stillPay.Text.Trim()) == 0)
                    {
                        confirmBtn_Click(null, null);
                    }
                    else
                    {
                        NewMessageDialog.showDialog("提示消息", "支付金额总计有误!");
                        return;
                    }
                }
                else
                {
                    logger.Error("金额不满足：" + this.payList.Sum(w => w.maxAmount)
                                    + "," + this.label4.Text + "," + this.label_stillPay.Text + "," + Convert.ToDouble(this.label_stillPay.Text));
                    NewMessageDialog.showDialog("提示消息", "金额未满足!");
                    return;
                }
            }
            catch (Exception ex)
            {
                // Only logged here; the user gets no message, and the form stays open.
                logger.Error("Pay simpleButton_confirm_Click:" + ex.Message + "获取导致当前异常的示例：" + ex.InnerException);
            }
        }
        #endregion
    }
}
