/*
 * Runs a sale's payment jobs through Payment.Run the way the host calls it, with a scripted
 * Cashier touching the Pay window. Parallel runs are turned off because the tests share the till,
 * the database and HostSale.LastOrderId. The constructor opens the till before each test. A
 * Cashier first plays its listed entries and then the Then callbacks in order, which capture
 * labels, grid contents and button captions along the way. Tests then check saved order rows, the
 * devices log and receipt files.
 */
using System;
using System.Data;
using System.IO;
using System.Linq;
using System.Windows.Forms;
using payment;
using PosCommons.Model.ProductModel;
using PosHost;
using Xunit;

[assembly: CollectionBehavior(DisableTestParallelization = true)]

namespace Plugin.Tests
{
    /// <summary>The jobs of a sale's payment, through Payment.Run as the host calls it, the cashier's touches on the Pay window.</summary>
    public class PayTests
    {
        /// <summary>
        /// Paid, still to pay and change; after cash 20 on a 32.50 sale it reads
        /// "20.00/12.50/0.00".
        /// </summary>
        private static string Labels(Pay p) => p.label_paid.Text + "/" + p.label_stillPay.Text + "/" + p.label1_change.Text;

        public PayTests()
        {
            Till.Open();
        }

        [Fact]
        public void Payment1_CashAndCard_SavesTheOrderOpensTheDrawerAndPrints()
        {
            string tabs = null, afterCash = null, afterCard = null;
            string[] hidden = null;
            // The entries pay cash 20. The callbacks then capture the labels, walk the tabs, pay
            // 15 by card and confirm.
            Cashier cashier = new Cashier(new[] { new[] { "现金", "20" } })
                .Then(p => afterCash = Labels(p) + " " + Till.Shown(p.gridControl1)).Then(p => hidden = Till.Hidden(p));
            cashier.Then(p => tabs = Tabs(p)).Then(p => Press(p, "▼", cashier)).Then(p => tabs += " | " + Tabs(p))
                .Then(p => Press(p, "▲", cashier)).Then(p => Press(p, "券类支付", cashier)).Then(p => tabs += " | " + Methods(p))
                .Then(p => Press(p, "常用支付", cashier));
            cashier.Then(p => Press(p, "银行卡", cashier, "15")).Then(p => afterCard = Labels(p)).Then(p => Press(p, "确 认", cashier));
            Till.Sell("{ \"mode\": \"payment1\", " + Till.Lines + " }", cashier);

            // "▼" shows a second tab row with empty captions; the coupon tab lists two methods.
            Assert.Equal("常用支付,券类支付,外卖支付,会员支付 | 团购支付,,, | 券码核销,米雅券", tabs);
            // 32.50 − 20 = 12.50 still to pay, and the grid shows one cash row.
            Assert.Equal("20.00/12.50/0.00 1|现金|20|", afterCash);
            Assert.Empty(hidden);
            // 20 + 15 = 35 paid, and 35 − 32.50 = 2.50 change.
            Assert.Equal("35.00/0.00/2.50", afterCard);
            string order = HostSale.LastOrderId;
            Assert.NotNull(order);
            Assert.Equal(32.5m, Convert.ToDecimal(Till.Rows("SELECT GRAND_TOTAL FROM ORDER_HEADER WHERE ORDER_ID=@id", order).Rows[0][0]));
            Assert.Equal(2, Till.Rows("SELECT * FROM ORDER_ITEM WHERE ORDER_ID=@id", order).Rows.Count);
            Assert.Equal(2, Till.Rows("SELECT * FROM ORDER_DISCOUNT WHERE DOC_ID=@id", order).Rows.Count);
            DataTable pays = Till.Rows("SELECT PAYMENT_METHOD_TYPE_ID, MAX_AMOUNT, CHANGE_AMOUNT FROM PAYMENT WHERE ORDER_ID=@id ORDER BY PAYMENT_METHOD_TYPE_ID", order);
            // The change is recorded on the cash line, not on the card line.
            Assert.Equal(new[] { "CASH 20 2.5", "EFT_POS 15 0" },
                pays.Rows.Cast<DataRow>().Select(r => r[0] + " " + Convert.ToDecimal(r[1]).ToString("0.##") + " " + Convert.ToDecimal(r[2]).ToString("0.##")));
            // The drawer opening is logged, and the receipt file is named after the order id.
            Assert.Contains("OpenCashDrawerEx", File.ReadAllText("devices.log"));
            Assert.Contains("找零: 2.50", File.ReadAllText(Path.Combine("receipts", order + ".txt")));
        }

        [Fact]
        public void Payment1_WithOrderEvaluationOnAndNoEvaluateUrl_StillOpensTheDrawerAndPrints()
        {
            // Order evaluation is switched on while the EVALUATE parameter is removed; the sale
            // must still complete.
            new PosCommons.Database.DataBase().update("UPDATE PRODUCT_STORE SET IS_ORDER_EVALUATE = 'Y'");
            new PosCommons.Database.DataBase().update("DELETE FROM SYSTEM_PARAM WHERE PARAM_NAME = 'EVALUATE'");
            Till.Sell("{ \"mode\": \"payment1\", " + Till.Lines + " }", new Cashier(new[] { new[] { "现金", "40" }, new[] { "确 认" } }));

            Assert.Contains("OpenCashDrawerEx", File.ReadAllText("devices.log"));
            Assert.True(File.Exists(Path.Combine("receipts", HostSale.LastOrderId + ".txt")));
        }

        [Fact]
        public void Payment1_InAStoreWithNoPaymentSettings_OffersTheDefaultMethods()
        {
            // With no payment settings for the store, the default methods, cash among them, are
            // still offered.
            new PosCommons.Database.DataBase().update("DELETE FROM PRODUCT_STORE_PAYMENT_SETTING");
            Till.Sell("{ \"mode\": \"payment1\", " + Till.Lines + " }", new Cashier(new[] { new[] { "现金", "40" }, new[] { "确 认" } }));

            Assert.Equal(new[] { "CASH 40" }, Till.Pays(HostSale.LastOrderId));
        }

        [Fact]
        public void Confirm_IsRefusedWhileAmountIsDue_AndCashOf1000IsConfirmedAndGivesChange()
        {
            string change = null;
            // Confirming with 10 of 32.50 paid is refused. Cash of 1000 asks for a confirmation,
            // and the second confirm completes the sale.
            Cashier cashier = new Cashier(new[] { new[] { "现金", "10" }, new[] { "确 认" }, new[] { "现金", "1000" } });
            cashier.Then(p => change = Labels(p)).Then(p => Press(p, "确 认", cashier));
            Till.Sell("{ \"mode\": \"payment1\", " + Till.Lines + " }", cashier);

            Assert.Equal("金额未满足!", cashier.Messages[0]);
            Assert.Contains("请确认是否现金收款“1000”元！", cashier.Messages);
            // one cash line: the second entry replaces the first
            Assert.Equal("1000.00/0.00/967.50", change);
            Assert.Single(Till.Rows("SELECT * FROM PAYMENT WHERE ORDER_ID=@id", HostSale.LastOrderId).Rows);
        }

        [Fact]
        public void ClearLines_RefusesSettledOnes_AndBackSavesNothing()
        {
            string afterOne = null, afterAll = null;
            // A line marked isSuccess counts as settled, which blocks clearing all lines and
            // clearing that line alone.
            PayItem settled = new PayItem { payItemIndex = 3, payMethod = "移动支付", payMethodTypeId = "MOBILEPAYMENTS", maxAmount = 1, isSuccess = true };
            // Cash 10 and card 5 make 15; clearing row "1" leaves the cash 10.
            Cashier cashier = new Cashier(new[] { new[] { "现金", "10" }, new[] { "银行卡", "5" }, new[] { "清除单行", "1" } });
            // the lines change as the plug-in changes them: the list, then the grid read anew
            cashier.Then(p => afterOne = Labels(p)).Then(p => { p.payList.Add(settled); p.gridControl1.RefreshDataSource(); })
                .Then(p => Press(p, "全部清除", cashier)).Then(p => Press(p, "清除单行", cashier, "1"))
                .Then(p => { p.payList.Remove(settled); p.gridControl1.RefreshDataSource(); }).Then(p => Press(p, "全部清除", cashier)).Then(p => afterAll = Labels(p) + " " + p.payList.Count)
                .Then(p => Press(p, "返 回", cashier));
            // "返 回" leaves the window, so the sale is marked returned and nothing is saved.
            HostSale sale = Till.Sell("{ \"mode\": \"payment1\", " + Till.Lines + " }", cashier);

            Assert.Equal("10.00/22.50/0.00", afterOne);
            Assert.Contains("存在已核销成功条目，无法全部清除，请用单项清除未核销条目", cashier.Messages);
            Assert.Contains("该条目已核销成功,无法删除,仅能清除未核销条目", cashier.Messages);
            // Once the settled line is removed, clearing all lines empties the list.
            Assert.Equal("0.00/32.50/0.00 0", afterAll);
            Assert.True(sale.returned);
            Assert.Null(HostSale.LastOrderId);
            Assert.Empty(new PosCommons.Database.DataBase().GetDataTable("SELECT * FROM ORDER_HEADER").Rows);
        }

        [Fact]
        public void RoundingDiscountAndCappedDiscount_ArePaidLines()
        {
            // The cash of 4.30 is what remains of the sale: 9.37 − 0.07 − 5.00.
            Cashier cashier = new Cashier(new[] { new[] { "优惠" }, new[] { "小票减券" }, new[] { "现金", "4.30" }, new[] { "确 认" } });
            Till.Sell("{ \"mode\": \"payment1\", \"items\": [ { \"productId\": \"P003\", \"productName\": \"柠檬茶\", \"saleNum\": 1, \"unitPrice\": 9.37 } ] }", cashier);

            // 9.37: the rounding discount takes the last cent digit (0.07), the ticket coupon its range of 5.00
            Assert.Equal(new[] { "CASH 4.3", "PREFERENT_PAY 0.07", "XPJQ_PAY 5" }, Till.Pays(HostSale.LastOrderId));
        }

        [Fact]
        public void Payment_WithMember_CompletesTheSale()
        {
            string member = null, methods = null;
            // There are no listed entries; every touch is a callback. Mode "payment" with a
            // partyId passes the member to the window and offers member coupons.
            Cashier cashier = new Cashier(new string[0][]).Then(p => member = p.partyId).Then(p => methods = Methods(p));
            cashier.Then(p => Press(p, "现金", cashier, "40")).Then(p => Press(p, "确 认", cashier));
            Till.Sell("{ \"mode\": \"payment\", \"partyId\": \"M0001\", " + Till.Lines + " }", cashier);

            Assert.Equal("M0001", member);
            Assert.Contains("会员优惠券", methods);
            Assert.Single(Till.Rows("SELECT * FROM ORDER_HEADER WHERE ORDER_ID=@id", HostSale.LastOrderId).Rows);
        }

        [Fact]
        public void Paymentcrm_WithReservation_SavesTheReservation()
        {
            Cashier cashier = new Cashier(new[] { new[] { "现金", "40" }, new[] { "确 认" } });
            // The reservation sets ATTR_NAME1 to "3", saves a reserve header with the pickup name,
            // and prints the pickup date.
            Till.Sell("{ \"mode\": \"paymentcrm\", \"partyId\": \"M0001\", " + Till.Lines
                + ", \"reservation\": { \"qhr\": \"王小姐\", \"lxdh\": \"13800000000\", \"qhrq\": \"2026-12-16\" } }", cashier);

            string order = HostSale.LastOrderId;
            Assert.Equal("3", Till.Rows("SELECT ATTR_NAME1 FROM ORDER_HEADER WHERE ORDER_ID=@id", order).Rows[0][0]);
            Assert.Equal("王小姐", Till.Rows("SELECT PICKUP_NAME FROM RESERVE_ORDER_HEADER WHERE DOC_ID=@id", order).Rows[0][0]);
            Assert.Contains("提货日期: 2026-12-16", File.ReadAllText(Path.Combine("receipts", order + ".txt")));
        }

        [Fact]
        public void ShowPayment_OpensTheBareWindow()
        {
            string title = null;
            // Mode "show" opens the window without a sale, so the callback closes it itself.
            Cashier cashier = new Cashier(new string[0][]).Then(p => { title = p.Text + " " + p.label4.Text; p.Close(); });
            Till.Sell("{ \"mode\": \"show\", \"items\": [] }", cashier);

            Assert.Equal("支付 0.00", title);
        }

        [Fact]
        public void Pay_SplitsPaidAgainstDueIntoChangeOrStillToPay()
        {
            // The first argument is paid and the second due: 80 on 50 gives change 30, 30 on 50
            // leaves 20, and 50 on 50 leaves neither.
            Pay pay = new Pay();
            pay.pay(80, 50);
            Assert.Equal("0.00/30.00", pay.label_stillPay.Text + "/" + pay.label1_change.Text);
            pay.pay(30, 50);
            Assert.Equal("20.00/0.00", pay.label_stillPay.Text + "/" + pay.label1_change.Text);
            pay.pay(50, 50);
            Assert.Equal("0.00/0.00", pay.label_stillPay.Text + "/" + pay.label1_change.Text);
        }

        private static System.Collections.Generic.IEnumerable<Control> All(Control parent)
        {
            // Flattens the control tree depth-first, each control before its children.
            return parent.Controls.Cast<Control>().SelectMany(c => new[] { c }.Concat(All(c)));
        }

        /// <summary>The captions of the category tabs, in order.</summary>
        private static string Tabs(Pay p) => string.Join(",", All(p).OfType<PosCommons.UI.SoundButton>()
            .Where(b => !(b is PosCommons.UI.PayMethodBtn) && b.Parent is TableLayoutPanel).Select(b => b.Text));

        /// <summary>The captions of the payment-method buttons that have a method.</summary>
        private static string Methods(Pay p) => string.Join(",", All(p).OfType<PosCommons.UI.PayMethodBtn>().Where(b => b.Text != "").Select(b => b.Text));

        private static void Press(Pay pay, string caption, Cashier cashier, string value = null)
        {
            // A value is sent as the entry typed after pressing the caption.
            cashier.Press(pay, value == null ? new[] { caption } : new[] { caption, value });
        }
    }
}
