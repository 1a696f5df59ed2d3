/*
 * Collects a takeout order number for a takeout-platform payment. The Pay constructor keeps the
 * Pay form, so Confirm stores the number on Pay and adds the line through Payment.AddLine. The
 * ReturnsPay constructor keeps only the serial number, so its Confirm just closes with OK.
 * getOldTime queries stored payments by serial number and payMethodTypeId, so that field must be
 * set before the call.
 */
using System;
using System.Data;
using System.Drawing;
using System.Windows.Forms;
using DevExpress.XtraEditors;
using PosCommons.Model;
using PosCommons.Model.ProductModel;
using PosCommons.UI;

namespace payment
{
    /// <summary>
    /// 外卖平台支付窗口：输入外卖单号（textEditTake）。销售时由 Pay 打开，退货时由 ReturnsPay 打开。
    /// 销售时确定：外卖单号记为订单的外部单号，仍需支付的金额记为该外卖平台的一行支付。
    /// </summary>
    public class PayTakeOut : PosCommons.Moudule.BaseForm
    {
        public Label label4;   //支付方式
        public Label label7;   //应付金额
        public Label label10;  //仍需支付
        public Label label13;  //助记码
        public TextEdit textEditTake;
        public string payMethodTypeId;
        private readonly string serialNum;
        /// <summary>
        /// Null when opened from ReturnsPay.
        /// </summary>
        private readonly Pay pay;

        public PayTakeOut(Pay pay) : this(pay.serialNum)
        {
            this.pay = pay;
        }

        public PayTakeOut(ReturnsPay returnsPay) : this(returnsPay.serialNum) { }

        private PayTakeOut(string serialNum)
        {
            this.serialNum = serialNum;
            InitializeComponent();
        }

        /// <summary>退货时原单没有用此外卖平台支付则为 true；销售时为 false。</summary>
        public bool getOldTime()
        {
            // An empty serial number returns false without querying.
            if (string.IsNullOrEmpty(serialNum)) return false;
            DataTable dt = null;
            ReturnBaseModel rbm = PosCommons.Database.BLL.DbBLL.queryTakeByMethodType(serialNum, payMethodTypeId, ref dt);
            // Returns true if the query fails, if flag is not "S", or if no row matches.
            return rbm == null || rbm.flag != "S" || dt.Rows.Count == 0;
        }

        /// <summary>销售时记入外卖支付行并关闭窗口；未输入外卖单号则提示。</summary>
        public void Confirm()
        {
            string takeId = textEditTake.Text.Trim();
            if (takeId == "")
            {
                NewMessageDialog.showDialog("提示信息", "请输入外卖单号!");
                return;
            }
            if (pay != null)
            {
                pay.takeOutId = takeId;
                // The amount is parsed from label10's text, so that text must be a decimal or this
                // throws.
                Payment.AddLine(pay, new PayItem { payMethod = label4.Text, payMethodTypeId = payMethodTypeId, maxAmount = Convert.ToDecimal(label10.Text),
                    extPaymentId = takeId, statusId = "PMNT_RECEIVED" });
            }
            DialogResult = DialogResult.OK;
        }

        private void InitializeComponent()
        {
            label4 = new Label { Location = new Point(20, 20), AutoSize = true, Font = new Font("SimSun", 14f, FontStyle.Bold) };
            label13 = new Label { Location = new Point(220, 20), AutoSize = true };
            label7 = new Label { Location = new Point(20, 60), AutoSize = true };
            label10 = new Label { Location = new Point(220, 60), AutoSize = true };
            textEditTake = new TextEdit { Location = new Point(20, 100), Width = 380 };
            var ok = new SimpleButton { Text = "确定", Location = new Point(20, 150), Size = new Size(180, 44) };
            ok.Click += (s, e) => Confirm();
            var cancel = new SimpleButton { Text = "取消", Location = new Point(220, 150), Size = new Size(180, 44), DialogResult = DialogResult.Cancel };
            Controls.AddRange(new Control[] { label4, label13, label7, label10, textEditTake, ok, cancel });
            AcceptButton = ok;
            CancelButton = cancel;
            ClientSize = new Size(420, 210);
            FormBorderStyle = FormBorderStyle.FixedDialog;
            StartPosition = FormStartPosition.CenterParent;
            Text = "外卖支付";
        }
    }
}
