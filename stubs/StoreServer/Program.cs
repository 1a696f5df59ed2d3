// Stand-in for the store's back-end services that the POS payment plug-in (src/Payment, namespace
// payment) calls through PosCommons.NetWork.RestClient: the member CRM (usable coupons,
// cross-industry coupons, ticket draw), the Qimai open API (balance, coupons, points; HMAC-SHA1
// token), the coupon platforms (Douyin, Meituan, Alipay group-buy vouchers and trade pay), the
// prepaid card service, member pay codes, the points service, the member value card, the camera
// capture service and the customer evaluator pad. The providers are not rebuilt: every answer comes
// from its own seed data (seed.json beside it), whose state it keeps while it runs, and it refuses
// what that data refuses. Start: dotnet StoreServer.dll 127.0.0.1:18080 [127.0.0.1:10791]
using System.Collections.Specialized;
using System.Globalization;
using System.Net;
using System.Security.Cryptography;
using System.Text;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;

namespace StoreServer
{
    /// <summary>One movement on an account: a debit (positive amount) or a credit back (negative).</summary>
    class Entry
    {
        public string Kind, Key, Who;
        public decimal Amount;
        public List<string> Codes;
        public bool Reversed;
    }

    static class Program
    {
        static JObject seed;
        static readonly List<Entry> ledger = new List<Entry>();
        static readonly CultureInfo Inv = CultureInfo.InvariantCulture;
        static int serial;

        static int Main(string[] args)
        {
            string[] addresses = args.Length > 0 ? args : new[] { "127.0.0.1:18080" };
            // The seed is read once here and kept only in memory, and no line of this file writes
            // it back. Every coupon use, balance, points total, prize stock and ledger entry
            // changed while the server runs is therefore lost when it stops. A restart brings
            // every account back to what seed.json holds, which a real store back-end that keeps
            // its records would not do.
            seed = JObject.Parse(File.ReadAllText(Path.Combine(AppContext.BaseDirectory, "seed.json")));
            var listener = new HttpListener();
            foreach (string address in addresses)
            {
                string host = address.Split(':')[0];
                if (host != "localhost" && !(IPAddress.TryParse(host, out IPAddress ip) && IPAddress.IsLoopback(ip)))
                {
                    Console.Error.WriteLine("StoreServer listens on loopback only, not " + address);
                    return 1;
                }
                listener.Prefixes.Add("http://" + address + "/");
            }
            listener.Start();
            Console.WriteLine("StoreServer listening on " + string.Join(", ", addresses));
            while (true)
            {
                HttpListenerContext ctx = listener.GetContext();
                string body = new StreamReader(ctx.Request.InputStream, Encoding.UTF8).ReadToEnd();
                string path = ctx.Request.Url.AbsolutePath.Trim('/'), answer;
                try { answer = Handle(path, ctx.Request.QueryString, body); }
                catch (Exception ex) { answer = J(new { code = "500", status = "1", msg = "请求有误:" + ex.Message }); }
                Console.WriteLine(path + " " + body + " -> " + (answer ?? "404"));
                byte[] bytes = Encoding.UTF8.GetBytes(answer ?? "no such route: " + path);
                ctx.Response.StatusCode = answer == null ? 404 : 200;
                ctx.Response.ContentType = "application/json;charset=UTF-8";
                ctx.Response.OutputStream.Write(bytes, 0, bytes.Length);
                ctx.Response.Close();
            }
        }

        /// <summary>The routes the plug-in calls, by path below the base addresses of seed-system-param.sql.</summary>
        static string Handle(string path, NameValueCollection query, string body)
        {
            switch (path)
            {
                case "mark/api/coupon/douyin/consume": return DouyinConsume(Obj(body));
                case "mark/api/coupon/douyin/cancel": return DouyinCancel(Obj(body));
                case "mark/tuangou/coupon/couponPrepare": return Meituan(Obj(body), false);
                case "mark/tuangou/coupon/couponConsume": return Meituan(Obj(body), true);
                case "mark/alipayTG/certificationPrepareuses":
                case "mark/alipayTG/certificationPrepareuse": return AlipayPrepare(Obj(body));
                case "mark/alipayTG/certificationUses": return AlipayUse(Obj(body));
                case "mark/alipayTG/certificationRefund": return AlipayRefund(Obj(body));
                case "mark/alipay/alipayTradePay": return AlipayTradePay(Obj(body));
                case "mark/alipay/alipayMerchantOrderIotUpload":
                    return ledger.Any(e => e.Kind == "alipay" && e.Key == (string)Obj(body)["trade_no"])
                        ? J(new { code = "200", msg = "上报成功" }) : J(new { code = "404", msg = "交易不存在" });
                case "coupontoziyan/usableCouponList": return UsableCoupons(Obj(body));
                case "coupontoziyan/verifyCoupon": return YyVerify(Obj(body));
                case "coupontoziyan/useCoupon": return YyUse(Obj(body));
                case "eis/v1/api/coupon/code/consume": return CrmSignature(query) ?? YyUse(Obj(body));
                case "sweepstakesApi/sweepstakes": return Sweepstakes(Obj(body));
                case "consumer/integralsubtract": return Integral(Form(body), true);
                case "consumer/integraladd": return Integral(Form(body), false);
                case "payment/isPaymentCodeValid": return PayCodeQuery(Form(body));
                case "svvs/dalmedexApi/writeOffByEleCodeForDalmeDex": return PayCodeWriteOff(Form(body));
                case "member/updateCard": return ValueCard(Form(body));
                case "card/queryCardStatus": return CardQuery(Obj(body));
                case "card/changeCardValue": return CardChange(Obj(body));
                case "capture": return Capture(Form(body));
                case "inf/ES": return Evaluator();
                case "qimai/open":
                case "qimai/reducePoints":
                case "qimai/reversePoints": return Qimai(path, Obj(body));
            }
            return null;
        }

        #region Douyin, Meituan and Alipay coupon platforms (base MTCOUPON_URL)
        static string DouyinConsume(JObject r)
        {
            JObject c = PlatformCoupon("douyin", (string)r["shortUrl"]);
            if (c == null) return J(new { code = "1", msg = "券码不存在" });
            if ((bool)c["used"]) return J(new { code = "1", msg = "券码已使用" });
            c["used"] = true;
            return J(new { code = "0", msg = "验券成功", data = new { code = (string)c["code"], name = (string)c["title"],
                listMarketAmount = Cents(c["value"]), originalAmount = Cents(c["value"]), payAmount = Cents(c["price"]) } });
        }

        static string DouyinCancel(JObject r)
        {
            JObject c = PlatformCoupon("douyin", (string)r["code"]);
            if (c == null) return J(new { code = "1", msg = "券码不存在" });
            if (!(bool)c["used"]) return J(new { code = "1", msg = "券码未使用，无需撤销" });
            c["used"] = false;
            return J(new { code = "0", msg = "撤销核销成功" });
        }

        /// <summary>couponPrepare checks a Meituan code; couponConsume also uses it up.</summary>
        static string Meituan(JObject r, bool consume)
        {
            JObject c = PlatformCoupon("meituan", (string)r["couponCode"]);
            if (c == null) return J(new { code = "2", status = "1", msg = "券码不存在", remark = "券码不存在" });
            if ((bool)c["used"]) return J(new { code = "1", status = "1", msg = "券码已使用", remark = "券码已使用" });
            if (consume) c["used"] = true;
            return J(new { code = "0", status = "0", msg = consume ? "核销成功" : "券码可用", remark = "", couponCode = (string)c["code"],
                dealTitle = (string)c["title"], dealValue = Money(Dec(c["value"])), dealPrice = Money(Dec(c["price"])) });
        }

        static string AlipayPrepare(JObject r)
        {
            JObject c = PlatformCoupon("alipay", (string)r["encryptedData"]);
            if (c == null || (bool)c["used"]) return J(new { code = "500", data = new { subMsg = "ALIPAY:CERTIFICATE_INVALID:券码不存在或已使用" } });
            return J(new { code = "200", data = new { orderId = NextId("AO"), userId = "2088" + c["code"].ToString().Substring(2, 12), code = (string)c["code"],
                certificatePrepareInfoList = new[] { new { encryptedCode = (string)c["code"], certificateId = "CT" + c["code"],
                    amountInfo = new { originalPrice = Money(Dec(c["value"])), salePrice = Money(Dec(c["price"])) }, skuInfo = new { title = (string)c["title"] } } } } });
        }

        static string AlipayUse(JObject r)
        {
            var results = new List<object>();
            foreach (JToken info in r["useModel"]["certificateUseInfoList"])
            {
                JObject c = PlatformCoupon("alipay", (string)info["encryptedCode"]);
                if (c == null || (bool)c["used"]) { results.Add(new { result = "FAIL", useOrderNo = "", msg = "券码不存在或已使用" }); continue; }
                c["used"] = true;
                c["useOrderNo"] = NextId("UO");
                results.Add(new { result = "SUCCESS", useOrderNo = (string)c["useOrderNo"], msg = "核销成功" });
            }
            if (results.Count == 0) return J(new { code = "300", data = "核销券码为空" });
            return J(new { code = "200", data = new { certificateUseResultList = results } });
        }

        static string AlipayRefund(JObject r)
        {
            var results = new List<object>();
            foreach (JToken no in r["refundModel"]["useOrderNoList"])
            {
                JObject c = seed["platformCoupons"].Children<JObject>().FirstOrDefault(x => (bool)x["used"] && (string)x["useOrderNo"] == (string)no);
                if (c == null) { results.Add(new { result = "FAIL", msg = "核销记录不存在或已撤销" }); continue; }
                c["used"] = false;
                c.Remove("useOrderNo");
                results.Add(new { result = "SUCCESS", msg = "撤销成功" });
            }
            return J(new { code = "200", data = new { certificateReverseResultList = results } });
        }

        static string AlipayTradePay(JObject r)
        {
            string outTradeNo = (string)r["out_trade_no"];
            decimal total = Dec(r["total_amount"]);
            if (!seed["alipayAuthCodes"].Any(a => (string)a == (string)r["auth_code"])) return J(new { code = "400", msg = "付款码无效" });
            if (ledger.Any(e => e.Kind == "alipay" && e.Key == outTradeNo)) return J(new { code = "400", msg = "订单已支付" });
            if (total <= 0) return J(new { code = "400", msg = "金额有误" });
            Book("alipay", outTradeNo, (string)r["auth_code"], total);
            return J(new { code = "200", msg = "支付成功", data = new { out_trade_no = outTradeNo, total_amount = Money(total) } });
        }
        #endregion

        #region Member CRM (base ZTCRMPAY_URL, CRMPAY_URL)
        static string UsableCoupons(JObject r)
        {
            JObject m = Member((string)r["phone"]);
            if (m == null) return J(new { code = "404", msg = "会员不存在", result = new object[0] });
            decimal order = r["productData"].Sum(p => Dec(p["actualAmount"]));
            return J(new { code = "200", msg = "成功", result = FreeCoupons(m, order).Select(c => new { couponCode = (string)c["id"], couponName = (string)c["title"],
                couponInterests = Money(CouponValue(c)), couponFlAmount = Money(Dec(c["billingAmount"])), type = (int)c["type"], validTimeEnd = (string)c["endAt"], available = 1 }) });
        }

        static string YyVerify(JObject r)
        {
            JObject c = Find("yyCoupons", "code", (string)r["couponCode"]);
            if (c == null) return J(new { code = "404", msg = "券码不存在", result = (object)null });
            if ((bool)c["used"]) return J(new { code = "200", msg = "券码已使用", result = new { store = (string)c["store"], time = (string)c["time"], status = "已核销" } });
            return J(new { code = "200", msg = "成功", result = new { couponInterests = Money(Dec(c["value"])), couponFlAmount = (string)c["flAmount"] } });
        }

        static string YyUse(JObject r)
        {
            JObject c = Find("yyCoupons", "code", (string)r["cardCode"]);
            if (c == null) return J(new { status = "1", msg = "券码不存在" });
            if ((bool)c["used"]) return J(new { status = "1", msg = "券码已使用" });
            if (Dec(r["fee"]) > Dec(c["value"])) return J(new { status = "1", msg = "核销金额超过券面额" });
            c["used"] = true;
            c["store"] = (string)r["storeId"];
            c["time"] = DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss");
            return J(new { status = "0", httpcode = "200", httpmsg = "核销成功", stageType = "1" });
        }

        /// <summary>CRMPAY_URL's query signature: SHA-1 of appId, secret and timestamp joined in ordinal order.</summary>
        static string CrmSignature(NameValueCollection query)
        {
            string appId = (string)seed["crmPay"]["appId"];
            string[] parts = new[] { appId, (string)seed["crmPay"]["appSecret"], query["timestamp"] ?? "" }.OrderBy(s => s, StringComparer.Ordinal).ToArray();
            string expected = Convert.ToHexString(SHA1.HashData(Encoding.UTF8.GetBytes(string.Concat(parts)))).ToLowerInvariant();
            return query["appId"] == appId && query["signature"] == expected ? null : J(new { status = "1", msg = "签名错误" });
        }

        static string Sweepstakes(JObject r)
        {
            string orderNo = (string)r["orderNo"];
            if (ledger.Any(e => e.Kind == "draw" && e.Key == orderNo)) return J(new { code = "400", msg = "该订单已抽奖" });
            JObject award = seed["sweepstakes"].Children<JObject>().FirstOrDefault(a => (int)a["stock"] > 0);
            if (award == null) return J(new { code = "404", msg = "奖品已抽完" });
            award["stock"] = (int)award["stock"] - 1;
            Book("draw", orderNo, (string)r["storeId"], 0);
            return J(new { code = "200", msg = "中奖", result = new { awardsName = (string)award["awardsName"], exchangeDeadline = (string)award["exchangeDeadline"] } });
        }
        #endregion

        #region Points (RESTFUL_URL), pay codes (CRM_PAYCODE_*), member value card (VIP_MEMBER_URL)
        static string Integral(Dictionary<string, string> f, bool subtract)
        {
            JObject m = Member(f.GetValueOrDefault("partyId"));
            decimal n = Dec(f.GetValueOrDefault("integralNumber"));
            if (m == null) return J(new { status = "1", message = "会员不存在" });
            if (n <= 0) return J(new { status = "1", message = "积分数量有误" });
            string who = (string)m["partyId"];
            if (subtract && Dec(m["points"]) < n) return J(new { status = "1", message = "会员积分不足" });
            if (!subtract && n > Net("points", who)) return J(new { status = "1", message = "退回积分超过已扣积分" });
            m["points"] = Dec(m["points"]) - (subtract ? n : -n);
            Book("points", f.GetValueOrDefault("orderId"), who, subtract ? n : -n);
            return J(new { status = "0", message = "成功" });
        }

        static string PayCodeQuery(Dictionary<string, string> f)
        {
            JObject m = Member((string)seed["payCodes"][f.GetValueOrDefault("paymentCode") ?? ""]);
            if (m == null) return J(new { code = "404", msg = "支付码无效或已过期" });
            return J(new { code = "200", msg = "成功", result = new { memberCard = (string)m["partyId"], totalAmount = Money(Dec(m["balance"])) } });
        }

        /// <summary>The sign is the upper-case MD5 of the other fields sorted by name, as StringUtil.Sign makes it.</summary>
        static string PayCodeWriteOff(Dictionary<string, string> f)
        {
            string text = string.Join("&", f.Where(p => p.Key != "sign").OrderBy(p => p.Key, StringComparer.Ordinal).Select(p => p.Key + "=" + p.Value));
            if (Convert.ToHexString(MD5.HashData(Encoding.UTF8.GetBytes(text))) != f.GetValueOrDefault("sign")) return J(new { code = "401", msg = "签名错误" });
            JObject m = Member(f.GetValueOrDefault("memberCard"));
            decimal amount = Dec(f.GetValueOrDefault("payMent"));
            if (m == null) return J(new { code = "404", msg = "会员卡不存在" });
            if (amount <= 0 || amount > Dec(m["balance"])) return J(new { code = "500", msg = "会员余额不足" });
            m["balance"] = Dec(m["balance"]) - amount;
            string tradeId = NextId("PC");
            Book("balance", tradeId, (string)m["partyId"], amount);
            return J(new { code = "200", msg = "核销成功", result = new { tradeId } });
        }

        /// <summary>cType S pays cashAmount from the member's balance; R gives back at most what was paid.</summary>
        static string ValueCard(Dictionary<string, string> f)
        {
            JObject m = Member(f.GetValueOrDefault("memberId"));
            if (m == null) return J(new { status = 1, data = "会员不存在" });
            string cash = f.GetValueOrDefault("cashAmount");
            decimal amount = cash == null || cash == "null" ? 0 : Dec(cash);
            string who = (string)m["partyId"], type = f.GetValueOrDefault("cType");
            if (amount < 0 || (type != "S" && type != "R")) return J(new { status = 1, data = "参数有误" });
            if (type == "S" && amount > Dec(m["balance"])) return J(new { status = 1, data = "会员余额不足" });
            if (type == "R" && amount > Net("vip", who)) return J(new { status = 1, data = "退款金额超过已消费金额" });
            decimal debit = type == "S" ? amount : -amount;
            m["balance"] = Dec(m["balance"]) - debit;
            Book("vip", f.GetValueOrDefault("orderId"), who, debit);
            return J(new { status = 0, data = type == "S" ? "消费成功" : "退款成功" });
        }
        #endregion

        #region Prepaid cards (pos.ini [Card] url), capture (STORE_CAPTURE), evaluator pad (pos.ini [Evaluator])
        static string CardQuery(JObject r)
        {
            JObject c = Find("cards", "cardId", (string)r["cardId"]);
            var data = c == null ? new object[0] : new object[] { new { cashAmount = Money(Dec(c["cashAmount"])), rebateAmount = Money(Dec(c["rebateAmount"])),
                currency = (string)c["currency"], password = (string)c["password"], attrName3 = (string)c["attrName3"], statusId = (string)c["statusId"] } };
            return J(new { data });
        }

        /// <summary>Type S debits (cash first, then rebate), type R credits back at most the card's net debits.
        /// All lines of a request pass or none does; a line already booked (same order, number, type, card, amount) is skipped.</summary>
        static string CardChange(JObject r)
        {
            var plan = new List<(JObject card, string key, decimal debit)>();
            var pending = new Dictionary<string, decimal>();
            foreach (JToken d in r["dtl"])
            {
                string cardId = (string)d["cardId"], type = (string)d["type"];
                string key = d["orderId"] + "|" + d["preNumber"] + "|" + type + "|" + cardId + "|" + d["amount"];
                if (ledger.Any(e => e.Kind == "card" && e.Key == key)) continue;
                JObject c = Find("cards", "cardId", cardId);
                decimal amount = Dec(d["amount"]), before = pending.GetValueOrDefault(cardId);
                // a member pay code (CyneNo for CRM_PAYCODE) pays from the member's balance
                JObject payer = c == null && (string)d["prePaid"] == "CRM_PAYCODE" ? Member((string)seed["payCodes"][cardId ?? ""]) : null;
                if (payer != null && type == "S")
                {
                    if (amount <= 0 || amount > Dec(payer["balance"])) return J(new { flag = "F", msg = "会员余额不足" });
                    payer["balance"] = Dec(payer["balance"]) - amount;
                    Book("balance", key, (string)payer["partyId"], amount);
                    continue;
                }
                if (c == null) return J(new { flag = "F", msg = "卡号不存在:" + cardId });
                if ((string)c["statusId"] != "Y") return J(new { flag = "F", msg = "卡未激活:" + cardId });
                if (amount <= 0 || (type != "S" && type != "R")) return J(new { flag = "F", msg = "参数有误" });
                if (type == "S" && Dec(c["cashAmount"]) + Dec(c["rebateAmount"]) - before < amount) return J(new { flag = "F", msg = "卡余额不足:" + cardId });
                if (type == "R" && Net("card", cardId) + before < amount) return J(new { flag = "F", msg = "退款金额超过已扣金额:" + cardId });
                pending[cardId] = before + (type == "S" ? amount : -amount);
                plan.Add((c, key, type == "S" ? amount : -amount));
            }
            foreach (var (c, key, debit) in plan)
            {
                decimal fromCash = debit < 0 ? debit : Math.Min(debit, Dec(c["cashAmount"]));
                c["cashAmount"] = Dec(c["cashAmount"]) - fromCash;
                c["rebateAmount"] = Dec(c["rebateAmount"]) - (debit - fromCash);
                Book("card", key, (string)c["cardId"], debit);
            }
            return J(new { flag = "S", msg = "成功" });
        }

        static string Capture(Dictionary<string, string> f)
        {
            if (new[] { "storeId", "orderId", "deviceSerial", "orderType" }.Any(k => string.IsNullOrEmpty(f.GetValueOrDefault(k))))
                return J(new { code = "400", msg = "参数不全" });
            Book("capture", f["orderId"], f["deviceSerial"], 0);
            return J(new { code = "200", msg = "抓拍成功" });
        }

        /// <summary>The customer's next rating from the seed's queue, or a time-out when none is left.</summary>
        static string Evaluator()
        {
            var queue = (JArray)seed["evaluations"];
            if (queue.Count == 0) return J(new { rst = "TIMEOUT", code = "1", data = "" });
            string rating = (string)queue[0];
            queue.RemoveAt(0);
            return J(new { rst = "OK", code = "0", data = rating });
        }
        #endregion

        #region Qimai open API (QM_*_URL, QM_POINTS_URL)
        /// <summary>Checks the Token (HMAC-SHA1 of GrantCode, Nonce, OpenId, Timestamp under the shared key,
        /// upper-case hex, URL-encoded), then runs the Action, or reducePoints / reversePoints by path.</summary>
        static string Qimai(string path, JObject r)
        {
            JToken q = seed["qimai"];
            string text = "GrantCode=" + r["GrantCode"] + "&Nonce=" + r["Nonce"] + "&OpenId=" + r["OpenId"] + "&Timestamp=" + r["Timestamp"];
            string token = Convert.ToHexString(HMACSHA1.HashData(Encoding.UTF8.GetBytes((string)q["openKey"]), Encoding.UTF8.GetBytes(text)));
            if ((string)r["OpenId"] != (string)q["openId"] || (string)r["GrantCode"] != (string)q["grantCode"] || Uri.UnescapeDataString((string)r["Token"] ?? "") != token)
                return J(new { status = false, code = 401, message = "签名校验失败" });
            JObject p = (JObject)(r["Params"] ?? r["params"]);
            string action = path == "qimai/open" ? (string)r["Action"] : path.Substring("qimai/".Length);
            string bizId = (string)p["bizId"];
            JObject m = Member((string)(p["customerId"] ?? p["user_id"]));
            switch (action)
            {
                case "FilterAvailableCoupons":
                    if (m == null) return QmFail("会员不存在");
                    // the order's amount: its lines (trade_marks) less the order promotion's discount (discount_price)
                    decimal price = p["trade_marks"].Sum(t => Dec(t["price"]) * Dec(t["num"])) - Dec(p["discount_price"]);
                    return QmOk(FreeCoupons(m, price).Select(c => new { id = (string)c["id"], endAt = (string)c["endAt"],
                        coupon = new { title = (string)c["title"], amount = Money(Dec(c["amount"])), coupon_type = (int)c["type"], status = 1 },
                        couponTemplate = new { discountAmount = Money(Dec(c["discountAmount"])), otherInfos = new { billingAmount = Money(Dec(c["billingAmount"])) } } }));
                case "BalanceDeduction":
                case "reducePoints":
                    {
                        string kind = action == "reducePoints" ? "qmpoints" : "qmbalance", field = kind == "qmpoints" ? "points" : "balance";
                        decimal amount = Dec(p[kind == "qmpoints" ? "balance" : "amount"]);
                        if (m == null) return QmFail("会员不存在");
                        if (ledger.Any(e => e.Kind == kind && e.Key == bizId)) return QmFail("业务单号重复");
                        if (amount <= 0) return QmFail("金额有误");
                        if (Dec(m[field]) < amount) return QmFail(kind == "qmpoints" ? "会员积分不足" : "会员余额不足");
                        m[field] = Dec(m[field]) - amount;
                        Book(kind, bizId, (string)m["partyId"], amount);
                        return QmOk(new { bizId, balance = Money(Dec(m[field])) });
                    }
                case "CouponVerification":
                    {
                        if (m == null) return QmFail("会员不存在");
                        if (ledger.Any(e => e.Kind == "qmcoupon" && e.Key == bizId)) return QmFail("业务单号重复");
                        var codes = p["couponsCardList"].Select(t => (string)t).ToList();
                        decimal amount = Dec(p["amount"]) / 100;
                        var coupons = codes.Select(code => FreeCoupons(m).FirstOrDefault(c => (string)c["id"] == code)).ToList();
                        if (codes.Count == 0 || coupons.Contains(null)) return QmFail("优惠券不存在或已使用");
                        if (amount > coupons.Sum(CouponValue)) return QmFail("核销金额超过券面额");
                        coupons.ForEach(c => c["used"] = true);
                        Book("qmcoupon", bizId, (string)m["partyId"], amount).Codes = codes;
                        return QmOk(new { bizId });
                    }
                case "BalanceReversal":
                case "reversePoints":
                case "CouponRedemption":
                    {
                        string kind = action == "reversePoints" ? "qmpoints" : action == "BalanceReversal" ? "qmbalance" : "qmcoupon";
                        Entry e = ledger.FirstOrDefault(x => x.Kind == kind && x.Key == bizId && !x.Reversed);
                        if (e == null) return QmFail("无可冲正的记录:" + bizId);
                        JObject owner = Member(e.Who);
                        if (kind == "qmcoupon") owner["coupons"].Where(c => e.Codes.Contains((string)c["id"])).ToList().ForEach(c => c["used"] = false);
                        else owner[kind == "qmpoints" ? "points" : "balance"] = Dec(owner[kind == "qmpoints" ? "points" : "balance"]) + e.Amount;
                        e.Reversed = true;
                        return QmOk(new { bizId });
                    }
            }
            return J(new { status = false, code = 404, message = "未知接口:" + action });
        }

        static string QmOk(object data) => J(new { status = true, code = 0, msg = "请求成功", data });
        static string QmFail(string why) => J(new { status = true, code = 1, msg = why, message = why });
        #endregion

        #region Helpers
        static JObject Obj(string body) => JObject.Parse(body);

        static Dictionary<string, string> Form(string body) => body.Split('&', StringSplitOptions.RemoveEmptyEntries)
            .Select(p => p.Split('=', 2)).GroupBy(p => p[0]).ToDictionary(g => g.Key, g => g.Last().Length > 1 ? WebUtility.UrlDecode(g.Last()[1]) : "");

        static string J(object o) => JsonConvert.SerializeObject(o);
        static decimal Dec(object v) => decimal.Parse(v?.ToString() ?? "", NumberStyles.Float, Inv);
        static string Money(decimal d) => d.ToString("0.00", Inv);
        static string Cents(JToken yuan) => ((long)(Dec(yuan) * 100)).ToString(Inv);
        static string NextId(string prefix) => prefix + DateTime.Now.ToString("yyyyMMddHHmmss") + (++serial).ToString("D4");

        static JObject Find(string list, string field, string value) =>
            seed[list].Children<JObject>().FirstOrDefault(o => (string)o[field] == value);

        static JObject PlatformCoupon(string platform, string code) =>
            seed["platformCoupons"].Children<JObject>().FirstOrDefault(c => (string)c["platform"] == platform && (string)c["code"] == code);

        /// <summary>A member by partyId (phone), Qimai customerId or member card.</summary>
        static JObject Member(string key) =>
            seed["members"].Children<JObject>().FirstOrDefault(m => key != null && ((string)m["partyId"] == key || (string)m["customerId"] == key));

        /// <summary>The member's unused coupons; with an order's amount, only those whose threshold (billingAmount) it reaches.</summary>
        static IEnumerable<JObject> FreeCoupons(JObject m, decimal order = decimal.MaxValue) =>
            m["coupons"].Children<JObject>().Where(c => !(bool)c["used"] && Dec(c["billingAmount"]) <= order);
        static decimal CouponValue(JObject c) => (int)c["type"] == 1 ? Dec(c["discountAmount"]) : Dec(c["amount"]);

        /// <summary>What is still debited on an account: its debits less its credits back.</summary>
        static decimal Net(string kind, string who) => ledger.Where(e => e.Kind == kind && e.Who == who).Sum(e => e.Amount);

        static Entry Book(string kind, string key, string who, decimal amount)
        {
            var e = new Entry { Kind = kind, Key = key, Who = who, Amount = amount };
            ledger.Add(e);
            return e;
        }
        #endregion
    }
}
