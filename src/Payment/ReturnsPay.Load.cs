/*
 * Loads the refund amounts already paid on a sales order, identified by serialNum, and shows them
 * in two grids: gridControl1 holds the refund payment lines in payList, and gridControl2 holds the
 * remaining return methods in returnPayList. Pay_Load and showPayList read PAYMENT rows for the
 * order, add each amount to the paid label and call pay with the paid total and label4's value.
 * They also append PayItem rows and record each method type id in payItemListMethod. showPayList
 * uses that list to merge repeated member methods into one row, and then drops those methods from
 * returnPayList. The remaining members post capture requests, page the grids five rows at a time
 * and build failMessage from a local log.
 */
using Newtonsoft.Json;
using PosCommons.CommonMethod;
using PosCommons.Database;
using PosCommons.Model.CashierModel;
using PosCommons.Model.ProductModel;
using PosCommons.Model.Temp;
using PosCommons.Model.UserModel;
using PosCommons.UUID;
using PosCommons.UI;
using System;
using System.Collections.Generic;
using System.Data;
using System.Data.SqlClient;
using System.Diagnostics;
using System.Drawing;
using System.Linq;
using System.Text;
using System.Windows.Forms;
using payment;
using NLog;
using PosCommons.NetWork;
using Newtonsoft.Json.Linq;

namespace payment
{
    /// <summary>
    /// 支付弹框样式
    /// </summary>
    public partial class ReturnsPay : PosCommons.Moudule.BaseForm
    {
        #region SQLHelper
        /// <summary>
        /// 获取监控设备
        /// </summary>
        /// <returns></returns>
        private string getMonitEquipment()
        {
            // Stays empty when the store has no row or its MONIT_EQUIPMENT column is empty;
            // capture treats an empty result as an unmaintained device and sends no request.
            string equipMent = "";
            DataBase db = new DataBase();
            StringBuilder sql = new StringBuilder();
            sql.Append(" SELECT * FROM PRODUCT_STORE WHERE PRODUCT_STORE_ID=@storeId");
            // A null store id is passed as DBNull, so the query still runs and simply matches no
            // row instead of failing on a missing parameter value.
            SqlParameter[] parameters = new SqlParameter[] { new SqlParameter("@storeId", (object)UserLoginModel.PRODUCT_STORE_ID ?? DBNull.Value) };
            List<ProductStore> list = db.GetDataSql<ProductStore>(sql.ToString(), parameters);
            if (list != null && list.Count > 0)
            {
                // Only the first returned row is read, even if several rows share the store id.
                if (!string.IsNullOrEmpty(list[0].MONIT_EQUIPMENT))
                {
                    equipMent = list[0].MONIT_EQUIPMENT;
                }
            }
            return equipMent;
        }
        /// <summary>
        /// 退货监控抓拍接口
        /// </summary>
        /// <param name="obj">补退单号</param>
        private void capture(object obj)
        {
            // The argument is cast to string below, so anything else throws InvalidCastException,
            // which the catch logs like any other error.
            try
            {
                // Despite its name, this variable holds the return order number passed in, not SQL
                // text.
                string sql = (string)obj;
                string deviceSerial = getMonitEquipment();//获取监控设备
                // Every request sent from here is marked as a return order with the fixed type
                // "R".
                string orderType = "R";
                if (!string.IsNullOrEmpty(deviceSerial))
                {
                    // The body is form-style key=value pairs, e.g.
                    // storeId=S01&orderId=R100&deviceSerial=D9&orderType=R.
                    string data = "storeId=" + UserLoginModel.PRODUCT_STORE_ID +
                    "&orderId=" + sql +
                    "&deviceSerial=" + deviceSerial +
                    "&orderType=" + orderType;
                    logger.Info("退货交易完成进行监控图片抓拍" + data);
                    // "capture" is appended directly to the STORE_CAPTURE system parameter, so
                    // that value must already end with the path separator for the request to reach
                    // the capture endpoint.
                    string url = SystemCommon.getStringSystemParam("STORE_CAPTURE");
                    // The reply is only written to the log; the method returns nothing, so callers
                    // cannot tell whether the capture succeeded.
                    string result = RestClient.returnPost(url + "capture", data);
                    logger.Info("退货抓拍返回结果：" + result);
                }
                else
                {
                    logger.Info("门店号为：" + UserLoginModel.PRODUCT_STORE_ID + "，设备号未维护：" + deviceSerial);
                }
            }
            catch (Exception ex)
            {
                // Every failure, including the database lookup and the HTTP post, is logged and
                // swallowed so the return flow is not interrupted.
                logger.Error("Pay capture:" + ex.Message + "获取导致当前异常的示例：" + ex.InnerException);
            }
        }
        #endregion
        #region 窗口已加载
        private void Pay_Load(object sender, EventArgs e)
        {
            // Without a pay type and an order number nothing is loaded, and gridControl1 keeps its
            // current data source.
            if (payType != null && !string.IsNullOrEmpty(serialNum))
            {
                DataBase db = new DataBase();
                StringBuilder sql = new StringBuilder();
                sql.Append("SELECT p.MAX_AMOUNT,p.PAYMENT_METHOD_TYPE_ID,pmt.DESCRIPTION ");
                sql.Append("FROM PAYMENT p LEFT JOIN PAYMENT_METHOD_TYPE pmt ON p.PAYMENT_METHOD_TYPE_ID = pmt.PAYMENT_METHOD_TYPE_ID ");
                // Quotes in the order number are doubled so they stay inside the SQL literal; the
                // filter keeps VIP-prefixed payment types but leaves out VIP_MEMBER.
                sql.Append("WHERE p.ORDER_ID = '" + serialNum.Replace("'", "''") + "' AND p.PAYMENT_METHOD_TYPE_ID LIKE 'VIP%'");
                sql.Append("AND p.PAYMENT_METHOD_TYPE_ID != 'VIP_MEMBER'");
                DataTable dt = db.GetDataTable(sql.ToString());
                // Both labels must hold numbers in the current culture's format, otherwise Convert
                // throws; nothing in this handler catches that.
                double paid = Convert.ToDouble(label_paid.Text);
                double amount = Convert.ToDouble(label4.Text);
                foreach (DataRow d in dt.Rows)
                {
                    // A null MAX_AMOUNT counts as 0. The total is cumulative: starting from 0.00
                    // with rows of 30 and 20, the label shows 30.00 and then 50.00.
                    paid += Convert.ToDouble(d["MAX_AMOUNT"] != DBNull.Value ? d["MAX_AMOUNT"] : "0");
                    label_paid.Text = paid.ToString("F2");
                    // pay is called once per row with the running paid total and the unchanged
                    // amount, e.g. (30, amount) and then (50, amount).
                    pay(paid, amount);

                    PayItem payItem = new PayItem();
                    // The index is the 1-based position the item will take in payList.
                    payItem.payItemIndex = payList.Count + 1;
                    // A fresh payment id is generated for each line rather than reusing the
                    // order's PAYMENT_ID.
                    payItem.paymentId = SetUpUUID.getPaymentUUID();
                    // Because of the LEFT JOIN, DESCRIPTION can be DBNull rather than null; the
                    // null check then passes and DBNull's ToString gives an empty string.
                    payItem.payMethod = d["DESCRIPTION"] != null ? d["DESCRIPTION"].ToString() : "";
                    payItem.shouldAmount = Convert.ToDecimal(amount);
                    payItem.maxAmount = Convert.ToDecimal(d["MAX_AMOUNT"] != DBNull.Value ? d["MAX_AMOUNT"] : "0");
                    payItem.payMethodTypeId = d["PAYMENT_METHOD_TYPE_ID"] != null ? d["PAYMENT_METHOD_TYPE_ID"].ToString() : "";
                    payItem.statusId = "PMNT_NOT_PAID";
                    // Formatting to text and parsing back drops the fractional seconds from the
                    // timestamp.
                    payItem.createdStamp = Convert.ToDateTime(DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss"));
                    payList.Add(payItem);
                    // Unlike showPayList, this loop adds one line per PAYMENT row even when a type
                    // id repeats. It only records the type id here, and showPayList checks that
                    // record later.
                    payItemListMethod.Add(payItem.payMethodTypeId);
                }
                gridControl1.DataSource = payList;
                gridControl1.RefreshDataSource();
            }
        }
        #endregion

        #region 初始化企迈会员储值付以及退货付方式
        public void showPayList()
        {
            // The match is exact, including the space inside the pay type text.
            if (payType != null && payType == "退 货")
            {
                if (!string.IsNullOrEmpty(returnPartyId) && !string.IsNullOrEmpty(serialNum))
                {
                    try
                    {
                        //查询退货交易会员储值付
                        string memberPayStr = "SELECT * FROM PAYMENT WHERE ORDER_ID = '" + serialNum.Replace("'", "''") + "' AND PAYMENT_METHOD_TYPE_ID = 'CRMMEMBERPAYMENTS'";
                        // db here is the form's own DataBase instance, not a local one as in the
                        // other queries.
                        decimal canMaxPay = 0;
                        DataTable memberPayTable = db.GetDataTable(memberPayStr);
                        if (memberPayTable.Rows.Count > 0)
                        {
                            string _sysTransactionId = "";
                            for (int i = 0; i < memberPayTable.Rows.Count; i++)
                            {
                                // Rows already fully refunded (MAX_AMOUNT <= RETURN_AMOUNT) are
                                // skipped. A DBNull in either column makes Convert throw, and the
                                // catch at the end of this method handles it.
                                if (Convert.ToDecimal(memberPayTable.Rows[i]["MAX_AMOUNT"]) <= Convert.ToDecimal(memberPayTable.Rows[i]["RETURN_AMOUNT"]))
                                {
                                    continue;
                                }
                                //可退会员储值付方式最大可退金额
                                canMaxPay = Convert.ToDecimal(memberPayTable.Rows[i]["MAX_AMOUNT"]) - Convert.ToDecimal(memberPayTable.Rows[i]["RETURN_AMOUNT"]);
                                //可退金额展示最大金额
                                maxMoney = Convert.ToDecimal(memberPayTable.Rows[i]["MAX_AMOUNT"]).ToString("F2");
                                //会员储值付支付方式id
                                paymentId = memberPayTable.Rows[i]["PAYMENT_ID"].ToString();
                                //会员储值付订单id
                                _sysTransactionId = memberPayTable.Rows[i]["SYS_TRANSACTION_ID"].ToString();
                            }
                            //可退会员储值付方式不为null则存入已付款明细
                            if (!string.IsNullOrEmpty(maxMoney))
                            {
                                // The paid total grows by the refundable remainder, not by the
                                // original amount; e.g. 10.00 paid plus a canMaxPay of 50 gives
                                // 60.00.
                                double paid = Convert.ToDouble(label_paid.Text);
                                double remain = Convert.ToDouble(label4.Text);
                                paid += Convert.ToDouble(canMaxPay.ToString());
                                label_paid.Text = paid.ToString("F2");
                                pay(paid, remain);
                                PayItem payItem = new PayItem();
                                payItem.payItemIndex = payList.Count + 1;
                                payItem.paymentId = paymentId;
                                payItem.payMethod = "会员储值付";
                                // shouldAmount takes label4's value as read just above, before pay
                                // runs.
                                payItem.shouldAmount = Convert.ToDecimal(remain);
                                payItem.maxAmount = Convert.ToDecimal(canMaxPay.ToString());
                                payItem.payMethodTypeId = "CRMMEMBERPAYMENTS";
                                payItem.statusId = "PMNT_NOT_PAID";
                                payItem.sysTransactionId = _sysTransactionId;
                                payItem.createdStamp = Convert.ToDateTime(DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss"));
                                // When a line of this type already exists, only its maxAmount
                                // grows, e.g. 30 + 50 = 80. The new item's paymentId and
                                // sysTransactionId are then discarded.
                                if (payItemListMethod.Contains("CRMMEMBERPAYMENTS"))
                                {
                                    foreach (PayItem item in payList)
                                    {
                                        if (item.payMethodTypeId == "CRMMEMBERPAYMENTS")
                                        {
                                            item.maxAmount += payItem.maxAmount;
                                            break;
                                        }
                                    }
                                }
                                else
                                {
                                    // Recording the type id lets a later pass merge into this line
                                    // instead of adding a second one.
                                    payList.Add(payItem);
                                    payItemListMethod.Add(payItem.payMethodTypeId);
                                }
                                gridControl1.RefreshDataSource();
                                gridControl1.DataSource = payList;
                            }
                        }
                        //查询退货交易会员电子券
                        string memberCouponStr = "SELECT * FROM PAYMENT WHERE ORDER_ID = '" + serialNum.Replace("'", "''") + "' AND PAYMENT_METHOD_TYPE_ID = 'CRMQUAN_PAY'";
                        decimal couponMaxPay = 0;
                        DataTable memberCouponTable = db.GetDataTable(memberCouponStr);
                        if (memberCouponTable.Rows.Count > 0)
                        {
                            string _sysTransactionId = "";
                            for (int i = 0; i < memberCouponTable.Rows.Count; i++)
                            {
                                // The coupon section repeats the stored-value logic, but the later
                                // block runs only when some row left a positive remainder.
                                if (Convert.ToDecimal(memberCouponTable.Rows[i]["MAX_AMOUNT"]) <= Convert.ToDecimal(memberCouponTable.Rows[i]["RETURN_AMOUNT"]))
                                {
                                    continue;
                                }
                                //可退会员电子券付方式最大可退金额
                                couponMaxPay = Convert.ToDecimal(memberCouponTable.Rows[i]["MAX_AMOUNT"]) - Convert.ToDecimal(memberCouponTable.Rows[i]["RETURN_AMOUNT"]);
                                //可退金额展示最大金额
                                maxMoney = Convert.ToDecimal(memberCouponTable.Rows[i]["MAX_AMOUNT"]).ToString("F2");
                                //会员电子券付支付方式id
                                paymentId = memberCouponTable.Rows[i]["PAYMENT_ID"].ToString();
                                //CRM订单id
                                _sysTransactionId = memberCouponTable.Rows[i]["SYS_TRANSACTION_ID"].ToString();
                            }
                            //可退会员电子券方式不为null则存入已付款明细
                            if (couponMaxPay > 0)
                            {
                                double paid = Convert.ToDouble(label_paid.Text);
                                double remain = Convert.ToDouble(label4.Text);
                                paid += Convert.ToDouble(couponMaxPay.ToString());
                                label_paid.Text = paid.ToString("F2");
                                pay(paid, remain);
                                PayItem payItem = new PayItem();
                                payItem.payItemIndex = payList.Count + 1;
                                payItem.paymentId = paymentId;
                                payItem.payMethod = "会员电子券";
                                payItem.shouldAmount = Convert.ToDecimal(remain);
                                payItem.maxAmount = Convert.ToDecimal(couponMaxPay.ToString());
                                payItem.payMethodTypeId = "CRMQUAN_PAY";
                                payItem.statusId = "PMNT_NOT_PAID";
                                payItem.createdStamp = Convert.ToDateTime(DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss"));
                                payItem.sysTransactionId = _sysTransactionId;
                                if (payItemListMethod.Contains("CRMQUAN_PAY"))
                                {
                                    foreach (PayItem item in payList)
                                    {
                                        if (item.payMethodTypeId == "CRMQUAN_PAY")
                                        {
                                            item.maxAmount += payItem.maxAmount;
                                            break;
                                        }
                                    }
                                }
                                else
                                {
                                    payList.Add(payItem);
                                    payItemListMethod.Add(payItem.payMethodTypeId);
                                }
                                gridControl1.RefreshDataSource();
                                gridControl1.DataSource = payList;
                            }
                        }
                        //查询退货交易会员积分抵现
                        string integralPayStr = "SELECT * FROM PAYMENT WHERE ORDER_ID = '" + serialNum.Replace("'", "''") + "' AND PAYMENT_METHOD_TYPE_ID = 'CRMJIFEN_PAY'";
                        decimal integralMaxPay = 0;
                        DataTable integralPayTable = db.GetDataTable(integralPayStr);
                        if (integralPayTable.Rows.Count > 0)
                        {
                            // The query filters on ORDER_ID, so any matched row gives the same
                            // order number as serialNum, and that value becomes the item's
                            // sysTransactionId.
                            string orderId = "";
                            string _sysTransactionId = "";
                            for (int i = 0; i < integralPayTable.Rows.Count; i++)
                            {
                                if (Convert.ToDecimal(integralPayTable.Rows[i]["MAX_AMOUNT"]) <= Convert.ToDecimal(integralPayTable.Rows[i]["RETURN_AMOUNT"]))
                                {
                                    continue;
                                }
                                //可退会员积分抵现方式最大可退金额
                                integralMaxPay = Convert.ToDecimal(integralPayTable.Rows[i]["MAX_AMOUNT"]) - Convert.ToDecimal(integralPayTable.Rows[i]["RETURN_AMOUNT"]);
                                //可退金额展示最大金额
                                maxMoney = Convert.ToDecimal(integralPayTable.Rows[i]["MAX_AMOUNT"]).ToString("F2");
                                //会员积分抵现支付方式id
                                paymentId = integralPayTable.Rows[i]["PAYMENT_ID"].ToString();
                                //会员积分抵现销售订单id
                                orderId = integralPayTable.Rows[i]["ORDER_ID"].ToString();
                            }
                            //可退会员积分抵现方式不为null则存入已付款明细
                            if (integralMaxPay > 0)
                            {
                                double paid = Convert.ToDouble(label_paid.Text);
                                double remain = Convert.ToDouble(label4.Text);
                                paid += Convert.ToDouble(integralMaxPay.ToString());
                                label_paid.Text = paid.ToString("F2");
                                pay(paid, remain);
                                PayItem payItem = new PayItem();
                                payItem.payItemIndex = payList.Count + 1;
                                payItem.paymentId = paymentId;
                                payItem.payMethod = "积分抵现";
                                payItem.shouldAmount = Convert.ToDecimal(remain);
                                payItem.maxAmount = Convert.ToDecimal(integralMaxPay.ToString());
                                payItem.payMethodTypeId = "CRMJIFEN_PAY";
                                payItem.statusId = "PMNT_NOT_PAID";
                                // Points lines store the order id rather than the
                                // SYS_TRANSACTION_ID used by the stored-value and coupon lines.
                                payItem.sysTransactionId = orderId;
                                payItem.createdStamp = Convert.ToDateTime(DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss"));
                                if (payItemListMethod.Contains("CRMJIFEN_PAY"))
                                {
                                    foreach (PayItem item in payList)
                                    {
                                        if (item.payMethodTypeId == "CRMJIFEN_PAY")
                                        {
                                            // Merges into the existing points line in the same way
                                            // as the other two sections.
                                            item.maxAmount += payItem.maxAmount;
                                            break;
                                        }
                                    }
                                }
                                else
                                {
                                    payList.Add(payItem);
                                    payItemListMethod.Add(payItem.payMethodTypeId);
                                }
                                gridControl1.RefreshDataSource();
                                gridControl1.DataSource = payList;
                            }
                        }
                        //付款明细里已有的付款方式从退货付款方式中删除
                        foreach (PayItem payItem in payList)
                        {
                            // For each payment line, only the first return method with the same
                            // type id is removed, so methods already shown in the details cannot
                            // be picked again.
                            PayMethods tempModel = returnPayList.Where(s => (s.paymentMethodTypeId == payItem.payMethodTypeId)).FirstOrDefault();
                            returnPayList.Remove(tempModel);
                        }
                        //根据该集合个数添加排序
                        foreach (PayMethods method in returnPayList)
                        {
                            // Renumbers the remaining methods from 1 after the removals; e.g. four
                            // methods with the second removed become 1, 2, 3.
                            method.payTypeIndex = returnPayList.IndexOf(method) + 1;
                        }
                        gridControl2.RefreshDataSource();
                        gridControl2.DataSource = returnPayList;
                    }
                    catch (Exception e)
                    {
                        // An error stops the remaining sections, but lines already added to
                        // payList and labels already updated stay as they are.
                        logger.Error("Pay showPayList:" + e.Message + "获取导致当前异常的示例：" + e.InnerException);
                        TipsDialog.show("提示信息", "退单企迈会员查询支付方式失败，请稍后再试！");
                        TipsDialog.second = 3;
                        TipsDialog.dialog.timer1.Enabled = true;
                        return;
                    }
                }
            }
        }

        /// <summary>
        /// 获取下单支付类型
        /// </summary>
        /// <returns></returns>
        public string getPaymentMethodTypeId()
        {
            // Returns the type id of the first payment row whose type ends in _PLATFORM, or an
            // empty string when there is none.
            string tempStr = "";
            DataBase db = new DataBase();
            // In LIKE, the underscore is a single-character wildcard, so the pattern matches any
            // type id that ends in PLATFORM with at least one character before it.
            string sql = string.Format(" SELECT *  from  PAYMENT where order_id=@orderId  and PAYMENT_METHOD_TYPE_ID LIKE '%_PLATFORM';");
            // As in getMonitEquipment, a null serialNum is sent as DBNull and simply matches no
            // rows.
            SqlParameter[] parameters = new SqlParameter[] { new SqlParameter("@orderId", (object)serialNum ?? DBNull.Value) };
            List<PaymentModel> list = db.GetDataSql<PaymentModel>(sql.ToString(), parameters);

            if (list != null && list.Count > 0)
            {
                if (!string.IsNullOrEmpty(list[0].PAYMENT_METHOD_TYPE_ID))
                {
                    tempStr = list[0].PAYMENT_METHOD_TYPE_ID;
                }
            }
            return tempStr;
        }
        #endregion

        private static void FlushMemory()
        {
            // A full collection runs, and then pending finalizers are waited for, so objects freed
            // by finalizers can be released before the working set is trimmed.
            GC.Collect();
            GC.WaitForPendingFinalizers();
            if (Environment.OSVersion.Platform == PlatformID.Win32NT)
            {
                // 获得本进程的句柄
                IntPtr currentProcess = Process.GetCurrentProcess().Handle;
                // Passing -1 for both sizes is the Win32 request to remove as many pages as
                // possible from the process working set.
                SetProcessWorkingSetSize(currentProcess, -1, -1);
            }
        }

        #region 支付明细上一页按钮
        private void simpleButton_UP_Click(object sender, EventArgs e)//支付明细上一页按钮
        {
            try
            {
                // Only the grid that has focus is paged; if neither has focus the button does
                // nothing.
                if (gridControl1.Focused)
                {
                    // At the top already, the page counter is reset to 1 and the first row gets
                    // focus.
                    if (gridView1.TopRowIndex == 0)
                    {
                        gridPage1 = 1;
                        gridView1.FocusedRowHandle = 0;
                    }
                    else
                    {
                        // gridPage1 is a 1-based page counter kept in step with TopRowIndex, and
                        // each page is five rows.
                        gridPage1 -= 1;
                        if (gridPage1 == 1)
                        {
                            gridView1.TopRowIndex = 0;
                            gridView1.FocusedRowHandle = 0;
                        }
                        else
                        {
                            // Scrolls up by five rows, e.g. page 3 with top row 10 becomes page 2
                            // with top row 5, and focus moves to that top row.
                            gridView1.TopRowIndex = gridView1.TopRowIndex - 5;
                            gridView1.FocusedRowHandle = gridView1.TopRowIndex;
                        }
                    }
                }
                else if (gridControl2.Focused)
                {
                    // With five rows or fewer, all rows fit on one page, so the button moves focus
                    // up one row and stops at the first row.
                    if (gridView2.RowCount <= 5 && gridView2.FocusedRowHandle == 0)
                    {
                        return;
                    }
                    else if (gridView2.RowCount <= 5)
                    {
                        gridView2.FocusedRowHandle -= 1;
                    }
                    else
                    {
                        gridPage2 -= 1;
                        if (gridPage2 == 1)
                        {
                            // Going back to page 1 always snaps to row 0, even after an
                            // end-aligned last page that left a partial offset.
                            gridView2.TopRowIndex = 0;
                            gridView2.FocusedRowHandle = 0;
                        }
                        else
                        {
                            gridView2.TopRowIndex = gridView2.TopRowIndex - 5;
                            gridView2.FocusedRowHandle = gridView2.TopRowIndex;
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                logger.Error("ReturnsPay simpleButton_UP_Click exception:" + ex.Message + "获取导致当前异常的示例：" + ex.InnerException);
                TipsDialog.show("提示信息", "失败原因： 明细上翻加载数据异常，请稍后再试！");
                TipsDialog.second = 3;
                TipsDialog.dialog.timer1.Enabled = true;
            }
        }
        #endregion
        #region 支付明细下一页按钮
        private void simpleButton_DOWN_Click(object sender, EventArgs e)
        {
            try
            {
                if (gridControl1.Focused)
                {
                    // Page count rounds up: 12 rows give ceil(12 / 5) = 3 pages.
                    int num1 = (int)Math.Ceiling(Convert.ToDouble(gridView1.RowCount) / Convert.ToDouble(5));
                    if (gridPage1 == num1)
                    {
                        // On the last page, the button only moves focus to the final row.
                        gridView1.FocusedRowHandle = gridView1.RowCount - 1;
                    }
                    else if (gridPage1 < num1)
                    {
                        gridPage1 += 1;
                        if (gridPage1 == num1)
                        {
                            // The last page is aligned to show the final five rows, e.g. 12 rows
                            // give top row 7 and focus on row 11, so it can overlap the page
                            // before it.
                            gridView1.TopRowIndex = gridView1.RowCount - 5;
                            gridView1.FocusedRowHandle = gridView1.RowCount - 1;
                        }
                        else
                        {
                            gridView1.TopRowIndex = gridView1.TopRowIndex + 5;
                            gridView1.FocusedRowHandle = gridView1.TopRowIndex;
                        }
                    }
                }
                else if (gridControl2.Focused)
                {
                    int num2 = (int)Math.Ceiling(Convert.ToDouble(gridView2.RowCount) / Convert.ToDouble(5));
                    // With five rows or fewer the button moves focus down one row and stops at the
                    // last row.
                    if (gridView2.RowCount <= 5 && gridView2.FocusedRowHandle == gridView2.RowCount - 1)
                    {
                        return;
                    }
                    else if (gridView2.RowCount <= 5)
                    {
                        gridView2.FocusedRowHandle += 1;
                    }
                    else
                    {
                        // Larger lists page by five in the same way as gridView1, using their own
                        // gridPage2 counter.
                        if (gridPage2 < num2)
                        {
                            gridPage2 += 1;
                            if (gridPage2 == num2)
                            {
                                gridView2.TopRowIndex = gridView2.RowCount - 5;
                                gridView2.FocusedRowHandle = gridView2.RowCount - 1;
                            }
                            else
                            {
                                gridView2.TopRowIndex = gridView2.TopRowIndex + 5;
                                gridView2.FocusedRowHandle = gridView2.TopRowIndex;
                            }
                        }
                        else if (gridPage2 == num2)
                        {
                            // Already on the last page, so nothing moves.
                            return;
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                logger.Error("ReturnsPay simpleButton_DOWN_Click exception:" + ex.Message + "获取导致当前异常的示例：" + ex.InnerException);
                TipsDialog.show("提示信息", "失败原因： 明细下翻加载数据异常，请稍后再试！");
                TipsDialog.second = 3;
                TipsDialog.dialog.timer1.Enabled = true;
            }
        }
        #endregion
        #region 付款界面线条
        private void label6_Paint(object sender, PaintEventArgs e)
        {
            // Draws a one-pixel black line along the bottom edge of the label, from x = 1 to its
            // full width.
            e.Graphics.DrawLine(Pens.Black, new Point(1, label6.Height - 1), new Point(label6.Width, label6.Height - 1));
        }
        #endregion

        #region 读取本地日志
        /// <summary>
        /// 退货支付方式失败时移动支付异常入参打印原因
        /// </summary>
        public void getLog()
        {
            // Reads the payment component's log under DLLS in the working directory. Nothing
            // happens when the file is absent, and failMessage keeps its previous value.
            string path = Environment.CurrentDirectory + "\\DLLS\\log.txt";
            if (System.IO.File.Exists(path))
            {
                DateTime timeNow = DateTime.Now;
                // Builds a zero-padded month-day key, e.g. March 5 gives "03-05", the same as
                // timeNow.ToString("MM-dd").
                string nM = timeNow.Month.ToString();
                if (nM.Length < 2)
                {
                    nM = "0" + nM;
                }
                string nD = timeNow.Day.ToString();
                if (nD.Length < 2)
                {
                    nD = "0" + nD;
                }
                string newDate = nM + "-" + nD;//获取到此时此刻的日期
                List<string> logsList = new List<string>();
                try
                {
                    using (System.IO.StreamReader sr = new System.IO.StreamReader(path, Encoding.GetEncoding("GB2312")))
                    {
                        string line;
                        while ((line = sr.ReadLine()) != null)
                        {
                            // Any line that contains the key anywhere is kept, not only lines that
                            // start with it.
                            if (line.Contains(newDate))
                            {
                                logsList.Add(line);
                            }
                        }
                    }
                    for (int i = 0; i < logsList.Count(); i++)
                    {
                        // The current time is converted to text and back to a TimeSpan, so this
                        // depends on the culture's long time format being parseable by
                        // TimeSpan.Parse; a parse error reaches the catch.
                        string currentTime = timeNow.ToLongTimeString();
                        TimeSpan tsNew = TimeSpan.Parse(currentTime);//字符串转时间
                        tsNew = tsNew.Add(TimeSpan.FromSeconds(10));
                        string[] lastTime = logsList[i].Split('|');
                        // The second '|' field must be a time; lines are kept when it falls
                        // between now and now + 10 s, e.g. a 14:03:05 entry is kept when now is
                        // from 14:02:55 to 14:03:05.
                        if (TimeSpan.Parse(currentTime) <= TimeSpan.Parse(lastTime[1]))
                        {
                            if (TimeSpan.Parse(lastTime[1]) <= tsNew)
                            {
                                // temporaryList is a form field that is not cleared here, so lines
                                // matched by earlier calls are still in it.
                                temporaryList.Add(logsList[i]);
                            }
                        }
                    }
                    if (temporaryList != null && temporaryList.Count() > 0)
                    {
                        for (int i = 0; i < temporaryList.Count(); i++)
                        {
                            // Only lines that contain failLineTag are used, and the last such line
                            // sets failMessage.
                            if (temporaryList[i].Contains(failLineTag))
                            {
                                string[] item = temporaryList[i].Split('|');
                                string datetime = "";
                                string time = "";
                                string retrieval = "";
                                string fail = "";
                                datetime = item[0];
                                time = item[1];
                                retrieval = item[2];
                                // fail becomes the text after the first "STR_IN :" marker, up to
                                // any second marker, and is empty when the line has no marker.
                                string[] failParts = temporaryList[i].Split(new string[] { "STR_IN :" }, StringSplitOptions.None);
                                if (failParts.Length > 1)
                                {
                                    fail = failParts[1].Trim();
                                }
                                // The first two '|' fields give the date and time shown in the
                                // message.
                                failMessage = "支付失败时间：" + datetime + " " + time + "支付原因：" + fail;
                            }
                        }
                    }
                    else
                    {
                        // Set only when no lines at all fell within the time window; if lines
                        // matched but none has the failure tag, failMessage keeps its earlier
                        // value.
                        failMessage = "   移动支付退款失败   ";
                    }
                }
                catch (Exception ex)
                {
                    // Read or parse errors are logged and shown to the user for three seconds;
                    // failMessage is left as it was.
                    logger.Error("ReturnsPay getLog exception:" + ex.Message + "获取导致当前异常的示例：" + ex.InnerException);
                    TipsDialog.show("提示信息", "失败原因：" + ex.Message);
                    TipsDialog.second = 3;
                    TipsDialog.dialog.timer1.Enabled = true;
                }
            }
        }
        #endregion

        protected override void Dispose(bool disposing)
        {
            // The components container is disposed only on an explicit Dispose call, not during
            // finalization; the base form's cleanup then runs in both cases.
            if (disposing && components != null)
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }
    }
}
