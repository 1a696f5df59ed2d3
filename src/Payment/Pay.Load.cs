/*
 * Prepares the payment form when it loads and then offers member benefits for the current
 * customer. When payType is null, Pay_Load reloads the CRMJIFEN_PAY setting through getNetwork and
 * the points redeem rules through getJf, then groups sale-item discounts by promotion into display
 * lines. When a pay type and an order serial are given, it instead turns the order's stored VIP
 * payments into unpaid PayItem rows. After either path, a member order may get a full stored-value
 * payment line, a coupon lookup, a points window or a balance window, tried in that order.
 * GetQMCoupon signs a request, posts the basket to the coupon service, and either opens a
 * CRMCouponWin in coupon, points or balance mode or leaves a code in resultCoupon for Pay_Load's
 * follow-up dialog.
 */
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using PosCommons;
using PosCommons.CommonMethod;
using PosCommons.Database;
using PosCommons.Model;
using PosCommons.Model.ProductModel;
using PosCommons.Model.Temp;
using PosCommons.Model.UserModel;
using PosCommons.Moudule;
using PosCommons.NetWork;
using PosCommons.UI;
using PosCommons.UUID;
using System;
using System.Collections.Generic;
using System.Data;
using System.Data.SqlClient;
using System.Drawing;
using System.Linq;
using System.Security.Cryptography;
using System.Text;
using System.Windows.Forms;



namespace payment
{
    public partial class Pay : BaseForm
    {
        /// <summary>
        /// Runs one of two setup paths depending on payType, then runs the member options in a
        /// separate try block. An exception inside either try block is logged and the rest of that
        /// block is skipped, so the form still opens with whatever state was set before the
        /// failure.
        /// </summary>
        private void Pay_Load(object sender, EventArgs e)
        {
            if (payType == null)
            {
                // Both the pay list and the grid binding are reset, so no rows from earlier state
                // remain before the new lines are built.
                payList.Clear();
                gridControl1.DataSource = null;//清除数据源
                try
                {
                    if (saleStatusWin == "2")
                    {
                        label1.Text = "外卖销售付款";
                    }

                    getTakeoutStatus();

                    // networkStr is set here and is later tested for a 'Y' before the points
                    // window may open.
                    getNetwork();

                    // getJf filters redeem rules by partyIntegral. If it fails, the rule list
                    // stays empty, and both Pay_Load and GetQMCoupon then skip the points window.
                    getJf();

                    // Reset before the scan, because the loop below only assigns giftAmout when it
                    // finds a gift line.
                    giftAmout = 0;

                    // res is cast to OutRes. If it is another type, the cast throws and the catch
                    // below skips the whole promotion summary.
                    List<SaleItem> saleItemList = ((PosCommons.Moudule.OutRes)res).saleItemsOut;

                    //促销关系是Dictionary 字典映射关系  促销规则ID         商品标识                单品级优惠规则名称
                    Dictionary<string, Dictionary<string, string>> tmpdata = new Dictionary<string, Dictionary<string, string>>();

                    // Each item with a real promotion ID adds its discount to one entry per
                    // promotion. Three items under plan P with discounts 1, 2 and 0.5 give a
                    // single entry of 3.5, named after the first item's promoPlan.
                    for (int i = 0; i < saleItemList.Count; i++)
                    {
                        //商品数据全部遍历，将优惠规则
                        if (!string.IsNullOrEmpty(saleItemList[i].promoPlanId) && !saleItemList[i].promoPlanId.Contains("noPromo"))
                        {
                            //同一单个商品绑定一个促销规则为Key
                            string promoPlanId = saleItemList[i].promoPlanId;

                            //判断是否存在相同的促销活动 存在的话叠加优惠金额
                            if (tmpdata.ContainsKey(promoPlanId))
                            {
                                Dictionary<string, string> tmpElememt = tmpdata[promoPlanId];
                                // Amounts are kept as strings in the inner dictionary, so each
                                // step parses the text, adds the item's discount and writes the
                                // text back.
                                decimal promoObj = Convert.ToDecimal(tmpElememt["discountAmount"]);
                                tmpElememt["discountAmount"] = (promoObj + saleItemList[i].discountAmount).ToString();
                                tmpdata[promoPlanId] = tmpElememt;
                            }
                            else
                            {
                                // The first item seen for a plan supplies the display name; later
                                // items for that plan only add to the amount.
                                Dictionary<string, string> tmpElem = new Dictionary<string, string>();
                                tmpElem.Add("promoPlan", saleItemList[i].promoPlan);
                                tmpElem.Add("discountAmount", saleItemList[i].discountAmount.ToString());
                                tmpdata.Add(promoPlanId, tmpElem);
                            }
                        }

                        // Only gift lines marked 'Y' count, and giftAmout takes the shouldPay of
                        // the last such line rather than a sum of all of them.
                        if (saleItemList[i].isGift == "Y" && !string.IsNullOrEmpty(saleItemList[i].isGift))
                        {
                            giftAmout = saleItemList[i].shouldPay;
                        }
                    }


                    //遍历整合字典
                    foreach (string key in tmpdata.Keys)
                    {
                        Dictionary<string, string> tmpElem = tmpdata[key];

                        // The gap width depends on the length of the unformatted amount text, so
                        // the name column lines up roughly in the list box. For example, '3.5'
                        // (length 3) gets twelve spaces and '12.50' (length 5) gets ten.
                        if (tmpElem["discountAmount"].Length < 5)
                        {
                            promoList.Add(Convert.ToDecimal(tmpElem["discountAmount"]).ToString("F2") + "            " + tmpElem["promoPlan"]);
                        }
                        else
                        {
                            promoList.Add(Convert.ToDecimal(tmpElem["discountAmount"]).ToString("F2") + "          " + tmpElem["promoPlan"]);
                        }
                    }

                    // The malingAmount over all items forms the other-discounts total. This line
                    // is added even when the total is zero, so promoList is never empty once this
                    // point is reached.
                    decimal decreasePrice = saleItemList.Sum(w => w.malingAmount);

                    // Unlike the promotion lines, this amount is shown exactly as decimal.ToString
                    // gives it, not forced to two decimal places by F2.
                    if (decreasePrice.ToString().Length < 5)
                    {
                        promoList.Add(decreasePrice.ToString() + "            其它优惠合计");
                    }
                    else
                    {
                        promoList.Add(decreasePrice.ToString() + "          其它优惠合计");
                    }

                    // Order-level lines are added only when an order promotion name exists. Both
                    // the gift line and the discountAmount line then carry that same name.
                    if (!string.IsNullOrEmpty(orderPromoName))
                    {
                        if (giftAmout > 0)
                        {
                            if (giftAmout.ToString().Length < 5)
                            {
                                promoList.Add(giftAmout.ToString("F2") + "            " + orderPromoName);
                            }
                            else
                            {
                                promoList.Add(giftAmout.ToString("F2") + "          " + orderPromoName);
                            }
                        }
                        // discountAmount is a string, and Convert.ToDecimal throws on non-numeric
                        // text, which ends this path in the catch.
                        if (Convert.ToDecimal(discountAmount) > 0)
                        {
                            if (discountAmount.Length < 5)
                            {
                                promoList.Add(Convert.ToDecimal(discountAmount).ToString("F2") + "            " + orderPromoName);
                            }
                            else
                            {
                                promoList.Add(Convert.ToDecimal(discountAmount).ToString("F2") + "          " + orderPromoName);
                            }
                        }

                 //客户端使用大数类进行处理
                        promoAmount = (Convert.ToDecimal(promoAmount)+giftAmout).ToString("F2");
                    }

                    // Always true on this path because of the other-discounts line above. label8
                    // shows promoAmount plus the maling total; for example, promoAmount '8.00' and
                    // a maling total of 1.5 give 9.50.
                    if (promoList.Count > 0)
                    {
                        panel3_promoInfo.Visible = true;
                        foreach (var item in promoList)
                            listBox_promoInfo.Items.Add(item);
                        label8.Text = (Convert.ToDecimal(promoAmount) + decreasePrice).ToString();
                    }
                }
                catch (Exception ex)
                {
                    logger.Error("Pay payload:" + ex.Message + "获取导致当前异常的示例：" + Convert.ToString(ex.InnerException));


                }


            }
            else if (payType != null && !string.IsNullOrEmpty(serialNum))
            {
                // Second path: for an existing order, each stored payment whose type starts with
                // VIP, except VIP_MEMBER, is replayed as a pending line on this form.
                DataBase db = new DataBase();
                StringBuilder sb = new StringBuilder();
                sb.Append(@"SELECT p.MAX_AMOUNT,p.PAYMENT_METHOD_TYPE_ID,pmt.DESCRIPTION ");
                sb.Append(@"FROM PAYMENT p LEFT JOIN PAYMENT_METHOD_TYPE pmt ON p.PAYMENT_METHOD_TYPE_ID = pmt.PAYMENT_METHOD_TYPE_ID ");
                // Quotes in serialNum are doubled before the value is placed inside the SQL string
                // literal.
                sb.Append(@"WHERE p.ORDER_ID = '" + serialNum.Replace("'", "''") + "' AND p.PAYMENT_METHOD_TYPE_ID LIKE 'VIP%'");
                sb.Append(@"AND p.PAYMENT_METHOD_TYPE_ID != 'VIP_MEMBER'");
                DataTable dt = db.GetDataTable(sb.ToString());
                // label_paid and label4 hold the running paid and due amounts. Both are parsed
                // once; paid then accumulates across rows while balance stays fixed.
                double paid = Convert.ToDouble(this.label_paid.Text);
                double balance = Convert.ToDouble(this.label4.Text);
                foreach (DataRow dr in dt.Rows)
                {
                    // A NULL MAX_AMOUNT counts as 0. For example, paid 10.00 plus rows of 20 and
                    // NULL shows 30.00 after each of the two rows.
                    paid += Convert.ToDouble(dr["MAX_AMOUNT"] != DBNull.Value ? dr["MAX_AMOUNT"] : "0");
                    this.label_paid.Text = paid.ToString("F2");
                    // pay is called after every row with the new running total, not once at the
                    // end.
                    pay(paid, balance);
                    PayItem payItem = new PayItem();
                    // The index is one past the current count, so lines are numbered 1, 2, 3 in
                    // the order they are added.
                    payItem.payItemIndex = this.payList.Count + 1;
                    payItem.paymentId = SetUpUUID.getPaymentUUID();
                    // A DBNull DESCRIPTION, from the LEFT JOIN finding no type row, is not null;
                    // its ToString gives an empty string.
                    payItem.payMethod =dr["DESCRIPTION"] != null ? dr["DESCRIPTION"].ToString() : "";
                    payItem.shouldAmount = Convert.ToDecimal(balance);
                    payItem.maxAmount = Convert.ToDecimal(dr["MAX_AMOUNT"] != DBNull.Value ? dr["MAX_AMOUNT"] : "0");
                    payItem.payMethodTypeId = dr["PAYMENT_METHOD_TYPE_ID"] != null ? dr["PAYMENT_METHOD_TYPE_ID"].ToString() : "";
                    // Lines are created as PMNT_NOT_PAID, and nothing in this method marks them
                    // paid.
                    payItem.statusId = "PMNT_NOT_PAID";
                    // Formatting the time as text and parsing it back drops the fractions of a
                    // second from the stamp.
                    payItem.createdStamp = Convert.ToDateTime(DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss"));
                    this.payList.Add(payItem);
                    // payItemListMethod keeps the type IDs in the same order as payList.
                    this.payItemListMethod.Add(payItem.payMethodTypeId);
                }
                // The grid is bound once all rows are added and is then refreshed.
                gridControl1.DataSource = payList;//数据源chu
                gridControl1.RefreshDataSource();    //刷新列表中的数据
            }
            try
            {
                // Member options run after either path, but only for a member, meaning partyId is
                // set and isHy is 'Y'. The four branches below exclude each other and are tried in
                // order.
                if (!string.IsNullOrEmpty(partyId))
                {
                    if (isHy == "Y")
                    {
                        // With these two flags, the stored value pays the whole due amount at
                        // once. For example, paid 0 and due 58.00 becomes paid 58.00 plus one
                        // CRMMEMBERPAYMENTS line for 58.00.
                        if (lblmemberLeftMoneyWin == "Yes" && otherPromoShareWin == "K")
                        {

                            //当前实收
                            double tmpPaid = Convert.ToDouble(string.IsNullOrEmpty(label_paid.Text) ? "0" : label_paid.Text);

                            //当前应收            
                            double tmpShouldAmout = Convert.ToDouble(string.IsNullOrEmpty(label4.Text) ? "0" : label4.Text);

                            double tmpmaxAmount = tmpShouldAmout;
                            tmpPaid = tmpPaid + Convert.ToDouble(tmpmaxAmount);
                            label_paid.Text = tmpPaid.ToString("F2");
                            // pay receives the new paid total and the due amount, in the same way
                            // as in the VIP replay above.
                            pay(tmpPaid, tmpShouldAmout);

                            PayItem item = new PayItem();
                            item.payItemIndex = payList.Count + 1;
                            item.payMethod = "会员储值付";
                            item.maxAmount = Convert.ToDecimal(tmpmaxAmount);
                            item.shouldAmount = Convert.ToDecimal(tmpShouldAmout);
                            item.paymentId = SetUpUUID.getPaymentUUID();
                            item.payMethodTypeId = "CRMMEMBERPAYMENTS";
                            item.statusId = "PMNT_NOT_PAID";
                            item.createdStamp = Convert.ToDateTime(DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss"));
                            payList.Add(item);
                            payItemListMethod.Add(item.payMethodTypeId);
                            gridControl1.RefreshDataSource();    //刷新列表中的数据
                            gridControl1.DataSource = payList;//数据源chu
                        }
                        else if (isShare == "yes")   //查询可用优惠券
                        {
                            // obj carries the member IDs and the sale items; GetQMCoupon reads
                            // customerId and saleitem from it.
                            Dictionary<string, object> obj = new Dictionary<string, object>();
                            obj.Add("partyId", partyId);
                            obj.Add("customerId", customerId);
                            obj.Add("saleitem", ((OutRes)res).saleItemsOut);

                            // Any earlier dialog is closed before a new waiting dialog is taken
                            // from ChangeDialog.
                            if (dialog != null && !dialog.IsDisposed) { dialog.Close(); }
                            dialog = ChangeDialog.GetChangeDialog();
                            dialog.title.Text = "提示信息";
                            dialog.message.Text = "正在查询可用优惠券和余额信息";
                            dialog.dialogImg.Image = SystemIcons.Information.ToBitmap();

                            // The three-second timer and the disabled confirm button set up the
                            // waiting dialog, which is only shown after the coupon call below has
                            // returned.
                            ChangeDialog.second = 3;
                            ChangeDialog.dialog.timer1.Enabled = true;
                            dialog.confirmBtn.Enabled = false;
                            dialog.StartPosition = FormStartPosition.CenterParent;
                            // Brand codes 08 and 11 always use GetQMCoupon. Other brands use it
                            // only when QM_TEST_AREA is '*' or contains geo_Id as a substring;
                            // otherwise they use GetCoupon2.
                            if (("08" == SystemCommon.flCode) || ("11" == SystemCommon.flCode))
                            {
                                // 企迈会员支付
                                GetQMCoupon(obj);
                            }
                            else
                            {
                                if (SystemCommon.getStringSystemParam("QM_TEST_AREA") == "*" ||
                                    SystemCommon.getStringSystemParam("QM_TEST_AREA").Contains(geo_Id))
                                {
                                    GetQMCoupon(obj);
                                }
                                else
                                {
                                    // 会员优惠券接口（原企迈，更新临时方案）
                                    GetCoupon2(obj);
                                }
                            }

                            // The coupon call has already run synchronously by now. If it opened a
                            // coupon window, it disposed this dialog, and the IsDisposed check
                            // below then skips the waiting dialog.
                            try
                            {
                                if (dialog != null && !dialog.IsDisposed)
                                {
                                    // Only a Cancel result with a code already set in resultCoupon
                                    // leads to the follow-up message; any other result ends here.
                                    if (dialog.ShowDialog() == DialogResult.Cancel)
                                    {
                                        if (!string.IsNullOrEmpty(resultCoupon))
                                        {
                                            // Setting isCancel to true keeps the loop in
                                            // GetQMCoupon from running again until something
                                            // resets the flag.
                                            isCancel = true;
                                            // 'neterror' and '404' each get their own text. Any
                                            // other code, such as 'othererror' from GetQMCoupon's
                                            // catch, gets the generic text.
                                            if (resultCoupon == "neterror")
                                            {
                                                dialog.title.Text = "提示信息";
                                                dialog.message.Text = "连接失败，请检查网络或重启路由器！";
                                            }
                                            else if (resultCoupon == "404")
                                            {
                                                dialog.title.Text = "提示信息";
                                                dialog.message.Text = "会员无可用优惠券或余额信息！";
                                            }
                                            else
                                            {
                                                dialog.title.Text = "提示信息";
                                                dialog.message.Text = "未知错误 请联系管理员查看日志信息！";
                                            }

                                            dialog.dialogImg.Image = SystemIcons.Information.ToBitmap();
                                            // The same dialog is shown again, with its confirm
                                            // button enabled and a fresh three-second timer.
                                            dialog.confirmBtn.Enabled = true;
                                            ChangeDialog.second = 3;
                                            ChangeDialog.dialog.timer1.Enabled = true;
                                            dialog.StartPosition = FormStartPosition.CenterParent;
                                            dialog.ShowDialog();
                                        }
                                    }
                                }
                            }
                            catch (Exception ex)
                            {
                                logger.Error("dialog" + ex.Message);
                            }


                        }
                        else if (!string.IsNullOrEmpty(partyIntegral) && Convert.ToDouble(partyIntegral) >= 100 && networkStr.Contains('Y') && zYPosIntegralsList != null && zYPosIntegralsList.Count > 0)  //校验会员积分
                        {
                            //关闭之前的窗口，防止重叠
                            if (dialog != null && !dialog.IsDisposed)
                            {
                                dialog.Dispose();
                                dialog.Close();
                            }
                            // Points mode requires at least 100 points, a 'Y' in networkStr and at
                            // least one redeem rule from getJf. It shows panel4, hides the coupon
                            // list and paging, and highlights jfButton. No sale items are passed
                            // here, unlike the windows opened by GetQMCoupon.
                            CRMCouponWin coupon = new CRMCouponWin(this, null, wholeOrderPrice);
                            coupon.panel2.Visible = false;
                            coupon.panel2.Enabled = false;
                            coupon.panel4.Visible = true;
                            coupon.panel4.Enabled = true;
                            coupon.listView1.Visible = false;
                            coupon.prevPage.Visible = false;
                            coupon.nextPage.Visible = false;
                            coupon.simpleButton1.Visible = false;
                            coupon.simpleButtonBtn.Visible = false;

                            coupon.jfButton.Appearance.BackColor = Color.Blue;
                            coupon.phoneNum.Appearance.BackColor = Color.DarkGray;
                            coupon.CounponNum.Appearance.BackColor = Color.DarkGray;
                            coupon.CounponNum.Enabled = false;
                            // ShowDialog blocks until the window is closed.
                            coupon.ShowDialog();
                        }
                        else
                        {
                            //校验会员余额
                            if (!string.IsNullOrEmpty(memberLeftMoney) && Convert.ToDouble(memberLeftMoney) > 0)
                            {
                                // Balance mode is reached only when no earlier branch applied and
                                // memberLeftMoney is above zero. It shows panel2 and highlights
                                // phoneNum.
                                CRMCouponWin coupon = new CRMCouponWin(this, null, wholeOrderPrice);
                                coupon.panel2.Visible = true;
                                coupon.panel2.Enabled = true;
                                coupon.panel4.Visible = false;
                                coupon.panel4.Enabled = false;
                                coupon.listView1.Visible = false;
                                coupon.prevPage.Visible = false;
                                coupon.nextPage.Visible = false;
                                coupon.simpleButton1.Visible = false;
                                coupon.simpleButtonBtn.Visible = false;

                                coupon.jfButton.Appearance.BackColor = Color.DarkGray;
                                coupon.phoneNum.Appearance.BackColor = Color.Blue;
                                coupon.CounponNum.Appearance.BackColor = Color.DarkGray;
                                coupon.CounponNum.Enabled = false;
                                coupon.ShowDialog();
                            }
                        }

                    }
                }

            }
            catch (Exception ex)
            {
               
                logger.Error("Pay payload:" + ex.Message + "获取导致当前异常的示例：" + Convert.ToString(ex.InnerException));


            }
        }


        /// <summary>
        /// 企迈会员接口
        /// </summary>
        /// <param name="obj">会员卡/积分卡绑定参数</param>
        private void GetQMCoupon(Object obj)
        {
            // The finally block sets isCancel to true, so the body runs at most once per call, and
            // not at all if isCancel is already true. A return or an exception passes through the
            // same finally.
            while (!isCancel)
            {
                // The cast sits before the try, so an obj of another type throws out of this
                // method instead of setting resultCoupon.
                Dictionary<string, object> dic = (Dictionary<string, object>)obj;
                try
                {
                    // Without a customerId, nothing is sent and resultCoupon is left unchanged.
                    if (dic != null && !string.IsNullOrEmpty(dic["customerId"].ToString()))
                    {
                        // With an order promotion, wholeOrderPrice is replaced first by the gift
                        // amount and then by discountAmount. When both are above zero,
                        // discountAmount wins: gift 3 and discount '5' send 5.
                        if (!string.IsNullOrEmpty(orderPromoName))
                        {
                            if (giftAmout > 0)
                            {
                                wholeOrderPrice = giftAmout.ToString("F2");
                            }
                            if (Convert.ToDecimal(discountAmount) > 0)
                            {
                                wholeOrderPrice = discountAmount;
                            }
                        }
                        // The basket is built as JSON by hand. Each sale item becomes one
                        // trade_mark entry with num fixed at 1, price taken from realPay and
                        // discountMoney set to 0.
                        string postjson = "{\"user_id\":\"" + dic["customerId"]?.ToString() + "\",\"discount_price\":\"" + wholeOrderPrice + "\",\"type_cate\":\"" + 1 + "\",\"multi_mark\":\"" + UserLoginModel.PRODUCT_STORE_ID + "\",\"trade_marks\":[";
                        List<SaleItem> list = (List<SaleItem>)dic["saleitem"];
                        string skuStr = string.Empty;
                        if ((list != null) && (list.Count > 0))
                        {
                            foreach (SaleItem item in list)
                            {
                                skuStr = skuStr + ("{\"trade_mark\":\"" + item.productId + "\",\"num\":\"" + 1
                                    + "\",\"price\":\"" + item.realPay + "\",\"discountMoney\":\"" + 0 + "\"},");
                            }
                            // The trailing comma after the last item is removed before the array
                            // and the object are closed.
                            skuStr = skuStr.TrimEnd(new Char[] { ',' });

                            postjson = postjson + skuStr + "]}";
                        }
                        // The endpoint, credentials and action name all come from system
                        // parameters.
                        String url = SystemCommon.getStringSystemParam("QM_FILTER_AVAILABLE_COUPONS_URL");
                        String OpenId = SystemCommon.getStringSystemParam("QM_OPEN_ID");
                        String GrantCode = SystemCommon.getStringSystemParam("QM_GRANTRCODE");
                        String OpenKey = SystemCommon.getStringSystemParam("QM_OPEN_KEY");
                        //获取卡接口名字
                        String filtrate_Available_Coupon = SystemCommon.getStringSystemParam("QM_FILTER_AVAILABLE_COUPONS");
                        String Timestamp = StringUtil.CreateTimeStamp();

                        // The nonce is four random bytes taken modulo 998, plus one, times 1000,
                        // so it ranges from 1000 to 998000 in steps of 1000. For example, 12345 %
                        // 998 = 369, which gives 370000.
                        byte[] nonceBytes = new byte[4];
                        using (RandomNumberGenerator rng = RandomNumberGenerator.Create())
                        {
                            rng.GetBytes(nonceBytes);
                        }
                        String Nonce = (((int)(BitConverter.ToUInt32(nonceBytes, 0) % 998) + 1) * 1000).ToString();
                        //将Dictionary<string,string>的数据根据首字母A-Z排序，并转化成按照&字符拼接成字符串
                        string paramString = StringUtil.SortStr(new Dictionary<String, String> { { "OpenId", OpenId }, { "GrantCode", GrantCode }, { "Timestamp", Timestamp }, { "Nonce", Nonce } });
                        // The sorted parameter string is signed with HMAC-SHA1 under OpenKey,
                        // URL-encoded, and sent as Token next to the four values that were signed.
                        string postToken = StringUtil.HMACSHA1Text(paramString, OpenKey);
                        postToken = StringUtil.HttpUrlEncode(postToken);

                        // The envelope wraps the basket JSON as Params, together with the action
                        // name read from QM_FILTER_AVAILABLE_COUPONS.
                        string jsonData = "{\"OpenId\":\"" + OpenId + "\",\"GrantCode\":\"" + GrantCode + "\",\"Timestamp\":\"" + Timestamp + "\",\"Nonce\":\"" + Nonce + "\",\"Token\":\"" + postToken + "\",\"Action\": \"" + filtrate_Available_Coupon + "\",\"Params\":" + postjson + "}";
                        logger.Info("企迈筛选用户可用优惠券  请求数据：" + postjson);
                        string qmJson = RestClient.postForCrm(url, jsonData);
                        logger.Info("企迈筛选用户可用优惠券  返回数据：" + qmJson);
                        JObject jsonJObject = (JObject)JsonConvert.DeserializeObject(qmJson);

                        // status is cast to bool. A response without this field, or one that does
                        // not parse, throws and is caught below as 'othererror'.
                        bool result = (bool)jsonJObject["status"];
                        // Success needs both status true and the literal success text appearing
                        // somewhere in the response body.
                        if (result && qmJson.Contains("请求成功"))
                        {
                            // data is parsed again as a list of objects, and each entry's coupon
                            // and couponTemplate fields are in turn parsed from their own text.
                            List<JObject> list2 = JsonConvert.DeserializeObject<List<JObject>>(jsonJObject["data"].ToString());
                            if (list2 != null && list2.Count > 0)
                            {
                                foreach (JObject t in list2)
                                {
                                    JObject couponl = (JObject)JsonConvert.DeserializeObject(t["coupon"].ToString());
                                    // Entries whose coupon has no amount are skipped entirely.
                                    if (couponl["amount"] != null && !string.IsNullOrEmpty(couponl["amount"].ToString()))
                                    {
                                        CouponModel couponModel = new CouponModel();
                                        couponModel.couponCode = t["id"].ToString();
                                        couponModel.couponName = couponl["title"].ToString();
                                        couponModel.validTimeEnd = t["endAt"].ToString();
                                        JObject templete = (JObject)JsonConvert.DeserializeObject(t["couponTemplate"].ToString());
                                        JObject otherInfos = (JObject)JsonConvert.DeserializeObject(templete["otherInfos"].ToString());
                                        // couponFlAmount comes from the template's
                                        // otherInfos.billingAmount; a missing field throws and
                                        // ends the whole lookup in the catch.
                                        couponModel.couponFlAmount = otherInfos["billingAmount"].ToString();

                                        couponModel.type = (int)couponl["coupon_type"];
                                        //折扣  计算要求不一样
                                        //coupon_type:1为折扣券
                                        //coupon_type:2为代金券
                                        //coupon_type:3为红包
                                        //coupon_type:4为捆绑券
                                        //折扣券后台金额为1折 代9折， 代金券后台底价为9折 金额为5 则是5块
                                        if (couponModel.type == 1)
                                        {
                                            // Type 1 takes its value from the template's
                                            // discountAmount; every other type uses the coupon's
                                            // own amount.
                                            couponModel.couponInterests = decimal.Parse(templete["discountAmount"].ToString());
                                        }
                                        else
                                        {
                                            couponModel.couponInterests = decimal.Parse(couponl["amount"].ToString());
                                        }

                                        couponModel.available = (int)couponl["status"];
                                        // Coupons are appended to couponList, which this method
                                        // does not clear first.
                                        couponList.Add(couponModel);
                                    }
                                }

                                // The waiting dialog is disposed before the coupon window opens,
                                // so Pay_Load then sees it as disposed and skips its follow-up
                                // message.
                                if (dialog != null && !dialog.IsDisposed)
                                {
                                    dialog.Dispose();
                                    dialog.Close();
                                }
                                // Coupon mode hides both the balance and the points panels,
                                // leaving the coupon list, and passes in the sale items. It opens
                                // whenever data had entries, even if every entry was skipped for
                                // lacking an amount.
                                CRMCouponWin coupon = new CRMCouponWin(this, list, wholeOrderPrice);
                                coupon.panel2.Visible = false;
                                coupon.panel2.Enabled = false;
                                coupon.panel4.Visible = false;
                                coupon.panel4.Enabled = false;
                                coupon.ShowDialog();
                            }
                            else if (!string.IsNullOrEmpty(partyIntegral) && Convert.ToDouble(partyIntegral) >= 100 && networkStr.Contains('Y') && zYPosIntegralsList != null && zYPosIntegralsList.Count > 0)  //校验会员积分
                            {
                                //关闭之前的窗口，防止重叠
                                if (dialog != null && !dialog.IsDisposed)
                                {
                                    dialog.Dispose();
                                    dialog.Close();
                                }
                                // When no coupons are returned, the points and balance windows
                                // follow the same rules as in Pay_Load but also receive the sale
                                // items.
                                CRMCouponWin coupon = new CRMCouponWin(this, list, wholeOrderPrice);
                                coupon.panel2.Visible = false;
                                coupon.panel2.Enabled = false;
                                coupon.panel4.Visible = true;
                                coupon.panel4.Enabled = true;
                                coupon.listView1.Visible = false;
                                coupon.prevPage.Visible = false;
                                coupon.nextPage.Visible = false;
                                coupon.simpleButton1.Visible = false;
                                coupon.simpleButtonBtn.Visible = false;
                                coupon.jfButton.Appearance.BackColor = Color.Blue;
                                coupon.phoneNum.Appearance.BackColor = Color.DarkGray;
                                coupon.CounponNum.Appearance.BackColor = Color.DarkGray;
                                coupon.CounponNum.Enabled = false;
                                coupon.ShowDialog();
                            }
                            else
                            {
                                if (!string.IsNullOrEmpty(memberLeftMoney) && Convert.ToDouble(memberLeftMoney) > 0)
                                {
                                    //关闭之前的窗口，防止重叠
                                    if (dialog != null && !dialog.IsDisposed)
                                    {
                                        dialog.Dispose();
                                        dialog.Close();
                                    }
                                    CRMCouponWin coupon = new CRMCouponWin(this, list, wholeOrderPrice);
                                    coupon.panel2.Visible = true;
                                    coupon.panel2.Enabled = true;
                                    coupon.panel4.Visible = false;
                                    coupon.panel4.Enabled = false;
                                    coupon.listView1.Visible = false;
                                    coupon.prevPage.Visible = false;
                                    coupon.nextPage.Visible = false;
                                    coupon.simpleButton1.Visible = false;
                                    coupon.simpleButtonBtn.Visible = false;
                                    coupon.jfButton.Appearance.BackColor = Color.DarkGray;
                                    coupon.phoneNum.Appearance.BackColor = Color.Blue;
                                    coupon.CounponNum.Appearance.BackColor = Color.DarkGray;
                                    coupon.CounponNum.Enabled = false;
                                    coupon.ShowDialog();
                                }
                                else
                                {
                                    // No coupons, too few points and no balance: the code '404'
                                    // makes Pay_Load show its no-coupon message if its dialog is
                                    // still open and is cancelled.
                                    resultCoupon = "404";
                                }
                            }
                        }
                        else
                        {
                            // status true without the success text reads the msg field; status
                            // false reads the message field instead.
                            if (result)
                            {
                                logger.Error("企迈筛选用户可用优惠券 失败消息 " + jsonJObject["msg"].ToString());
                                NewMessageDialog.showDialog("失败消息", jsonJObject["msg"].ToString());
                            }
                            else
                            {
                                NewMessageDialog.showDialog("失败消息", jsonJObject["message"].ToString());
                                logger.Error("企迈筛选用户可用优惠券 失败消息 " + jsonJObject["message"].ToString());
                            }
                            // The return still runs the finally block, so isCancel ends as true on
                            // this path too.
                            return;
                        }
                    }
                }
                catch (Exception ex)
                {
                    logger.Error("Pay GetCoupon:" + ex.Message + "获取导致当前异常的示例：" + Convert.ToString(ex.InnerException));

                    // 'othererror' falls through to Pay_Load's generic error message.
                    resultCoupon = "othererror";
                }
                finally
                {
                    isCancel = true;
                }
            }
        }


        /// <summary>
        /// Sets networkStr from the store's CRMJIFEN_PAY parameter. It starts as 'N' and stays 'N'
        /// when the row is missing, the value is empty or the query fails.
        /// </summary>
        public void getNetwork()
        {

            try
            {
                networkStr = "N";
                DataBase db = new DataBase();
                StringBuilder sb = new StringBuilder();

                // The store ID is null-coalesced to an empty string and has its quotes doubled
                // before going into the SQL text.
                sb.Append(" select  PARAM_VALUE  from SYSTEM_PARAM where PARAM_ID=  '" + (UserLoginModel.PRODUCT_STORE_ID ?? "").Replace("'", "''") + "' and  PARAM_NAME='CRMJIFEN_PAY' ");
                List<SystemParam> param = db.GetDataSql<SystemParam>(sb.ToString(), null);

                if (param != null && param.Count > 0)
                {
                    // Only the first matching row is read; an empty value keeps the default.
                    if (!String.IsNullOrEmpty(param[0].PARAM_VALUE))
                    {
                        networkStr = param[0].PARAM_VALUE;
                    }
                }
            }
            catch (Exception ex)
            {
                logger.Error("PartyWindowNew getNetwork  " + ex.Message + "获取导致当前异常的示例：" + Convert.ToString(ex.InnerException));

                networkStr = "N";
            }
        }

        //校验积分是否可以使用
        public void getJf()
        {
            // Rebuilds zYPosIntegralsList with the redeem rules that the member's points can
            // reach: rows with POINTS at or below partyIntegral for the brand, highest AMOUNT
            // first.
            try
            {
                DataBase db = new DataBase();
                // The list is cleared first, so a failure later in this method leaves it empty
                // rather than holding old rules.
                zYPosIntegralsList.Clear();
                // The brand defaults to 01 when flCode is null or empty.
                string brandCod = "01";
                if (SystemCommon.flCode != null && SystemCommon.flCode.ToString() != "")
                {
                    brandCod = SystemCommon.flCode;
                }
                else
                {
                    brandCod = "01";
                }
                // partyIntegral is parsed as a decimal and written into the SQL as a number. A
                // null or non-numeric value throws, so the method ends in the catch with an empty
                // list. For example, 250 points selects rules needing 100 and 200 but not 300.
                string shyCxSql = "select  *  from ZY_POS_INTEGRAL WHERE POINTS<=" + decimal.Parse(partyIntegral.ToString()).ToString() + " and BRAND_CODE='" + brandCod.Replace("'", "''") + "'   ORDER BY AMOUNT DESC ";

                List<Dictionary<string, object>> listDateTabSy = db.getDictionaryList(shyCxSql);

                if (listDateTabSy.Count() > 0)
                {

                    foreach (Dictionary<string, object> row in listDateTabSy)
                    {
                        ZYPosIntegral zYPosIntegral = new ZYPosIntegral();
                        // Each column is copied as text, and a null cell becomes an empty string.
                        if (row["POINTS"] == null)
                        {
                            zYPosIntegral.POINTS = "";
                        }
                        else
                        {
                            zYPosIntegral.POINTS = row["POINTS"].ToString();
                        }
                        if (row["DESCRIBE"] == null)
                        {
                            zYPosIntegral.DESCRIBE = "";
                        }
                        else
                        {
                            zYPosIntegral.DESCRIBE = "" + row["DESCRIBE"].ToString();
                        }
                        if (row["AMOUNT"] == null)
                        {
                            zYPosIntegral.AMOUNT = "";
                        }
                        else
                        {
                            zYPosIntegral.AMOUNT = "" + row["AMOUNT"].ToString();
                        }

                        zYPosIntegralsList.Add(zYPosIntegral);

                    }
                }
                else
                {                    
                    // An empty result is only logged, and the empty list then keeps the points
                    // windows from opening.
                    logger.Error("pay未维护积分抵现兑换表！");
                }

            }
            catch (Exception ex)
            {
                logger.Error("pay getJf:" + ex.Message + "获取导致当前异常的示例：" + Convert.ToString(ex.InnerException));

            }
        }

    }
}
