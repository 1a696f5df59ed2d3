/*
 * Tests the payment engine's plug-in loading, its choice of gateway by payment method, its
 * callback routing by provider code, its voidance and refund dispatch, and the Tools helpers.
 * PaymentEngine.Init loads TestGateway and InactiveGateway. Init takes a callback, which these
 * tests point at a shared list, and a flag that makes the "simulation" provider available. Each
 * EngineTests test calls Init first because the engine's state is static. TestGateway's
 * StartPayment forwards the payer to its own callback URL. Its HandleCallback then reports a Held
 * transaction through OnTransaction, which the engine wires to the test's list.
 */
using System.Reflection;
using ACL.Net;
using ACL.UI.Web;

namespace Engine.Tests;

/// <summary>A plug-in gateway: loaded by PaymentEngine.Init from this Payment.*.dll.</summary>
public class TestGateway : IRefundGateway, IVoidanceGateway
{
    public string Name => "Test";
    public string ProviderCode => "testgateway";
    /// <summary>
    /// Only PayPal is offered, so while this gateway is active a PayPal payment is routed to it.
    /// </summary>
    public PaymentMethod[] PaymentMethods => [PaymentMethod.PayPal];
    public bool Active => true;
    /// <summary>
    /// HandleCallback calls this without a null check, so the engine must assign it before any
    /// callback arrives.
    /// </summary>
    public Action<TransactionInfo> OnTransaction { get; set; }
    /// <summary>
    /// Static, so it is shared by every instance and every test; it keeps the last voidance request
    /// so a test can check what reached the gateway.
    /// </summary>
    public static StartVoidanceRequest LastVoidance;

    public TransactionResult StartPayment(StartPaymentRequest request)
    {
        request.Forward(request.CallbackUrl + "?idpayment=" + request.IdPayment);
        return new TransactionDelegated("test");
    }

    public HttpResponse HandleCallback(HttpRequest request)
    {
        // Reports a held transaction for the id taken from the query string; the transaction id is
        // always "t".
        OnTransaction(new TransactionInfo { ID = request["idpayment"], TransactionID = "t", ProviderCode = ProviderCode, State = TransactionState.Held });
        // No response of its own; the engine's answer, checked in
        // CallbacksAreRoutedByProviderCode, still starts with "ok ".
        return null;
    }

    /// <summary>
    /// Refunds through this gateway always fail.
    /// </summary>
    public TransactionResult StartRefund(StartRefundRequest request) => new TransactionFailed("refused by test");

    public TransactionResult StartVoidance(StartVoidanceRequest request)
    {
        LastVoidance = request;
        return new TransactionDelegated("voiding");
    }
}

/// <summary>A disabled plug-in gateway: its method must not be offered.</summary>
public class InactiveGateway : TestGateway, IGateway
{
    /// <summary>
    /// Seen through IGateway, which is how the engine asks, this gateway offers credit cards, is
    /// inactive and has provider code "inactive". The public members it inherits from TestGateway
    /// still answer PayPal, active and "testgateway".
    /// </summary>
    PaymentMethod[] IGateway.PaymentMethods => [PaymentMethod.CreditCard];
    bool IGateway.Active => false;
    string IGateway.ProviderCode => "inactive";
}

/// <summary>The engine's static state is process-wide, so these run one after another.</summary>
public class EngineTests
{
    /// <summary>
    /// Collects every transaction the engine reports. It is locked because a test polls it while
    /// reports are added from the engine's callback.
    /// </summary>
    readonly List<TransactionInfo> reported = [];

    /// <summary>
    /// Re-initialises the static engine with a callback into this instance's list; simulate: true
    /// makes the "simulation" provider available.
    /// </summary>
    void Init(bool simulate) => PaymentEngine.Init(t => { lock (reported) reported.Add(t); }, simulate);

    /// <summary>
    /// A GET request with a Host header; args.Response stays unset until PaymentEngine.Handler
    /// fills it.
    /// </summary>
    static HttpHandlerArgs Request(string line) => new(null, new HttpRequest("GET", line, [new("Host", "shop.test:8080")]));

    [Fact]
    public void PluginGatewaysAreLoadedFromPaymentDlls()
    {
        Init(simulate: false);
        // Both plug-in classes are loaded. Sorting and then reversing gives "testgateway",
        // "inactive" whatever the load order.
        Assert.Equal(["testgateway", "inactive"], PaymentEngine.Gateways.Select(g => g.ProviderCode).Order().Reverse());
        // CreditCard is missing because its only gateway is inactive.
        Assert.Equal([PaymentMethod.PayPal], PaymentEngine.PaymentMethods);
    }

    [Fact]
    public void GatewayIsChosenByPaymentMethod()
    {
        Init(simulate: false);
        string url = null;
        // The third argument builds the return URL from the context, and the fourth captures the
        // URL the payer is forwarded to.
        var result = PaymentEngine.StartPayment(new PaymentInfo { PaymentMethod = PaymentMethod.PayPal }, "http://shop", c => "back?" + c.ID, u => url = u);
        Assert.IsType<TransactionDelegated>(result);
        // The callback URL is the base URL plus "/payment/" plus the gateway's provider code.
        Assert.StartsWith("http://shop/payment/testgateway?idpayment=", url);

        // the only gateway for credit cards is inactive: the payer goes back and the payment fails
        result = PaymentEngine.StartPayment(new PaymentInfo { PaymentMethod = PaymentMethod.CreditCard }, "http://shop", c => "back?" + c.ID, u => url = u);
        Assert.Equal("no payment gateway found", Assert.IsType<TransactionFailed>(result).Message);
        Assert.StartsWith("back?", url);

        // a bank transfer without gateway is left to the payer
        Assert.IsType<TransactionDelegated>(PaymentEngine.StartPayment(new PaymentInfo { PaymentMethod = PaymentMethod.BankTransfer }, "http://shop", c => "back", u => url = u));

        // Unknown takes the gateway given by the caller
        result = PaymentEngine.StartPayment(new PaymentInfo { PaymentMethod = PaymentMethod.Unknown }, "http://shop", c => "back", u => url = u, PaymentEngine.Gateways.First(g => g.Active));
        // With PaymentMethod.Unknown, the gateway passed as the last argument is used.
        Assert.IsType<TransactionDelegated>(result);
    }

    [Fact]
    public void CallbacksAreRoutedByProviderCode()
    {
        Init(simulate: false);
        var args = Request("/payment/testgateway?idpayment=55");
        // True means the engine claimed the request.
        Assert.True(PaymentEngine.Handler(args));
        Assert.StartsWith("ok ", ((HttpResponse)args.Response).Text);
        // The report can come after Handler returns, so this waits up to 50 × 50 ms = 2.5 s for
        // it.
        for (var i = 0; i < 50 && reported.Count == 0; i++) Thread.Sleep(50);
        Assert.Equal(TransactionState.Held, Assert.Single(reported).State);

        // the provider code in the path is matched exactly
        PaymentEngine.Handler(args = Request("/payment/TestGateway?idpayment=56"));
        // Unlike the provider-code lookup in StartVoidance, routing by path is case-sensitive.
        Assert.StartsWith("unknown gateway TestGateway", ((HttpResponse)args.Response).Text);
    }

    [Fact]
    public void VoidanceReachesAGatewayThatSupportsIt()
    {
        Init(simulate: false);
        // "TESTGATEWAY" still finds TestGateway, so the voidance lookup ignores case.
        var result = PaymentEngine.StartVoidance(new VoidanceInfo { ID = "v1", TransactionID = "t1", ProviderCode = "TESTGATEWAY" });
        Assert.Equal("voiding", Assert.IsType<TransactionDelegated>(result).Message);
        Assert.Equal("t1", TestGateway.LastVoidance.Info.TransactionID);

        Init(simulate: true);
        result = PaymentEngine.StartVoidance(new VoidanceInfo { ID = "v2", TransactionID = "t2", ProviderCode = "simulation" });
        // The simulation gateway exists but does not implement voiding.
        Assert.Equal("gateway Simulation does not support voiding", Assert.IsType<TransactionFailed>(result).Message);
        result = PaymentEngine.StartVoidance(new VoidanceInfo { ID = "v3", TransactionID = "t3", ProviderCode = "none" });
        Assert.Equal("no gateway with provider code none found", Assert.IsType<TransactionFailed>(result).Message);
    }

    [Fact]
    public void RefundWithoutGatewayStillHandsOutAnId()
    {
        Init(simulate: true);
        TransactionContext context = null;
        // An unknown provider code fails the refund, yet the context callback still receives a new
        // ID.
        var result = PaymentEngine.StartRefund(new RefundInfo { OriginalID = "1", OriginalTransactionID = "t", ProviderCode = "nope" }, c => context = c);
        Assert.IsType<TransactionFailed>(result);
        // The ID has 17 characters, and no provider code is recorded because no gateway was found.
        Assert.Equal(17, context.ID.Length);
        Assert.Null(context.ProviderCode);
    }

    [Fact]
    public void DoPayReturnsTheGatewayUrlWithTheReturnPage()
    {
        Init(simulate: true);
        // DoPay is a private static method of Payment.Program, reached by reflection; its
        // arguments are the amount, the order id, the description and the base URL.
        var doPay = typeof(Payment.Program).GetMethod("DoPay", BindingFlags.NonPublic | BindingFlags.Static)!;
        var url = (string)doPay.Invoke(null, [9.99m, "order-7", "Books", "http://shop"]);
        Assert.StartsWith("http://shop/payment/simulation?idpayment=", url);
        // The return URL is URL-encoded after the amount and points at /paymentreturn with the
        // order id.
        Assert.Contains("&amount=9.99&ReturnUrl=" + System.Net.WebUtility.UrlEncode("http://shop/paymentreturn?idpayment=order-7"), url);
    }
}

public class ToolsTests
{
    /// <summary>
    /// Its defaults are what LoadOrCreate writes into a new file.
    /// </summary>
    public class Settings
    {
        public string Url = "http://localhost";
        public PaymentMethod Method = PaymentMethod.SEPA;
    }

    [Fact]
    public void EtcHandlerCreatesThenReadsItsSettingsFile()
    {
        // A unique name keeps runs from meeting an old file; the finally block deletes it.
        var name = "test-" + Guid.NewGuid();
        var path = Tools.GetFullEtcPath(name);
        try
        {
            // The first call creates the file from the defaults, and the enum is written by name.
            Assert.Equal("http://localhost", Payment.EtcHandler<Settings>.LoadOrCreate(name).Url);
            Assert.Contains("\"Method\": \"SEPA\"", File.ReadAllText(path));
            File.WriteAllText(path, "{\"Url\":\"http://other\",\"Method\":\"GiroPay\"}");
            // The file now exists, so its values win over the Settings instance that is passed in.
            var read = Payment.EtcHandler<Settings>.LoadOrCreate(name, new Settings());
            Assert.Equal(("http://other", PaymentMethod.GiroPay), (read.Url, read.Method));
        }
        finally
        {
            File.Delete(path);
        }
    }

    [Fact]
    public void AmountsAreParsedInvariantly()
    {
        // "45.30" times the factor 100 gives 4530, and "1,234.50" reads the comma as a thousands
        // separator. A currency suffix throws FormatException, and null throws
        // ArgumentNullException.
        Assert.Equal(4530m, Tools.GetAmountFromString("45.30", 100));
        Assert.Equal(1234.5m, Tools.GetAmountFromString("1,234.50"));
        Assert.Throws<FormatException>(() => Tools.GetAmountFromString("45,30 EUR"));
        Assert.Throws<ArgumentNullException>(() => Tools.GetAmountFromString(null));
    }

    [Fact]
    public void HashesAndFormPages()
    {
        // SHA1 comes as upper-case hex; MD5 comes as lower case when asked.
        Assert.Equal("A9993E364706816ABA3E25717850C26C9CD0D89D", Tools.SHA1HashStringForString("abc"));
        Assert.Equal("900150983cd24fb0d6963f7d28e17f72", Tools.GetMD5Hash("abc", lowerCase: true));
        // Field values are HTML-encoded, so & and quotes become entities, and the page submits its
        // form on load.
        var page = Tools.GetFormSubmitPage(Tools.GetPostFormHtml("https://psp/pay", ("amount", "1.00"), ("name", "A&B \"C\"")));
        Assert.Equal("<html><body onload=\"document.forms[0].submit()\"><form method=\"post\" action=\"https://psp/pay\">"
            + "<input type=\"hidden\" name=\"amount\" value=\"1.00\"><input type=\"hidden\" name=\"name\" value=\"A&amp;B &quot;C&quot;\"></form></body></html>", page);
        Assert.Contains("<body><b>x</b></body>", Tools.GetFormPage("<b>x</b>"));
    }

    [Fact]
    public void ReturnUrlTravelsAsBase64()
    {
        // The return URL carries a non-ASCII character, which must survive the base64 round trip.
        var request = new StartPaymentRequest("1", new PaymentInfo { PaymentMethod = PaymentMethod.SEPA }, "https://shop/paymentreturn?idpayment=1&x=ä", "https://shop/payment/psp", _ => { });
        var callback = Tools.GetCallbackUrlWithBase64ReturnUrlParameter(request);
        // The payment method is appended as the "pm" parameter.
        Assert.EndsWith("&pm=SEPA", callback);
        // Only the path and query are passed. The base64 parameter is decoded into a 302 to the
        // original return URL.
        var response = Tools.ForwardToBase64ReturnUrlParameter(new HttpRequest("GET", callback["https://shop".Length..]))!;
        Assert.Equal((302, request.ReturnUrl), (response.StatusCode, response.Location));
        // Without the return-URL parameter the result is null, and the caller has to answer the
        // request itself.
        Assert.Null(Tools.ForwardToBase64ReturnUrlParameter(new HttpRequest("GET", "/payment/psp?pm=SEPA")));
    }
}
