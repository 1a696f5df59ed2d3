/*
 * Shows a keypad dialog that pays part of a bill from a stored-value card. The caller fills the
 * public fields and the three amount boxes, sets a Pay form as Owner, and then shows the dialog.
 * The on-screen keys type into whichever amount box has focus. On OK, the amount is checked
 * against the card balance and the amount still due, then sent as a deduction through
 * GetCardData.changeCardValue. Only on a success reply does the owner's paid total go up and a
 * PayItem get added to its payList. A failed check or a declined charge leaves the dialog open;
 * every other outcome closes it.
 */
using DevExpress.XtraEditors;
using NLog;
using PosCommons.Card;
using PosCommons.Model;
using PosCommons.Model.Amount;
using PosCommons.Model.ProductModel;
using PosCommons.Model.UserModel;
using PosCommons.Moudule;
using PosCommons.UI;
using PosCommons.UUID;
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Drawing;
using System.Windows.Forms;

namespace payment
{
    public class CyneNo : BaseForm
    {
        private Logger logger = LogManager.GetCurrentClassLogger();
        /// <summary>
        /// The public fields are read only in simpleButtonOK_Click, so the caller must set them
        /// before the cashier presses OK.
        /// </summary>
        public string payMethodTypeId = null;
        public string payMethod = null;
        public string cardId = null;
        public string orderId = null;
        public string memberCode;
        public string amountStr;
        /// <summary>
        /// Read from UserLoginModel.PARTY_ID once, when the form is constructed, and stamped on
        /// each deduction as createId.
        /// </summary>
        private string createdBy = UserLoginModel.PARTY_ID;
        /// <summary>
        /// Deduction entries for the card service; the whole list is sent on every OK press.
        /// </summary>
        private List<PosCommons.Card.DTL> dtlList = new List<PosCommons.Card.DTL>();
        private System.ComponentModel.IContainer components = null;

        private Panel panel1;

        private System.Windows.Forms.Label label_pay;
        private System.Windows.Forms.Label label1;
        private SimpleButton simpleButton7;
        private SimpleButton simpleButton8;
        private SimpleButton simpleButton9;
        private SimpleButton simpleButtonBackSpace;
        private SimpleButton simpleButtonClear;
        private SimpleButton simpleButton6;
        private SimpleButton simpleButton5;
        private SimpleButton simpleButton4;
        private SimpleButton simpleButtonOK;
        private SimpleButton simpleButton3;
        private SimpleButton simpleButton2;
        private SimpleButton simpleButton1;
        private SimpleButton simpleButtonPoint;
        private SimpleButton simpleButton00;
        private SimpleButton simpleButton0;
        private SimpleButton simpleButtonCancel;
        private System.Windows.Forms.Label label3;
        private System.Windows.Forms.Label label4;
        public TextEdit textEdit1_cardAmount;
        public TextEdit textEdit1_payAmount;
        public TextEdit textEdit1_stillAmount;

        public CyneNo()
        {
            InitializeComponent();
        }

        /// <summary>
        /// The keypad buttons set AllowFocus to false, so focus stays in the text box and SendKeys
        /// types the button's caption ("7", "00", ".") there.
        /// </summary>
        private void keyboardNumClick(object sender, EventArgs e)
        {
            SendKeys.Send(((SimpleButton)sender).Text);
        }

        private void simpleButtonBackSpace_Click(object sender, EventArgs e)
        {
            SendKeys.Send("{BACKSPACE}");
        }

        private void simpleButtonClear_Click(object sender, EventArgs e)
        {
            this.textEdit1_payAmount.Text = "0.00";
        }

        private void simpleButtonOK_Click(object sender, EventArgs e)
        {
            try
            {
                if (string.IsNullOrEmpty(this.textEdit1_payAmount.Text) || Convert.ToDouble(this.textEdit1_payAmount.Text) == 0)
                {
                    NewMessageDialog.showDialog("提示消息", "请输入付款金额!");
                    this.textEdit1_payAmount.Focus();
                    return;
                }
                //卡内余额及仍需支付金额是否大于 付款金额
                if (Convert.ToDouble(this.textEdit1_payAmount.Text) > Math.Min(Convert.ToDouble(this.textEdit1_cardAmount.Text), Convert.ToDouble(this.textEdit1_stillAmount.Text)))
                {
                    NewMessageDialog.showDialog("提示消息", "付款金额不能超过卡内余额或仍需支付金额!");
                    this.textEdit1_payAmount.Focus();
                    return;
                }
                // The dialog must have a Pay form as its Owner; otherwise the cast or the label
                // reads throw, and the catch branch closes the form.
                Pay payForm = (Pay)base.Owner;
                // The owner's paid total and amount due are parsed from label text, so those
                // labels must hold plain numbers.
                Double paid = Convert.ToDouble(payForm.label_paid.Text);
                Double shouldAmount = Convert.ToDouble(payForm.label4.Text);

                //新增付款方式
                PayItem payItem = new PayItem();
                PosCommons.Card.DTL dtl = new PosCommons.Card.DTL();

                //扣卡开始
                dtl.cardId = cardId;
                dtl.productStoreId = UserLoginModel.PRODUCT_STORE_ID;
                dtl.createId = createdBy;
                dtl.prePaid = payMethodTypeId;
                // dtlList lives as long as the form, so preNumber follows the entries kept in it.
                // A declined charge takes its entry back out of the list before the cashier retries.
                dtl.preNumber = (dtlList.Count + 1).ToString();
                dtl.type = "S";//核销
                dtl.amount = Convert.ToDecimal(this.textEdit1_payAmount.Text).ToString();
                dtl.orderId = orderId;
                dtlList.Add(dtl);
                if (dtlList != null && dtlList.Count > 0)
                {
                    PosCommons.Card.JsonStr jsonStr = new PosCommons.Card.JsonStr();
                    jsonStr.dtl = dtlList;
                    PosCommons.Card.CurrentResponseModel response = new PosCommons.Card.CurrentResponseModel();
                    response = GetCardData.changeCardValue(jsonStr);
                    logger.Info("预存卡核销" + response.status + "---" + response.jsonOut.flag);
                    // The network-error text is checked before the status. In that case the form
                    // closes without recording a PayItem, and the cashier is told to watch the
                    // card balance.
                    if (response.jsonOut.msg != null && response.jsonOut.msg.Contains("网络异常"))
                    {
                        NewMessageDialog.showDialog("提示消息", "卡支付失败，请重新再试，并注意卡余额变化!");
                        logger.Info("预存卡核销网络异常" + response.status + "---" + response.jsonOut.flag + "---" + response.jsonOut.msg);
                        this.Close();
                        return;
                    }
                    else
                    if (response.status == "0" && response.jsonOut.flag == "S")//核销成功
                    {
                        payItem.statusId = "PMNT_RECEIVED";
                        payItem.isSuccess = true;
                    }
                    else
                    {
                        NewMessageDialog.showDialog("提示消息", "扣卡失败!");
                        dtlList.Remove(dtl);
                        return;
                    }
                }

                // For example, 20.00 already paid plus 30.00 now gives 50.00, written back as
                // "50.00". Pay.pay then receives the new total and the amount due.
                paid = paid + Convert.ToDouble(this.textEdit1_payAmount.Text);//已付金额
                payForm.label_paid.Text = paid.ToString("F2");
                payForm.pay(paid, shouldAmount);

                //往支付集合里添加支付方式
                payItem.payItemIndex = payForm.payList.Count + 1;
                payItem.payMethod = this.payMethod;
                payItem.maxAmount = Convert.ToDecimal(this.textEdit1_payAmount.Text);
                payItem.extPaymentId = this.cardId;//其他支付Id
                payItem.shouldAmount = Convert.ToDecimal(shouldAmount);
                payItem.paymentId = SetUpUUID.getPaymentUUID();
                payItem.payMethodTypeId = payMethodTypeId;
                payItem.payMethod = payMethod;
                // Stores the balance left on the card after this payment: 100.00 on the card minus
                // 30.00 paid gives "70.00".
                payItem.payNote = (Convert.ToDecimal(this.textEdit1_cardAmount.Text) - payItem.maxAmount).ToString("F2");
                payItem.memberCard = memberCode;
                // The round trip through a formatted string drops the fractional seconds from the
                // timestamp.
                payItem.createdStamp = Convert.ToDateTime(DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss"));

                payForm.payList.Add(payItem);
                payForm.gridControl1.RefreshDataSource();
                // Rebinding the grid to payList makes it show the newly added item.
                payForm.gridControl1.DataSource = payForm.payList;
                this.Close();
            }
            catch (Exception ex)
            {
                // Any exception, including a failed parse or cast, is logged with its inner
                // exception and ends the dialog.
                logger.Error("CyneNo simpleButtonOK_Click:" + ex.Message + "获取导致当前异常的示例：" + ex.InnerException);
                NewMessageDialog.showDialog("提示消息", "卡支付失败，请重新再试，并注意卡余额变化!");
                this.Close();
            }
        }

        private void simpleButtonCancel_Click(object sender, EventArgs e)
        {
            this.Close();
        }

        /// <summary>
        /// 清理所有正在使用的资源。
        /// </summary>
        /// <param name="disposing">如果应释放托管资源，为 true；否则为 false。</param>
        protected override void Dispose(bool disposing)
        {
            // components stays null unless the designer adds non-control components, so only the
            // base disposal runs in that case.
            if (disposing && (components != null))
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }

        /// <summary>
        /// 设计器支持所需的方法 - 不要修改
        /// 使用代码编辑器修改此方法的内容。
        /// </summary>
        private void InitializeComponent()
        {
            this.simpleButtonCancel = new DevExpress.XtraEditors.SimpleButton();
            this.simpleButtonPoint = new DevExpress.XtraEditors.SimpleButton();
            this.simpleButton00 = new DevExpress.XtraEditors.SimpleButton();
            this.simpleButton0 = new DevExpress.XtraEditors.SimpleButton();
            this.simpleButtonOK = new DevExpress.XtraEditors.SimpleButton();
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
            this.panel1 = new System.Windows.Forms.Panel();
            this.textEdit1_payAmount = new DevExpress.XtraEditors.TextEdit();
            this.textEdit1_stillAmount = new DevExpress.XtraEditors.TextEdit();
            this.textEdit1_cardAmount = new DevExpress.XtraEditors.TextEdit();
            this.label4 = new System.Windows.Forms.Label();
            this.label3 = new System.Windows.Forms.Label();
            this.label_pay = new System.Windows.Forms.Label();
            this.label1 = new System.Windows.Forms.Label();
            this.panel1.SuspendLayout();
            ((System.ComponentModel.ISupportInitialize)(this.textEdit1_payAmount.Properties)).BeginInit();
            ((System.ComponentModel.ISupportInitialize)(this.textEdit1_stillAmount.Properties)).BeginInit();
            ((System.ComponentModel.ISupportInitialize)(this.textEdit1_cardAmount.Properties)).BeginInit();
            this.SuspendLayout();
            // 
            // simpleButtonCancel
            // 
            this.simpleButtonCancel.AllowFocus = false;
            this.simpleButtonCancel.Appearance.Font = new System.Drawing.Font("微软雅黑", 16F, System.Drawing.FontStyle.Bold);
            this.simpleButtonCancel.Appearance.Options.UseFont = true;
            this.simpleButtonCancel.Location = new System.Drawing.Point(0, 441);
            this.simpleButtonCancel.Margin = new System.Windows.Forms.Padding(0);
            this.simpleButtonCancel.Name = "simpleButtonCancel";
            this.simpleButtonCancel.Size = new System.Drawing.Size(264, 60);
            this.simpleButtonCancel.TabIndex = 18;
            this.simpleButtonCancel.Text = "返            回";
            this.simpleButtonCancel.Click += new System.EventHandler(this.simpleButtonCancel_Click);
            // 
            // simpleButtonPoint
            // 
            this.simpleButtonPoint.AllowFocus = false;
            this.simpleButtonPoint.Appearance.Font = new System.Drawing.Font("微软雅黑", 16F, System.Drawing.FontStyle.Bold);
            this.simpleButtonPoint.Appearance.Options.UseFont = true;
            this.simpleButtonPoint.Location = new System.Drawing.Point(176, 381);
            this.simpleButtonPoint.Margin = new System.Windows.Forms.Padding(0);
            this.simpleButtonPoint.Name = "simpleButtonPoint";
            this.simpleButtonPoint.Size = new System.Drawing.Size(88, 60);
            this.simpleButtonPoint.TabIndex = 15;
            this.simpleButtonPoint.Text = ".";
            this.simpleButtonPoint.Click += new System.EventHandler(this.keyboardNumClick);
            // 
            // simpleButton00
            // 
            this.simpleButton00.AllowFocus = false;
            this.simpleButton00.Appearance.Font = new System.Drawing.Font("微软雅黑", 16F, System.Drawing.FontStyle.Bold);
            this.simpleButton00.Appearance.Options.UseFont = true;
            this.simpleButton00.Location = new System.Drawing.Point(88, 381);
            this.simpleButton00.Margin = new System.Windows.Forms.Padding(0);
            this.simpleButton00.Name = "simpleButton00";
            this.simpleButton00.Size = new System.Drawing.Size(88, 60);
            this.simpleButton00.TabIndex = 14;
            this.simpleButton00.Text = "00";
            this.simpleButton00.Click += new System.EventHandler(this.keyboardNumClick);
            // 
            // simpleButton0
            // 
            this.simpleButton0.AllowFocus = false;
            this.simpleButton0.Appearance.Font = new System.Drawing.Font("微软雅黑", 16F, System.Drawing.FontStyle.Bold);
            this.simpleButton0.Appearance.Options.UseFont = true;
            this.simpleButton0.Location = new System.Drawing.Point(0, 381);
            this.simpleButton0.Margin = new System.Windows.Forms.Padding(0);
            this.simpleButton0.Name = "simpleButton0";
            this.simpleButton0.Size = new System.Drawing.Size(88, 60);
            this.simpleButton0.TabIndex = 13;
            this.simpleButton0.Text = "0";
            this.simpleButton0.Click += new System.EventHandler(this.keyboardNumClick);
            // 
            // simpleButtonOK
            // 
            this.simpleButtonOK.AllowFocus = false;
            this.simpleButtonOK.Appearance.Font = new System.Drawing.Font("微软雅黑", 16F, System.Drawing.FontStyle.Bold);
            this.simpleButtonOK.Appearance.Options.UseFont = true;
            this.simpleButtonOK.Location = new System.Drawing.Point(264, 321);
            this.simpleButtonOK.Margin = new System.Windows.Forms.Padding(0);
            this.simpleButtonOK.Name = "simpleButtonOK";
            this.simpleButtonOK.Size = new System.Drawing.Size(100, 180);
            this.simpleButtonOK.TabIndex = 12;
            this.simpleButtonOK.Text = "确定";
            this.simpleButtonOK.Click += new System.EventHandler(this.simpleButtonOK_Click);
            // 
            // simpleButton3
            // 
            this.simpleButton3.AllowFocus = false;
            this.simpleButton3.Appearance.Font = new System.Drawing.Font("微软雅黑", 16F, System.Drawing.FontStyle.Bold);
            this.simpleButton3.Appearance.Options.UseFont = true;
            this.simpleButton3.Location = new System.Drawing.Point(176, 321);
            this.simpleButton3.Margin = new System.Windows.Forms.Padding(0);
            this.simpleButton3.Name = "simpleButton3";
            this.simpleButton3.Size = new System.Drawing.Size(88, 60);
            this.simpleButton3.TabIndex = 11;
            this.simpleButton3.Text = "3";
            this.simpleButton3.Click += new System.EventHandler(this.keyboardNumClick);
            // 
            // simpleButton2
            // 
            this.simpleButton2.AllowFocus = false;
            this.simpleButton2.Appearance.Font = new System.Drawing.Font("微软雅黑", 16F, System.Drawing.FontStyle.Bold);
            this.simpleButton2.Appearance.Options.UseFont = true;
            this.simpleButton2.Location = new System.Drawing.Point(88, 321);
            this.simpleButton2.Margin = new System.Windows.Forms.Padding(0);
            this.simpleButton2.Name = "simpleButton2";
            this.simpleButton2.Size = new System.Drawing.Size(88, 60);
            this.simpleButton2.TabIndex = 10;
            this.simpleButton2.Text = "2";
            this.simpleButton2.Click += new System.EventHandler(this.keyboardNumClick);
            // 
            // simpleButton1
            // 
            this.simpleButton1.AllowFocus = false;
            this.simpleButton1.Appearance.Font = new System.Drawing.Font("微软雅黑", 16F, System.Drawing.FontStyle.Bold);
            this.simpleButton1.Appearance.Options.UseFont = true;
            this.simpleButton1.Location = new System.Drawing.Point(0, 321);
            this.simpleButton1.Margin = new System.Windows.Forms.Padding(0);
            this.simpleButton1.Name = "simpleButton1";
            this.simpleButton1.Size = new System.Drawing.Size(88, 60);
            this.simpleButton1.TabIndex = 9;
            this.simpleButton1.Text = "1";
            this.simpleButton1.Click += new System.EventHandler(this.keyboardNumClick);
            // 
            // simpleButtonClear
            // 
            this.simpleButtonClear.AllowFocus = false;
            this.simpleButtonClear.Appearance.Font = new System.Drawing.Font("微软雅黑", 16F, System.Drawing.FontStyle.Bold);
            this.simpleButtonClear.Appearance.Options.UseFont = true;
            this.simpleButtonClear.Location = new System.Drawing.Point(264, 261);
            this.simpleButtonClear.Margin = new System.Windows.Forms.Padding(0);
            this.simpleButtonClear.Name = "simpleButtonClear";
            this.simpleButtonClear.Size = new System.Drawing.Size(100, 60);
            this.simpleButtonClear.TabIndex = 8;
            this.simpleButtonClear.Text = "清空";
            this.simpleButtonClear.Click += new System.EventHandler(this.simpleButtonClear_Click);
            // 
            // simpleButton6
            // 
            this.simpleButton6.AllowFocus = false;
            this.simpleButton6.Appearance.Font = new System.Drawing.Font("微软雅黑", 16F, System.Drawing.FontStyle.Bold);
            this.simpleButton6.Appearance.Options.UseFont = true;
            this.simpleButton6.Location = new System.Drawing.Point(176, 261);
            this.simpleButton6.Margin = new System.Windows.Forms.Padding(0);
            this.simpleButton6.Name = "simpleButton6";
            this.simpleButton6.Size = new System.Drawing.Size(88, 60);
            this.simpleButton6.TabIndex = 7;
            this.simpleButton6.Text = "6";
            this.simpleButton6.Click += new System.EventHandler(this.keyboardNumClick);
            // 
            // simpleButton5
            // 
            this.simpleButton5.AllowFocus = false;
            this.simpleButton5.Appearance.Font = new System.Drawing.Font("微软雅黑", 16F, System.Drawing.FontStyle.Bold);
            this.simpleButton5.Appearance.Options.UseFont = true;
            this.simpleButton5.Location = new System.Drawing.Point(88, 261);
            this.simpleButton5.Margin = new System.Windows.Forms.Padding(0);
            this.simpleButton5.Name = "simpleButton5";
            this.simpleButton5.Size = new System.Drawing.Size(88, 60);
            this.simpleButton5.TabIndex = 6;
            this.simpleButton5.Text = "5";
            this.simpleButton5.Click += new System.EventHandler(this.keyboardNumClick);
            // 
            // simpleButton4
            // 
            this.simpleButton4.AllowFocus = false;
            this.simpleButton4.Appearance.Font = new System.Drawing.Font("微软雅黑", 16F, System.Drawing.FontStyle.Bold);
            this.simpleButton4.Appearance.Options.UseFont = true;
            this.simpleButton4.Location = new System.Drawing.Point(0, 261);
            this.simpleButton4.Margin = new System.Windows.Forms.Padding(0);
            this.simpleButton4.Name = "simpleButton4";
            this.simpleButton4.Size = new System.Drawing.Size(88, 60);
            this.simpleButton4.TabIndex = 5;
            this.simpleButton4.Text = "4";
            this.simpleButton4.Click += new System.EventHandler(this.keyboardNumClick);
            // 
            // simpleButtonBackSpace
            // 
            this.simpleButtonBackSpace.AllowFocus = false;
            this.simpleButtonBackSpace.Appearance.Font = new System.Drawing.Font("微软雅黑", 16F, System.Drawing.FontStyle.Bold);
            this.simpleButtonBackSpace.Appearance.Options.UseFont = true;
            this.simpleButtonBackSpace.Location = new System.Drawing.Point(264, 201);
            this.simpleButtonBackSpace.Margin = new System.Windows.Forms.Padding(0);
            this.simpleButtonBackSpace.Name = "simpleButtonBackSpace";
            this.simpleButtonBackSpace.Size = new System.Drawing.Size(100, 60);
            this.simpleButtonBackSpace.TabIndex = 4;
            this.simpleButtonBackSpace.Text = "退格";
            this.simpleButtonBackSpace.Click += new System.EventHandler(this.simpleButtonBackSpace_Click);
            // 
            // simpleButton9
            // 
            this.simpleButton9.AllowFocus = false;
            this.simpleButton9.Appearance.Font = new System.Drawing.Font("微软雅黑", 16F, System.Drawing.FontStyle.Bold);
            this.simpleButton9.Appearance.Options.UseFont = true;
            this.simpleButton9.Location = new System.Drawing.Point(176, 201);
            this.simpleButton9.Margin = new System.Windows.Forms.Padding(0);
            this.simpleButton9.Name = "simpleButton9";
            this.simpleButton9.Size = new System.Drawing.Size(88, 60);
            this.simpleButton9.TabIndex = 3;
            this.simpleButton9.Text = "9";
            this.simpleButton9.Click += new System.EventHandler(this.keyboardNumClick);
            // 
            // simpleButton8
            // 
            this.simpleButton8.AllowFocus = false;
            this.simpleButton8.Appearance.Font = new System.Drawing.Font("微软雅黑", 16F, System.Drawing.FontStyle.Bold);
            this.simpleButton8.Appearance.Options.UseFont = true;
            this.simpleButton8.Location = new System.Drawing.Point(88, 201);
            this.simpleButton8.Margin = new System.Windows.Forms.Padding(0);
            this.simpleButton8.Name = "simpleButton8";
            this.simpleButton8.Size = new System.Drawing.Size(88, 60);
            this.simpleButton8.TabIndex = 2;
            this.simpleButton8.Text = "8";
            this.simpleButton8.Click += new System.EventHandler(this.keyboardNumClick);
            // 
            // simpleButton7
            // 
            this.simpleButton7.AllowFocus = false;
            this.simpleButton7.Appearance.Font = new System.Drawing.Font("微软雅黑", 16F, System.Drawing.FontStyle.Bold);
            this.simpleButton7.Appearance.Options.UseFont = true;
            this.simpleButton7.Location = new System.Drawing.Point(0, 201);
            this.simpleButton7.Margin = new System.Windows.Forms.Padding(0);
            this.simpleButton7.Name = "simpleButton7";
            this.simpleButton7.Size = new System.Drawing.Size(88, 60);
            this.simpleButton7.TabIndex = 1;
            this.simpleButton7.Text = "7";
            this.simpleButton7.Click += new System.EventHandler(this.keyboardNumClick);
            // 
            // panel1
            // 
            this.panel1.Controls.Add(this.textEdit1_payAmount);
            this.panel1.Controls.Add(this.textEdit1_stillAmount);
            this.panel1.Controls.Add(this.textEdit1_cardAmount);
            this.panel1.Controls.Add(this.label4);
            this.panel1.Controls.Add(this.label3);
            this.panel1.Controls.Add(this.label_pay);
            this.panel1.Controls.Add(this.label1);
            this.panel1.Location = new System.Drawing.Point(0, 0);
            this.panel1.Margin = new System.Windows.Forms.Padding(0);
            this.panel1.Name = "panel1";
            this.panel1.Size = new System.Drawing.Size(364, 201);
            this.panel1.TabIndex = 0;
            // 
            // textEdit1_payAmount
            // 
            this.textEdit1_payAmount.Location = new System.Drawing.Point(106, 152);
            this.textEdit1_payAmount.Name = "textEdit1_payAmount";
            this.textEdit1_payAmount.Properties.Appearance.Font = new System.Drawing.Font("微软雅黑", 20F);
            this.textEdit1_payAmount.Properties.Appearance.Options.UseFont = true;
            this.textEdit1_payAmount.Properties.Mask.EditMask = "n2";
            this.textEdit1_payAmount.Properties.Mask.MaskType = DevExpress.XtraEditors.Mask.MaskType.Numeric;
            this.textEdit1_payAmount.Properties.MaxLength = 9;
            this.textEdit1_payAmount.Size = new System.Drawing.Size(230, 42);
            this.textEdit1_payAmount.TabIndex = 11;
            // 
            // textEdit1_stillAmount
            // 
            this.textEdit1_stillAmount.Enabled = false;
            this.textEdit1_stillAmount.Location = new System.Drawing.Point(106, 102);
            this.textEdit1_stillAmount.Name = "textEdit1_stillAmount";
            this.textEdit1_stillAmount.Properties.Appearance.Font = new System.Drawing.Font("微软雅黑", 20F);
            this.textEdit1_stillAmount.Properties.Appearance.Options.UseFont = true;
            this.textEdit1_stillAmount.Properties.Mask.EditMask = "n2";
            this.textEdit1_stillAmount.Properties.Mask.MaskType = DevExpress.XtraEditors.Mask.MaskType.Numeric;
            this.textEdit1_stillAmount.Properties.MaxLength = 9;
            this.textEdit1_stillAmount.Size = new System.Drawing.Size(230, 42);
            this.textEdit1_stillAmount.TabIndex = 10;
            // 
            // textEdit1_cardAmount
            // 
            this.textEdit1_cardAmount.Enabled = false;
            this.textEdit1_cardAmount.Location = new System.Drawing.Point(106, 50);
            this.textEdit1_cardAmount.Name = "textEdit1_cardAmount";
            this.textEdit1_cardAmount.Properties.Appearance.Font = new System.Drawing.Font("微软雅黑", 20F);
            this.textEdit1_cardAmount.Properties.Appearance.Options.UseFont = true;
            this.textEdit1_cardAmount.Properties.Mask.EditMask = "n2";
            this.textEdit1_cardAmount.Properties.Mask.MaskType = DevExpress.XtraEditors.Mask.MaskType.Numeric;
            this.textEdit1_cardAmount.Properties.MaxLength = 9;
            this.textEdit1_cardAmount.Size = new System.Drawing.Size(230, 42);
            this.textEdit1_cardAmount.TabIndex = 9;
            // 
            // label4
            // 
            this.label4.Font = new System.Drawing.Font("微软雅黑", 13F);
            this.label4.Location = new System.Drawing.Point(7, 154);
            this.label4.Name = "label4";
            this.label4.Size = new System.Drawing.Size(93, 40);
            this.label4.TabIndex = 7;
            this.label4.Text = "付款金额:";
            this.label4.TextAlign = System.Drawing.ContentAlignment.MiddleRight;
            // 
            // label3
            // 
            this.label3.Font = new System.Drawing.Font("微软雅黑", 13F);
            this.label3.Location = new System.Drawing.Point(7, 105);
            this.label3.Name = "label3";
            this.label3.Size = new System.Drawing.Size(93, 33);
            this.label3.TabIndex = 5;
            this.label3.Text = "还需支付:";
            this.label3.TextAlign = System.Drawing.ContentAlignment.MiddleRight;
            // 
            // label_pay
            // 
            this.label_pay.AutoSize = true;
            this.label_pay.Font = new System.Drawing.Font("微软雅黑", 16F, System.Drawing.FontStyle.Bold);
            this.label_pay.Location = new System.Drawing.Point(3, 3);
            this.label_pay.Name = "label_pay";
            this.label_pay.Size = new System.Drawing.Size(167, 30);
            this.label_pay.TabIndex = 2;
            this.label_pay.Text = "青禾卡<->支付";
            // 
            // label1
            // 
            this.label1.Font = new System.Drawing.Font("微软雅黑", 13F);
            this.label1.Location = new System.Drawing.Point(7, 50);
            this.label1.Name = "label1";
            this.label1.Size = new System.Drawing.Size(93, 42);
            this.label1.TabIndex = 1;
            this.label1.Text = "卡内余额:";
            this.label1.TextAlign = System.Drawing.ContentAlignment.MiddleRight;
            // 
            // CyneNo
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 12F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.ClientSize = new System.Drawing.Size(364, 500);
            this.Controls.Add(this.simpleButtonCancel);
            this.Controls.Add(this.simpleButtonPoint);
            this.Controls.Add(this.simpleButton00);
            this.Controls.Add(this.simpleButton0);
            this.Controls.Add(this.simpleButtonOK);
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
            this.Name = "CyneNo";
            this.ShowInTaskbar = false;
            this.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen;
            this.Text = "Payment";
            this.panel1.ResumeLayout(false);
            this.panel1.PerformLayout();
            ((System.ComponentModel.ISupportInitialize)(this.textEdit1_payAmount.Properties)).EndInit();
            ((System.ComponentModel.ISupportInitialize)(this.textEdit1_stillAmount.Properties)).EndInit();
            ((System.ComponentModel.ISupportInitialize)(this.textEdit1_cardAmount.Properties)).EndInit();
            this.ResumeLayout(false);
        }
    }
}
