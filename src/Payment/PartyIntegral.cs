/*
 * Runs a member-points payment dialog with an on-screen keypad for entering an amount. The caller
 * fills the read-only integral and still-to-pay boxes and sets payMethod and payMethodTypeId, then
 * shows the dialog with a Pay form as its owner. On confirm, the entered amount is checked, added
 * to the owner's paid total and recorded as a new PayItem in the owner's payList, and the dialog
 * closes. Keypad buttons never take focus, so their keystrokes reach the amount box.
 */
using NLog;
using PosCommons;
using PosCommons.Model.ProductModel;
using PosCommons.UI;
using PosCommons.UUID;
using System;
using System.ComponentModel;
using System.Drawing;
using System.Windows.Forms;

namespace payment
{
    /// <summary>
    /// 会员积分支付界面
    /// </summary>
    public class PartyIntegral : PosCommons.Moudule.BaseForm
    {
        private Logger logger = LogManager.GetCurrentClassLogger();

        /// <summary>
        /// 积分支付占比 0-100
        /// </summary>
        public string integralConsumePercent;
        /// <summary>
        /// 待支付金额
        /// </summary>
        public string amountStr;

        /// <summary>
        /// Copied into each PayItem this dialog creates; both stay null unless the caller sets
        /// them.
        /// </summary>
        public string payMethodTypeId = null;
        public string payMethod = null;

        private Panel panel1;

        private Label label_pay;

        private Label label1;

        private DevExpress.XtraEditors.SimpleButton simpleButton7;

        private DevExpress.XtraEditors.SimpleButton simpleButton8;

        private DevExpress.XtraEditors.SimpleButton simpleButton9;

        private DevExpress.XtraEditors.SimpleButton simpleButtonBackSpace;

        private DevExpress.XtraEditors.SimpleButton simpleButtonClear;

        private DevExpress.XtraEditors.SimpleButton simpleButton6;

        private DevExpress.XtraEditors.SimpleButton simpleButton5;

        private DevExpress.XtraEditors.SimpleButton simpleButton4;

        private DevExpress.XtraEditors.SimpleButton simpleButtonOK;

        private DevExpress.XtraEditors.SimpleButton simpleButton3;

        private DevExpress.XtraEditors.SimpleButton simpleButton2;

        private DevExpress.XtraEditors.SimpleButton simpleButton1;

        private DevExpress.XtraEditors.SimpleButton simpleButtonPoint;

        private DevExpress.XtraEditors.SimpleButton simpleButton00;

        private DevExpress.XtraEditors.SimpleButton simpleButton0;

        private DevExpress.XtraEditors.SimpleButton simpleButtonCancel;

        private Label label3;

        private Label label4;

        public DevExpress.XtraEditors.TextEdit textEdit1_totalIntegral;

        public DevExpress.XtraEditors.TextEdit textEdit1_payAmount;

        public DevExpress.XtraEditors.TextEdit textEdit1_stillAmount;

        public DevExpress.XtraEditors.TextEdit textEdit1_integralAmount;

        private Label label2;

        private System.ComponentModel.IContainer components = null;

        /// <summary>
        /// 会员积分支付界面
        /// </summary>
        public PartyIntegral()
        {
            InitializeComponent();
        }


        private void keyboardNumClick(object sender, EventArgs e)
        {
            // Sends the button caption as keystrokes to the focused control. The "00" button sends
            // two zeros. Only textEdit1_payAmount is enabled, so it is the one box that can hold
            // focus.
            SendKeys.Send(((Control)sender).Text);
        }

        private void simpleButtonBackSpace_Click(object sender, EventArgs e)
        {
            SendKeys.Send("{BACKSPACE}");
        }

        private void simpleButtonClear_Click(object sender, EventArgs e)
        {
            // Resets the entry to zero rather than empty, so confirming straight after a clear
            // hits the "enter an amount" prompt.
            this.textEdit1_payAmount.Text = "0.00";
        }

        private void simpleButtonOK_Click(object sender, EventArgs e)
        {
            try
            {
                // Empty text and a zero amount are both rejected. Text that cannot be parsed
                // throws, and the catch below handles it.
                if (string.IsNullOrEmpty(this.textEdit1_payAmount.Text) || Convert.ToDouble(this.textEdit1_payAmount.Text) == 0.0)
                {
                    NewMessageDialog.showDialog("提示消息", "请输入付款金额!");
                    this.textEdit1_payAmount.Focus();
                }
                else if (Convert.ToDouble(this.textEdit1_payAmount.Text) > Math.Min(Convert.ToDouble(this.textEdit1_integralAmount.Text), Convert.ToDouble(this.textEdit1_stillAmount.Text)))
                {
                    // This branch is reached when the entry exceeds the smaller of the integral
                    // amount and the still-to-pay amount. For example, with integral 30.00 and
                    // still 50.00, an entry of 40 is refused.
                    NewMessageDialog.showDialog("提示消息", "付款金额不能超过积分可兑余额或仍需支付金额!");
                    this.textEdit1_payAmount.Focus();
                }
                else
                {
                    // A missing owner or one that is not a Pay form throws here, before any of the
                    // owner's state is touched.
                    Pay paymentDialog = (Pay)base.Owner;
                    //已支付
                    //最外部 已支付金额
                    double paidValue = Convert.ToDouble(paymentDialog.label_paid.Text);
                    // Read as the amount due. It is passed to pay and stored as shouldAmount.
                    double paidValue2 = Convert.ToDouble(paymentDialog.label4.Text); //应支付

                    // The owner's running total grows by this entry: with 20.00 already paid and
                    // 15.50 entered, the label becomes "35.50" before pay is called.
                    paidValue += Convert.ToDouble(this.textEdit1_payAmount.Text);

                    paymentDialog.label_paid.Text = paidValue.ToString("F2");

                    paymentDialog.pay(paidValue, paidValue2);

                    PayItem payitem = new PayItem();
                    // The index is 1-based and is taken before the Add below.
                    payitem.payItemIndex = paymentDialog.payList.Count + 1;
                    payitem.payMethod = payMethod;
                    payitem.maxAmount = Convert.ToDecimal(this.textEdit1_payAmount.Text);
                    payitem.shouldAmount = Convert.ToDecimal(paidValue2);
                    payitem.paymentId = SetUpUUID.getPaymentUUID();
                    payitem.payMethodTypeId = this.payMethodTypeId;
          
                    payitem.payMethod = payMethod;
                    payitem.statusId = "PMNT_NOT_PAID";
                    // The percent string is carried in the note field.
                    payitem.payNote =  this.integralConsumePercent;
                    // The time goes through a string format to drop fractions of a second.
                    payitem.createdStamp = Convert.ToDateTime(System.DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss"));
                    paymentDialog.payList.Add(payitem);
                    // The owner's value is overwritten, not added to.
                    paymentDialog.integralPayAmount = payitem.maxAmount.ToString();
                    paymentDialog.gridControl1.RefreshDataSource();
                    paymentDialog.gridControl1.DataSource = paymentDialog.payList;
                    base.Close();
                }
            }
            catch (Exception ex)
            {
                // Any failure is logged and a tip is shown with its stay time set to 3 and its
                // timer started. The dialog stays open for another try.
                logger.Error("PartyIntegral simpleButtonOK_Click:" + ex.Message + "获取导致当前异常的示例：" + ex.InnerException);
                TipsDialog.show("提示信息", "付款金额异常，请重新输入！");
                TipsDialog.second = 3; //设置停留时间
                TipsDialog.dialog.timer1.Enabled = true;
            }
        }

        private void simpleButtonCancel_Click(object sender, EventArgs e)
        {
            base.Close();
        }

        protected override void Dispose(bool disposing)
        {
            if (disposing && this.components != null)
            {
                this.components.Dispose();
            }
            base.Dispose(disposing);
        }

        /// <summary>
        /// Lays out a 339x501 borderless form with a top panel of labels and four n2-masked boxes.
        /// A keypad grid of 82x60 keys sits below it, with a tall confirm key on the right.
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
            this.textEdit1_integralAmount = new DevExpress.XtraEditors.TextEdit();
            this.label2 = new System.Windows.Forms.Label();
            this.textEdit1_payAmount = new DevExpress.XtraEditors.TextEdit();
            this.textEdit1_stillAmount = new DevExpress.XtraEditors.TextEdit();
            this.textEdit1_totalIntegral = new DevExpress.XtraEditors.TextEdit();
            this.label4 = new System.Windows.Forms.Label();
            this.label3 = new System.Windows.Forms.Label();
            this.label_pay = new System.Windows.Forms.Label();
            this.label1 = new System.Windows.Forms.Label();
            this.panel1.SuspendLayout();
            ((System.ComponentModel.ISupportInitialize)(this.textEdit1_integralAmount.Properties)).BeginInit();
            ((System.ComponentModel.ISupportInitialize)(this.textEdit1_payAmount.Properties)).BeginInit();
            ((System.ComponentModel.ISupportInitialize)(this.textEdit1_stillAmount.Properties)).BeginInit();
            ((System.ComponentModel.ISupportInitialize)(this.textEdit1_totalIntegral.Properties)).BeginInit();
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
            this.simpleButtonCancel.Size = new System.Drawing.Size(246, 60);
            this.simpleButtonCancel.TabIndex = 18;
            this.simpleButtonCancel.Text = "返            回";
            this.simpleButtonCancel.Click += new System.EventHandler(this.simpleButtonCancel_Click);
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
            // panel1
            // 
            this.panel1.Controls.Add(this.textEdit1_integralAmount);
            this.panel1.Controls.Add(this.label2);
            this.panel1.Controls.Add(this.textEdit1_payAmount);
            this.panel1.Controls.Add(this.textEdit1_stillAmount);
            this.panel1.Controls.Add(this.textEdit1_totalIntegral);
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
            // textEdit1_integralAmount
            // 
            this.textEdit1_integralAmount.Enabled = false;
            this.textEdit1_integralAmount.Location = new System.Drawing.Point(106, 76);
            this.textEdit1_integralAmount.Name = "textEdit1_integralAmount";
            this.textEdit1_integralAmount.Properties.Appearance.Font = new System.Drawing.Font("微软雅黑", 15F);
            this.textEdit1_integralAmount.Properties.Appearance.Options.UseFont = true;
            this.textEdit1_integralAmount.Properties.Mask.EditMask = "n2";
            this.textEdit1_integralAmount.Properties.Mask.MaskType = DevExpress.XtraEditors.Mask.MaskType.Numeric;
            this.textEdit1_integralAmount.Properties.MaxLength = 9;
            this.textEdit1_integralAmount.Size = new System.Drawing.Size(230, 34);
            this.textEdit1_integralAmount.TabIndex = 13;
            // 
            // label2
            // 
            this.label2.Font = new System.Drawing.Font("微软雅黑", 13F);
            this.label2.Location = new System.Drawing.Point(7, 78);
            this.label2.Name = "label2";
            this.label2.Size = new System.Drawing.Size(93, 28);
            this.label2.TabIndex = 12;
            this.label2.Text = "兑换金额:";
            this.label2.TextAlign = System.Drawing.ContentAlignment.MiddleRight;
            // 
            // textEdit1_payAmount
            // 
            this.textEdit1_payAmount.Location = new System.Drawing.Point(106, 156);
            this.textEdit1_payAmount.Name = "textEdit1_payAmount";
            this.textEdit1_payAmount.Properties.Appearance.Font = new System.Drawing.Font("微软雅黑", 15F);
            this.textEdit1_payAmount.Properties.Appearance.Options.UseFont = true;
            this.textEdit1_payAmount.Properties.Mask.EditMask = "n2";
            this.textEdit1_payAmount.Properties.Mask.MaskType = DevExpress.XtraEditors.Mask.MaskType.Numeric;
            this.textEdit1_payAmount.Properties.MaxLength = 9;
            this.textEdit1_payAmount.Size = new System.Drawing.Size(230, 34);
            this.textEdit1_payAmount.TabIndex = 11;
            // 
            // textEdit1_stillAmount
            // 
            this.textEdit1_stillAmount.Enabled = false;
            this.textEdit1_stillAmount.Location = new System.Drawing.Point(106, 116);
            this.textEdit1_stillAmount.Name = "textEdit1_stillAmount";
            this.textEdit1_stillAmount.Properties.Appearance.Font = new System.Drawing.Font("微软雅黑", 15F);
            this.textEdit1_stillAmount.Properties.Appearance.Options.UseFont = true;
            this.textEdit1_stillAmount.Properties.Mask.EditMask = "n2";
            this.textEdit1_stillAmount.Properties.Mask.MaskType = DevExpress.XtraEditors.Mask.MaskType.Numeric;
            this.textEdit1_stillAmount.Properties.MaxLength = 9;
            this.textEdit1_stillAmount.Size = new System.Drawing.Size(230, 34);
            this.textEdit1_stillAmount.TabIndex = 10;
            // 
            // textEdit1_totalIntegral
            // 
            this.textEdit1_totalIntegral.Enabled = false;
            this.textEdit1_totalIntegral.Location = new System.Drawing.Point(106, 36);
            this.textEdit1_totalIntegral.Name = "textEdit1_totalIntegral";
            this.textEdit1_totalIntegral.Properties.Appearance.Font = new System.Drawing.Font("微软雅黑", 15F);
            this.textEdit1_totalIntegral.Properties.Appearance.Options.UseFont = true;
            this.textEdit1_totalIntegral.Properties.Mask.EditMask = "n2";
            this.textEdit1_totalIntegral.Properties.Mask.MaskType = DevExpress.XtraEditors.Mask.MaskType.Numeric;
            this.textEdit1_totalIntegral.Properties.MaxLength = 9;
            this.textEdit1_totalIntegral.Size = new System.Drawing.Size(230, 34);
            this.textEdit1_totalIntegral.TabIndex = 9;
            // 
            // label4
            // 
            this.label4.Font = new System.Drawing.Font("微软雅黑", 13F);
            this.label4.Location = new System.Drawing.Point(7, 157);
            this.label4.Name = "label4";
            this.label4.Size = new System.Drawing.Size(93, 28);
            this.label4.TabIndex = 7;
            this.label4.Text = "付款金额:";
            this.label4.TextAlign = System.Drawing.ContentAlignment.MiddleRight;
            // 
            // label3
            // 
            this.label3.Font = new System.Drawing.Font("微软雅黑", 13F);
            this.label3.Location = new System.Drawing.Point(7, 116);
            this.label3.Name = "label3";
            this.label3.Size = new System.Drawing.Size(93, 28);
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
            this.label_pay.Size = new System.Drawing.Size(189, 30);
            this.label_pay.TabIndex = 2;
            this.label_pay.Text = "会员积分<->支付";
            // 
            // label1
            // 
            this.label1.Font = new System.Drawing.Font("微软雅黑", 13F);
            this.label1.Location = new System.Drawing.Point(7, 39);
            this.label1.Name = "label1";
            this.label1.Size = new System.Drawing.Size(93, 28);
            this.label1.TabIndex = 1;
            this.label1.Text = "可用积分:";
            this.label1.TextAlign = System.Drawing.ContentAlignment.MiddleRight;
            // 
            // PartyIntegral
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 12F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.ClientSize = new System.Drawing.Size(339, 501);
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
            this.Name = "PartyIntegral";
            this.ShowInTaskbar = false;
            this.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen;
            this.Text = "Payment";
            this.panel1.ResumeLayout(false);
            this.panel1.PerformLayout();
            ((System.ComponentModel.ISupportInitialize)(this.textEdit1_integralAmount.Properties)).EndInit();
            ((System.ComponentModel.ISupportInitialize)(this.textEdit1_payAmount.Properties)).EndInit();
            ((System.ComponentModel.ISupportInitialize)(this.textEdit1_stillAmount.Properties)).EndInit();
            ((System.ComponentModel.ISupportInitialize)(this.textEdit1_totalIntegral.Properties)).EndInit();
            this.ResumeLayout(false);

        }
    }
}
