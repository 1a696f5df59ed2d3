/*
 * Builds the payment form's button panels and scales its layout. Clicking a category button
 * queries the database for the store's payment methods under that category name and copies each
 * result onto a button in btnList by position. The up and down handlers page the category names in
 * categoryList across the cbuttons buttons, tracked by currentCategoryPage. setTag records each
 * control's starting geometry in its Tag, and Pay_Resize passes the form's size ratio against x
 * and y into setControls, which rebuilds every tagged control from those recorded values. Without
 * setTag, controls have no Tag and the resize leaves them unchanged.
 */
using DevExpress.XtraEditors;
using Hardware.BankPay;
using Models;
using Models.OrderModel;
using Models.ProductModel;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using NLog;
using PosCommons;
using PosCommons.Commoninterface;
using PosCommons.Database;
using PosCommons.Model;
using PosCommons.Model.pay;
using PosCommons.Moudule.DataExchangeManager;
using PosCommons.Serverinterface;
using PosCommons.Util;
using System;
using System.Drawing;
using System.Linq;
using System.Windows.Forms;

namespace payment
{
    public partial class Pay : PosCommons.Moudule.BaseForm
    {
        /// <summary>
        /// 添加、删除商品结算
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void sb_Click(object sender, EventArgs e)
        {
            
            try
            {
                // The goods page is reset to 1 here and again after the buttons are refilled.
                currentGoodsPage = 1;
                PosCommons.UI.SoundButton sb = (PosCommons.UI.SoundButton)sender;
                string pn = sb.Text;
                // A blank label marks an empty slot; the paging code clears leftover category
                // buttons to "", so clicking one does nothing.
                if (pn == "")
                {
                    return;
                }
                // parmDictionary is a shared field, so it is cleared before the @storeId and
                // @proCategoryName values are added. It is cleared again once the query has run.
                parmDictionary.Clear();
                parmDictionary.Add("storeId", storeId);
                parmDictionary.Add("proCategoryName", pn);
                  string sql = " ";
                
                  // The return query is used when saleStatusWin is "2", or when payType is "退 货"
                  // and takeType contains "_PLATFORM". It limits results to DEFAULT_GL_ACCOUNT_ID
                  // '03' and does not select INCOME_RULE.
                  if (this.saleStatusWin == "2" || (this.payType != null && this.payType == "退 货" && this.takeType.Contains("_PLATFORM")))//退货
                {
                    sql = "SELECT PMT.PAYMENT_METHOD_TYPE_ID,PMT.DESCRIPTION,PMT.DEFAULT_GL_ACCOUNT_ID ,PMT.MNEMONIC_CODE,zpc.FX_NAME,\r\n                PMT.SEQNUM,PMT.IS_CHANGE,PMT.MARK,PSPS.PREFERENTIAL_RANGE FROM PAYMENT_METHOD_TYPE\r\n                PMT, PRODUCT_STORE_PAYMENT_SETTING PSPS,ZDEV_PARAM_CONTENT zpc WHERE PSPS.PRODUCT_STORE_ID = @storeId   \r\n                and zpc.FX_CODE = PMT.DEFAULT_GL_ACCOUNT_ID and zpc.FL_CODE = '1010'  AND PSPS.APPLY_TO_ALL_PRODUCTS='A' AND  zpc.FX_NAME= @proCategoryName   AND DEFAULT_GL_ACCOUNT_ID='03'  AND PMT.SEQNUM IS NOT NULL\r\n                AND PMT.PAYMENT_METHOD_TYPE_ID = PSPS.PAYMENT_METHOD_TYPE_ID ";
            }
            else
            {
                sql = "SELECT PMT.PAYMENT_METHOD_TYPE_ID,PMT.DESCRIPTION,PMT.DEFAULT_GL_ACCOUNT_ID ,PMT.MNEMONIC_CODE,zpc.FX_NAME,\r\n                PMT.SEQNUM,PMT.IS_CHANGE,PMT.MARK,PSPS.PREFERENTIAL_RANGE,PMT.INCOME_RULE FROM PAYMENT_METHOD_TYPE\r\n                PMT, PRODUCT_STORE_PAYMENT_SETTING PSPS,ZDEV_PARAM_CONTENT zpc WHERE PSPS.PRODUCT_STORE_ID = @storeId   \r\n                and zpc.FX_CODE = PMT.DEFAULT_GL_ACCOUNT_ID and zpc.FL_CODE = '1010'  AND PSPS.APPLY_TO_ALL_PRODUCTS='A' AND  zpc.FX_NAME= @proCategoryName   AND PMT.SEQNUM IS NOT NULL\r\n                AND PMT.PAYMENT_METHOD_TYPE_ID = PSPS.PAYMENT_METHOD_TYPE_ID  ";
            }

            //如果取到会员id，不显示电子账户支付方式
            if (!string.IsNullOrEmpty(partyId))
            {
                // When a member id is known, the VIP_MEMBER method is left out. This clause has to
                // be added before the ORDER BY below.
                sql += " AND PMT.PAYMENT_METHOD_TYPE_ID != 'VIP_MEMBER'";
            }

            // ORDER BY must come last in the SQL. Sorting by GL account and then SEQNUM sets the
            // order in which methods fill the buttons.
            sql += " ORDER BY \tPMT.DEFAULT_GL_ACCOUNT_ID,PMT.SEQNUM  ";
            payMethodList = db.getModelList<PosCommons.Model.ProductModel.PayMethods>(sql, parmDictionary);
                parmDictionary.Clear();
                // Buttons are filled by index. For example, with 5 buttons and 3 methods, buttons
                // 0 to 2 are filled and 3 and 4 are blanked. Methods beyond the button count get
                // no button here.
                for (int i = 0; i < btnList.Count; i++)
                {
                    if (i < payMethodList.Count)
                    {
                        // Every branch sets the label to the method's description.
                        if ("异业电子券".Equals(payMethodList[i].description))
                        {
                            btnList[i].Text = payMethodList[i].description;
                        }
                        else if ("紫燕预存卡".Equals(payMethodList[i].description))
                        {
                            btnList[i].Text = payMethodList[i].description;
                        }
                        else if ("会员电子券".Equals(payMethodList[i].description))
                        {
                            btnList[i].Text = payMethodList[i].description;
                        }
                        else if ("口碑单品券".Equals(payMethodList[i].description))
                        {
                            btnList[i].Text = payMethodList[i].description;
                        }
                        else
                        {
                            btnList[i].Text = payMethodList[i].description;
                        }
                        

                        // The button also carries its method's id, sequence, change flag, mark,
                        // preferential range, mnemonic code and income rule. Blanked buttons in
                        // the else branch only have their Text reset.
                        btnList[i].paymentMethodTypeId = payMethodList[i].paymentMethodTypeId;
                        btnList[i].seqNum = payMethodList[i].seqNum;
                        btnList[i].isChange = payMethodList[i].isChange;
                        btnList[i].mark = payMethodList[i].mark;
                        btnList[i].preferentialRange = payMethodList[i].preferentialRange;
                        btnList[i].mnemonicCode = payMethodList[i].mnemonicCode;
                        btnList[i].incomeRule = payMethodList[i].incomeRule;

                    }
                    else
                        btnList[i].Text = "";
                }
                currentGoodsPage = 1;
            }
            catch (Exception ex)
            {
                // On failure the error and any inner exception are logged. A tip is then shown,
                // with its second set to 3 and its timer enabled.
                logger.Error("Pay sb_Click:"+ex.Message + "获取导致当前异常的示例：" + ex.InnerException?.ToString()); 
                PosCommons.UI.TipsDialog.show("提示信息", "加载支付按钮事件异常，请联系管理员！");
                PosCommons.UI.TipsDialog.second = 3;
                PosCommons.UI.TipsDialog.dialog.timer1.Enabled = true;
            }
        }

        /// <summary>
        /// 上下页按钮样式
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void upDownButton2_Load(object sender, EventArgs e)
        {
            this.upDownButton2.up.Appearance.BackColor = Color.FromArgb(191, 193, 205);
            this.upDownButton2.up.Appearance.Options.UseBackColor = true;
            this.upDownButton2.up.Appearance.Font = new Font("微软雅黑", 10.5f, FontStyle.Bold);
            this.upDownButton2.down.Appearance.Font = new Font("微软雅黑", 10.5f, FontStyle.Bold);
            this.upDownButton2.down.Appearance.BackColor = Color.FromArgb(191, 193, 205);
            this.upDownButton2.down.Appearance.Options.UseBackColor = true;
            this.upDownButton2.up.ButtonStyle = DevExpress.XtraEditors.Controls.BorderStyles.Simple;
            this.upDownButton2.down.ButtonStyle = DevExpress.XtraEditors.Controls.BorderStyles.Simple;
            this.upDownButton2.up.Click += new System.EventHandler(this.upDownButton2_up_Click);
            this.upDownButton2.down.Click += new System.EventHandler(this.upDownButton2_down_Click);
        }

        /// <summary>
        /// 上翻商品结算分类
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void upDownButton2_up_Click(object sender, EventArgs e)
        {
            try
            {
                int countall = (int)Math.Ceiling(Convert.ToDouble(categoryList.Count) / Convert.ToDouble(cbuttons.Count));
                // On page 1 the click does nothing.
                if (currentCategoryPage > 1)
                {
                    currentCategoryPage--;
                    for (int i = 0; i < cbuttons.Count; i++)
                    {
                        // Pages are offset by a fixed 4 names, not by cbuttons.Count. For example,
                        // going back to page 2 reads categoryList[4] to [7]. No bounds check is
                        // made, since an earlier page is assumed to be full.
                        cbuttons[i].Text = categoryList[i + (currentCategoryPage - 1) * 4].categoryName;
                    }
                }
                else
                {
                    return;
                }
            }
            catch (Exception ex)
            {
                logger.Error("Pay upDownButton2_up_Click:" + ex.Message +  "获取导致当前异常的示例：" + ex.InnerException?.ToString());
                PosCommons.UI.TipsDialog.show("提示信息", "支付分类上翻按钮点击失败，请联系管理员！");
                PosCommons.UI.TipsDialog.second = 3;
                PosCommons.UI.TipsDialog.dialog.timer1.Enabled = true;
            }
        }

        /// <summary>
        /// 下翻商品结算分类
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void upDownButton2_down_Click(object sender, EventArgs e)
        {
            try
            {
                // The page count is the category count divided by the button count, rounded up.
                // For example, 10 categories on 4 buttons gives 3 pages.
                int countall = (int)Math.Ceiling(Convert.ToDouble(categoryList.Count) / Convert.ToDouble(cbuttons.Count));
                if (currentCategoryPage < countall)
                {
                    currentCategoryPage++;
                    // A page that is not the last one is fully populated.
                    if (currentCategoryPage < countall)
                    {
                        for (int i = 0; i < cbuttons.Count; i++)
                        {
                            cbuttons[i].Text = categoryList[i + (currentCategoryPage - 1) * 4].categoryName;
                        }
                    }
                    else
                    {
                        for (int i = 0; i < cbuttons.Count; i++)
                        {
                            // On the last page only the remaining names are shown. With 10
                            // categories on page 3, 10 - 4*2 = 2 remain, so buttons 0 and 1 get
                            // categories 8 and 9, and buttons 2 and 3 are blanked.
                            if (i < categoryList.Count - 4 * (currentCategoryPage - 1))
                            {
                                cbuttons[i].Text = categoryList[i + (currentCategoryPage - 1) * 4].categoryName;
                            }
                            else
                            {
                                cbuttons[i].Text = "";
                            }
                        }
                    }

                }
                else
                {
                    return;
                }
            }
            catch (Exception ex)
            {
                logger.Error("Pay upDownButton2_down_Click:" + ex.Message + "获取导致当前异常的示例：" + ex.InnerException?.ToString());
                PosCommons.UI.TipsDialog.show("提示信息", "支付分类下翻按钮点击失败，请联系管理员！");
                PosCommons.UI.TipsDialog.second = 3;
                PosCommons.UI.TipsDialog.dialog.timer1.Enabled = true;
            }
        }

        #region 添加窗体控件的缩放
        /// <summary>
        /// 获取窗体控件的初始大小
        /// </summary>
        /// <param name="cons"></param>
        private void setTag(Control cons)
        {
            // Walks every descendant of cons, depth first.
            foreach (Control con in cons.Controls)
            {
                // The Tag is stored as "width;height;left;top;fontsize". setControls reads the
                // fields back by these positions, so the order must not change.
                con.Tag = con.Width + ";" + con.Height + ";" + con.Left + ";" + con.Top + ";" + con.Font.Size;
                if (con.Controls.Count > 0)
                    setTag(con);
            }
        }

        /// <summary>
        /// 根据窗体大小调整控件大小
        /// </summary>
        /// <param name="newx"></param>
        /// <param name="newy"></param>
        /// <param name="cons"></param>
        private void setControls(float newx, float newy, Control cons)
        {
            try
            {
                //遍历窗体中的控件，重新设置控件的值

                foreach (Control con in cons.Controls)
                {
                    //获取控件的Tag属性值，并分割后存储字符串数组
                    if (con.Tag != null)
                    {
                        // mytag[0] to mytag[4] hold the recorded width, height, left, top and font
                        // size.
                        string[] mytag = con.Tag.ToString().Split(new char[] { ';' });
                        //根据窗体缩放的比例确定控件的值，宽度0，高度1，左边距2，顶边距3，字体大小4
                        con.Width = Convert.ToInt32(System.Convert.ToSingle(mytag[0]) * newx);//宽度
                        con.Height = Convert.ToInt32(System.Convert.ToSingle(mytag[1]) * newy);//高度
                        con.Left = Convert.ToInt32(System.Convert.ToSingle(mytag[2]) * newx);//左边距
                        con.Top = Convert.ToInt32(System.Convert.ToSingle(mytag[3]) * newy);//顶边距
                        // The font is scaled by the vertical ratio only. A 10.5 pt font with newy
                        // 1.2 becomes 12.6 pt.
                        Single currentSize = System.Convert.ToSingle(mytag[4]) * newy;//字体大小
                        con.Font = new System.Drawing.Font(con.Font.Name, currentSize, con.Font.Style, con.Font.Unit);
                        // Recursion happens only inside the Tag check, so children of a control
                        // with no Tag are not resized.
                        if (con.Controls.Count > 0)
                        {
                            setControls(newx, newy, con);
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                // The exception is logged and swallowed. Controls processed before the error keep
                // their new sizes, and the rest keep their old ones.
                logger.Error("setControls:" + ex.Message + "获取导致当前异常的示例：" + ex.InnerException?.ToString());
            }
        }
        #endregion

        /// <summary>
        /// 窗体尺寸变化
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void Pay_Resize(object sender, EventArgs e)
        {
            //获取窗体的宽度和高度
            float newx = this.Width / x;
            // newx and newy are ratios of the current size to x and y. With newx 1.5, a control
            // recorded as 100 wide becomes 150.
            float newy = this.Height / y;

            // Starts from the form itself, so every tagged control is recomputed from its recorded
            // values rather than its current size.
            setControls(newx, newy, this);
        }
    }
}
