/*
 * Runs coupon and takeaway-platform payments through the host's Till helper. A scripted Cashier
 * presses captions and types values on the Pay window. The constructor opens the till before each
 * test. Each test sells a sale described as JSON, then checks the cashier's messages and the saved
 * payment lines. The points test also starts a server process and kills it in a finally block.
 */
using System;
using System.Data;
using System.Linq;
using PosHost;
using Xunit;

namespace Plugin.Tests
{
    /// <summary>The Miya coupon (PaymentDll's stand-in) and the takeaway platform line, through Payment.Run as the host calls it.</summary>
    public class CouponTests
    {
        public CouponTests()
        {
            Till.Open();
        }

        [Fact]
        public void MiyaCoupon_PaysUpToItsValueAndIsSaved_AnUnknownOrUsedCodeIsRefused()
        {
            // The first code is refused as invalid and the second is accepted; entering that code
            // again is refused as already used.
            Cashier cashier = new Cashier(new[] { new[] { "券类支付" }, new[] { "米雅券", "", "MYQ0000000000009", "MYQ0000000000001" },
                new[] { "米雅券", "", "MYQ0000000000001" }, new[] { "常用支付" }, new[] { "现金", "17.5" }, new[] { "确 认" } });
            Till.Sell("{ \"mode\": \"payment1\", " + Till.Lines + " }", cashier);

            Assert.Equal(new[] { "米雅券核销失败，付款码无效", "米雅券核销失败，付款码已使用" }, cashier.Messages);
            // The coupon's 15 plus cash 17.5 covers the sale's 32.5.
            Assert.Equal(new[] { "CASH 17.5", "MIYA_COUPON_PAY 15" }, Till.Pays(HostSale.LastOrderId));
            DataRow miya = Till.Rows("SELECT M.ACTUAL_AMOUNT, M.PLATFORM_TYPE FROM MIYA_PAYMENT M JOIN PAYMENT P ON P.PAYMENT_ID = M.PAYMENT_ID WHERE P.ORDER_ID=@id", HostSale.LastOrderId).Rows[0];
            // Formatting with "0.##" turns a stored 15.00 into "15".
            Assert.Equal("15 3", Convert.ToDecimal(miya[0]).ToString("0.##") + " " + miya[1]);
        }

        [Theory]
        [InlineData("13800000001", "")]
        [InlineData("13800000002", "INTEGRAL_PAY 支付失败，会员积分不足")]
        public void PointsPay_SubtractsThePointsOnConfirm_TooFewAreRefused(string member, string refused)
        {
            // Points are checked and subtracted by this server, so it must run during the sale.
            System.Diagnostics.Process server = Till.Serve();
            try
            {
                Cashier cashier = new Cashier(new[] { new[] { "会员支付" }, new[] { "积分支付", "10" }, new[] { "常用支付" }, new[] { "现金", "22.5" }, new[] { "确 认" } });
                Till.Sell("{ \"mode\": \"paymentcrm\", \"partyId\": \"" + member + "\", \"integralConsumePercent\": \"100\", " + Till.Lines + " }", cashier);

                if (refused != "")
                {
                    Assert.Contains(refused, cashier.Messages);
                    // A refused payment saves no order.
                    Assert.Null(HostSale.LastOrderId);
                    return;
                }
                Assert.Equal(new[] { "CASH 22.5", "INTEGRAL_PAY 10" }, Till.Pays(HostSale.LastOrderId));
                // 10.00 took 1000 of the member's 5000 points
                Assert.Equal("会员积分不足", (string)Till.Ask("consumer/integralsubtract", "partyId=" + member + "&integralNumber=4001")["message"]);
            }
            finally
            {
                server.Kill();
                server.WaitForExit();
            }
        }

        [Fact]
        public void TakeawayOrder_APlatformOfAnotherStoreReplacesThePayListWithOneLine()
        {
            Cashier cashier = new Cashier(new[] { new[] { "美团外卖", "", "MT20261215002" }, new[] { "饿了么外卖" }, new[] { "确 认" } });
            // A sale with saleStatus "2" is entered, and the second platform's press leaves only
            // its own line, covering the whole 32.5.
            Till.Sell("{ \"mode\": \"paymentcrm\", \"saleStatus\": \"2\", " + Till.Lines + " }", cashier);

            Assert.Equal(new[] { "ELEME_PLATFORM 32.5" }, Till.Pays(HostSale.LastOrderId));
        }
    }
}
