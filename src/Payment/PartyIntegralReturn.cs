/*
 * Borderless keypad dialog that takes a refund amount against member points and posts it to its
 * owning Pay form. The keypad buttons cannot take focus, so they type into the focused editor
 * through SendKeys. Each change to the amount recomputes the points shown from
 * integralReturnPercent. OK checks the amount, adds it to the owner's paid total, calls its pay
 * method, appends an unpaid PayItem to its payList and rebinds its grid before closing. Owner is
 * cast to Pay, so the dialog must be shown with a Pay form as owner.
 */
using DevExpress.XtraEditors;
using NLog;
using PosCommons.Model.ProductModel;
using PosCommons.Moudule;
using PosCommons.UI;
using System;
using System.ComponentModel;
using System.Drawing;
using System.Windows.Forms;

namespace payment
{
    public class PartyIntegralReturn : BaseForm
    {
        /// <summary>
        /// Read by Convert.ToDecimal on every amount change, e.g. "0.5" with an amount of 20 shows
        /// 10.0 points.
        /// </summary>
        public String integralReturnPercent;//积分退回百分比
        public String amountStr;//购买金额（总金额）
        private Panel panel1;
        private Label label_pay;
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
        private Logger logger = LogManager.GetCurrentClassLogger();
        private Label label3;
        private Label label4;
        public TextEdit textEdit1_returnIntegral;
        public TextEdit textEdit1_returnAmount;
        public TextEdit textEdit1_canReturnIntegral;
        private Label label2;
        public TextEdit textEdit1_canReturnAmount;
        private Label label1;
        public String payMethodTypeId = null;
        public String payMethod = null;
        private IContainer components = null;

        public PartyIntegralReturn()
        {
            InitializeComponent();
        }
        /// <summary>
        /// 数据盘点击事件
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void keyboardNumClick(Object sender, EventArgs e)
        {
            // Because AllowFocus is false, the keystrokes reach the amount editor; the "00" button
            // sends two zeros.
            SendKeys.Send(((SimpleButton)sender).Text);
        }

        private void simpleButtonBackSpace_Click(Object sender, EventArgs e)
        {
            SendKeys.Send("{BACKSPACE}");
        }
        private void simpleButtonClear_Click(Object sender, EventArgs e)
        {
            // Setting "0.00" raises EditValueChanged, so the points field also drops to zero.
            textEdit1_returnAmount.Text = "0.00";
        }

        private void simpleButtonOK_Click(Object sender, EventArgs e)
        {
            try
            {
                if (String.IsNullOrEmpty(textEdit1_returnAmount.Text) ||
                   Convert.ToDouble(textEdit1_returnAmount.Text) == 0)
                {
                    NewMessageDialog.showDialog("提示消息", "请输入退款金额!");
                    textEdit1_returnAmount.Focus();
                    return;
                }
                // An amount equal to the refundable amount is accepted; only a larger one is
                // refused.
                if (Convert.ToDouble(textEdit1_returnAmount.Text) > Convert.ToDouble(textEdit1_canReturnAmount.Text))
                {
                    NewMessageDialog.showDialog("提示消息", "退款金额不能超过可退金额!");
                    textEdit1_returnAmount.Focus();
                    return;
                }
                Pay payForm = (Pay)Owner;
                double paid = Convert.ToDouble(payForm.label_paid.Text);
                double toBePaidDouble = Convert.ToDouble(payForm.label4.Text);
                // E.g. 50.00 already paid plus a 20 refund gives 70, written back as "70.00".
                paid += Convert.ToDouble(textEdit1_returnAmount.Text);

                payForm.label_paid.Text = paid.ToString("F2");
                // The to-be-paid value from the owner's label4 is passed unchanged.
                payForm.pay(paid, toBePaidDouble);


                PayItem payItem = new PayItem();
                // One-based position after the entries already in the list.
                payItem.payItemIndex = payForm.payList.Count + 1;
                payItem.payMethod = payMethod;
                payItem.maxAmount = Convert.ToDecimal(textEdit1_returnAmount.Text);
                payItem.shouldAmount = Convert.ToDecimal(toBePaidDouble);
                payItem.paymentId = PosCommons.UUID.SetUpUUID.getPaymentUUID(); ;
                payItem.payMethodTypeId = payMethodTypeId;
                payItem.payMethod = payMethod;
                payItem.statusId = "PMNT_NOT_PAID";
                // Formatting and re-parsing drops the sub-second part of the time.
                payItem.createdStamp = Convert.ToDateTime(DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss"));
                payItem.payNote = "";

                payForm.payList.Add(payItem);
                payForm.gridControl1.RefreshDataSource();
                // Rebinding after adding makes the grid show the new row.
                payForm.gridControl1.DataSource = payForm.payList;
                this.Close();

            }
            catch (Exception ex)
            {
                // Any failure in validation, the owner cast or the posting ends here without
                // closing the dialog.
                logger.Error("PartyIntegralReturn simpleButtonOK_Click:" + ex.Message + "获取导致当前异常的示例：" + ex.InnerException);
                TipsDialog.show("提示信息", "退款金额异常，请重新输入！");
                // Sets a three-second count and starts the tip dialog's timer.
                TipsDialog.second = 3;
                TipsDialog.dialog.timer1.Enabled = true;
            }
        }

        private void simpleButtonCancel_Click(Object sender, EventArgs e)
        {
            this.Close();
        }

        private void textEdit1_returnAmount_EditValueChanged(object sender, EventArgs e)
        {
            decimal returnAmount;
            // If parsing fails the amount stays 0, so unreadable text shows zero points.
            decimal.TryParse(textEdit1_returnAmount.Text, out returnAmount);
            textEdit1_returnIntegral.Text = (returnAmount * Convert.ToDecimal(integralReturnPercent)).ToString();
        }

        protected override void Dispose(bool disposing)
        {
            if (disposing && (components != null))
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }

        private void InitializeComponent()
        {
            this.panel1 = new System.Windows.Forms.Panel();
            this.textEdit1_canReturnIntegral = new DevExpress.XtraEditors.TextEdit();
            this.label2 = new System.Windows.Forms.Label();
            this.textEdit1_returnIntegral = new DevExpress.XtraEditors.TextEdit();
            this.textEdit1_returnAmount = new DevExpress.XtraEditors.TextEdit();
            this.textEdit1_canReturnAmount = new DevExpress.XtraEditors.TextEdit();
            this.label4 = new System.Windows.Forms.Label();
            this.label3 = new System.Windows.Forms.Label();
            this.label_pay = new System.Windows.Forms.Label();
            this.label1 = new System.Windows.Forms.Label();
            this.simpleButton7 = new DevExpress.XtraEditors.SimpleButton();
            this.simpleButton8 = new DevExpress.XtraEditors.SimpleButton();
            this.simpleButton9 = new DevExpress.XtraEditors.SimpleButton();
            this.simpleButtonBackSpace = new DevExpress.XtraEditors.SimpleButton();
            this.simpleButtonClear = new DevExpress.XtraEditors.SimpleButton();
            this.simpleButton6 = new DevExpress.XtraEditors.SimpleButton();
            this.simpleButton5 = new DevExpress.XtraEditors.SimpleButton();
            this.simpleButton4 = new DevExpress.XtraEditors.SimpleButton();
            this.simpleButtonOK = new DevExpress.XtraEditors.SimpleButton();
            this.simpleButton3 = new DevExpress.XtraEditors.SimpleButton();
            this.simpleButton2 = new DevExpress.XtraEditors.SimpleButton();
            this.simpleButton1 = new DevExpress.XtraEditors.SimpleButton();
            this.simpleButtonPoint = new DevExpress.XtraEditors.SimpleButton();
            this.simpleButton00 = new DevExpress.XtraEditors.SimpleButton();
            this.simpleButton0 = new DevExpress.XtraEditors.SimpleButton();
            this.simpleButtonCancel = new DevExpress.XtraEditors.SimpleButton();
            this.panel1.SuspendLayout();
            ((System.ComponentModel.ISupportInitialize)(this.textEdit1_canReturnIntegral.Properties)).BeginInit();
            ((System.ComponentModel.ISupportInitialize)(this.textEdit1_returnIntegral.Properties)).BeginInit();
            ((System.ComponentModel.ISupportInitialize)(this.textEdit1_returnAmount.Properties)).BeginInit();
            ((System.ComponentModel.ISupportInitialize)(this.textEdit1_canReturnAmount.Properties)).BeginInit();
            this.SuspendLayout();
            // 
            // panel1
            // 
            this.panel1.Controls.Add(this.textEdit1_canReturnIntegral);
            this.panel1.Controls.Add(this.label2);
            this.panel1.Controls.Add(this.textEdit1_returnIntegral);
            this.panel1.Controls.Add(this.textEdit1_returnAmount);
            this.panel1.Controls.Add(this.textEdit1_canReturnAmount);
            this.panel1.Controls.Add(this.label4);
            this.panel1.Controls.Add(this.label3);
            this.panel1.Controls.Add(this.label_pay);
            this.panel1.Controls.Add(this.label1);
            this.panel1.Location = new System.Drawing.Point(0, 0);
            this.panel1.Margin = new System.Windows.Forms.Padding(0);
            this.panel1.Name = "panel1";
            this.panel1.Size = new System.Drawing.Size(339, 201);
            this.panel1.TabIndex = 0;
            // 
            // textEdit1_canReturnIntegral
            // 
            this.textEdit1_canReturnIntegral.Enabled = false;
            this.textEdit1_canReturnIntegral.Location = new System.Drawing.Point(106, 76);
            this.textEdit1_canReturnIntegral.Name = "textEdit1_canReturnIntegral";
            this.textEdit1_canReturnIntegral.Properties.Appearance.Font = new System.Drawing.Font("微软雅黑", 15F);
            this.textEdit1_canReturnIntegral.Properties.Appearance.Options.UseFont = true;
            this.textEdit1_canReturnIntegral.Properties.Mask.EditMask = "n2";
            this.textEdit1_canReturnIntegral.Properties.Mask.MaskType = DevExpress.XtraEditors.Mask.MaskType.Numeric;
            this.textEdit1_canReturnIntegral.Properties.MaxLength = 9;
            this.textEdit1_canReturnIntegral.Size = new System.Drawing.Size(230, 34);
            this.textEdit1_canReturnIntegral.TabIndex = 13;
            // 
            // label2
            // 
            this.label2.Font = new System.Drawing.Font("微软雅黑", 13F);
            this.label2.Location = new System.Drawing.Point(7, 78);
            this.label2.Name = "label2";
            this.label2.Size = new System.Drawing.Size(93, 28);
            this.label2.TabIndex = 12;
            this.label2.Text = "可退积分:";
            this.label2.TextAlign = System.Drawing.ContentAlignment.MiddleRight;
            // 
            // textEdit1_returnIntegral
            // 
            this.textEdit1_returnIntegral.Enabled = false;
            this.textEdit1_returnIntegral.Location = new System.Drawing.Point(106, 156);
            this.textEdit1_returnIntegral.Name = "textEdit1_returnIntegral";
            this.textEdit1_returnIntegral.Properties.Appearance.Font = new System.Drawing.Font("微软雅黑", 15F);
            this.textEdit1_returnIntegral.Properties.Appearance.Options.UseFont = true;
            this.textEdit1_returnIntegral.Properties.Mask.EditMask = "n2";
            this.textEdit1_returnIntegral.Properties.Mask.MaskType = DevExpress.XtraEditors.Mask.MaskType.Numeric;
            this.textEdit1_returnIntegral.Properties.MaxLength = 9;
            this.textEdit1_returnIntegral.Size = new System.Drawing.Size(230, 34);
            this.textEdit1_returnIntegral.TabIndex = 11;
            // 
            // textEdit1_returnAmount
            // 
            this.textEdit1_returnAmount.Location = new System.Drawing.Point(106, 116);
            this.textEdit1_returnAmount.Name = "textEdit1_returnAmount";
            this.textEdit1_returnAmount.Properties.Appearance.Font = new System.Drawing.Font("微软雅黑", 15F);
            this.textEdit1_returnAmount.Properties.Appearance.Options.UseFont = true;
            this.textEdit1_returnAmount.Properties.Mask.EditMask = "n2";
            this.textEdit1_returnAmount.Properties.Mask.MaskType = DevExpress.XtraEditors.Mask.MaskType.Numeric;
            this.textEdit1_returnAmount.Properties.MaxLength = 9;
            this.textEdit1_returnAmount.Size = new System.Drawing.Size(230, 34);
            this.textEdit1_returnAmount.TabIndex = 10;
            this.textEdit1_returnAmount.EditValueChanged += new System.EventHandler(this.textEdit1_returnAmount_EditValueChanged);
            // 
            // textEdit1_canReturnAmount
            // 
            this.textEdit1_canReturnAmount.Enabled = false;
            this.textEdit1_canReturnAmount.Location = new System.Drawing.Point(106, 36);
            this.textEdit1_canReturnAmount.Name = "textEdit1_canReturnAmount";
            this.textEdit1_canReturnAmount.Properties.Appearance.Font = new System.Drawing.Font("微软雅黑", 15F);
            this.textEdit1_canReturnAmount.Properties.Appearance.Options.UseFont = true;
            this.textEdit1_canReturnAmount.Properties.Mask.EditMask = "n2";
            this.textEdit1_canReturnAmount.Properties.Mask.MaskType = DevExpress.XtraEditors.Mask.MaskType.Numeric;
            this.textEdit1_canReturnAmount.Properties.MaxLength = 9;
            this.textEdit1_canReturnAmount.Size = new System.Drawing.Size(230, 34);
            this.textEdit1_canReturnAmount.TabIndex = 9;
            // 
            // label4
            // 
            this.label4.Font = new System.Drawing.Font("微软雅黑", 13F);
            this.label4.Location = new System.Drawing.Point(7, 157);
            this.label4.Name = "label4";
            this.label4.Size = new System.Drawing.Size(93, 28);
            this.label4.TabIndex = 7;
            this.label4.Text = "退回积分:";
            this.label4.TextAlign = System.Drawing.ContentAlignment.MiddleRight;
            // 
            // label3
            // 
            this.label3.Font = new System.Drawing.Font("微软雅黑", 13F);
            this.label3.Location = new System.Drawing.Point(7, 116);
            this.label3.Name = "label3";
            this.label3.Size = new System.Drawing.Size(93, 28);
            this.label3.TabIndex = 5;
            this.label3.Text = "退款金额:";
            this.label3.TextAlign = System.Drawing.ContentAlignment.MiddleRight;
            // 
            // label_pay
            // 
            this.label_pay.AutoSize = true;
            this.label_pay.Font = new System.Drawing.Font("微软雅黑", 16F, System.Drawing.FontStyle.Bold);
            this.label_pay.Location = new System.Drawing.Point(3, 3);
            this.label_pay.Name = "label_pay";
            this.label_pay.Size = new System.Drawing.Size(189, 30);
            this.label_pay.TabIndex = 2;
            this.label_pay.Text = "会员积分<->退款";
            // 
            // label1
            // 
            this.label1.Font = new System.Drawing.Font("微软雅黑", 13F);
            this.label1.Location = new System.Drawing.Point(7, 39);
            this.label1.Name = "label1";
            this.label1.Size = new System.Drawing.Size(93, 28);
            this.label1.TabIndex = 1;
            this.label1.Text = "可退金额:";
            this.label1.TextAlign = System.Drawing.ContentAlignment.MiddleRight;
            // 
            // simpleButton7
            // 
            this.simpleButton7.AllowFocus = false;
            this.simpleButton7.Appearance.Font = new System.Drawing.Font("微软雅黑", 16F, System.Drawing.FontStyle.Bold);
            this.simpleButton7.Appearance.Options.UseFont = true;
            this.simpleButton7.Location = new System.Drawing.Point(0, 201);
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
            this.simpleButton8.Location = new System.Drawing.Point(82, 201);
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
            this.simpleButton9.Location = new System.Drawing.Point(164, 201);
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
            this.simpleButtonBackSpace.Location = new System.Drawing.Point(246, 201);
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
            this.simpleButtonClear.Location = new System.Drawing.Point(246, 261);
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
            this.simpleButton6.Location = new System.Drawing.Point(164, 261);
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
            this.simpleButton5.Location = new System.Drawing.Point(82, 261);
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
            this.simpleButton4.Location = new System.Drawing.Point(0, 261);
            this.simpleButton4.Margin = new System.Windows.Forms.Padding(0);
            this.simpleButton4.Name = "simpleButton4";
            this.simpleButton4.Size = new System.Drawing.Size(82, 60);
            this.simpleButton4.TabIndex = 5;
            this.simpleButton4.Text = "4";
            this.simpleButton4.Click += new System.EventHandler(this.keyboardNumClick);
            // 
            // simpleButtonOK
            // 
            this.simpleButtonOK.AllowFocus = false;
            this.simpleButtonOK.Appearance.Font = new System.Drawing.Font("微软雅黑", 16F, System.Drawing.FontStyle.Bold);
            this.simpleButtonOK.Appearance.Options.UseFont = true;
            this.simpleButtonOK.Location = new System.Drawing.Point(246, 321);
            this.simpleButtonOK.Margin = new System.Windows.Forms.Padding(0);
            this.simpleButtonOK.Name = "simpleButtonOK";
            this.simpleButtonOK.Size = new System.Drawing.Size(93, 180);
            this.simpleButtonOK.TabIndex = 12;
            this.simpleButtonOK.Text = "确定";
            this.simpleButtonOK.Click += new System.EventHandler(this.simpleButtonOK_Click);
            // 
            // simpleButton3
            // 
            this.simpleButton3.AllowFocus = false;
            this.simpleButton3.Appearance.Font = new System.Drawing.Font("微软雅黑", 16F, System.Drawing.FontStyle.Bold);
            this.simpleButton3.Appearance.Options.UseFont = true;
            this.simpleButton3.Location = new System.Drawing.Point(164, 321);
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
            this.simpleButton2.Location = new System.Drawing.Point(82, 321);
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
            this.simpleButton1.Location = new System.Drawing.Point(0, 321);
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
            this.simpleButtonPoint.Location = new System.Drawing.Point(164, 381);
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
            this.simpleButton00.Location = new System.Drawing.Point(82, 381);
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
            this.simpleButton0.Location = new System.Drawing.Point(0, 381);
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
            this.simpleButtonCancel.Location = new System.Drawing.Point(0, 441);
            this.simpleButtonCancel.Margin = new System.Windows.Forms.Padding(0);
            this.simpleButtonCancel.Name = "simpleButtonCancel";
            this.simpleButtonCancel.Size = new System.Drawing.Size(246, 60);
            this.simpleButtonCancel.TabIndex = 18;
            this.simpleButtonCancel.Text = "返            回";
            this.simpleButtonCancel.Click += new System.EventHandler(this.simpleButtonCancel_Click);
            // 
            // PartyIntegralReturn
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 12F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.ClientSize = new System.Drawing.Size(339, 502);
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
            this.Name = "PartyIntegralReturn";
            this.ShowInTaskbar = false;
            this.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen;
            this.Text = "Payment";
            this.panel1.ResumeLayout(false);
            this.panel1.PerformLayout();
            ((System.ComponentModel.ISupportInitialize)(this.textEdit1_canReturnIntegral.Properties)).EndInit();
            ((System.ComponentModel.ISupportInitialize)(this.textEdit1_returnIntegral.Properties)).EndInit();
            ((System.ComponentModel.ISupportInitialize)(this.textEdit1_returnAmount.Properties)).EndInit();
            ((System.ComponentModel.ISupportInitialize)(this.textEdit1_canReturnAmount.Properties)).EndInit();
            this.ResumeLayout(false);

        }
    }
}
