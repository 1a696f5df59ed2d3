/*
 * Runs member, card, coupon, mobile and takeaway payments through Payment.Run. The constructor
 * opens the till and starts a fresh server process for each test, and Dispose kills it. Sales are
 * JSON strings; Crm builds a member sale and splices extra fields in front of Till.Lines. A
 * scripted Cashier presses captions and types values. Tests check messages or notices, the payment
 * lines from Till.Pays, and server state afterwards through Till.Balance, Ask, Post and
 * FreeCoupons. A refused payment leaves HostSale.LastOrderId null.
 */
using System;
using System.Diagnostics;
using System.Linq;
using PosCommons.Database;
using PosHost;
using Xunit;

namespace Plugin.Tests
{
    /// <summary>The Pay window's member, card, coupon, mobile and takeaway payments, through Payment.Run as the host
    /// calls it, against the StoreServer stand-in started on a free loopback port for each test.</summary>
    public class MemberPayTests : IDisposable
    {
        /// <summary>
        /// The per-test server process; Dispose kills it and waits for it to exit.
        /// </summary>
        private readonly Process server;

        public MemberPayTests()
        {
            Till.Open();
            server = Till.Serve();
        }

        public void Dispose()
        {
            server.Kill();
            server.WaitForExit();
        }

        /// <summary>A member's sale through Paymentcrm, with more of the sale panel's values.</summary>
        private static string Crm(string member, string more = null) => "{ \"mode\": \"paymentcrm\", \"partyId\": \"" + member + "\", "
            + (more == null ? "" : more + ", ") + Till.Lines + " }";

        [Fact]
        public void MemberStoredValue_IsDeductedOnConfirm()
        {
            // 20 from the stored-value card plus cash 12.5 covers 32.5.
            Cashier cashier = new Cashier(new[] { new[] { "会员支付" }, new[] { "会员储值付", "20", "880000000001" }, new[] { "常用支付" }, new[] { "现金", "12.5" }, new[] { "确 认" } });
            Till.Sell(Crm("13800000001"), cashier);

            Assert.Equal(new[] { "CASH 12.5", "CRMMEMBERPAYMENTS 20" }, Till.Pays(HostSale.LastOrderId));
            // The card held 200, as QimaiCalls_SignedWithAnotherKey_AreRefused shows, so 200 − 20
            // = 180.
            Assert.Equal(180m, Till.Balance("880000000001"));
        }

        [Fact]
        public void MemberStoredValue_TooLowIsRefusedWithTheServersMessage()
        {
            // This member's card holds 5, too little for 20.
            Cashier cashier = new Cashier(new[] { new[] { "会员支付" }, new[] { "会员储值付", "20", "880000000002" }, new[] { "常用支付" }, new[] { "现金", "12.5" }, new[] { "确 认" } });
            Till.Sell(Crm("13800000002"), cashier);

            Assert.Contains("会员余额不足", cashier.Messages);
            Assert.Null(HostSale.LastOrderId);
            // Refused on confirm, so nothing is deducted.
            Assert.Equal(5m, Till.Balance("880000000002"));
        }

        [Fact]
        public void MemberBalance_TakenByPhoneNumOnLoad_IsDeductedOnConfirm()
        {
            // The "*" entry picks a button on the dialog shown when the window loads, here the
            // phone-number button.
            Cashier cashier = new Cashier(new[] { new[] { "*", "手机号" }, new[] { "现金", "27.5" }, new[] { "确 认" } });
            Till.Sell(Crm("13800000002", "\"memberLeftMoney\": \"5\", \"partyIntegral\": \"50\""), cashier);

            // The whole balance of 5 plus cash 27.5 covers 32.5, leaving 0.
            Assert.Equal(new[] { "CASH 27.5", "CRMMEMBERPAYMENTS 5" }, Till.Pays(HostSale.LastOrderId));
            Assert.Equal(0m, Till.Balance("880000000002"));
        }

        [Fact]
        public void MemberBalance_LeftUnused_PaysNothingFromIt()
        {
            // Declining the balance on load leaves all 32.5 to cash.
            Cashier cashier = new Cashier(new[] { new[] { "*", "不使用余额" }, new[] { "现金", "32.5" }, new[] { "确 认" } });
            Till.Sell(Crm("13800000002", "\"memberLeftMoney\": \"5\""), cashier);

            Assert.Equal(new[] { "CASH 32.5" }, Till.Pays(HostSale.LastOrderId));
            Assert.Equal(5m, Till.Balance("880000000002"));
        }
    
        [Fact]
        public void MobilePay_TakesAValidCodeOncePerOrder()
        {
            // Code "999" is refused as invalid and the second code is accepted. A second mobile
            // payment in the same order is refused even though it has no code.
            Cashier cashier = new Cashier(new[] { new[] { "移动支付", "10", "999" }, new[] { "移动支付", "10", "134567890123456789" }, new[] { "移动支付", "5" },
                new[] { "现金", "22.5" }, new[] { "确 认" } });
            Till.Sell("{ \"mode\": \"payment1\", " + Till.Lines + " }", cashier);

            Assert.Equal(new[] { "移动支付失败，付款码无效", "同一笔订单只能使用一次移动支付!" }, cashier.Messages);
            Assert.Equal(new[] { "CASH 22.5", "MOBILEPAYMENTS 10" }, Till.Pays(HostSale.LastOrderId));
            // The mobile line is saved with platform type "1".
            Assert.Equal("1", Till.Rows("SELECT PLATFORM_TYPE FROM PAYMENT WHERE ORDER_ID=@id AND PAYMENT_METHOD_TYPE_ID='MOBILEPAYMENTS'", HostSale.LastOrderId).Rows[0][0]);
        }

        [Fact]
        public void PrepaidCard_AsksThePasswordAndIsDebited_UnknownAndInactiveCardsAreRefused()
        {
            // The card entries in order are unknown, inactive, wrong password, and accepted. Only
            // the last one pays.
            Cashier cashier = new Cashier(new[] { new[] { "星河预存卡", "9000000009" }, new[] { "星河预存卡", "9000000002" }, new[] { "星河预存卡", "9000000001", "000000" },
                new[] { "星河预存卡", "9000000001", "123456" }, new[] { "确 认" } });
            Till.Sell("{ \"mode\": \"payment1\", " + Till.Lines + " }", cashier);

            Assert.Equal(new[] { "该卡不存在!", "该卡未激活不能使用!", "密码错误！" }, cashier.Messages);
            Assert.Equal(new[] { "PRE_CARD 32.5" }, Till.Pays(HostSale.LastOrderId));
            // The card line is saved as received.
            Assert.Equal("PMNT_RECEIVED", Till.Rows("SELECT STATUS_ID FROM PAYMENT WHERE ORDER_ID=@id", HostSale.LastOrderId).Rows[0][0]);
            // 87.5 left after 32.5 means the card held 120.
            Assert.Equal(87.5m, Till.Card());
        }

        [Fact]
        public void MemberPayCode_IsWrittenOffOnConfirm_UnknownCodeIsRefused()
        {
            // The unknown code is refused, and the valid one pays the whole 32.5.
            Cashier cashier = new Cashier(new[] { new[] { "会员支付" }, new[] { "会员付款码", "880000000009" }, new[] { "会员付款码", "880000000001" }, new[] { "确 认" } });
            Till.Sell(Crm("13800000001"), cashier);

            Assert.Equal(new[] { "支付码无效或已过期" }, cashier.Messages);
            Assert.Equal(new[] { "CRM_PAYCODE 32.5" }, Till.Pays(HostSale.LastOrderId));
            // 200 − 32.5 = 167.5.
            Assert.Equal(167.5m, Till.Balance("880000000001"));
        }
    
        [Fact]
        public void CouponPlatforms_VerifyAndLockTheCode_UsedCodesAreRefused()
        {
            // "▼" and "▲" switch between tab rows. The already-used codes come back as notices
            // rather than messages.
            Cashier cashier = new Cashier(new[] { new[] { "▼" }, new[] { "团购支付" }, new[] { "抖音券", "", "DY00000000000002" }, new[] { "抖音券", "", "DY00000000000001" },
                new[] { "美团券", "", "100000000002" }, new[] { "美团券", "", "100000000001" }, new[] { "10元代金券", "", "2" }, new[] { "▲" }, new[] { "常用支付" },
                new[] { "现金", "50" }, new[] { "确 认" } });
            Till.Sell(Till.BigSale, cashier);

            Assert.Equal(2, cashier.Notices.Count(n => n == "券码已使用"));
            // the coupons' values, the voucher 10 x 2
            Assert.Equal(new[] { "CASH 50", "DJQ_PAY 20", "DYLK_PAY 30", "MEITUAN_PAY 25" }, Till.Pays(HostSale.LastOrderId));
            // The accepted code is now consumed on the server, which refuses it as used.
            Assert.Equal("券码已使用", (string)Till.Post("mark/api/coupon/douyin/consume", "{\"shortUrl\":\"DY00000000000001\"}")["msg"]);
        }

        [Fact]
        public void CrossIndustryCoupon_IsVerifiedAndUsed_OnlyOneCouponAnOrder()
        {
            // The first code was already used elsewhere, and the message gives that store and
            // time. The second pays 15, and a third coupon is refused because an order takes only
            // one.
            Cashier cashier = new Cashier(new[] { new[] { "券类支付" }, new[] { "券码核销", "", "YY0000000000000000002" }, new[] { "券码核销", "", "YY0000000000000000001" },
                new[] { "券码核销", "", "100000000001" }, new[] { "常用支付" }, new[] { "现金", "50" }, new[] { "确 认" } });
            Till.Sell("{ \"mode\": \"payment1\", " + Till.Lines + " }", cashier);

            Assert.Equal(new[] { "该券已在S002于2024-01-01 10:00:00，已核销", "单笔订单仅能使用一张优惠券！" }, cashier.Messages);
            Assert.Equal(new[] { "CASH 50", "CRMQUAN_PAY_YY 15" }, Till.Pays(HostSale.LastOrderId));
            // The server records the used code against store S001.
            Assert.Equal("S001", (string)Till.Post("coupontoziyan/verifyCoupon", "{\"couponCode\":\"YY0000000000000000001\"}")["result"]["store"]);
        }
    
        [Fact]
        public void Takeaway_PaysTheWholeOrderOnceWithItsOrderNumber()
        {
            // An empty order number is refused, the numbered entry pays, and a further press is
            // refused because a takeaway payment is used only once.
            Cashier cashier = new Cashier(new[] { new[] { "外卖支付" }, new[] { "美团外卖", "", "" }, new[] { "美团外卖", "", "MT20261215001" }, new[] { "美团外卖" }, new[] { "确 认" } });
            Till.Sell("{ \"mode\": \"payment1\", " + Till.Lines + " }", cashier);

            Assert.Equal(new[] { "请输入外卖单号!", "外卖支付只能使用一次!" }, cashier.Messages);
            Assert.Equal(new[] { "MEITUAN_PLATFORM 32.5" }, Till.Pays(HostSale.LastOrderId));
            // The takeaway order number is saved as the order's EXTERNAL_ID.
            Assert.Equal("MT20261215001", Till.Rows("SELECT EXTERNAL_ID FROM ORDER_HEADER WHERE ORDER_ID=@id", HostSale.LastOrderId).Rows[0][0]);
        }
    
        [Theory]
        [InlineData(2, "19", "CRMQUAN_PAY 5", "QC1001")] // 24.00: 满50减10 is not offered, the first is the 9折券
        [InlineData(5, "50", "CRMQUAN_PAY 10", "QC1002")] // 60.00: 满50减10 is offered first
        public void MemberCoupons_AreOfferedOnLoadUpToTheSale_TheChosenOneIsConsumedOnConfirm(int teas, string cash, string coupon, string left)
        {
            // "确定" accepts the coupon offered on load. With 2 teas at 12.00 the sale is 24, and
            // with 5 it is 60.
            Cashier cashier = new Cashier(new[] { new[] { "*", "确定" }, new[] { "现金", cash }, new[] { "确 认" } });
            Till.Sell("{ \"mode\": \"paymentcrm\", \"partyId\": \"13800000001\", \"isShare\": \"yes\", \"items\": [ { \"productId\": \"P001\", "
                + "\"productName\": \"招牌奶茶\", \"saleNum\": " + teas + ", \"unitPrice\": 12.00 } ] }", cashier);

            Assert.Equal(new[] { "CASH " + cash, coupon }, Till.Pays(HostSale.LastOrderId));
            // Only the coupon that was not chosen stays free on the server.
            Assert.Equal(new[] { left }, Till.FreeCoupons());
        }

        [Fact]
        public void MemberCouponCode_GoesThroughTheScanDialog_AUsedCodeIsRefused()
        {
            // "取消" declines the coupon offered on load, so the coupon comes from the scan dialog.
            // QC1003 is refused and QC1002 is accepted.
            Cashier cashier = new Cashier(new[] { new[] { "*", "取消" }, new[] { "会员电子券", "", "QC1003" }, new[] { "会员电子券", "", "QC1002" }, new[] { "现金", "30" }, new[] { "确 认" } });
            Till.Sell(Crm("13800000001", "\"isShare\": \"yes\""), cashier);

            Assert.Equal(new[] { "券码无效或已使用!" }, cashier.Messages);
            Assert.Equal(new[] { "CASH 30", "CRMQUAN_PAY 5" }, Till.Pays(HostSale.LastOrderId));
            Assert.Equal(new[] { "QC1001" }, Till.FreeCoupons());
        }

        [Theory]
        [InlineData(new[] { "*", "积分" }, "10", "4000")] // 积分 prefills the exchange tier's 10 and it is accepted as it stands
        [InlineData(new[] { "*", "积分", "5.5" }, "5.5", "4450")] // a typed amount with cents takes a hundred points a yuan
        public void Points_PayThePrefilledOrTypedAmountAndAreSubtractedInFullOnConfirm(string[] points, string paid, string left)
        {
            // The points entry either keeps the prefilled amount or types one, and cash 30 pays
            // the rest.
            Cashier cashier = new Cashier(new[] { points, new[] { "现金", "30" }, new[] { "确 认" } });
            Till.Sell(Crm("13800000001", "\"partyIntegral\": \"5000\""), cashier);

            Assert.Equal(new[] { "CASH 30", "CRMJIFEN_PAY " + paid }, Till.Pays(HostSale.LastOrderId));
            // Subtracting one more than the expected balance fails, and subtracting exactly that
            // balance succeeds with status "0". For example, 5.5 yuan × 100 = 550 points, and 5000
            // − 550 = 4450.
            Assert.Equal("会员积分不足", (string)Till.Ask("consumer/integralsubtract", "partyId=13800000001&integralNumber=" + (int.Parse(left) + 1))["message"]);
            Assert.Equal("0", (string)Till.Ask("consumer/integralsubtract", "partyId=13800000001&integralNumber=" + left)["status"]);
        }

        [Fact]
        public void Points_TooFewAreRefusedOnConfirm()
        {
            // The sale claims 5000 points, but the server holds too few for this member, so
            // confirming is refused and no order is saved.
            Cashier cashier = new Cashier(new[] { new[] { "*", "积分", "10" }, new[] { "现金", "30" }, new[] { "确 认" } });
            Till.Sell(Crm("13800000002", "\"partyIntegral\": \"5000\""), cashier);

            Assert.Contains("会员积分不足", cashier.Messages);
            Assert.Null(HostSale.LastOrderId);
        }
    
        [Fact]
        public void MemberCrossIndustryCoupon_IsVerifiedAndUsedThroughTheScanDialog()
        {
            // The used code is refused, and the second pays 15 next to cash 20.
            Cashier cashier = new Cashier(new[] { new[] { "会员支付" }, new[] { "异业券", "", "YY0000000000000000002" }, new[] { "异业券", "", "YY0000000000000000001" },
                new[] { "常用支付" }, new[] { "现金", "20" }, new[] { "确 认" } });
            Till.Sell(Crm("13800000001"), cashier);

            Assert.Equal(new[] { "异业券不可用，已核销" }, cashier.Messages);
            Assert.Equal(new[] { "CASH 20", "CRMQUAN_PAY_YY 15" }, Till.Pays(HostSale.LastOrderId));
            // The server now refuses the accepted code as used.
            Assert.Equal("券码已使用", (string)Till.Post("coupontoziyan/useCoupon", "{\"cardCode\":\"YY0000000000000000001\",\"fee\":\"1\"}")["msg"]);
        }

        [Fact]
        public void AlipayVoucher_IsPreparedAndUsed_AnUnknownCodeIsRefused()
        {
            // The sale here is 5 teas at 12.00, 60 in all. The unknown voucher code is refused as
            // a notice, and the valid one pays 40.
            Cashier cashier = new Cashier(new[] { new[] { "▼" }, new[] { "团购支付" }, new[] { "支付宝券", "", "AL000000000000000000000000000000009" },
                new[] { "支付宝券", "", "AL000000000000000000000000000000001" }, new[] { "▲" }, new[] { "常用支付" }, new[] { "现金", "30" }, new[] { "确 认" } });
            Till.Sell("{ \"mode\": \"payment1\", \"items\": [ { \"productId\": \"P001\", \"productName\": \"招牌奶茶\", \"saleNum\": 5, \"unitPrice\": 12.00 } ] }", cashier);

            Assert.Contains("券码不存在或已使用", cashier.Notices);
            Assert.Equal(new[] { "ALIPAY_PAY 40", "CASH 30" }, Till.Pays(HostSale.LastOrderId));
        }

        [Fact]
        public void QimaiCalls_SignedWithAnotherKey_AreRefused()
        {
            // Both the value and REGEXP_STR of the signing key are changed, so calls are signed
            // with a key the server does not accept.
            new DataBase().update("UPDATE SYSTEM_PARAM SET PARAM_VALUE = 'other-key', REGEXP_STR = 'other-key' WHERE PARAM_NAME = 'QM_OPEN_KEY'");
            Cashier cashier = new Cashier(new[] { new[] { "会员支付" }, new[] { "会员储值付", "20", "880000000001" }, new[] { "常用支付" }, new[] { "现金", "12.5" }, new[] { "确 认" } });
            Till.Sell(Crm("13800000001"), cashier);

            Assert.Contains("签名校验失败", cashier.Messages);
            Assert.Null(HostSale.LastOrderId);
            // The refused payment leaves the card at its full 200.
            Assert.Equal(200m, Till.Balance("880000000001"));
        }
    }
}
