/*
 * A touch keypad dialog asks how many coupons to apply to a payment, then hands that count to a
 * PayMethod form. One constructor takes a sale window and the other a returns window. On OK it
 * writes the coupon amount, count and isChange flag into PayMethod and lowers PayMethod's pay
 * amount to the coupon total when that is smaller. It then shows PayMethod modally against
 * whichever window was supplied, and closes itself once that dialog returns.
 */
using DevExpress.XtraEditors;
using NLog;
using PosCommons.UI;
using System;
using System.ComponentModel;
using System.Drawing;
using System.Windows.Forms;

namespace payment
{
  public class CouponNumber : Form
  {
    private Logger logger = LogManager.GetCurrentClassLogger();
    public Pay pay;
    public ReturnsPay returnsPay;
    public string couponAmount;
    public PayMethod payMethod;
    public string isChange;
    /// <summary>
    /// Stays empty for sales. The returns constructor sets it to the same text that
    /// simpleButtonOK_Click compares against, so the two literals must change together.
    /// </summary>
    public string payType = "";
    private SimpleButton simpleButtonOK;
    private SimpleButton simpleButtonCancel;
    private SimpleButton simpleButtonPoint;
    private SimpleButton simpleButton00;
    private SimpleButton simpleButton0;
    private SimpleButton simpleButton3;
    private SimpleButton simpleButton2;
    private SimpleButton simpleButton1;
    private SimpleButton simpleButtonClear;
    private SimpleButton simpleButton6;
    private SimpleButton simpleButton5;
    private SimpleButton simpleButton4;
    private SimpleButton simpleButtonBackSpace;
    private SimpleButton simpleButton9;
    private SimpleButton simpleButton8;
    private SimpleButton simpleButton7;
    public Panel panel2;
    public TextEdit textEdit_couponNum;
    private Label label1;
    private IContainer components = null;

    public CouponNumber()
    {
      this.InitializeComponent();
    }

    public CouponNumber(Pay payWin, PayMethod payMethodWin, string couponAmount, string isChange)
    {
      this.InitializeComponent();
      this.pay = payWin;
      this.payMethod = payMethodWin;
      this.couponAmount = couponAmount;
      this.isChange = isChange;
    }

    public CouponNumber(ReturnsPay returnPayWin, PayMethod payMethodWin, string couponAmount, string isChange)
    {
      this.InitializeComponent();
      this.returnsPay = returnPayWin;
      this.payMethod = payMethodWin;
      this.couponAmount = couponAmount;
      this.isChange = isChange;
      this.payType = "退 货";
    }

    private void simpleButtonOK_Click(object sender, EventArgs e)
    {
      try
      {
        if (string.IsNullOrEmpty(this.textEdit_couponNum.Text))
        {
          NewMessageDialog.showDialog("提示信息", "请输入赠券数量!");
        }
        else if (this.textEdit_couponNum.Text.Length > 6)
        {
          // Six characters caps the count at 999999, tighter than the editor's MaxLength of 9.
          NewMessageDialog.showDialog("提示", NewMessageDialog.MessageDialogStyle.WARNING, "最大数量不能超过999999！");
        }
        else
        {
          this.payMethod.couponAmount = this.couponAmount;
          this.payMethod.couponNum = this.textEdit_couponNum.Text;
          this.payMethod.isChange = this.isChange;
          // Example: pay amount 100, coupon amount 30 and count 2 give min(100, 30 × 2) = 60,
          // which replaces the pay amount. Non-numeric text makes Convert.ToDecimal throw, which
          // reaches the catch below.
          this.payMethod.minAmount = Math.Min(Convert.ToDecimal(this.payMethod.textBox_payAmount.Text), Convert.ToDecimal(this.payMethod.couponAmount) * Convert.ToDecimal(this.payMethod.couponNum)).ToString();
          this.payMethod.textBox_payAmount.Text = this.payMethod.minAmount;
          if (this.payType == "退 货")
            this.payMethod.ShowDialog(this.returnsPay);
          else
            this.payMethod.ShowDialog(this.pay);
          this.Close();
        }
      }
      catch (Exception ex)
      {
        // Failures are only logged, and the dialog stays open without a message.
        this.logger.Error("CouponNumber simpleButtonOK_Click:" + ex.Message + "获取导致当前异常的示例：" + ex.InnerException);
      }
    }

    private void simpleButton9_Click(object sender, EventArgs e)
    {
      // Every digit, "00" and "." button uses this handler. It sends the button caption as
      // keystrokes, and because AllowFocus is false on the buttons, the keystrokes land in the
      // focused editor.
      SendKeys.Send(((Control) sender).Text);
    }

    private void simpleButtonBackSpace_Click(object sender, EventArgs e)
    {
      SendKeys.Send("{BACKSPACE}");
    }

    private void simpleButtonClear_Click(object sender, EventArgs e)
    {
      this.textEdit_couponNum.Text = "";
    }

    private void simpleButtonCancel_Click(object sender, EventArgs e)
    {
      this.Close();
    }

    protected override void Dispose(bool disposing)
    {
      if (disposing && this.components != null)
        this.components.Dispose();
      base.Dispose(disposing);
    }

    private void InitializeComponent()
    {
      this.simpleButtonOK = new SimpleButton();
      this.simpleButtonCancel = new SimpleButton();
      this.simpleButtonPoint = new SimpleButton();
      this.simpleButton00 = new SimpleButton();
      this.simpleButton0 = new SimpleButton();
      this.simpleButton3 = new SimpleButton();
      this.simpleButton2 = new SimpleButton();
      this.simpleButton1 = new SimpleButton();
      this.simpleButtonClear = new SimpleButton();
      this.simpleButton6 = new SimpleButton();
      this.simpleButton5 = new SimpleButton();
      this.simpleButton4 = new SimpleButton();
      this.simpleButtonBackSpace = new SimpleButton();
      this.simpleButton9 = new SimpleButton();
      this.simpleButton8 = new SimpleButton();
      this.simpleButton7 = new SimpleButton();
      this.panel2 = new Panel();
      this.textEdit_couponNum = new TextEdit();
      this.label1 = new Label();
      this.panel2.SuspendLayout();
      this.textEdit_couponNum.Properties.BeginInit();
      this.SuspendLayout();
      this.simpleButtonOK.AllowFocus = false;
      this.simpleButtonOK.Appearance.Font = new Font("微软雅黑", 16f, FontStyle.Bold);
      this.simpleButtonOK.Appearance.Options.UseFont = true;
      this.simpleButtonOK.Location = new Point(246, 255);
      this.simpleButtonOK.Margin = new Padding(0);
      this.simpleButtonOK.Name = "simpleButtonOK";
      this.simpleButtonOK.Size = new Size(93, 190);
      this.simpleButtonOK.TabIndex = 34;
      this.simpleButtonOK.Text = "确定";
      this.simpleButtonOK.Click += new EventHandler(this.simpleButtonOK_Click);
      this.simpleButtonCancel.AllowFocus = false;
      this.simpleButtonCancel.Appearance.Font = new Font("微软雅黑", 16f, FontStyle.Bold);
      this.simpleButtonCancel.Appearance.Options.UseFont = true;
      this.simpleButtonCancel.Location = new Point(0, 375);
      this.simpleButtonCancel.Margin = new Padding(0);
      this.simpleButtonCancel.Name = "simpleButtonCancel";
      this.simpleButtonCancel.Size = new Size(246, 70);
      this.simpleButtonCancel.TabIndex = 33;
      this.simpleButtonCancel.Text = "返            回";
      this.simpleButtonCancel.Click += new EventHandler(this.simpleButtonCancel_Click);
      this.simpleButtonPoint.AllowFocus = false;
      this.simpleButtonPoint.Appearance.Font = new Font("微软雅黑", 16f, FontStyle.Bold);
      this.simpleButtonPoint.Appearance.Options.UseFont = true;
      this.simpleButtonPoint.Enabled = false;
      this.simpleButtonPoint.Location = new Point(164, 315);
      this.simpleButtonPoint.Margin = new Padding(0);
      this.simpleButtonPoint.Name = "simpleButtonPoint";
      this.simpleButtonPoint.Size = new Size(82, 60);
      this.simpleButtonPoint.TabIndex = 32;
      this.simpleButtonPoint.Text = ".";
      this.simpleButtonPoint.Click += new EventHandler(this.simpleButton9_Click);
      this.simpleButton00.AllowFocus = false;
      this.simpleButton00.Appearance.Font = new Font("微软雅黑", 16f, FontStyle.Bold);
      this.simpleButton00.Appearance.Options.UseFont = true;
      this.simpleButton00.Location = new Point(82, 315);
      this.simpleButton00.Margin = new Padding(0);
      this.simpleButton00.Name = "simpleButton00";
      this.simpleButton00.Size = new Size(82, 60);
      this.simpleButton00.TabIndex = 31;
      this.simpleButton00.Text = "00";
      this.simpleButton00.Click += new EventHandler(this.simpleButton9_Click);
      this.simpleButton0.AllowFocus = false;
      this.simpleButton0.Appearance.Font = new Font("微软雅黑", 16f, FontStyle.Bold);
      this.simpleButton0.Appearance.Options.UseFont = true;
      this.simpleButton0.Location = new Point(0, 315);
      this.simpleButton0.Margin = new Padding(0);
      this.simpleButton0.Name = "simpleButton0";
      this.simpleButton0.Size = new Size(82, 60);
      this.simpleButton0.TabIndex = 30;
      this.simpleButton0.Text = "0";
      this.simpleButton0.Click += new EventHandler(this.simpleButton9_Click);
      this.simpleButton3.AllowFocus = false;
      this.simpleButton3.Appearance.Font = new Font("微软雅黑", 16f, FontStyle.Bold);
      this.simpleButton3.Appearance.Options.UseFont = true;
      this.simpleButton3.Location = new Point(164, 255);
      this.simpleButton3.Margin = new Padding(0);
      this.simpleButton3.Name = "simpleButton3";
      this.simpleButton3.Size = new Size(82, 60);
      this.simpleButton3.TabIndex = 29;
      this.simpleButton3.Text = "3";
      this.simpleButton3.Click += new EventHandler(this.simpleButton9_Click);
      this.simpleButton2.AllowFocus = false;
      this.simpleButton2.Appearance.Font = new Font("微软雅黑", 16f, FontStyle.Bold);
      this.simpleButton2.Appearance.Options.UseFont = true;
      this.simpleButton2.Location = new Point(82, 255);
      this.simpleButton2.Margin = new Padding(0);
      this.simpleButton2.Name = "simpleButton2";
      this.simpleButton2.Size = new Size(82, 60);
      this.simpleButton2.TabIndex = 28;
      this.simpleButton2.Text = "2";
      this.simpleButton2.Click += new EventHandler(this.simpleButton9_Click);
      this.simpleButton1.AllowFocus = false;
      this.simpleButton1.Appearance.Font = new Font("微软雅黑", 16f, FontStyle.Bold);
      this.simpleButton1.Appearance.Options.UseFont = true;
      this.simpleButton1.Location = new Point(0, 255);
      this.simpleButton1.Margin = new Padding(0);
      this.simpleButton1.Name = "simpleButton1";
      this.simpleButton1.Size = new Size(82, 60);
      this.simpleButton1.TabIndex = 27;
      this.simpleButton1.Text = "1";
      this.simpleButton1.Click += new EventHandler(this.simpleButton9_Click);
      this.simpleButtonClear.AllowFocus = false;
      this.simpleButtonClear.Appearance.Font = new Font("微软雅黑", 16f, FontStyle.Bold);
      this.simpleButtonClear.Appearance.Options.UseFont = true;
      this.simpleButtonClear.Location = new Point(246, 195);
      this.simpleButtonClear.Margin = new Padding(0);
      this.simpleButtonClear.Name = "simpleButtonClear";
      this.simpleButtonClear.Size = new Size(93, 60);
      this.simpleButtonClear.TabIndex = 26;
      this.simpleButtonClear.Text = "清空";
      this.simpleButtonClear.Click += new EventHandler(this.simpleButtonClear_Click);
      this.simpleButton6.AllowFocus = false;
      this.simpleButton6.Appearance.Font = new Font("微软雅黑", 16f, FontStyle.Bold);
      this.simpleButton6.Appearance.Options.UseFont = true;
      this.simpleButton6.Location = new Point(164, 195);
      this.simpleButton6.Margin = new Padding(0);
      this.simpleButton6.Name = "simpleButton6";
      this.simpleButton6.Size = new Size(82, 60);
      this.simpleButton6.TabIndex = 25;
      this.simpleButton6.Text = "6";
      this.simpleButton6.Click += new EventHandler(this.simpleButton9_Click);
      this.simpleButton5.AllowFocus = false;
      this.simpleButton5.Appearance.Font = new Font("微软雅黑", 16f, FontStyle.Bold);
      this.simpleButton5.Appearance.Options.UseFont = true;
      this.simpleButton5.Location = new Point(82, 195);
      this.simpleButton5.Margin = new Padding(0);
      this.simpleButton5.Name = "simpleButton5";
      this.simpleButton5.Size = new Size(82, 60);
      this.simpleButton5.TabIndex = 24;
      this.simpleButton5.Text = "5";
      this.simpleButton5.Click += new EventHandler(this.simpleButton9_Click);
      this.simpleButton4.AllowFocus = false;
      this.simpleButton4.Appearance.Font = new Font("微软雅黑", 16f, FontStyle.Bold);
      this.simpleButton4.Appearance.Options.UseFont = true;
      this.simpleButton4.Location = new Point(0, 195);
      this.simpleButton4.Margin = new Padding(0);
      this.simpleButton4.Name = "simpleButton4";
      this.simpleButton4.Size = new Size(82, 60);
      this.simpleButton4.TabIndex = 23;
      this.simpleButton4.Text = "4";
      this.simpleButton4.Click += new EventHandler(this.simpleButton9_Click);
      this.simpleButtonBackSpace.AllowFocus = false;
      this.simpleButtonBackSpace.Appearance.Font = new Font("微软雅黑", 16f, FontStyle.Bold);
      this.simpleButtonBackSpace.Appearance.Options.UseFont = true;
      this.simpleButtonBackSpace.Location = new Point(246, 135);
      this.simpleButtonBackSpace.Margin = new Padding(0);
      this.simpleButtonBackSpace.Name = "simpleButtonBackSpace";
      this.simpleButtonBackSpace.Size = new Size(93, 60);
      this.simpleButtonBackSpace.TabIndex = 22;
      this.simpleButtonBackSpace.Text = "退格";
      this.simpleButtonBackSpace.Click += new EventHandler(this.simpleButtonBackSpace_Click);
      this.simpleButton9.AllowFocus = false;
      this.simpleButton9.Appearance.Font = new Font("微软雅黑", 16f, FontStyle.Bold);
      this.simpleButton9.Appearance.Options.UseFont = true;
      this.simpleButton9.Location = new Point(164, 135);
      this.simpleButton9.Margin = new Padding(0);
      this.simpleButton9.Name = "simpleButton9";
      this.simpleButton9.Size = new Size(82, 60);
      this.simpleButton9.TabIndex = 21;
      this.simpleButton9.Text = "9";
      this.simpleButton9.Click += new EventHandler(this.simpleButton9_Click);
      this.simpleButton8.AllowFocus = false;
      this.simpleButton8.Appearance.Font = new Font("微软雅黑", 16f, FontStyle.Bold);
      this.simpleButton8.Appearance.Options.UseFont = true;
      this.simpleButton8.Location = new Point(82, 135);
      this.simpleButton8.Margin = new Padding(0);
      this.simpleButton8.Name = "simpleButton8";
      this.simpleButton8.Size = new Size(82, 60);
      this.simpleButton8.TabIndex = 20;
      this.simpleButton8.Text = "8";
      this.simpleButton8.Click += new EventHandler(this.simpleButton9_Click);
      this.simpleButton7.AllowFocus = false;
      this.simpleButton7.Appearance.Font = new Font("微软雅黑", 16f, FontStyle.Bold);
      this.simpleButton7.Appearance.Options.UseFont = true;
      this.simpleButton7.Location = new Point(0, 135);
      this.simpleButton7.Margin = new Padding(0);
      this.simpleButton7.Name = "simpleButton7";
      this.simpleButton7.Size = new Size(82, 60);
      this.simpleButton7.TabIndex = 19;
      this.simpleButton7.Text = "7";
      this.simpleButton7.Click += new EventHandler(this.simpleButton9_Click);
      this.panel2.Controls.Add(this.textEdit_couponNum);
      this.panel2.Controls.Add(this.label1);
      this.panel2.Location = new Point(0, 0);
      this.panel2.Margin = new Padding(0);
      this.panel2.Name = "panel2";
      this.panel2.Size = new Size(339, 135);
      this.panel2.TabIndex = 35;
      this.textEdit_couponNum.EditValue = "1";
      this.textEdit_couponNum.Location = new Point(164, 55);
      this.textEdit_couponNum.Margin = new Padding(0);
      this.textEdit_couponNum.Name = "textEdit_couponNum";
      this.textEdit_couponNum.Properties.Appearance.Font = new Font("微软雅黑", 22f, FontStyle.Regular, GraphicsUnit.Point, (byte) 134);
      this.textEdit_couponNum.Properties.Appearance.Options.UseFont = true;
      this.textEdit_couponNum.Properties.AutoHeight = false;
      this.textEdit_couponNum.Properties.Mask.EditMask = "n0";
      this.textEdit_couponNum.Properties.Mask.MaskType = DevExpress.XtraEditors.Mask.MaskType.Numeric;
      this.textEdit_couponNum.Properties.MaxLength = 9;
      this.textEdit_couponNum.Size = new Size(166, 39);
      this.textEdit_couponNum.TabIndex = 10;
      this.label1.Font = new Font("微软雅黑", 22f, FontStyle.Bold);
      this.label1.Location = new Point(0, 46);
      this.label1.Margin = new Padding(0);
      this.label1.Name = "label1";
      this.label1.Size = new Size(175, 61);
      this.label1.TabIndex = 9;
      this.label1.Text = "赠券数量：";
      this.label1.TextAlign = ContentAlignment.MiddleCenter;
      this.AutoScaleMode = AutoScaleMode.None;
      this.ClientSize = new Size(339, 445);
      this.Controls.Add(this.panel2);
      this.Controls.Add(this.simpleButtonOK);
      this.Controls.Add(this.simpleButtonCancel);
      this.Controls.Add(this.simpleButtonPoint);
      this.Controls.Add(this.simpleButton00);
      this.Controls.Add(this.simpleButton0);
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
      this.FormBorderStyle = FormBorderStyle.None;
      this.Name = nameof (CouponNumber);
      this.StartPosition = FormStartPosition.CenterScreen;
      this.Text = nameof (CouponNumber);
      this.panel2.ResumeLayout(false);
      this.textEdit_couponNum.Properties.EndInit();
      this.ResumeLayout(false);
    }
  }
}
