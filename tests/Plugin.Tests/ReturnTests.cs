/*
 * Runs sales and then returns of their orders through the host, on a fresh store database for each
 * test, and checks what the refund windows show and what gets saved. Each constructor opens a till
 * and runs a scripted sale, keeping its order id. Refund then runs HostReturn.Refund on one STA
 * thread, where the Cashier's queued OnReturns callbacks act on the refund window (ReturnsPay) and
 * its Then callbacks act on the Pay window. The callbacks read labels and lists into local strings
 * or press steps. The assertions then check those strings along with the database tables,
 * devices.log, the receipt files and, in ServiceReturnTests, a StoreServer process that is started
 * for each test and killed in Dispose.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.IO;
using System.Linq;
using payment;
using PosCommons.Database;
using PosHost;
using Xunit;

namespace Plugin.Tests
{
    /// <summary>Returns of an order that a sale saved, opened as the host's Return.dll does (Run.returnsToPayment,
    /// Run.returnToPayment), the cashier's touches on the refund window.</summary>
    public class ReturnTests
    {
        /// <summary>
        /// xUnit builds a new instance for each test, so every test gets its own till folder, its
        /// own sale and its own order id.
        /// </summary>
        private readonly string order;

        /// <summary>A sale of 32.50 paid with cash 20 (change 2.50) and bank card 15.</summary>
        public ReturnTests()
        {
            // Open has to come first: it moves the current directory to a new temp folder, opens
            // the store there and resets LastOrderId to null.
            Till.Open();
            Till.Sell("{ \"mode\": \"payment1\", " + Till.Lines + " }", new Cashier(new[] { new[] { "现金", "20" }, new[] { "银行卡", "15" }, new[] { "确 认" } }));
            // Read only after Sell returns, because Sell joins the UI thread, so the sale is
            // finished by then.
            order = HostSale.LastOrderId;
        }

        /// <summary>
        /// Runs the return on a fresh STA thread through Till.OnUi, which rethrows any exception
        /// from that thread, so a failed return fails the test. In these tests, mode "returns"
        /// drives the refund window through OnReturns callbacks, and mode "return" drives the Pay
        /// window through Then callbacks. The HostReturn is returned so that tests can read its
        /// saved and back flags.
        /// </summary>
        internal static HostReturn Refund(string orderId, string mode, Cashier cashier)
        {
            HostReturn ret = new HostReturn(orderId);
            Till.OnUi(cashier, () => ret.Refund(mode));
            return ret;
        }

        /// <summary>
        /// Lists returnPayList, which holds what each method may still refund. The "0.##" format
        /// drops trailing zeros, so 20.00 prints as "20" and 17.50 as "17.5".
        /// </summary>
        private static string Methods(ReturnsPay r) => string.Join(", ", r.returnPayList.Select(m => m.paymentMethodTypeId + " " + m.returnAmount.ToString("0.##")));

        /// <summary>The refund lines, as "method amount".</summary>
        internal static string PayList(ReturnsPay r) => string.Join(", ", r.payList.Select(p => p.payMethodTypeId + " " + p.maxAmount.ToString("0.##")));

        /// <summary>What the order's returns refunded, as "method amount".</summary>
        internal static string[] Refunds(string orderId) => Till.Rows("SELECT r.STYLE, r.AMOUNT FROM REFUND_ORDER r JOIN RETURN_ORDER_HEAD h ON h.DOC_ID=r.DOC_ID "
            + "WHERE h.ORDER_ID=@id ORDER BY r.STYLE", orderId).Rows.Cast<DataRow>().Select(r => r[0] + " " + Convert.ToDecimal(r[1]).ToString("0.##")).ToArray();

        /// <summary>
        /// Combines the refund lines with the paid and still-to-pay captions. For example, after
        /// the card's 15 is taken back from 32.50, it prints "EFT_POS 15 | 15.00/17.50".
        /// </summary>
        private static string Lines(ReturnsPay r) => PayList(r) + " | " + r.label_paid.Text + "/" + r.label_stillPay.Text;

        /// <summary>
        /// An earlier return of 5 to the card is inserted first, so the card may refund only 15 − 5
        /// = 10 while cash stays at 20. DataBase.update takes one parameter dictionary per
        /// statement, in order, which is why the second statement gets an empty one.
        /// </summary>
        [Fact]
        public void ReturnsPay_OpensWithTheAmountAndWhatEachMethodMayStillRefund()
        {
            // an earlier return took 5 back to the card
            new DataBase().update(new List<string> { "INSERT INTO RETURN_ORDER_HEAD (DOC_ID, ORDER_ID) VALUES ('SR-EARLIER', @id)",
                "INSERT INTO REFUND_ORDER (DOC_ID, STYLE, AMOUNT, EXT_PAYMENT_ID) VALUES ('SR-EARLIER', 'EFT_POS', 5, '')" },
                new List<Dictionary<string, object>> { new Dictionary<string, object> { { "id", order } }, new Dictionary<string, object>() });
            string opened = null;
            // A Cashier with no steps: this callback only captures the window as it opens, and the
            // string stays null if the window never opens.
            Cashier cashier = new Cashier(new string[0][]).OnReturns(r => opened = r.label4.Text + " " + r.label_stillPay.Text + " | " + Methods(r));
            // Closing the refund window without confirming lets HostReturn.Refund return, so
            // OnUi's thread can finish.
            cashier.OnReturns(r => r.Close());
            Refund(order, "returns", cashier);

            Assert.Equal("32.50 32.50 | CASH 20, EFT_POS 10", opened);
        }

        [Fact]
        public void RefundButton_CardChecksTheLimit_CashOpensTheKeypad_AndAnOverRefundIsRefused()
        {
            string afterCard = null, afterCash = null;
            string[] hidden = null;
            // The refund button on the card takes its whole 15, leaving 32.50 − 15 = 17.50 to pay
            // and dropping EFT_POS from returnPayList. The grid row shows the line number, the
            // method caption and the amount, followed by the two cells that the next test presses
            // to undo and modify a line.
            Cashier cashier = new Cashier(new[] { new[] { "退款", "EFT_POS" } }).OnReturns(r => afterCard = Lines(r) + " | " + Methods(r) + " | " + Till.Shown(r.gridControl1));
            // Hidden checks every label and button for text that is clipped by its own height or
            // falls below the window's client area.
            cashier.OnReturns(r => hidden = Till.Hidden(r));
            // 40 in cash is more than the 17.50 still to pay, so a message is shown and the refund
            // lines and captions stay as they were.
            cashier.OnReturns(r => cashier.Press(r, new[] { "退款", "CASH", "40" })).OnReturns(r => afterCash = Lines(r));
            cashier.OnReturns(r => r.Close());
            Refund(order, "returns", cashier);

            Assert.Equal("EFT_POS 15 | 15.00/17.50 | CASH 20 | 1|银行卡|15|撤销|修改", afterCard);
            Assert.Empty(hidden);
            Assert.Contains("退货金额不能超过还需支付金额17.50", cashier.Messages);
            Assert.Equal("EFT_POS 15 | 15.00/17.50", afterCash);
        }

        [Fact]
        public void PageTheMethods_UndoAndModifyALine_AndBackSavesNothing()
        {
            string paged = null, undone = null, modified = null;
            Cashier cashier = new Cashier(new string[0][]);
            // The paging steps act on gridControl2, so that grid is focused first, and gridView2's
            // focused row is then read after paging down and again after paging up.
            cashier.OnReturns(r => { r.Activate(); r.ActiveControl = r.gridControl2; r.gridControl2.Focus(); })
                .OnReturns(r => { cashier.Press(r, new[] { "下一页" }); paged = r.gridView2.FocusedRowHandle + " "; cashier.Press(r, new[] { "上一页" }); paged += r.gridView2.FocusedRowHandle; });
            // Each iteration of foreach gets its own step variable, so each queued lambda presses
            // its own step and not the last one.
            foreach (string[] step in new[] { new[] { "退款", "EFT_POS" }, new[] { "退款", "CASH", "10" }, new[] { "撤销", "EFT_POS" } })
                cashier.OnReturns(r => cashier.Press(r, step));
            // After undoing the card line, only cash 10 is left: paid 10, still 32.50 − 10 =
            // 22.50, and the card's 15 is back in returnPayList.
            cashier.OnReturns(r => undone = Lines(r) + " | " + Methods(r));
            // Changing the cash line to 12 gives still-to-pay 32.50 − 12 = 20.50.
            cashier.OnReturns(r => cashier.Press(r, new[] { "修改", "CASH", "12" })).OnReturns(r => modified = Lines(r));
            // Going back ends the return with back set and saved clear, and no RETURN_ORDER_HEAD
            // row is written.
            cashier.OnReturns(r => cashier.Press(r, new[] { "返 回" }));
            HostReturn ret = Refund(order, "returns", cashier);

            Assert.Equal("1 0", paged);
            Assert.Equal("CASH 10 | 10.00/22.50 | EFT_POS 15", undone);
            Assert.Equal("CASH 12 | 12.00/20.50", modified);
            Assert.True(ret.back);
            Assert.False(ret.saved);
            Assert.Empty(Till.Rows("SELECT * FROM RETURN_ORDER_HEAD WHERE ORDER_ID=@id", order).Rows);
        }

        [Fact]
        public void Confirm_RefundsSavesTheReturnInOneGo_OpensTheDrawerAndPrintsTheSlip()
        {
            // The card's 15 plus cash 17.50 covers the full 32.50, so the confirm step saves a
            // full return.
            Cashier cashier = new Cashier(new[] { new[] { "退款", "EFT_POS" }, new[] { "退款", "CASH", "17.50" }, new[] { "确 认" } });
            HostReturn ret = Refund(order, "returns", cashier);

            Assert.True(ret.saved);
            // REFUND_ORDER rows come back ordered by STYLE, which puts CASH before EFT_POS.
            Assert.Equal(new[] { "CASH 17.5", "EFT_POS 15" }, Refunds(order));
            // No bundles are set up here, so one row is expected for each of the sale's two
            // products.
            Assert.Equal(2, new DataBase().GetDataTable("SELECT * FROM RECEIVE_ITEM").Rows.Count);
            // Status "1" follows a full return; the partial-return test below expects "2".
            Assert.Equal("1", Till.Rows("SELECT RETURN_APPLY_STATUS FROM ORDER_HEADER WHERE ORDER_ID=@id", order).Rows[0][0].ToString());
            Assert.Equal(new[] { "CASH 17.5", "EFT_POS 15" }, Till.Rows("SELECT PAYMENT_METHOD_TYPE_ID, RETURN_AMOUNT FROM PAYMENT WHERE ORDER_ID=@id ORDER BY 1", order)
                .Rows.Cast<DataRow>().Select(r => r[0] + " " + Convert.ToDecimal(r[1]).ToString("0.##")));
            // devices.log is a relative path inside the folder that Open created, so it holds only
            // this test's sale and return, and two drawer openings are expected across both.
            Assert.Equal(2, File.ReadAllLines("devices.log").Count(l => l.Contains("OpenCashDrawerEx")));
            // Single fails unless exactly one return slip was written to the receipts folder.
            Assert.Contains("银行卡: 15", File.ReadAllText(Directory.GetFiles("receipts", "return-*.txt").Single()));
        }

        /// <summary>Makes both teas of the sale bundles of one component each.</summary>
        internal static void TwoBundles()
        {
            // The VALUES lists are positional, so they depend on PRODUCT_ASSOC's column order.
            // Each statement makes one sold product a bundle of one component, and each gets its
            // own empty parameter dictionary.
            new DataBase().update(new List<string> { "INSERT INTO PRODUCT_ASSOC VALUES ('P001', 'C001', 'PRODUCT_COMPONENT', 1)",
                "INSERT INTO PRODUCT_ASSOC VALUES ('P002', 'C002', 'PRODUCT_COMPONENT', 1)" },
                new List<Dictionary<string, object>> { new Dictionary<string, object>(), new Dictionary<string, object>() });
        }

        /// <summary>The products that the returns took back into stock.</summary>
        internal static string[] Received() => new DataBase().GetDataTable("SELECT PRODUCT_ID FROM RECEIVE_ITEM ORDER BY PRODUCT_ID").Rows.Cast<DataRow>().Select(r => r[0].ToString()).ToArray();

        /// <summary>
        /// With the bundles in place, stock is received back as the components C001 and C002, each
        /// appearing once, and not as the sold products P001 and P002.
        /// </summary>
        [Fact]
        public void Confirm_ReturnsEachComponentOfTwoBundlesOnce()
        {
            TwoBundles();
            HostReturn ret = Refund(order, "returns", new Cashier(new[] { new[] { "退款", "EFT_POS" }, new[] { "退款", "CASH", "17.50" }, new[] { "确 认" } }));

            Assert.True(ret.saved);
            Assert.Equal(new[] { "C001", "C002" }, Received());
        }

        [Fact]
        public void Confirm_APartReturnRefundedInCash_OpensTheDrawer()
        {
            Cashier cashier = new Cashier(new[] { new[] { "退款", "EFT_POS" }, new[] { "退款", "CASH", "17.50" } });
            // the order holds one tea more than the return takes back
            cashier.OnReturns(r => new DataBase().update("UPDATE ORDER_ITEM SET QUANTITY = QUANTITY + 1 WHERE ORDER_ID = '" + order + "' AND PRODUCT_ID = 'P001'"))
                .OnReturns(r => cashier.Press(r, new[] { "确 认" }));
            Refund(order, "returns", cashier);

            // Status "2" marks this partial return, as opposed to "1" for the full return above.
            Assert.Equal("2", Till.Rows("SELECT RETURN_APPLY_STATUS FROM ORDER_HEADER WHERE ORDER_ID=@id", order).Rows[0][0].ToString());
            Assert.Equal(2, File.ReadAllLines("devices.log").Count(l => l.Contains("OpenCashDrawerEx")));
        }
    }

    /// <summary>Returns of an order paid by mobile pay, refunded through PaymentDll.</summary>
    public class MobileReturnTests
    {
        private readonly string order;
        // a pay code pays once in the service's life (this test run)
        private static int code = 100;

        public MobileReturnTests()
        {
            Till.Open();
            // code is static, so it carries over between test instances: the suffix becomes 100,
            // then 101 and so on, and each sale uses a new pay code.
            Till.Sell("{ \"mode\": \"payment1\", " + Till.Lines + " }",
                new Cashier(new[] { new[] { "移动支付", "32.50", "134567890123456" + code++ }, new[] { "确 认" } }));
            order = HostSale.LastOrderId;
        }

        /// <summary>
        /// The refund to the mobile method goes through the payment service. Its log, read as
        /// GB2312, must show the payment id and the amount 32.5, and one MIYA_PAYMENT row must hold
        /// that refund amount.
        /// </summary>
        [Fact]
        public void MobileRefund_IsTakenByTheService_AndSaved()
        {
            HostReturn ret = ReturnTests.Refund(order, "returns", new Cashier(new[] { new[] { "退款", "MOBILEPAYMENTS" }, new[] { "确 认" } }));

            Assert.True(ret.saved);
            Assert.Contains("REFUNDSUCCESS payment=" + Till.Rows("SELECT PAYMENT_ID FROM PAYMENT WHERE ORDER_ID=@id", order).Rows[0][0] + " amount=32.5",
                File.ReadAllText(Path.Combine("DLLS", "log.txt"), System.Text.Encoding.GetEncoding("GB2312")));
            Assert.Single(Till.Rows("SELECT * FROM MIYA_PAYMENT WHERE REFUND_AMOUNT=32.5", order).Rows);
        }

        /// <summary>
        /// A refund of the full 32.50 is made directly under another return id, so the till's own
        /// refund exceeds what the payment still holds.
        /// </summary>
        [Fact]
        public void RefusedMobileRefund_ShowsTheDaysFailureLines_AndSavesNothing()
        {
            // the service holds nothing left on the payment: another till refunded it already
            new PaymentDll.paymentDll().refund("32.50", Till.Rows("SELECT PAYMENT_ID FROM PAYMENT WHERE ORDER_ID=@id", order).Rows[0][0].ToString(), order, "SR-ELSEWHERE", "", "14");
            Cashier cashier = new Cashier(new[] { new[] { "退款", "MOBILEPAYMENTS" }, new[] { "确 认" } });
            HostReturn ret = ReturnTests.Refund(order, "returns", cashier);

            // The failure message starts with today's month and day and ends with the service's
            // refusal text, including the payment id, the amount and the order.
            Assert.Contains(cashier.Messages, m => m.StartsWith("支付失败时间：" + DateTime.Now.ToString("MM-dd")) && m.EndsWith("退款金额超过支付单可退金额 payment="
                + Till.Rows("SELECT PAYMENT_ID FROM PAYMENT WHERE ORDER_ID=@id", order).Rows[0][0] + " amount=32.5 order=" + order + "！"));
            Assert.Contains(cashier.Notices, n => n.Contains("|228|TAG[3C] STR_IN : 退款金额超过支付单可退金额"));
            // After the refusal, nothing is saved and no RETURN_ORDER_HEAD row exists.
            Assert.False(ret.saved);
            Assert.Empty(Till.Rows("SELECT * FROM RETURN_ORDER_HEAD WHERE ORDER_ID=@id", order).Rows);
        }
    }

    /// <summary>Returns whose refunds run on the StoreServer, started on loopback for each test.</summary>
    public class ServiceReturnTests : IDisposable
    {
        private readonly System.Diagnostics.Process server;

        /// <summary>
        /// Open must run before Serve, because Serve rewrites SYSTEM_PARAM in the store database
        /// and pos.ini in the folder that Open created.
        /// </summary>
        public ServiceReturnTests()
        {
            Till.Open();
            server = Till.Serve();
        }

        /// <summary>A member's sale of 32.50 paid with stored value (pay code 880000000001, balance 200).</summary>
        private static string MemberSale()
        {
            // This sale runs in member mode with a partyId; the stored-value step pays the whole
            // 32.50 with pay code 880000000001.
            Till.Sell("{ \"mode\": \"paymentcrm\", \"partyId\": \"13800000001\", " + Till.Lines + " }",
                new Cashier(new[] { new[] { "会员支付" }, new[] { "会员储值付", "32.50", "880000000001" }, new[] { "确 认" } }));
            return HostSale.LastOrderId;
        }

        /// <summary>A sale of 94.00 paid with a Douyin coupon 30, a Meituan coupon 25, two vouchers of 10 and cash 19.</summary>
        private static string CouponSale()
        {
            // 30 + 25 + 2 × 10 + 19 = 94.00, which is BigSale's total (5 × 12.00 + 4 × 8.50). The
            // coupon steps leave the amount empty, and the voucher step gives a count of 2.
            Till.Sell(Till.BigSale,
                new Cashier(new[] { new[] { "▼" }, new[] { "团购支付" }, new[] { "抖音券", "", "DY00000000000001" }, new[] { "美团券", "", "100000000001" },
                    new[] { "10元代金券", "", "2" }, new[] { "▲" }, new[] { "常用支付" }, new[] { "现金", "19" }, new[] { "确 认" } }));
            return HostSale.LastOrderId;
        }

        /// <summary>
        /// Posts the sale's coupon code to the StoreServer at the given path and returns only the
        /// answer's "msg" field.
        /// </summary>
        private static string Douyin(string path) => (string)Till.Post("mark/api/coupon/douyin/" + path, "{\"shortUrl\":\"DY00000000000001\",\"code\":\"DY00000000000001\"}")["msg"];

        [Fact]
        public void RefundButton_RevokesTheCoupon_CountsVouchers_AndFallsBackToCash()
        {
            string order = CouponSale();
            string lines = null;
            // The voucher step leaves the amount empty and passes a count of 2, which gives 2 × 10
            // = 20. The 25 coupon cannot be refunded to where it came from, so after the message
            // it becomes a cash line. That leaves 94 − 30 − 20 − 25 = 19 still to pay.
            Cashier cashier = new Cashier(new[] { new[] { "退款", "DYLK_PAY" }, new[] { "退款", "DJQ_PAY", "", "2" }, new[] { "退款", "MEITUAN_PAY", "25" } })
                .OnReturns(r => lines = ReturnTests.PayList(r) + " | " + r.label_stillPay.Text);
            cashier.OnReturns(r => r.Close());
            ReturnTests.Refund(order, "returns", cashier);

            Assert.Equal("DYLK_PAY 30, DJQ_PAY 20, CASH 25 | 19.00", lines);
            Assert.Contains("该支付方式不支持原路退回\r\n是否使用 现金 退款", cashier.Messages);
            // revoked on the platform: the code can be used again
            Assert.Equal("验券成功", Douyin("consume"));
        }

        [Fact]
        public void Confirm_CreditsThePrepaidCard_AndReversesTheMembersBalance()
        {
            Till.Sell("{ \"mode\": \"payment1\", " + Till.Lines + " }", new Cashier(new[] { new[] { "星河预存卡", "9000000001", "123456" }, new[] { "确 认" } }));
            // The card balance is read after the sale, so the assertion checks that the return
            // puts back exactly 32.5.
            decimal spent = Till.Card();
            HostReturn card = ReturnTests.Refund(HostSale.LastOrderId, "returns", new Cashier(new[] { new[] { "退款", "PRE_CARD" }, new[] { "确 认" } }));
            // Only the confirm step is pressed: the member's stored-value line is already in the
            // refund lines, and confirming brings the balance back to 200.
            HostReturn member = ReturnTests.Refund(MemberSale(), "returns", new Cashier(new[] { new[] { "确 认" } }));

            Assert.True(card.saved);
            Assert.Equal(spent + 32.5m, Till.Card());
            Assert.True(member.saved);
            Assert.Equal(200m, Till.Balance("880000000001"));
        }

        /// <summary>Returns the member's order, paid with the cash and what the Pay window's first touch (step "*") took, through ReturnsPay:
        /// the member's line that it restored, and whether the return was saved.</summary>
        private static string MemberLineReturned(string more, string[] first, string cash)
        {
            // The caller's first step takes part of the 32.50, and the cash step pays the rest:
            // 27.5 after a coupon of 5, or 22.5 after 10 in points.
            Till.Sell("{ \"mode\": \"paymentcrm\", \"partyId\": \"13800000001\", " + more + ", " + Till.Lines + " }",
                new Cashier(new[] { first, new[] { "现金", cash }, new[] { "确 认" } }));
            string restored = null;
            // This first callback captures the refund lines before anything is pressed, so it sees
            // only the member line that the window restored by itself.
            Cashier cashier = new Cashier(new string[0][]).OnReturns(r => restored = ReturnTests.PayList(r));
            cashier.OnReturns(r => cashier.Press(r, new[] { "退款", "CASH", cash })).OnReturns(r => cashier.Press(r, new[] { "确 认" }));
            bool saved = ReturnTests.Refund(HostSale.LastOrderId, "returns", cashier).saved;
            return restored + " " + saved;
        }

        [Fact]
        public void Confirm_GivesTheMembersCouponAndPointsBack()
        {
            // The "*" step, then the second step, takes a coupon of 5. After the return, the
            // coupon shows among the member's unused coupons again.
            Assert.Equal("CRMQUAN_PAY 5 True", MemberLineReturned("\"isShare\": \"yes\"", new[] { "*", "确定" }, "27.5"));
            // the sale took QC1002, the first coupon whose threshold a 32.50 sale reaches
            Assert.Equal(new[] { "QC1001", "QC1002" }, Till.FreeCoupons());
            // The points step takes 10 and cash pays 22.5. The follow-up subtract of all 5000
            // points is expected to answer status "0".
            Assert.Equal("CRMJIFEN_PAY 10 True", MemberLineReturned("\"partyIntegral\": \"5000\"", new[] { "*", "积分", "10" }, "22.5"));
            Assert.Equal("0", (string)Till.Ask("consumer/integralsubtract", "partyId=13800000001&integralNumber=5000")["status"]);
        }

        [Fact]
        public void RefundButton_RevokesAnAlipayCouponByItsUseOrder()
        {
            // 40 from the coupon plus 54 in cash covers BigSale's 94.00.
            Till.Sell(Till.BigSale,
                new Cashier(new[] { new[] { "▼" }, new[] { "团购支付" }, new[] { "支付宝券", "", "AL000000000000000000000000000000001" }, new[] { "▲" }, new[] { "常用支付" },
                    new[] { "现金", "54" }, new[] { "确 认" } }));
            string lines = null;
            // The refund button revokes the coupon, and its whole 40 becomes a refund line.
            Cashier cashier = new Cashier(new[] { new[] { "退款", "ALIPAY_PAY" } }).OnReturns(r => lines = ReturnTests.PayList(r));
            cashier.OnReturns(r => r.Close());
            ReturnTests.Refund(HostSale.LastOrderId, "returns", cashier);

            Assert.Equal("ALIPAY_PAY 40", lines);
            // revoked: the coupon may be used again
            Assert.Equal("200", (string)Till.Post("mark/alipayTG/certificationPrepareuse", "{\"encryptedData\":\"AL000000000000000000000000000000001\"}")["code"]);
        }

        [Fact]
        public void ARevokedCoupon_IsRefused()
        {
            string order = CouponSale();
            // The coupon is cancelled on the StoreServer first, so the refund button finds it
            // unused.
            Douyin("cancel");
            Cashier cashier = new Cashier(new[] { new[] { "退款", "DYLK_PAY" } });
            string lines = null;
            // string.Join over an empty payList gives "", which is what the test expects after the
            // refusal.
            cashier.OnReturns(r => lines = string.Join(", ", r.payList.Select(p => p.payMethodTypeId))).OnReturns(r => r.Close());
            ReturnTests.Refund(order, "returns", cashier);

            Assert.Contains("券码未使用，无需撤销", cashier.Notices);
            Assert.Equal("", lines);
        }

        [Fact]
        public void ACouponAndPointsRefundedEarlier_AreNotRestoredInReturnsPayOrPay()
        {
            // The coupon line of 5 and the points line of 10 are inserted with RETURN_AMOUNT equal
            // to MAX_AMOUNT, marking them as fully returned before.
            string order = MemberSale();
            // an earlier return gave the order's coupon and points back in full
            new DataBase().update(new List<string> { "INSERT INTO PAYMENT (PAYMENT_ID, ORDER_ID, PAYMENT_METHOD_TYPE_ID, MAX_AMOUNT, RETURN_AMOUNT) VALUES ('PQ-DONE', @id, 'CRMQUAN_PAY', 5, 5)",
                "INSERT INTO PAYMENT (PAYMENT_ID, ORDER_ID, PAYMENT_METHOD_TYPE_ID, MAX_AMOUNT, RETURN_AMOUNT) VALUES ('PJ-DONE', @id, 'CRMJIFEN_PAY', 10, 10)" },
                new List<Dictionary<string, object>> { new Dictionary<string, object> { { "id", order } }, new Dictionary<string, object> { { "id", order } } });
            string inReturnsPay = null, inPay = null;
            Cashier returns = new Cashier(new string[0][]).OnReturns(r => inReturnsPay = ReturnTests.PayList(r));
            returns.OnReturns(r => r.Close());
            ReturnTests.Refund(order, "returns", returns);
            // Mode "return" opens the Pay window, so Then callbacks are used instead of OnReturns.
            // Both windows are closed without saving, so the second run sees the same order as the
            // first.
            Cashier pay = new Cashier(new string[0][]).Then(p => inPay = string.Join(", ", p.payList.Select(i => i.payMethodTypeId + " " + i.maxAmount.ToString("0.##"))));
            pay.Then(p => p.Close());
            ReturnTests.Refund(order, "return", pay);

            Assert.Equal("CRMMEMBERPAYMENTS 32.5", inReturnsPay);
            Assert.Equal("CRMMEMBERPAYMENTS 32.5", inPay);
        }

        /// <summary>
        /// xUnit calls Dispose after each test in this class. Kill is followed by WaitForExit so
        /// the server process has ended before the next test starts another one.
        /// </summary>
        public void Dispose()
        {
            server.Kill();
            server.WaitForExit();
        }

        [Fact]
        public void PayInRefundMode_RestoresTheMemberLine_AndConfirmReversesTheBalanceAndSaves()
        {
            string order = MemberSale();
            // The bundles are added after the sale but before the return, so stock comes back as
            // the components C001 and C002.
            ReturnTests.TwoBundles();
            string restored = null;
            // In refund mode, the Pay window restores the member's line in full: 32.50 paid and
            // 0.00 still to pay.
            Cashier cashier = new Cashier(new string[0][]).Then(p => restored = string.Join(", ", p.payList.Select(i => i.payMethodTypeId + " " + i.maxAmount.ToString("0.##")))
                + " | " + p.label_paid.Text + "/" + p.label_stillPay.Text);
            // Confirming reverses the stored value back to 200 and saves a single refund line for
            // the member payment.
            cashier.Then(p => cashier.Press(p, new[] { "确 认" }));
            HostReturn ret = ReturnTests.Refund(order, "return", cashier);

            Assert.Equal("CRMMEMBERPAYMENTS 32.5 | 32.50/0.00", restored);
            Assert.True(ret.saved);
            Assert.Equal(200m, Till.Balance("880000000001"));
            Assert.Equal(new[] { "CRMMEMBERPAYMENTS 32.5" }, ReturnTests.Refunds(order));
            Assert.Equal(new[] { "C001", "C002" }, ReturnTests.Received());
        }
    }
}
