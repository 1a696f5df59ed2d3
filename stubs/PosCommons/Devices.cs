// Stand-in for the POS host's devices as the plug-in calls them: the receipt printer (PrintTicket,
// printed through the system's default printer), the customer-facing screens, and the Alipay ABCP
// cashier SDK (a Windows library, not on this machine).
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Drawing.Printing;
using System.Linq;
using System.Text;
using System.Windows.Forms;
using PosCommons.Model.ProductModel;
using PosCommons.Model.ReturnModel;

namespace PosCommons.Print
{
    public class PrintTicket
    {
        /// <summary>Prints the return receipt on the default printer.</summary>
        public static void returnPrint(string partId, List<ReturnItem> items, string shouldPay, string discount, string paid, string change,
            List<PayItem> payList, string returnId, string phone, string memberCard, string reserveFlag, string planDate, string serialNum)
        {
            string text = returnPrintTemp(partId, items, shouldPay, discount, paid, change, payList, returnId, phone, memberCard, reserveFlag, planDate)
                + "原单号: " + serialNum + "\n";
            using (PrintDocument document = new PrintDocument())
            {
                document.PrintPage += (s, e) => e.Graphics.DrawString(text, new Font("SimSun", 8f), Brushes.Black, e.MarginBounds.Location);
                document.Print();
            }
        }

        /// <summary>The text of the return receipt.</summary>
        public static string returnPrintTemp(string partId, List<ReturnItem> items, string shouldPay, string discount, string paid, string change,
            List<PayItem> payList, string returnId, string phone, string memberCard, string reserveFlag, string planDate)
        {
            StringBuilder sb = new StringBuilder();
            sb.Append("退货单: ").Append(returnId).Append('\n').Append("收银员: ").Append(partId).Append('\n');
            foreach (ReturnItem item in items ?? new List<ReturnItem>())
                sb.Append(item.productName).Append(' ').Append(item.saleNum).Append(" x ").Append(item.price).Append('\n');
            sb.Append("应退: ").Append(shouldPay).Append("  优惠: ").Append(discount).Append('\n');
            foreach (PayItem pay in payList ?? new List<PayItem>())
                sb.Append(pay.payMethod).Append(": ").Append(pay.maxAmount).Append('\n');
            sb.Append("已付: ").Append(paid).Append("  找零: ").Append(change).Append('\n');
            if (!string.IsNullOrEmpty(planDate)) sb.Append("提货日期: ").Append(planDate).Append('\n');
            return sb.ToString();
        }
    }
}

namespace PosCommons.CustomerScreen
{
    /// <summary>The customer-facing screen: the goods grid and total, or the total and change after payment.</summary>
    public class CustomerScreenForm : Form
    {
        public DataGridView gridControl1 = new DataGridView { Dock = DockStyle.Fill };
        public Label label3 = new Label { Dock = DockStyle.Bottom };
        public Label label_totalAmount = new Label { Dock = DockStyle.Bottom };
        public Label label7 = new Label { Dock = DockStyle.Top, Visible = false, Font = new Font("SimSun", 24f) };
        public Label label9 = new Label { Dock = DockStyle.Top, Visible = false, Font = new Font("SimSun", 24f) };
        public PictureBox pictureBox1 = new PictureBox { Dock = DockStyle.Right, Width = 240, SizeMode = PictureBoxSizeMode.Zoom };
        /// <summary>Once started, goes back to the goods grid after ten seconds.</summary>
        public Timer timer1 = new Timer { Interval = 10000 };

        public CustomerScreenForm()
        {
            Controls.AddRange(new Control[] { gridControl1, label9, label7, label3, label_totalAmount, pictureBox1 });
            timer1.Tick += (s, e) =>
            {
                timer1.Enabled = false;
                gridControl1.Visible = label3.Visible = label_totalAmount.Visible = true;
                label7.Visible = label9.Visible = false;
                pictureBox1.Image = null;
            };
        }
    }

    public class CustomerScreen : CustomerScreenForm
    {
        private static CustomerScreen instance;

        public static CustomerScreen getInstance()
        {
            return instance == null || instance.IsDisposed ? instance = new CustomerScreen() : instance;
        }
    }

    /// <summary>The customer screen in English.</summary>
    public class EnglishCustomerScreen : CustomerScreenForm
    {
        private static EnglishCustomerScreen instance;

        public static EnglishCustomerScreen getInstance()
        {
            return instance == null || instance.IsDisposed ? instance = new EnglishCustomerScreen() : instance;
        }
    }
}

namespace PosCommons.LibraryWrapper
{
    /// <summary>Starts a service of the Alipay ABCP cashier SDK.</summary>
    public class AbcpInvoke
    {
        public delegate void CallbackResponse(string result, string sub_code, string sub_msg, string data);

        public static void AbcpStartService(string appId, string serviceCode, string parameters, CallbackResponse onResult, CallbackResponse onEvent)
        {
            throw new NotSupportedException("ABCP SDK is not available on this machine");
        }
    }
}

namespace PosCommons.CommonMethod
{
    /// <summary>Stops the ABCP services that AbcpInvoke started; none runs without the SDK.</summary>
    public class ABCPStop
    {
        public static void stopSKU() { }
        public static void stopNFCSKU() { }
        public static void stopMobilePayment() { }
        public static void stopNFCMobilePayment() { }
    }
}
