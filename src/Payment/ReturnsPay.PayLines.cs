/*
 * Handles the payment lines of a return. In the grid backed by payList, a line can be withdrawn or
 * edited. Withdrawing a line recalculates the paid and still-to-pay labels and removes matching
 * entries from returnPayList, which backs the second grid. Editing looks up the method's settings,
 * fills a PayMethod, PayTakeOut or CouponNumber dialog according to the method type, and for
 * several types first asks DbBLL.queryPayMoneyByMethodType whether the order used that method.
 * Going back to the sale is refused once any line has isSuccess set; otherwise a request file is
 * deleted and obj is handed to Return.dll.
 */
using DevExpress.Utils;
using DevExpress.Utils.Menu;
using DevExpress.XtraEditors;
using DevExpress.XtraGrid;
using DevExpress.XtraGrid.Columns;
using DevExpress.XtraGrid.Views.Base;
using DevExpress.XtraGrid.Views.Grid;
using Newtonsoft.Json;
using NLog;
using PosCommons.UI;
using System;
using System.Collections.Generic;
using System.Data;
using System.Drawing;
using System.IO;
using System.Linq;
using System.Windows.Forms;

namespace payment
{
    public partial class ReturnsPay : PosCommons.Moudule.BaseForm
    {
        /// <summary>
        /// 更新订单退货状态
        /// </summary>
        /// <param name="serialNum"></param>
        /// <param name="num"></param>
        private void updateReturnStatus(string serialNum, int num)
        {
            try
            {
                // Writes num into RETURN_APPLY_STATUS for the order. A null serial becomes an
                // empty id, and each single quote is doubled so it stays inside the literal: O'1
                // becomes 'O''1'.
                string sql = "UPDATE ORDER_HEADER SET RETURN_APPLY_STATUS = " + num + " WHERE ORDER_ID = '" + (serialNum ?? "").Replace("'", "''") + "'";
                // db.update returns the affected row count. Exactly one row must change, so both
                // zero rows (unknown order) and several rows (duplicate ids) produce the failure
                // message.
                int result = db.update(sql);
                if (result != 1)
                {
                    NewMessageDialog.showDialog("提示", NewMessageDialog.MessageDialogStyle.OK, "修改订单退货状态失败");
                }
            }
            catch (Exception e)
            {
                // The exception is logged and shown as a timed tip instead of propagating, so
                // callers continue as if the update had been attempted.
                this.logger.Error("Pay updateReturnStatus:" + e.Message + "获取导致当前异常的示例：" + e.InnerException);
                TipsDialog.show("提示信息", "修改订单退货状态失败，请再试一次！");
                // second is set to 3 before the timer of TipsDialog.dialog is enabled, and dialog
                // is read only after show has run.
                TipsDialog.second = 3;
                TipsDialog.dialog.timer1.Enabled = true;

            }

        }

        private void label4_Paint(object sender, PaintEventArgs e)
        {
            // Draws a one-pixel black underline along the bottom edge, from x = 1 to the full
            // width, at y = Height - 1. A label 24 pixels high gets its line at y = 23. The next
            // three handlers do the same for their own labels.
            e.Graphics.DrawLine(Pens.Black, new Point(1, label4.Height - 1), new Point(label4.Width, label4.Height - 1));
        }

        private void label_paid_Paint(object sender, PaintEventArgs e)
        {
            e.Graphics.DrawLine(Pens.Black, new Point(1, label_paid.Height - 1), new Point(label_paid.Width, label_paid.Height - 1));
        }


        private void label_stillPay_Paint(object sender, PaintEventArgs e)
        {
            e.Graphics.DrawLine(Pens.Black, new Point(1, label_stillPay.Height - 1), new Point(label_stillPay.Width, label_stillPay.Height - 1));
        }

        private void label1_change_Paint(object sender, PaintEventArgs e)
        {
            e.Graphics.DrawLine(Pens.Black, new Point(1, label1_change.Height - 1), new Point(label1_change.Width, label1_change.Height - 1));
        }



        /// <summary>
        /// 移除配件及原材料产品
        /// </summary>
        /// <param name="list"></param>
        /// <param name="productComponents"></param>
        /// <returns></returns>
        public List<PosCommons.Model.ReturnModel.ReturnItem> DeleteList(List<PosCommons.Model.ReturnModel.ReturnItem> list, List<PosCommons.Model.ProductModel.ProductComponent> productComponents)
        {
            // The list is modified while it is being enumerated, but the method returns
            // immediately after each Remove and restarts through recursion. No enumerator is ever
            // advanced after a change, and each call removes at most one item.
            foreach (var returnItem in list)
            {
                foreach (var item in productComponents)
                {
                    // An item is removed if its productId matches any component, or if its typeId
                    // is RAW_MATERIAL. Because this test sits inside the component loop, an empty
                    // productComponents list removes nothing at all, raw materials included.
                    if (returnItem.productId == item.productId || returnItem.typeId == "RAW_MATERIAL")
                    {
                        list.Remove(returnItem);
                        return DeleteList(list, productComponents);
                    }
                }
            }
            // Reached only when a full pass finds nothing to remove. The same list instance that
            // was passed in is returned, now without the removed items.
            return list;
        }

        private void simpleButton_return_Click(object sender, EventArgs e)
        {
            // Any line already written off (isSuccess) blocks the return to the sale, because
            // those payments cannot simply be dropped.
            var payitemlist = payList.Where(w => w.isSuccess).ToList();
            if (payitemlist != null && payitemlist.Count > 0)
            {
                NewMessageDialog.showDialog("提示消息", NewMessageDialog.MessageDialogStyle.OK, "存在已核销成功条目,无法返回交易");
                return;
            }
            else
            {
                // The confirmation warns that the current pay lines will be cleared. Only OK goes
                // on to returnSaleBtn_Click.
                if (NewMessageDialog.showDialog("提示信息", NewMessageDialog.MessageDialogStyle.OKCancel, "确认返回交易?\r\n返回交易后当前支付条目将被清除！") == DialogResult.OK)
                {
                    returnSaleBtn_Click(null, null);
                }
                // Runs whatever the answer was, so dialog is closed and disposed even when the
                // user cancels.
                if (dialog != null)
                {
                    dialog.Close();
                    dialog.Dispose();
                }
            }
        }

        /// <summary>
        /// 点击确定返回交易
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void returnSaleBtn_Click(object sender, EventArgs e)
        {
            try
            {
                // The request file is removed before the Return module is invoked.
                string path = @"D:\BridaVik\DLLS\goodsRequest.txt";
                fileFullPath(path);

                object returnResult;
                // Calls payToReturn in Return.dll with obj as its only argument. This form closes
                // only if the invocation does not throw; otherwise the catch shows a tip and the
                // form stays open.
                PosCommons.Moudule.DLL.DllInvoke.Invoke("Return.dll", "Return.Run", "payToReturn", new object[] { obj }, out returnResult);
                this.Close();
            }
            catch (Exception e1)
            {
                this.logger.Error("Pay returnSaleBtn_Click:" + e1.Message + "获取导致当前异常的示例：" + e1.InnerException);
                TipsDialog.show("提示信息", "支付返回异常，请再试一次！");
                TipsDialog.second = 3;
                TipsDialog.dialog.timer1.Enabled = true;
            }
        }

        public void fileFullPath(string fileFullPath)
        {
            // A path that does not exist is left alone, and nothing is thrown.
            if (File.Exists(fileFullPath))
            {
                //判断文件夹还是文件
                FileAttributes attr = File.GetAttributes(fileFullPath);
                // Compares the attributes for exact equality with Directory, so a path with any
                // extra attribute flag is treated as a file.
                if (attr == FileAttributes.Directory)
                {
                    System.IO.Directory.Delete(fileFullPath, true); //删除文件夹
                }
                else
                {
                    // File.Delete does not throw for a path that no longer exists, so the second
                    // File.Delete after this one has no further effect.
                    File.Delete(fileFullPath);//删除文件
                }
                //删除文件
                File.Delete(fileFullPath);
            }
        }


        private void repositoryItemButtonEdit1_ButtonClick(object sender, DevExpress.XtraEditors.Controls.ButtonPressedEventArgs e)
        {
            try
            {

                // The button caption selects the action: this branch withdraws the focused pay
                // line, and the branch further down edits it.
                if (e.Button.Caption == "撤销")
                {
                    // payList is indexed by the focused row handle, which assumes the grid rows
                    // are in the same order as payList.
                    bool isSuccess = this.payList[this.gridView1.FocusedRowHandle].isSuccess;
                    if (isSuccess)
                    {
                        NewMessageDialog.showDialog("提示消息", NewMessageDialog.MessageDialogStyle.OK, "该条目已核销成功,无法删除,仅能清除未核销条目");
                        return;

                    }
                    int rowHandle = this.gridView1.GetSelectedRows()[0]; //获取删除的行
                    if (this.gridView1.DataRowCount < 1)
                    {
                        return;
                    }
                    // Frees the method of the withdrawn line in payItemListMethod. The else below
                    // pairs only with the CRMMEMBERPAYMENTS test, so for every other type the
                    // line's own type id is removed again there.
                    if (payList[gridView1.FocusedRowHandle].payMethodTypeId == "CASH")
                    {
                        payItemListMethod.Remove("CASH");
                    }
                    if (payList[gridView1.FocusedRowHandle].payMethodTypeId == "PREFERENT_PAY")
                    {
                        payItemListMethod.Remove("PREFERENT_PAY");
                    }
                    if (payList[gridView1.FocusedRowHandle].payMethodTypeId == "MOBILEPAYMENTS")
                    {
                        payItemListMethod.Remove("MOBILEPAYMENTS");
                    }
                    if (payList[gridView1.FocusedRowHandle].payMethodTypeId == "CRMMEMBERPAYMENTS")
                    {
                        payItemListMethod.Remove("CRMMEMBERPAYMENTS");
                    }
                    else
                    {
                        payItemListMethod.Remove(payList[gridView1.FocusedRowHandle].payMethodTypeId);
                    }
                    double sumPay = Convert.ToDouble(label_paid.Text) - Convert.ToDouble(gridView1.GetFocusedRowCellDisplayText(gridColumn3));
                    double payMoney = Convert.ToDouble(label4.Text);
                    label_paid.Text = sumPay.ToString("F2");
                    label_stillPay.Text = (payMoney - sumPay).ToString();
                    pay(sumPay, payMoney);
                    // The row is deleted only after the totals have been recalculated from its
                    // displayed amount.
                    this.gridView1.DeleteSelectedRows();
                    originalOrder();
                    // Renumbers the remaining lines from 1, and for each of them removes the
                    // matching entry from returnPayList.
                    foreach (var payItem in payList)
                    {
                        payItem.payItemIndex = (payList.IndexOf(payItem) + 1);

                        // Mobile payments are matched by type alone. Other types must also match
                        // extPaymentId, with a null or empty id compared as an empty string.
                        if (payItem.payMethodTypeId == "MOBILEPAYMENTS")
                        {
                            var model = returnPayList.Where(s => s.paymentMethodTypeId == payItem.payMethodTypeId).FirstOrDefault();
                            returnPayList.Remove(model);

                        }
                        else
                        {
                            var extId = string.IsNullOrEmpty(payItem.extPaymentId) ? "" : payItem.extPaymentId.ToString();
                            var model = returnPayList.Where(s => s.paymentMethodTypeId == payItem.payMethodTypeId && s.extPaymentId == extId).FirstOrDefault();
                            returnPayList.Remove(model);
                        }
                    }
                    foreach (var item in returnPayList)
                    {
                        // Renumbers returnPayList from 1 after the removals, so its index column
                        // has no gaps.
                        item.payTypeIndex = returnPayList.IndexOf(item) + 1;
                    }
                    this.gridControl2.RefreshDataSource();
                    this.gridControl2.DataSource = returnPayList;
                }

                //修改已支付条目
                if (e.Button.Caption == "修改")
                {
                    try
                    {
                        string payway = payList[gridView1.FocusedRowHandle].payMethodTypeId;
                        string payWayName = payList[gridView1.FocusedRowHandle].payMethod;
                        string maxAmount = payList[gridView1.FocusedRowHandle].maxAmount.ToString();

                        // Method settings are looked up by type id in returnPayLists. If nothing
                        // matches, the defaults below stay: empty strings and a null range.
                        var model = returnPayLists.Where(s => s.paymentMethodTypeId == payway).FirstOrDefault();

                        string mnemonicCode = "";     //快捷键
                        string otherName = "";  //别名
                        string mark = "";       //优惠券备注信息
                        decimal? preferentialRange = null;     //优惠范围
                        string incomeRule = "";   //返券规则
                        string isChange = "";



                        string returnAmount = "";

                        if (model != null)
                        {
                            mnemonicCode = model.mnemonicCode; ;
                            otherName = model.otherName;
                            mark = model.mark;
                            preferentialRange = model.preferentialRange;
                            incomeRule = model.incomeRule;
                            isChange = model.isChange;
                            returnAmount = model.returnAmount.ToString();


                        }
                        PayMethod payMethod = new PayMethod(this);

                        // Platform types are resolved by getWaiMaiPayType before payway is
                        // compared with waimaiTypeStr below.
                        if (payway.Contains("_PLATFORM"))
                        {
                            getWaiMaiPayType(payway);
                        }
                        //补单中，会员优惠券一次只使用一次（占用优惠券只能使用一次）外卖可不需要此限制
                        if (payWayName == "会员优惠券" && Convert.ToDouble(label_stillPay.Text) != 0)
                        {
                            return;
                        }


                        if (payway == "" || payWayName == "")
                        {
                            payway = "";
                            return;
                        }
                        else if (payway == waimaiTypeStr)
                        {
                            #region 外卖补单支付
                            // The takeout editor is refused when any non-takeout line exists, or
                            // when a takeout line other than the edited one exists. For example,
                            // lines [CASH, takeout] are blocked by the first check.
                            var methodOther = payList.Where(w => w.payMethodTypeId != waimaiTypeStr).ToList();
                            var editedItem = payList[gridView1.FocusedRowHandle];
                            var methodWm = payList.Where(w => w.payMethodTypeId == waimaiTypeStr && w != editedItem).ToList();
                            if (methodOther != null && methodOther.Count > 0)
                            {
                                NewMessageDialog.showDialog("提示信息", "存在支付方式不允许使用外卖补单!");
                                return;
                            }
                            if (methodWm != null && methodWm.Count > 0)
                            {
                                NewMessageDialog.showDialog("提示信息", "外卖支付只能使用一次!");
                                return;
                            }
                            PayTakeOut payTake = new PayTakeOut(this);
                            payTake.label4.Text = payWayName;
                            payTake.label10.Text = returnAmount;
                            payTake.label7.Text = returnAmount;
                            payTake.payMethodTypeId = payway;
                            payTake.label13.Text = mnemonicCode;
                            payTake.textEditTake.Focus();
                            payTake.Owner = this;
                            // getOldTime returning true means the order did not use this method,
                            // so the dialog is not opened.
                            bool isshow = payTake.getOldTime();//判断该单是否未使用该支付方式，未使用则弹出提示
                            if (isshow)
                            {
                                NewMessageDialog.showDialog("提示信息", NewMessageDialog.MessageDialogStyle.Information, "该单未使用该支付方式！");
                                return;
                            }
                            payTake.ShowDialog();
                            #endregion
                        }
                        else if (payway == "PRE_CARD")
                        {
                            #region 预存款

                            payMethod.panel2.Visible = true;

                            payMethod.label4.Text = payWayName;
                            payMethod.payMethodTypeId = payway;
                            payMethod.label9.Text = mnemonicCode;
                            //非第三方退款才需要减去已退的部分
                            if (!string.IsNullOrEmpty(payType))
                            {
                                payMethod.textEdit_cardId.Enabled = false;
                                payMethod.textEdit_stillPay.Enabled = false;
                                DataTable dt = null;
                                PosCommons.Model.ReturnBaseModel bll = PosCommons.Database.BLL.DbBLL.queryPayMoneyByMethodType(serialNum, "PRE_CARD", ref dt);
                                if (bll == null || bll.flag == "F" || dt.Rows.Count <= 0)
                                {
                                    NewMessageDialog.showDialog("提示信息", NewMessageDialog.MessageDialogStyle.Information, "该订单没有使用此支付方式！");
                                    return;
                                }
                                // Takes the first stored card whose EXT_PAYMENT_ID is not already
                                // on a pay line. Its refundable amount is MAX_AMOUNT minus
                                // RETURN_AMOUNT, for example 200 - 50 = 150. If every card is
                                // already used, the fields keep their earlier values.
                                foreach (DataRow item in dt.Rows)
                                {
                                    var payItemList = payList.Where(w => w.extPaymentId == item["EXT_PAYMENT_ID"].ToString()).ToList();
                                    if (payItemList.Count > 0)
                                    {
                                        continue;
                                    }
                                    payMethod.textEdit_stillPay.Text = (Convert.ToDecimal(item["MAX_AMOUNT"].ToString()) - Convert.ToDecimal(item["RETURN_AMOUNT"])).ToString();
                                    payMethod.textEdit_cardId.Text = item["EXT_PAYMENT_ID"].ToString();
                                    payMethod.precardReturnAmount = Convert.ToDecimal(item["MAX_AMOUNT"].ToString()) - Convert.ToDecimal(item["RETURN_AMOUNT"]);
                                    payMethod.yckCuLeft = item["PAY_NOTE"].ToString();
                                    break;
                                }
                            }

                            #endregion
                        }
                        else if (payway == "CRM_PAYCODE")
                        {
                            payMethod.panel2.Visible = true;

                            payMethod.label4.Text = payWayName;
                            payMethod.payMethodTypeId = payway;


                            //非第三方退款才需要减去已退的部分
                            if (!string.IsNullOrEmpty(payType))
                            {
                                payMethod.textEdit_stillPay.Enabled = true;
                                payMethod.textEdit_stillPay.Text = payMethod.stillPay = returnAmount;
                                payMethod.textEdit_cardId.Enabled = true;
                            }
                            payMethod.label9.Text = mnemonicCode;

                        }
                        else if (payway == "PREFERENT_PAY")
                        {
                            #region 应收抹零
                            payMethod.labelText_payMethod.Text = payWayName;
                            payMethod.labelText_stillPay.Text = payMethod.stillPay = returnAmount;
                            payMethod.payMethodTypeId = payway;
                            // The amount box is pre-filled with the line's current amount.
                            // incomeRule 2 relabels it as a discount amount.
                            payMethod.textBox_payAmount.Text = maxAmount.ToString();
                            payMethod.textBox_payAmount.Enabled = true;
                            if (incomeRule == "2")
                            {
                                payMethod.label_payAmount.Text = "优惠金额：";

                            }
                            payMethod.label9.Text = mnemonicCode;

                            #endregion
                        }
                        else if (payway == "XPJQ_PAY")
                        {
                            #region 应收抹零
                            payMethod.labelText_payMethod.Text = payWayName;
                            payMethod.labelText_stillPay.Text = payMethod.stillPay = returnAmount;
                            payMethod.payMethodTypeId = payway;

                            // A missing range counts as 0. The box shows the range when it does
                            // not exceed returnAmount; otherwise it shows the line's current
                            // amount. Range 10 with return 20 shows 10, and range 30 with return
                            // 20 shows the line amount. An empty returnAmount makes
                            // Convert.ToDecimal throw, which the inner catch handles.
                            if (preferentialRange == null)
                            {
                                preferentialRange = 0;
                            }
                            if (Convert.ToDecimal(preferentialRange) > Convert.ToDecimal(returnAmount))
                            {
                                payMethod.textBox_payAmount.Text = maxAmount;
                                payMethod.preferentialRange = Convert.ToDecimal(maxAmount);

                            }
                            else
                            {
                                payMethod.textBox_payAmount.Text = preferentialRange.ToString();
                                payMethod.preferentialRange = Convert.ToDecimal(preferentialRange);

                            }
                            if (incomeRule == "2")
                            {
                                payMethod.label_payAmount.Text = "优惠金额：";

                            }
                            payMethod.label9.Text = mnemonicCode;

                            #endregion
                        }
                        else if (payway == "MOBILEPAYMENTS")
                        {
                            #region 美团支付宝

                            payMethod.labelText_payMethod.Text = payWayName;
                            payMethod.labelText_stillPay.Text = payMethod.stillPay = returnAmount;
                            payMethod.textBox_payAmount.Text = maxAmount;
                            payMethod.payMethodTypeId = payway;
                            //非第三方退款才需要减去已退的部分
                            if (string.IsNullOrEmpty(payType))
                            {
                                payMethod.itemList = ((PosCommons.Moudule.OutRes)res).saleItemsOut;
                            }
                            if (incomeRule == "2")
                            {
                                payMethod.label_payAmount.Text = "优惠金额：";

                            }
                            payMethod.label9.Text = mnemonicCode; ;

                            #endregion
                        }
                        else
                        {
                            // Only this fallback branch passes otherName on to the dialog.
                            payMethod.labelText_payMethod.Text = payWayName;
                            payMethod.otherName = otherName;

                            payMethod.labelText_stillPay.Text = payMethod.stillPay = returnAmount;
                            payMethod.textBox_payAmount.Text = maxAmount;

                            payMethod.payMethodTypeId = payway;


                            payMethod.label9.Text = mnemonicCode;
                            if (incomeRule == "2")
                            {
                                payMethod.label_payAmount.Text = "优惠金额：";

                            }
                        }

                        // Methods marked A open a CouponNumber dialog with the stored mark, and an
                        // empty mark stops the edit. Every other method goes through the type
                        // checks below.
                        if (isChange == "A") //会员优惠券isChange字段等于A(默认会员优惠券,isChange字段设置为A)
                        {
                            if (mark == "")
                            {
                                NewMessageDialog.showDialog("提示信息", "优惠券金额不能为空!");
                                return;
                            }
                            CouponNumber numForm = new CouponNumber(this, payMethod, mark, "A");
                            numForm.textEdit_couponNum.Select();
                            numForm.ShowDialog();
                        }
                        else
                        {
                            // These two types are refused after the dialog has been prepared, so
                            // the dialog is never shown for them.
                            if (payway == "DYLK_PAY")
                            {
                                NewMessageDialog.showDialog("提示信息", NewMessageDialog.MessageDialogStyle.Information, "该支付方式已核销成功，不能修改！");
                                return;
                            }
                            else if (payway == "ALIPAY_PAY")
                            {
                                NewMessageDialog.showDialog("提示信息", NewMessageDialog.MessageDialogStyle.Information, "该支付方式已核销成功，不能修改！");
                                return;
                            }
                            else if (payway == "MEITUAN_TUANGOU")
                            {
                                DataTable dt = null;
                                PosCommons.Model.ReturnBaseModel bll = PosCommons.Database.BLL.DbBLL.queryPayMoneyByMethodType(serialNum, "MEITUAN_TUANGOU", ref dt);
                                // Meituan methods open the dialog only when the query succeeds
                                // (flag S) and returns at least one row for this order.
                                if (bll != null && bll.flag == "S" && dt.Rows.Count > 0)
                                {
                                    payMethod.ShowDialog();
                                }
                                else
                                {
                                    NewMessageDialog.showDialog("提示信息", NewMessageDialog.MessageDialogStyle.Information, "该订单没有使用此支付方式！");
                                    return;
                                }
                            }
                            else if (payway == "MEITUAN_DD_PAY")
                            {
                                DataTable dt = null;
                                PosCommons.Model.ReturnBaseModel bll = PosCommons.Database.BLL.DbBLL.queryPayMoneyByMethodType(serialNum, "MEITUAN_DD_PAY", ref dt);
                                if (bll != null && bll.flag == "S" && dt.Rows.Count > 0)
                                {
                                    payMethod.ShowDialog();
                                }
                                else
                                {
                                    NewMessageDialog.showDialog("提示信息", NewMessageDialog.MessageDialogStyle.Information, "该订单没有使用此支付方式！");
                                    return;
                                }
                            }
                            else if (payway == "CRMMEMBERPAYMENTS")
                            {
                                // Member stored value, member coupon and points lines cannot be
                                // edited here; the message is shown and the handler returns.
                                NewMessageDialog.showDialog("提示信息", NewMessageDialog.MessageDialogStyle.Information, "暂不支持会员储值付退款金额修改！");
                                return;
                            }
                            else if (payway.Trim().Equals("CRMQUAN_PAY"))
                            {
                                NewMessageDialog.showDialog("提示信息", NewMessageDialog.MessageDialogStyle.Information, "暂不支持会员电子券退款金额修改！");
                                return;
                            }
                            else if (payway.Trim().Equals("CRMJIFEN_PAY"))
                            {
                                NewMessageDialog.showDialog("提示信息", NewMessageDialog.MessageDialogStyle.Information, "暂不支持积分抵现退款金额修改！");
                                return;
                            }
                            else if (payway.Contains("PLATFORM"))
                            {


                                // Any type containing PLATFORM replaces every pay line with a
                                // single received line for the full paid amount.
                                payList.Clear();
                                PosCommons.Model.ProductModel.PayItem payItem = new PosCommons.Model.ProductModel.PayItem();
                                payItem.payItemIndex = 1;
                                payItem.paymentId = PosCommons.UUID.SetUpUUID.getPaymentUUID();
                                payItem.payMethod = payWayName;
                                payItem.maxAmount = Convert.ToDecimal(label_paid.Text);
                                payItem.payMethodTypeId = payway;
                                payItem.statusId = "PMNT_RECEIVED";
                                // Round-tripping through a string drops the fractional seconds
                                // from the timestamp.
                                payItem.createdStamp = Convert.ToDateTime(DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss"));
                                payList.Add(payItem);
                                this.gridControl1.DataSource = payList;
                                this.gridControl1.RefreshDataSource();

                                // Removes the platform method from returnPayList and renumbers the
                                // rest from 1.
                                var platformModel = returnPayList.Where(s => s.paymentMethodTypeId == payway).FirstOrDefault();
                                returnPayList.Remove(platformModel);
                                foreach (var item in returnPayList)
                                {
                                    item.payTypeIndex = returnPayList.IndexOf(item) + 1;
                                }
                                this.gridControl2.RefreshDataSource();
                                this.gridControl2.DataSource = returnPayList;

                            }
                            else
                            {
                                DataTable dt = null;
                                PosCommons.Model.ReturnBaseModel bll = PosCommons.Database.BLL.DbBLL.queryPayMoneyByMethodType(serialNum, payway, ref dt);
                                if (payway == "CASH")
                                {
                                    payMethod.labelText_stillPay.Text = payMethod.stillPay = (Convert.ToDecimal(label_stillPay.Text) + Convert.ToDecimal(maxAmount)).ToString();
                                    payMethod.textBox_payAmount.Text = maxAmount.ToString();
                                    payMethod.ShowDialog();

                                }
                                else
                                {
                                    if (bll != null && bll.flag == "S" && dt.Rows.Count > 0)
                                    {
                                        payMethod.ShowDialog();
                                    }
                                    else
                                    {
                                        NewMessageDialog.showDialog("提示信息", NewMessageDialog.MessageDialogStyle.Information, "该订单没有使用此支付方式！");
                                        return;
                                    }
                                }
                            }



                        }
                    }
                    catch (Exception e1)
                    {
                        // Edit errors are logged and shown here, and the handler returns without
                        // reaching the outer catch.
                        this.logger.Error("Pay btn_Click:" + e1.Message + "获取导致当前异常的示例：" + e1.InnerException);
                        TipsDialog.show("提示信息", "支付方式按钮点击事件异常，请联系管理员处理！");
                        TipsDialog.second = 3;
                        TipsDialog.dialog.timer1.Enabled = true;
                        return;
                    }
                }




            }
            catch (Exception e1)
            {
                // Catches failures of the withdraw branch, such as an empty selection or
                // non-numeric label text, and reports them as a failed single-line delete.
                this.logger.Error("Pay repositoryItemButtonEdit1_ButtonClick:" + e1.Message + "获取导致当前异常的示例：" + e1.InnerException);
                TipsDialog.show("提示信息", "单项删除失败，请再试一次！");
                TipsDialog.second = 3;
                TipsDialog.dialog.timer1.Enabled = true;
            }
        }
    }
}
