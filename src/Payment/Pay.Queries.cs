/*
 * Builds the checkout form's coupon, payment and store queries and its helpers. GetCoupon2 takes a
 * member phone and the sale items, posts them to the CRM coupon service and reads the response
 * code and member balances. From these it either opens CRMCouponWin in one of three layouts or
 * writes a status string into resultCoupon. The other methods read the local database with SQL
 * built by string concatenation, with each quoted value first passed through EscapeSqlValue. For a
 * return, showPayList adds the refundable CRM member balance, coupon and points payments into
 * payList and the paid label. The rest page the promotion list box four rows at a time, read store
 * switches and report a preset-tool trade payment.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Drawing;
using System.Linq;
using System.Text;
using System.Windows.Forms;
using PosCommons.Model.ProductModel;
using DevExpress.XtraEditors.Controls;
using PosCommons.Database;
using System.Data.SqlClient;
using PosCommons.Moudule;
using NLog;
using PosCommons.Cache;
using System.IO.Ports;
using PosCommons;
using System.Management;
using PosCommons.Model;
using PosCommons.UI;
using Newtonsoft.Json.Linq;
using Newtonsoft.Json;
using PosCommons.CommonMethod;
using PosCommons.NetWork;
using PosCommons.Model.Temp;
using PosCommons.Tools;
using DevExpress.XtraGrid.Columns;
using PosCommons.Model.UserModel;
using PosCommons.Service;
using PosCommons.Request;

namespace payment
{
    public partial class Pay : BaseForm
    {
        #region 优惠卷
        /// <summary>
        /// 调用会员获取APP优惠券信息接口 coupontoziyan/usableCouponList
        /// </summary>
        private void GetCoupon2(object obj)
        {
            // The finally block sets isCancel to true, so one pass through the body ends the loop.
            // A caller must clear isCancel before starting this method if it is to run at all.
            while (!isCancel)
            {
                // The thread argument must be a dictionary holding "partyId" (the member phone)
                // and "saleitem" (a List<SaleItem>). A missing key throws inside the try and ends
                // as resultCoupon = "othererror".
                Dictionary<string, Object> dic = (Dictionary<string, Object>)obj;
                try
                {
                    if (dic != null)
                    {
                        // The request body is built by hand as a JSON-like string with phone, the
                        // logged-in store id and a productData array. Values are inserted without
                        // escaping, so any quote inside a value ends up in the body as it is.
                        String dataJson = "{phone:\"" + dic["partyId"] + "\","
                        + "storeId:\"" + UserLoginModel.PRODUCT_STORE_ID + "\","
                        + "productData:[";
                        // The same sale list is later passed to every CRMCouponWin this method
                        // opens.
                        List<SaleItem> sil = (List<SaleItem>)dic["saleitem"];
                        string productData = string.Empty;
                        if (sil != null && sil.Count > 0)
                        {
                            foreach (SaleItem si in sil)
                            {
                                // Adds one object per sale line, carrying quantity, unit price and
                                // the actually paid amount, each followed by a comma.
                                productData += "{productId:\"" + si.productId + "\","
                                + "quantity:\"" + si.saleNum + "\","
                                + "productUnitPrice:\"" + si.unitPrice + "\","
                                + "actualAmount:\"" + si.realPay + "\""
                                + "},";
                            }
                            // Removes the trailing comma left by the loop. For two items the array
                            // reads [{...},{...}] instead of ending in ",".
                            productData = productData.TrimEnd(',');
                            dataJson += productData + "]}";
                        }

                        // The base CRM address is read from the ZTCRMPAY_URL system parameter each
                        // time, so a changed setting takes effect on the next lookup.
                        restful = SystemCommon.getStringSystemParam("ZTCRMPAY_URL");
                        logger.Info("Crm获取可用会员优惠券信息接口 请求地址" + restful);
                        logger.Info("获取可用会员优惠券信息接口 请求参数" + dataJson);

                        // The first attempt uses postForCrm2. A reply containing the network-error
                        // marker text moves to the fallback below; any other reply is parsed in
                        // the else branch further down.
                        string retJsonStr = RestClient.postForCrm2(restful + "coupontoziyan/usableCouponList", dataJson);
                        if (retJsonStr.Contains("网络异常"))//读取系统参数手动链接网络
                        {
                            // Fallback path: the base address comes from the REGEXP_STR column of
                            // the ZTCRMPAY_URL row through getNetwork, and the post uses
                            // postForCrm instead of postForCrm2.
                            string network = "ZTCRMPAY_URL";
                            string network_Id = getNetwork(network);
                            retJsonStr = RestClient.postForCrm(network_Id + "coupontoziyan/usableCouponList", dataJson);
                            if (retJsonStr.Contains("网络异常"))
                            {
                                // "neterror" is the only result this method gives when both
                                // attempts report the network-error marker.
                                resultCoupon = "neterror";
                            }
                            else
                            {
                                logger.Info("Crm获取可用会员优惠券信息接口  返回数据：" + retJsonStr);

                                // The reply must parse as a JSON object. A non-object or malformed
                                // reply throws and is reported as "othererror" by the catch.
                                JObject jsonObj3 = (JObject)JsonConvert.DeserializeObject(retJsonStr);
                                // The branches below must stay in this order. Code 200 is tested
                                // first, then the points condition for any other code, and only
                                // after that code 400.
                                if (jsonObj3["code"] != null)
                                {
                                    if ("200".Equals(jsonObj3["code"].ToString()))
                                    {
                                        // On success the coupon list is stored in the shared
                                        // couponList field, where the coupon window can read it.
                                        couponList = JsonConvert.DeserializeObject<List<CouponModel>>(jsonObj3["result"].ToString());

                                        // A 200 reply with an empty or null list opens nothing and
                                        // leaves resultCoupon unchanged.
                                        if (couponList != null && couponList.Count > 0)
                                        {
                                            if (dialog != null)
                                            {
                                                if (!dialog.IsDisposed)//上次弹框没有关闭强制关闭上次弹框
                                                {
                                                    dialog.Dispose();
                                                    dialog.Close();
                                                }
                                            }
                                            // CRMCouponWin receives this form, the sale lines and
                                            // wholeOrderPrice.
                                            CRMCouponWin crmCW = new CRMCouponWin(this, sil, wholeOrderPrice);

                                            // Coupon-list layout: panel2 and panel4 are hidden and
                                            // disabled, so only the default list area stays in
                                            // use.
                                            crmCW.panel2.Visible = false;
                                            crmCW.panel2.Enabled = false;
                                            crmCW.panel4.Visible = false;
                                            crmCW.panel4.Enabled = false;

                                            // ShowDialog blocks this worker thread until the
                                            // window closes, and only then does the finally block
                                            // run.
                                            crmCW.ShowDialog();
                                        }

                                    }
                                    else if ((!string.IsNullOrEmpty(partyIntegral)) && (Convert.ToDouble(partyIntegral) >= 100) && (networkStr.Contains('Y')) && (zYPosIntegralsList != null) && (zYPosIntegralsList.Count > 0))
                                    {
                                        if (dialog != null)
                                        {
                                            if (!dialog.IsDisposed)//上次弹框没有关闭强制关闭上次弹框
                                            {
                                                dialog.Dispose();
                                                dialog.Close();
                                            }
                                        }
                                        // This branch is reached for any non-200 code, including
                                        // 400, when the member has at least 100 points, networkStr
                                        // contains 'Y' and zYPosIntegralsList has entries.
                                        // Example: code "400" with partyIntegral "150" opens this
                                        // layout, not the balance one.
                                        CRMCouponWin crmCW = new CRMCouponWin(this, sil, wholeOrderPrice);
                                        crmCW.panel2.Visible = false;
                                        crmCW.panel2.Enabled = false;
                                        // Points layout: panel4 is shown, and the coupon list,
                                        // paging and the two action buttons are hidden.
                                        crmCW.panel4.Visible = true;
                                        crmCW.panel4.Enabled = true;
                                        crmCW.listView1.Visible = false;
                                        crmCW.prevPage.Visible = false;
                                        crmCW.nextPage.Visible = false;
                                        crmCW.simpleButton1.Visible = false;
                                        crmCW.simpleButtonBtn.Visible = false;
                                        // The blue background marks the active tab: jfButton here,
                                        // phoneNum in the balance layout. CounponNum is always
                                        // greyed and disabled.
                                        crmCW.jfButton.Appearance.BackColor = Color.Blue;
                                        crmCW.phoneNum.Appearance.BackColor = Color.DarkGray;
                                        crmCW.CounponNum.Appearance.BackColor = Color.DarkGray;
                                        crmCW.CounponNum.Enabled = false;
                                        crmCW.ShowDialog();
                                    }
                                    else if ("400".Equals(jsonObj3["code"].ToString()))
                                    {
                                        // Code 400 with fewer than 100 points, for example, falls
                                        // here. memberLeftMoney "0" or empty gives "404"; "20"
                                        // opens the balance layout.
                                        if (string.IsNullOrEmpty(memberLeftMoney) || Convert.ToDouble(memberLeftMoney) <= 0)
                                        {
                                            resultCoupon = "404";
                                        }
                                        else
                                        {
                                            if (dialog != null)
                                            {
                                                if (!dialog.IsDisposed)//上次弹框没有关闭强制关闭上次弹框
                                                {
                                                    dialog.Dispose();
                                                    dialog.Close();
                                                }

                                            }
                                            CRMCouponWin crmCW = new CRMCouponWin(this, sil, wholeOrderPrice);
                                            // Balance layout: panel2 is shown and enabled while
                                            // panel4 and the coupon list controls are hidden.
                                            crmCW.panel2.Visible = true;
                                            crmCW.panel2.Enabled = true;
                                            crmCW.panel4.Visible = false;
                                            crmCW.panel4.Enabled = false;
                                            crmCW.listView1.Visible = false;
                                            crmCW.prevPage.Visible = false;
                                            crmCW.nextPage.Visible = false;
                                            crmCW.simpleButton1.Visible = false;
                                            crmCW.simpleButtonBtn.Visible = false;
                                            crmCW.phoneNum.Appearance.BackColor = Color.Blue;
                                            crmCW.jfButton.Appearance.BackColor = Color.DarkGray;
                                            crmCW.CounponNum.Appearance.BackColor = Color.DarkGray;
                                            crmCW.CounponNum.Enabled = false;
                                            crmCW.ShowDialog();
                                        }
                                    }
                                    else
                                    {
                                        // Any other code that fails the points test ends as "404".
                                        resultCoupon = "404";
                                    }
                                }
                                else
                                {
                                    // A reply with no "code" property is treated the same as a
                                    // non-usable reply.
                                    resultCoupon = "404";
                                }
                            }


                        }
                        else
                        {
                            // Primary path: the reply from postForCrm2 goes through the same
                            // decision tree as the fallback branch above. A change to either copy
                            // must be made in both.
                            logger.Info("Crm获取可用会员优惠券信息接口  返回数据：" + retJsonStr);

                            // Same parsing rule as the fallback: a malformed reply throws and
                            // becomes "othererror".
                            JObject jsonObj3 = (JObject)JsonConvert.DeserializeObject(retJsonStr);
                            if (jsonObj3["code"] != null)
                            {
                                if ("200".Equals(jsonObj3["code"].ToString()))
                                {
                                    couponList = JsonConvert.DeserializeObject<List<CouponModel>>(jsonObj3["result"].ToString());

                                    if (couponList != null && couponList.Count > 0)
                                    {
                                        if (dialog != null)
                                        {
                                            if (!dialog.IsDisposed)//上次弹框没有关闭强制关闭上次弹框
                                            {
                                                dialog.Dispose();
                                                dialog.Close();
                                            }
                                        }
                                        CRMCouponWin crmCW = new CRMCouponWin(this, sil, wholeOrderPrice);
                                        crmCW.panel2.Visible = false;
                                        crmCW.panel2.Enabled = false;
                                        crmCW.panel4.Visible = false;
                                        crmCW.panel4.Enabled = false;
                                        crmCW.ShowDialog();
                                    }

                                }
                                else if ((!string.IsNullOrEmpty(partyIntegral)) && (Convert.ToDouble(partyIntegral) >= 100) && (networkStr.Contains('Y')) && (zYPosIntegralsList != null) && (zYPosIntegralsList.Count > 0))
                                {
                                    if (dialog != null)
                                    {
                                        if (!dialog.IsDisposed)//上次弹框没有关闭强制关闭上次弹框
                                        {
                                            dialog.Dispose();
                                            dialog.Close();
                                        }
                                    }
                                    // Same points layout as in the fallback branch, opened under
                                    // the same condition.
                                    CRMCouponWin crmCW = new CRMCouponWin(this, sil, wholeOrderPrice);
                                    crmCW.panel2.Visible = false;
                                    crmCW.panel2.Enabled = false;
                                    crmCW.panel4.Visible = true;
                                    crmCW.panel4.Enabled = true;
                                    crmCW.listView1.Visible = false;
                                    crmCW.prevPage.Visible = false;
                                    crmCW.nextPage.Visible = false;
                                    crmCW.simpleButton1.Visible = false;
                                    crmCW.simpleButtonBtn.Visible = false;
                                    crmCW.jfButton.Appearance.BackColor = Color.Blue;
                                    crmCW.phoneNum.Appearance.BackColor = Color.DarkGray;
                                    crmCW.CounponNum.Appearance.BackColor = Color.DarkGray;
                                    crmCW.CounponNum.Enabled = false;
                                    crmCW.ShowDialog();
                                }
                                else if ("400".Equals(jsonObj3["code"].ToString()))
                                {
                                    // Same memberLeftMoney rule as the fallback: zero, negative or
                                    // empty gives "404".
                                    if (string.IsNullOrEmpty(memberLeftMoney) || Convert.ToDouble(memberLeftMoney) <= 0)
                                    {
                                        resultCoupon = "404";
                                    }
                                    else
                                    {
                                        if (dialog != null)
                                        {
                                            if (!dialog.IsDisposed)//上次弹框没有关闭强制关闭上次弹框
                                            {
                                                dialog.Dispose();
                                                dialog.Close();
                                            }

                                        }
                                        // Same balance layout as in the fallback branch.
                                        CRMCouponWin crmCW = new CRMCouponWin(this, sil, wholeOrderPrice);
                                        crmCW.panel2.Visible = true;
                                        crmCW.panel2.Enabled = true;
                                        crmCW.panel4.Visible = false;
                                        crmCW.panel4.Enabled = false;
                                        crmCW.listView1.Visible = false;
                                        crmCW.prevPage.Visible = false;
                                        crmCW.nextPage.Visible = false;
                                        crmCW.simpleButton1.Visible = false;
                                        crmCW.simpleButtonBtn.Visible = false;
                                        crmCW.phoneNum.Appearance.BackColor = Color.Blue;
                                        crmCW.jfButton.Appearance.BackColor = Color.DarkGray;
                                        crmCW.CounponNum.Appearance.BackColor = Color.DarkGray;
                                        crmCW.CounponNum.Enabled = false;
                                        crmCW.ShowDialog();
                                    }
                                }
                                else
                                {
                                    resultCoupon = "404";
                                }

                            }
                            else
                            {
                                resultCoupon = "404";
                            }
                        }

                    }
                }
                catch (Exception ex)
                {
                    logger.Error("Pay GetCoupon2:" + ex.Message + "获取导致当前异常的示例：" + ex.InnerException);
                    resultCoupon = "othererror";
                }
                finally
                {
                    // Setting isCancel here, whatever the outcome, is what stops the while loop
                    // after one pass.
                    isCancel = true;
                }
            }
        }

        /// <summary>
        /// Doubles each single quote so the value stays inside the surrounding SQL quotes, for
        /// example a'b becomes a''b. Null is passed through as null.
        /// </summary>
        private static string EscapeSqlValue(string value)
        {
            return value == null ? null : value.Replace("'", "''");
        }

        //获取读取系统参数链接网络

        public string getNetwork(string network)
        {
            String str = "";
            // Returns the REGEXP_STR of the first SYSTEM_PARAM row whose PARAM_NAME matches. It
            // returns an empty string when there is no row or the column is empty.
            DataBase dataBaBase = new DataBase();
            StringBuilder stringBulder = new StringBuilder();
            // GetDataSql maps the selected column onto SystemParam, so the column alias must keep
            // the name REGEXP_STR.
            stringBulder.Append(" select  REGEXP_STR  from SYSTEM_PARAM where PARAM_NAME=  '" + EscapeSqlValue(network) + "' ");
            var list = dataBaBase.GetDataSql<SystemParam>(stringBulder.ToString(), null);
            if (list != null && list.Count > 0)
            {
                if (!String.IsNullOrEmpty(list[0].REGEXP_STR))
                {
                    str = list[0].REGEXP_STR;
                }
            }
            return str;
        }


        /// <summary>
        /// Page-up for the promotion list, which pages four rows at a time and tracks the page in
        /// currentItemPage.
        /// </summary>
        private void button1_Click(object sender, EventArgs e)
        {
            try
            {
                // Already at the top: the page counter is reset to 1 so it cannot drift below the
                // visible position.
                if (listBox_promoInfo.TopIndex == 0)
                {
                    currentItemPage = 1;
                    return;
                }
                // Going back to page 1 snaps to row 0. Any other page moves the top row up by
                // four.
                currentItemPage -= 1;
                if (currentItemPage == 1)
                    listBox_promoInfo.TopIndex = 0;
                else
                    listBox_promoInfo.TopIndex -= 4;
            }
            catch (Exception ex)
            {
                logger.Error("Pay button1_Click:" + ex.Message + "获取导致当前异常的示例：" + ex.InnerException);
                TipsDialog.show("提示信息", "促销活动明细上翻失败，请稍后再试！");
                TipsDialog.second = 3;
                TipsDialog.dialog.timer1.Enabled = true;
            }

        }

        /// <summary>
        /// Page-down for the promotion list, four rows per page.
        /// </summary>
        private void button2_Click(object sender, EventArgs e)
        {
            try
            {
                // Number of pages is the row count over four, rounded up. Example: 10 rows give
                // Ceiling(2.5) = 3 pages.
                int pageCountMax = (int)Math.Ceiling(Convert.ToDouble(listBox_promoInfo.Items.Count) / Convert.ToDouble(4));
                if (currentItemPage == pageCountMax)
                {
                    return;
                }
                if (currentItemPage < pageCountMax)
                {
                    currentItemPage += 1;
                    // The last page is aligned so its final row sits at the bottom. With 10 rows,
                    // moving to page 3 sets TopIndex to 10 - 4 = 6, showing rows 6 to 9.
                    if (currentItemPage == pageCountMax)
                    {
                        listBox_promoInfo.TopIndex = listBox_promoInfo.Items.Count - 4;
                    }
                    else
                    {
                        // Earlier pages advance by exactly four rows.
                        listBox_promoInfo.TopIndex += 4;
                    }
                }
            }
            catch (Exception ex)
            {
                logger.Error("Pay button2_Click:" + ex.Message + "获取导致当前异常的示例：" + ex.InnerException);
                TipsDialog.show("提示信息", "促销活动明细下翻失败，请稍后再试！");
                TipsDialog.second = 3;
                TipsDialog.dialog.timer1.Enabled = true;
            }
        }
        #endregion

        
        #region 翻唱支付方式
        /// <summary>
        /// 本地翻译
        /// </summary>
        /// <param name="paymentTypeId"></param>
        /// <returns></returns>
        public ReturnBaseModel queryMobilePayment(String paymentTypeId, ref String description)
        {
            // Looks up a payment type's display name in MIYA_PAYMENT_TYPE. The name is returned
            // through the ref parameter, and the flag "S" or "F" reports the outcome.
            DataBase dataBase = new DataBase();
            DataRow dr = null;
            ReturnBaseModel result = new ReturnBaseModel();
            try
            {
                // An empty id returns "F" at once without querying, and description is left
                // unchanged.
                if (String.IsNullOrEmpty(paymentTypeId))
                {
                    result.flag = "F";
                    result.msg = "单位标识为空！";
                    return result;
                }
                // The id is escaped and embedded as a quoted literal.
                string sql = "SELECT PAYMENT_TYPE_NAME FROM MIYA_PAYMENT_TYPE WHERE PAYMENT_TYPE_ID = '" + EscapeSqlValue(paymentTypeId) + "'";
                dr = dataBase.GetDataRow(sql);
                // A null name value returns "F" with no msg and leaves description untouched.
                if (dr["PAYMENT_TYPE_NAME"] == null)
                {
                    result.flag = "F";
                    return result;
                }
                // description is written only on this success path.
                description = dr["PAYMENT_TYPE_NAME"].ToString();
                result.flag = "S";
                return result;
            }
            catch (System.Exception ex)
            {
                // Any exception from the query or row access becomes flag "F", with the exception
                // message in msg.
                result.flag = "F";
                result.msg = ex.Message;
                return result;
            }
        }
        #endregion

        #region 显示支付列表



        /// <summary>
        /// Runs only for a return: payType must be "退 货" and both returnPartyId and serialNum must
        /// be set. Each of the three blocks reads one CRM payment type of the original order from
        /// PAYMENT.
        /// </summary>
        public void showPayList()
        {
            if (payType != null && payType == "退 货" && !string.IsNullOrEmpty(returnPartyId) && !string.IsNullOrEmpty(serialNum))
            {
                #region CRM企迈会员支付方式查询
                try
                {
                    // Fetches every member stored-value payment row for the original order,
                    // identified by serialNum.
                    string CRMMEMBERPAYMENTS_sql = "SELECT * FROM PAYMENT WHERE ORDER_ID = '" + EscapeSqlValue(serialNum) + "' AND PAYMENT_METHOD_TYPE_ID = 'CRMMEMBERPAYMENTS' ";
                    decimal CRMMEMBERPAYMENTS_money = 0;
                    DataTable CRMMEMBERPAYMENTS_dt = db.GetDataTable(CRMMEMBERPAYMENTS_sql);
                    if (CRMMEMBERPAYMENTS_dt.Rows.Count > 0)
                    {
                        string sysTranId = "";
                        for (int i = 0; i < CRMMEMBERPAYMENTS_dt.Rows.Count; i++)
                        {
                            // A row whose RETURN_AMOUNT has reached MAX_AMOUNT has nothing left to
                            // refund and is skipped.
                            if (Convert.ToDecimal(CRMMEMBERPAYMENTS_dt.Rows[i]["MAX_AMOUNT"]) <= Convert.ToDecimal(CRMMEMBERPAYMENTS_dt.Rows[i]["RETURN_AMOUNT"]))
                            {
                                continue;
                            }
                            else
                            {
                                // The money, paymentId and transaction id are overwritten by each
                                // qualifying row, so the last one wins. Example: rows (100, 30)
                                // then (50, 50) give 70, because the second row is skipped.
                                CRMMEMBERPAYMENTS_money = Convert.ToDecimal(CRMMEMBERPAYMENTS_dt.Rows[i]["MAX_AMOUNT"]) - Convert.ToDecimal(CRMMEMBERPAYMENTS_dt.Rows[i]["RETURN_AMOUNT"]);
                                // maxMoney and paymentId are shared form fields. Each later block
                                // overwrites them again when it finds a row.
                                maxMoney = Convert.ToDecimal(CRMMEMBERPAYMENTS_dt.Rows[i]["MAX_AMOUNT"]).ToString("F2");
                                paymentId = CRMMEMBERPAYMENTS_dt.Rows[i]["PAYMENT_ID"].ToString();
                                sysTranId = CRMMEMBERPAYMENTS_dt.Rows[i]["SYS_TRANSACTION_ID"].ToString();
                            }

                        }
                        // This block is gated on the maxMoney field being non-empty. The two
                        // blocks below are gated on the computed money being above zero.
                        if (!string.IsNullOrEmpty(maxMoney))
                        {
                            // Both labels must hold numeric text. The refundable amount is added
                            // to the paid figure, and pay() is called with the new paid total and
                            // the amount due.
                            double crmPaid = Convert.ToDouble(this.label_paid.Text);
                            double crmShouldAmount = Convert.ToDouble(this.label4.Text);
                            crmPaid += Convert.ToDouble(CRMMEMBERPAYMENTS_money.ToString());
                            this.label_paid.Text = crmPaid.ToString("F2");
                            pay(crmPaid, crmShouldAmount);
                            PayItem payItem_ = new PayItem();
                            // The index is the next position in payList. If the item is merged
                            // below, it is never added, and this index goes unused.
                            payItem_.payItemIndex = payList.Count + 1;
                            payItem_.paymentId = paymentId;
                            payItem_.payMethod = "会员储值付";
                            payItem_.shouldAmount = Convert.ToDecimal(crmShouldAmount);
                            payItem_.maxAmount = Convert.ToDecimal(CRMMEMBERPAYMENTS_money.ToString());
                            payItem_.payMethodTypeId = "CRMMEMBERPAYMENTS";
                            payItem_.statusId = "PMNT_NOT_PAID";
                            payItem_.sysTransactionId = sysTranId;
                            // Formatting to seconds and parsing back drops the sub-second part of
                            // the timestamp.
                            payItem_.createdStamp = Convert.ToDateTime(DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss"));

                            // payItemListMethod keeps one entry per method type in payList. A
                            // second pass for the same type adds to the existing row's maxAmount
                            // instead of adding a row.
                            if (payItemListMethod.Contains("CRMMEMBERPAYMENTS"))
                            {
                                foreach (PayItem item in payList)
                                {
                                    if (item.payMethodTypeId == "CRMMEMBERPAYMENTS")
                                    {
                                        item.maxAmount += payItem_.maxAmount;
                                        break;
                                    }
                                }
                            }
                            else
                            {
                                // A new row and its type id are added together, which keeps the
                                // two lists in step.
                                payList.Add(payItem_);
                                payItemListMethod.Add(payItem_.payMethodTypeId);
                            }
                            // The grid is refreshed and then rebound to payList so that new or
                            // merged rows appear.
                            this.gridControl1.RefreshDataSource();
                            this.gridControl1.DataSource = payList;
                        }
                    }
                    #endregion

                    #region CRM企迈优惠券支付查询
                    // Coupon payments are handled the same way as stored value, but shown as a
                    // separate method type.
                    string CRMQUAN_PAY_sql = "SELECT * FROM PAYMENT WHERE ORDER_ID = '" + EscapeSqlValue(serialNum) + "' AND PAYMENT_METHOD_TYPE_ID = 'CRMQUAN_PAY'";
                    decimal CRMQUAN_PAY_money = 0;
                    DataTable CRMQUAN_PAY_dt = db.GetDataTable(CRMQUAN_PAY_sql);
                    if (CRMQUAN_PAY_dt.Rows.Count > 0)
                    {
                        string sysTranId = "";
                        for (int i = 0; i < CRMQUAN_PAY_dt.Rows.Count; i++)
                        {
                            if (Convert.ToDecimal(CRMQUAN_PAY_dt.Rows[i]["MAX_AMOUNT"]) <= Convert.ToDecimal(CRMQUAN_PAY_dt.Rows[i]["RETURN_AMOUNT"]))
                            {
                                continue;
                            }
                            else
                            {
                                // As above, the last row with a remaining balance sets the money,
                                // paymentId and transaction id.
                                CRMQUAN_PAY_money = Convert.ToDecimal(CRMQUAN_PAY_dt.Rows[i]["MAX_AMOUNT"]) - Convert.ToDecimal(CRMQUAN_PAY_dt.Rows[i]["RETURN_AMOUNT"]);
                                maxMoney = Convert.ToDecimal(CRMQUAN_PAY_dt.Rows[i]["MAX_AMOUNT"]).ToString("F2");
                                paymentId = CRMQUAN_PAY_dt.Rows[i]["PAYMENT_ID"].ToString();
                                sysTranId = CRMQUAN_PAY_dt.Rows[i]["SYS_TRANSACTION_ID"].ToString();
                            }

                        }
                        // Unlike the first block, entry depends on a positive remaining coupon
                        // amount.
                        if (CRMQUAN_PAY_money > 0)
                        {
                            double crmPaid = Convert.ToDouble(this.label_paid.Text);
                            double crmShouldAmount = Convert.ToDouble(this.label4.Text);
                            crmPaid += Convert.ToDouble(CRMQUAN_PAY_money.ToString());
                            this.label_paid.Text = crmPaid.ToString("F2");
                            pay(crmPaid, crmShouldAmount);
                            PayItem payItem_ = new PayItem();
                            payItem_.payItemIndex = payList.Count + 1;
                            payItem_.paymentId = paymentId;
                            payItem_.payMethod = "会员电子券";
                            payItem_.shouldAmount = Convert.ToDecimal(crmShouldAmount);
                            payItem_.maxAmount = Convert.ToDecimal(CRMQUAN_PAY_money.ToString());
                            payItem_.payMethodTypeId = "CRMQUAN_PAY";
                            payItem_.statusId = "PMNT_NOT_PAID";
                            payItem_.sysTransactionId = sysTranId;
                            payItem_.createdStamp = Convert.ToDateTime(DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss"));

                            if (payItemListMethod.Contains("CRMQUAN_PAY"))
                            {
                                foreach (PayItem item in payList)
                                {
                                    if (item.payMethodTypeId == "CRMQUAN_PAY")
                                    {
                                        item.maxAmount += payItem_.maxAmount;
                                        break;
                                    }
                                }
                            }
                            else
                            {
                                payList.Add(payItem_);
                                payItemListMethod.Add(payItem_.payMethodTypeId);
                            }
                            this.gridControl1.RefreshDataSource();
                            this.gridControl1.DataSource = payList;
                        }
                    }
                    #endregion

                    #region CRM企迈积分抵现查询
                    // Points-redemption payments of the original order.
                    string CRMJIFEN_PAY_sql = "SELECT * FROM PAYMENT WHERE ORDER_ID = '" + EscapeSqlValue(serialNum) + "' AND PAYMENT_METHOD_TYPE_ID = 'CRMJIFEN_PAY'";
                    decimal CRMJIFEN_PAY_money = 0;
                    DataTable CRMJIFEN_PAY_dt = db.GetDataTable(CRMJIFEN_PAY_sql);
                    if (CRMJIFEN_PAY_dt.Rows.Count > 0)
                    {
                        string sysTranId = "";
                        string orderId = "";
                        for (int i = 0; i < CRMJIFEN_PAY_dt.Rows.Count; i++)
                        {
                            if (Convert.ToDecimal(CRMJIFEN_PAY_dt.Rows[i]["MAX_AMOUNT"]) <= Convert.ToDecimal(CRMJIFEN_PAY_dt.Rows[i]["RETURN_AMOUNT"]))
                            {
                                continue;
                            }
                            else
                            {
                                CRMJIFEN_PAY_money = Convert.ToDecimal(CRMJIFEN_PAY_dt.Rows[i]["MAX_AMOUNT"]) - Convert.ToDecimal(CRMJIFEN_PAY_dt.Rows[i]["RETURN_AMOUNT"]);
                                maxMoney = Convert.ToDecimal(CRMJIFEN_PAY_dt.Rows[i]["MAX_AMOUNT"]).ToString("F2");
                                paymentId = CRMJIFEN_PAY_dt.Rows[i]["PAYMENT_ID"].ToString();
                                // This block keeps the row's ORDER_ID and not SYS_TRANSACTION_ID,
                                // and later stores it as the item's sysTransactionId.
                                orderId = CRMJIFEN_PAY_dt.Rows[i]["ORDER_ID"].ToString();
                            }

                        }
                        if (CRMJIFEN_PAY_money > 0)
                        {
                            double crmPaid = Convert.ToDouble(this.label_paid.Text);
                            double crmShouldAmount = Convert.ToDouble(this.label4.Text);
                            crmPaid += Convert.ToDouble(CRMJIFEN_PAY_money.ToString());
                            this.label_paid.Text = crmPaid.ToString("F2");
                            pay(crmPaid, crmShouldAmount);
                            PayItem payItem_ = new PayItem();
                            payItem_.payItemIndex = payList.Count + 1;
                            payItem_.paymentId = paymentId;
                            payItem_.payMethod = "积分抵现";
                            payItem_.shouldAmount = Convert.ToDecimal(crmShouldAmount);
                            payItem_.maxAmount = Convert.ToDecimal(CRMJIFEN_PAY_money.ToString());
                            payItem_.payMethodTypeId = "CRMJIFEN_PAY";
                            payItem_.statusId = "PMNT_NOT_PAID";
                            payItem_.sysTransactionId = orderId;
                            payItem_.createdStamp = Convert.ToDateTime(DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss"));


                            if (payItemListMethod.Contains("CRMJIFEN_PAY"))
                            {
                                foreach (PayItem item in payList)
                                {
                                    if (item.payMethodTypeId == "CRMJIFEN_PAY")
                                    {
                                        item.maxAmount += payItem_.maxAmount;
                                        break;
                                    }
                                }
                            }
                            else
                            {
                                payList.Add(payItem_);
                                payItemListMethod.Add(payItem_.payMethodTypeId);
                            }
                            this.gridControl1.RefreshDataSource();
                            this.gridControl1.DataSource = payList;
                        }
                    }
                    #endregion
                }
                catch (Exception ex)
                {
                    logger.Error("Pay showPayList:" + ex.Message + "获取导致当前异常的示例：" + ex.InnerException);
                    TipsDialog.show("提示信息", "退单企迈会员查询支付方式失败，请稍后再试！");
                    TipsDialog.second = 3;
                    TipsDialog.dialog.timer1.Enabled = true;
                    // A failure in any block stops the remaining ones. Blocks that already ran
                    // keep their changes to the labels and payList.
                    return;
                }
            }
        }
        #endregion


        #region 判断基础门店是否启用订单评价(服务调查)

        /// <summary>
        /// Returns the IS_ORDER_EVALUATE value of the logged-in store's first PRODUCT_STORE row, or
        /// an empty string when the row or value is missing.
        /// </summary>
        public string getPosIsOrderEvaluate()
        {
            string str = "";
            DataBase dataBaBase = new DataBase();
            StringBuilder stringBulder = new StringBuilder();
            // The store id comes from the static login model, so it reflects whichever store is
            // signed in.
            stringBulder.Append(" SELECT * FROM PRODUCT_STORE where PRODUCT_STORE_ID='" + EscapeSqlValue(UserLoginModel.PRODUCT_STORE_ID) + "' ");
            var list = dataBaBase.GetDataSql<ProductStore>(stringBulder.ToString(), null);
            if (list != null && list.Count > 0)
            {
                if (!String.IsNullOrEmpty(list[0].IS_ORDER_EVALUATE))
                {
                    str = list[0].IS_ORDER_EVALUATE;
                }
                else
                {
                    str = "";
                }

            }
            else
            {
                str = "";
            }
            return str;
        }

        #endregion


        #region 查询订单支付类型为第三方开头的支付类型


        /// <summary>
        /// Returns the PAYMENT_METHOD_TYPE_ID of the first PAYMENT row of the current order whose
        /// type matches the pattern, or an empty string when none does.
        /// </summary>
        public string getPaymentMethodTypeId()
        {
            string str = "";
            DataBase dataBaBase = new DataBase();
            // In SQL LIKE, "_" is a single-character wildcard. The pattern therefore matches any
            // type id that ends in "PLATFORM" after at least one character. string.Format has no
            // placeholders here and returns the text as it is.
            string s = string.Format(" SELECT *  from  PAYMENT where order_id='" + EscapeSqlValue(serialNum) + "'  and PAYMENT_METHOD_TYPE_ID LIKE '%_PLATFORM';");
            var list = dataBaBase.GetDataSql<PaymentModel>(s.ToString(), null);
            if (list != null && list.Count > 0)
            {
                if (!String.IsNullOrEmpty(list[0].PAYMENT_METHOD_TYPE_ID))
                {
                    str = list[0].PAYMENT_METHOD_TYPE_ID;
                }
            }
            return str;
        }

        #endregion

        #region 释放资源
        /// <summary>
        /// Forces a full collection and then asks Windows to trim the process working set.
        /// </summary>
        private static void FlushMemory()
        {
            // Waiting for finalizers lets objects they release be reclaimed before the trim.
            GC.Collect();
            GC.WaitForPendingFinalizers();
            if (Environment.OSVersion.Platform == PlatformID.Win32NT)
            {
                // Passing -1 for both sizes tells Windows to remove as many pages as it can from
                // the working set. The call is made only on NT-family platforms.
                SetProcessWorkingSetSize(System.Diagnostics.Process.GetCurrentProcess().Handle, -1, -1);
            }
        }


        #endregion
        #region

        /// <summary>
        /// Adds the size of every non-empty collection in listPromoMoney onto promoLineCount.
        /// promoLineCount is not reset here, so repeated calls keep adding.
        /// </summary>
        public void changeList()
        {
            // Example: two lists of 3 and 2 items with promoLineCount at 0 leave it at 5. An
            // element whose type is not generic throws and stops the loop part-way, with earlier
            // counts already added.
            int count = 0;
            if (listPromoMoney == null || !(listPromoMoney.Count() > 0))
                return;
            for (int i = 0; i < listPromoMoney.Count(); i++)
            {
                //获取list的真实类型
                if (!listPromoMoney[i].GetType().IsGenericType) throw new Exception("非集合类型");

                // A generic element that is not an ICollection is skipped without adding anything.
                if (listPromoMoney[i] is System.Collections.ICollection)
                {
                    var list = (System.Collections.ICollection)listPromoMoney[i];
                    if (list.Count > 0)
                    {
                        count = list.Count;
                        // count holds only the current list's size. The running total lives in
                        // promoLineCount.
                        promoLineCount += count;
                    }
                }

            }
        }
        #endregion

        #region 获取外卖打印开关状态
        /// <summary>
        /// Copies TAKE_PRINT from the store's first TAKEOUT_SET_UP row into label9. With no row,
        /// label9 keeps its old text.
        /// </summary>
        public void getTakeoutStatus()
        {
            string sql = "SELECT *  FROM TAKEOUT_SET_UP where PRODUCT_STORE_ID='" + EscapeSqlValue(UserLoginModel.PRODUCT_STORE_ID) + "' ";
            DataBase dataBase = new DataBase();
            List<Dictionary<String, Object>> dicList = dataBase.getDictionaryList(sql);
            if (dicList != null && dicList.Count > 0)
            {
                // A null TAKE_PRINT value would throw on ToString, and there is no catch in this
                // method.
                this.label9.Text = dicList[0]["TAKE_PRINT"].ToString();
            }
        }

        #endregion





        #region 咔秋支付上报赠送单
        /// <summary>
        /// Sends a trade-pay request that includes the member stored-value amount as a preset pay
        /// tool. Nothing is sent when payList has no CRMMEMBERPAYMENTS item.
        /// </summary>
        public void ABCPPayResult()
        {
            string pDate = "";
            // showPayList keeps at most one CRMMEMBERPAYMENTS row, merging repeats, so the first
            // match carries the whole stored-value amount.
            List<PayItem> payItemList_ = payList.Where(w => w.payMethodTypeId == "CRMMEMBERPAYMENTS").ToList();
            if (payItemList_ != null && payItemList_.Count > 0)
            {

            // That item's maxAmount is used as the asset amount, paired with the assetId field and
            // forceUse "Y".
            Decimal sum = payItemList_[0].maxAmount;
            JArray assetList = new JArray();
            JObject objassetList = new JObject();
            objassetList.Add("amount", sum.ToString());
            objassetList.Add("assetId", assetId);
            objassetList.Add("forceUse", "Y");
            assetList.Add(objassetList);
            JObject mERCHANTCARD = new JObject();
            mERCHANTCARD.Add("MERCHANTCARD_ZKT", assetList);
            JObject extendParams = new JObject();
            // preset_pay_tool holds the MERCHANTCARD_ZKT object serialized to a string, nested
            // inside extend_params.
            extendParams.Add("preset_pay_tool", mERCHANTCARD.ToString());
            JObject obj = new JObject();
            obj.Add("out_trade_no", orderId);
            // The total comes from label4's text, which must parse as a decimal. orderId and
            // barCode are form fields that must already be set.
            obj.Add("total_amount", Convert.ToDecimal(label4.Text));
            obj.Add("subject", "当面付");
            obj.Add("scene", "bar_code");
            obj.Add("auth_code", barCode);
            obj.Add("product_code", "FACE_TO_FACE_PAYMENT");
            obj.Add("extend_params", extendParams);
            pDate = obj.ToString();
            // The endpoint is the MTCOUPON_URL system parameter plus a fixed path.
            string url = SystemCommon.getStringSystemParam("MTCOUPON_URL") + "mark/alipay/alipayTradePay";
            // Exceptions from the post or from parsing its reply are not caught here and reach the
            // caller.
            string result = RestClient.TradePostRequest(url, pDate);
            JObject jsonObj = (JObject)JsonConvert.DeserializeObject(result);
            if (jsonObj != null)
            {
                if (jsonObj["code"] != null)
                {
                    // A "200" code needs no further action. Any other code, or a missing code, is
                    // only logged.
                    if (jsonObj["code"].ToString() == "200")
                    {
                    }
                    else
                    {
                        logger.Error("ABCPPayResult订单上报失败：" + jsonObj);
                    }
                }
                else
                {
                    logger.Error("ABCPPayResult订单上报失败：" + jsonObj);
                }
            }

        }
        }

        #endregion

     

    }
}
