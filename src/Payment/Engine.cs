/*
 * Routes payments and refunds to pluggable gateway objects and relays their transaction
 * notifications back to the host application. Init or TestListen fills the gateway list. Assigning
 * that list recomputes the offered payment methods and points every gateway's OnTransaction at
 * HandleOnTransaction, which forwards to the callback stored by Init. StartPayment and StartRefund
 * pick a gateway, draw a fresh id from GenerateUniquePaymentId and hand the work to it; the
 * gateway later calls back over HTTP to a URL ending in its provider code, which Handler maps back
 * to that gateway. TestListen runs a small web server whose TestHandler drives these paths from a
 * browser.
 */
using System;
using System.Linq;
using System.IO;
using System.Diagnostics;
using System.Collections.Generic;
using System.Threading;

using ALBELOR.Sys;
using ALBELOR.Net;
using ALBELOR.UI.Web;

namespace Payment
{
  public class Engine
  {
    public static string DefaultCurrency = "EUR";
    /// <summary>
    /// Recomputed by the Gateways setter, so it reflects each gateway's Active flag at the moment
    /// the list was assigned and is not refreshed if Active changes later.
    /// </summary>
    public static PaymentMethod[] PaymentMethods = Array.Empty<PaymentMethod>();
    private static IGateway[] _Gateways = Array.Empty<IGateway>();
    /// <summary>
    /// The setter is private, so the list is only replaced from inside this class, and each
    /// replacement also rewires callbacks and rebuilds PaymentMethods.
    /// </summary>
    public static IGateway[] Gateways
    {
      get => _Gateways;
      private set
      {
        _Gateways = value;
        // Distinct collapses methods offered by several active gateways: two gateways both listing
        // CreditCard yield one CreditCard entry. Inactive gateways contribute nothing.
        PaymentMethods = Gateways.Where(g => g.Active).SelectMany(g => g.PaymentMethods).Distinct().ToArray();
        // Every gateway, active or not, gets the shared handler, so all transaction notifications
        // funnel through HandleOnTransaction.
        foreach (var bg in _Gateways) bg.OnTransaction = HandleOnTransaction;
      }
    }

    /// <summary>
    /// Guards LastUniquePaymentID so that concurrent callers compare and update it one at a time.
    /// </summary>
    private static readonly object Lock = new();
    private static string LastUniquePaymentID = null;

    /// <summary>
    /// Produces a 17-digit UTC timestamp down to milliseconds. Uniqueness is only checked against
    /// the last id handed out by this process. If a second call lands in the same millisecond, the
    /// strings match, so the call sleeps 100 ms and formats again while other callers wait on the
    /// lock.
    /// </summary>
    public static string GenerateUniquePaymentId()
    {
      lock (Lock)
      {
        while (true) // while true to create unique strings not used before
        {
          var now = DateTime.UtcNow; // using UTC here to create unique strings world wide, not just in our local timezone
          var s = now.ToString("yyyyMMddHHmmssfff"); // https://msdn.microsoft.com/en-us/library/system.datetime.ToString%28v=vs.110%29.aspx
          if (s != LastUniquePaymentID) // seems like we managed to create a different string than before 
          {
            LastUniquePaymentID = s; // store new unique id
            return s;
          }

          Trace.WriteLine("dup idpayment " + s + ", repeat after short wait");
          // wait a bit to get a different string
          Thread.Sleep(100);
        }
      }
    }

    /// <summary>
    /// Query parameter that carries the payment id in return URLs; TestStartPayment writes it, and
    /// TestHandler and TestStartRefund read it back.
    /// </summary>
    public const string IdPaymentParameterName = "idpayment";

    /// <summary>
    /// Host callback set by Init; HandleOnTransaction refuses to dispatch while it is null.
    /// </summary>
    private static Action<TransactionInfo> OnTransaction = null;

    /// <summary>
    /// Looks for assemblies named Payment.*.dll next to this assembly and loads every IGateway they
    /// yield. With simulate set, only a SimulatedGateway is used, although the directory is still
    /// listed. A failing single file is logged and skipped by LoadPlugins; any other error is
    /// logged and rethrown to the caller.
    /// </summary>
    public static void Init(Action<TransactionInfo> onTransaction, bool simulate = false)
    {
      try
      {
        // store the callback for incoming transactions
        OnTransaction = onTransaction;

        var path = Path.GetDirectoryName(typeof(Engine).Assembly.Location);
        const string pattern = "Payment.*.dll";
        var files = Directory.GetFiles(path, pattern);
        Trace.WriteLine($"load payment plugins [{files.Length}] from {path} {pattern}");

        // load gateways to be used in service:
        Gateways = !simulate
          ? files.SelectMany(LoadPlugins<IGateway>).ToArray()
          : new[] { new SimulatedGateway() } as IGateway[];
        if (simulate) Trace.WriteLine("payment simulation activated, no plugin loaded");
      }
      catch (Exception e)
      {
        Trace.WriteLine($"error loading payment plugins: {e}");
        throw;
      }
    }

    /// <summary>
    /// Turns a load failure for one plugin file into an empty result, so the remaining files still
    /// load.
    /// </summary>
    private static IEnumerable<T> LoadPlugins<T>(string path)
    {
      try
      {
        return PluginFactory.CreateAllFromAssembly<T>(path);
      }
      catch (Exception e)
      {
        Trace.WriteLine($"error loading plugin {path}: {e}");
      }

      return Enumerable.Empty<T>();
    }

    /// <summary>
    /// Callback URLs are built as root + this prefix + provider code, and TestHandler routes
    /// request lines starting with it to Handler.
    /// </summary>
    public static string HandlerPrefix = "/payment/";
    /// <summary>
    /// Command name of the return page: TestStartPayment builds return URLs with it, and
    /// TestHandler answers it with WaitForPaymentCallback.
    /// </summary>
    public static string ReturnCommand = "paymentreturn";

    /// <summary>
    /// Test harness that replaces all gateways with the given one, defaults the bind address to
    /// *:80, serves TestHandler and then blocks forever, printing a line every minute. When
    /// callbackUrl is given, it overrides the root used for gateway callback URLs.
    /// </summary>
    public static void TestListen(string listen, IGateway gateway, string callbackUrl = null)
    {
      TestCallbackRootURL = callbackUrl;
      Gateways = new[] { gateway };
      if (listen == null) listen = "*:80";
      new WebServer(TestHandler).Listen(new[] { listen });
      Trace.WriteLine($"press ctl c to stop test webserver on {listen}");
      while (true)
      {
        Console.WriteLine($"listen on {listen}");
        Thread.Sleep(60000);
      }
    }

    /// <summary>
    /// Runs the host callback on a thread pool thread, so the gateway's notification call returns
    /// at once. Any failure, including a missing callback, is only traced and never reaches the
    /// gateway.
    /// </summary>
    private static void HandleOnTransaction(TransactionInfo trans) => ThreadPool.QueueUserWorkItem(_ =>
                                                                        {
                                                                          try
                                                                          {
                                                                            Trace.WriteLine($"incoming payment transaction {trans.ID} trans:{trans.TransactionID} {trans.Timestamp} {trans.State}");

                                                                            if (OnTransaction == null) throw new Exception("OnTransaction callback not set to handle incoming transaction " + trans.ID);

                                                                            OnTransaction(trans);
                                                                          }
                                                                          catch (Exception e)
                                                                          {
                                                                            Trace.WriteLine($"error handling incoming transaction {trans.ID}: {e}");
                                                                          }
                                                                        });

    /// <summary>
    /// The order of checks matters: the pay and refund commands are tested before the callback
    /// prefix, and anything unmatched gets the sample pay form.
    /// </summary>
    private static void TestHandler(HttpHandlerArgs args)
    {
      var request = args.Request;
      var command = request.CommandName;
      var requestLine = request.FullRequestLine;

      Trace.WriteLine($"incoming direct request {requestLine} via {request.HostName}");
      if (command == "pay")
        TestStartPayment(args);
      else if (command == "refund")
        TestStartRefund(args);
      else if (requestLine.StartsWith(HandlerPrefix))
        Handler(args);
      else if (command == ReturnCommand)
        args.Response = WaitForPaymentCallback(request[IdPaymentParameterName]);
      else
        args.Response = PayForm();
    }

    /// <summary>
    /// The id comes straight from the query string, so it is HTML-encoded before being written into
    /// the page.
    /// </summary>
    private static IProtocolResponse WaitForPaymentCallback(string id) =>
      new HttpResponse($"<html>\n" +
                       $"<body>\n" +
                       $"Waiting for payment callback for id {System.Net.WebUtility.HtmlEncode(id)} \n" +
                       $"</body>\n" +
                       $"</html>");

    /// <summary>
    /// Sample form whose relative GET action 'pay' sends the fields back to TestHandler's pay
    /// route. Its field names match the keys TestStartPayment reads, but there is no currency
    /// field, so that value arrives empty.
    /// </summary>
    private static IProtocolResponse PayForm() => new HttpResponse("<html>\n" +
                                                                   "<body>\n" +
                                                                   "<form action='pay' method='get'>\n" +
                                                                   "<div>\n" +
                                                                   "    <div><label>amount <input type='number' name='amount' value='45.30' /></label></div>\n" +
                                                                   "    <div><label>description <input type='text' name='description' value='Your order' /></label></div>\n" +
                                                                   "    <div><label>firstname <input type='text' name='firstname' value='John' /></label></div>\n" +
                                                                   "    <div><label>lastname <input type='text' name='lastname' value='Doe' /></label></div>\n" +
                                                                   "    <div><label>street <input type='text' name='street' value='1500 N Market St' /></label></div>\n" +
                                                                   "    <div><label>city <input type='text' name='city' value='Houston' /></label></div>\n" +
                                                                   "    <div><label>zipcode <input type='text' name='zipcode' value='14233' /></label></div>\n" +
                                                                   "    <div><label>state <input type='text' name='state' value='TX' /></label></div>\n" +
                                                                   "    <div><label>country <input type='text' name='country' value='USA' /></label></div>\n" +
                                                                   "    <div><label>language <input type='text' name='language' value='German' /></label></div>\n" +
                                                                   "    <div><label>method <input type='text' name='paymentmethod' value='CreditCard' /></label></div>\n" +
                                                                   "    <div><input type='submit' value='Submit'/></div>\n" +
                                                                   "</div>\n" +
                                                                   "</form>\n" +
                                                                   "</body>\n" +
                                                                   "</html>");

    /// <summary>
    /// handles payment callbacks from PSPs and then calls IGateway.HandleCallback() for specific PSP implementation
    /// </summary>
    public static bool Handler(HttpHandlerArgs args)
    {
      var request = args.Request;
      Trace.WriteLine("payment engine request " + request.FullRequestLine + " from " + request.RemoteIP);

      HttpResponse response = null;
      // find active gateway with matching ProviderCode
      var path = request.FullRequestLine.Split('?')[0];
      var providerCode = path.Split('/').Last(); // last part of URL is providercode
      // This match is case-sensitive and ignores Active, unlike GetGateway, which compares
      // case-insensitively.
      var gateway = Gateways.FirstOrDefault(g => g.ProviderCode == providerCode);
      if (gateway != null)
      {
        Trace.WriteLine($"payment call for {gateway}");
        response = gateway.HandleCallback(request);
      }
      else
      {

        // we got a payment request from unknown gateway, log information about all known gateways for debugging purposes
        var msg = $"unknown gateway {providerCode} for {request}";
        // The flag is static, so the allowed codes are appended only for the first unknown-gateway
        // request in the process lifetime.
        if (ListGateways)
        {
          msg += ", allowed:" + string.Join(",", Gateways.Select(g => g.ProviderCode));
          ListGateways = false; // only list once
          if (path.EndsWith("/"))
            Trace.WriteLine("invalid callback url, missing gateway - maybe unwanted 301 nginx redirect because of static location?");
        }
        Trace.WriteLine(msg);
        // The message includes request text, so it is HTML-encoded before being returned.
        response = new HttpResponse(System.Net.WebUtility.HtmlEncode(msg));
      }

      // When the gateway returns null, the caller gets a plain ok with the current UTC time.
      if (response == null) response = new HttpResponse("ok " + DateTime.UtcNow.ToLongTimeString());

      response.CloseSocket = true; // close socket after handler call and send response
      args.Response = response; // put response in args, so the web server can finish the http request
      // Returns true on every path.
      return true;
    }

    private static bool ListGateways = true;

    /// <summary>
    /// Builds a PaymentInfo from query fields and starts a payment. An unparsable paymentmethod
    /// falls back to the first offered method, or to the enum's default value when none is offered.
    /// </summary>
    private static void TestStartPayment(HttpHandlerArgs args)
    {
      var request = args.Request;
      var amount = Tools.GetAmountFromString(request.HeaderAction["amount"], 1);
      var description = request.HeaderAction["description"];
      var method = Enum.TryParse(request.HeaderAction["paymentmethod"], true, out PaymentMethod pm) ? pm : PaymentMethods.FirstOrDefault();
      var prefix = HttpRequest.GetProtocol(request.SecureWithProxy);
      var realHost = request.RealHost;
      // A real host such as host:443 is treated as HTTPS and stripped to host, so the return URL
      // carries no explicit port.
      if (realHost.EndsWith(":443"))
      {
        prefix = HttpRequest.GetProtocol(true);
        realHost = realHost[..^":443".Length];
      }

      // The last argument turns the gateway's navigation request into a redirect response for this
      // same HTTP request.
      StartPayment(new()
      {
        Amount = amount,
        Description = description,
        PaymentMethod = method,
        City = request.HeaderAction["city"],
        Country = request.HeaderAction["country"],
        FirstName = request.HeaderAction["firstname"],
        LastName = request.HeaderAction["lastname"],
        Currency = request.HeaderAction["currency"],
        State = request.HeaderAction["state"],
        Street = request.HeaderAction["street"],
        ZipCode = request.HeaderAction["zipcode"],
        Language = Local.ParseLanguage(request.HeaderAction["language"]),
      },
                   TestCallbackRootURL ?? prefix + realHost,
                   ctx =>
                   {
                     Trace.WriteLine("payment started with id " + ctx.ID);
                     return $"{prefix + realHost}/{ReturnCommand}?{IdPaymentParameterName}={ctx.ID}";
                   },
                   (url) => args.Response = HttpResponse.Redirect(url, false));
    }

    /// <summary>
    /// When set, this is used instead of the request host as the root of gateway callback URLs for
    /// test payments.
    /// </summary>
    public static string TestCallbackRootURL = null;

    /// <summary>
    /// launches a payment process by sending all request parameters to the PSPs payment engine and then calls the PSP specific gateway
    /// </summary>
    public static void StartPayment(PaymentInfo paymentInfo, string rootUrl, Func<TransactionContext, string> getReturnUrl, Action<string> gotoUrl, IGateway gateway = null)
    {
      try
      {
        // The id is drawn before gateway selection, so getReturnUrl sees it even when no gateway
        // is found.
        var id = GenerateUniquePaymentId();

        // A specific method overrides any gateway argument with the first active gateway that
        // supports it; only PaymentMethod.Any keeps the passed gateway, which may be null.
        if (paymentInfo.PaymentMethod != PaymentMethod.Any) gateway = GetGatewayForPaymentMethod(paymentInfo.PaymentMethod);
        var returnURL = getReturnUrl(new(id, gateway?.ProviderCode));

        // Without a gateway, the user is simply sent to the return URL and no error is raised, so
        // the return page sees a payment that never started.
        if (gateway == null)
        {
          Trace.WriteLine($"paymentengine no active gateway for payment method {paymentInfo.PaymentMethod}, going back to {returnURL}");
          gotoUrl(returnURL);
          return;
        }

        Trace.WriteLine($"paymentengine start payment {id} on gateway {gateway.GetType().Name} for method {paymentInfo.PaymentMethod} {paymentInfo.Amount} {paymentInfo.Currency} {paymentInfo.FirstName} {paymentInfo.LastName}");
        gateway.StartPayment(new(id, paymentInfo, returnURL, rootUrl + HandlerPrefix + gateway.ProviderCode, gotoUrl));
      }
      catch (Exception e)
      {
        Trace.WriteLine("paymentengine error in start payment: " + e);
        throw;
      }
    }

    /// <summary>
    /// When several active gateways offer the method, the first one in list order wins.
    /// </summary>
    private static IGateway GetGatewayForPaymentMethod(PaymentMethod paymentMethod) => Gateways.FirstOrDefault(g => g.Active && g.PaymentMethods.Any(pm => pm == paymentMethod));

    /// <summary>
    /// A null code yields null; otherwise the match is case-insensitive and can also return
    /// inactive gateways.
    /// </summary>
    public static IGateway GetGateway(string providerCode) => providerCode == null ? null : Gateways.FirstOrDefault(g => string.Equals(g.ProviderCode, providerCode, StringComparison.OrdinalIgnoreCase));

    /// <summary>
    /// Returns false both for unknown provider codes and for gateways that do not implement
    /// IRefundGateway.
    /// </summary>
    public static bool SupportsRefund(string providerCode) => GetGateway(providerCode) is IRefundGateway;

    /// <summary>
    /// Does not throw: every failure inside the try, including a null refundInfo, comes back as
    /// RefundFailed carrying the exception message. contextCallback receives the new id before the
    /// gateway checks, so an id is reported even for refunds that fail at once.
    /// </summary>
    public static RefundResult StartRefund(RefundInfo refundInfo, Action<TransactionContext> contextCallback)
    {
      try
      {
        if (refundInfo == null) throw new ArgumentNullException(nameof(refundInfo));
        var gateway = GetGateway(refundInfo.ProviderCode);
        var id = GenerateUniquePaymentId();
        contextCallback(new(id, gateway?.ProviderCode));

        if (gateway == null)
        {
          var msg = $"no gateway with provider code {refundInfo.ProviderCode} found for refund of payment {refundInfo.OriginalID}";
          Trace.WriteLine(msg);
          return new RefundFailed(msg);
        }

        if (gateway is not IRefundGateway refundGateway)
        {
          var msg = $"gateway {gateway.Name} does not support refunds - refund of payment {refundInfo.OriginalID} not possible";
          Trace.WriteLine(msg);
          return new RefundFailed(msg);
        }

        Trace.WriteLine($"paymentengine start refund for payment {refundInfo.OriginalID} trans:{refundInfo.OriginalTransactionID} amount {refundInfo.Amount} {refundInfo.Currency} on gateway {gateway.GetType().Name}");
        return refundGateway.StartRefund(new(id, refundInfo));
      }
      catch (Exception e)
      {
        Trace.WriteLine("paymentengine error in refund: " + e);
        return new RefundFailed(e.Message);
      }
    }

    /// <summary>
    /// Test route that maps query fields to a RefundInfo, using amount 0 when none is given, and
    /// returns the outcome as HTML-encoded text.
    /// </summary>
    private static void TestStartRefund(HttpHandlerArgs args)
    {
      var request = args.Request;
      RefundResult result = StartRefund(new() { OriginalID = request.HeaderAction[IdPaymentParameterName], OriginalTransactionID = request.HeaderAction["transactionid"], ProviderCode = request.HeaderAction["providercode"], Amount = Tools.GetAmountFromString(request.HeaderAction["amount"] ?? "0", 1), Currency = request.HeaderAction["currency"], Reason = request.HeaderAction["reason"] }, ctx => Trace.WriteLine($"refund started with id " + ctx.ID));

      // Covers the three result records; a result of any other type would make the switch
      // expression throw.
      var responseMessage = result switch
      {
        RefundFailed fail => $"refund {request.HeaderAction[IdPaymentParameterName]} failed: {fail.Message}",
        RefundPending pending => $"refund {request.HeaderAction[IdPaymentParameterName]} pending: {pending.Message}",
        RefundSuccess success => $"refund {request.HeaderAction[IdPaymentParameterName]} success refundid:{success.TransactionID} amount:{success.Amount} {success.Currency} {success.Message}",
      };

      Trace.WriteLine(responseMessage);
      args.Response = new HttpResponse(System.Net.WebUtility.HtmlEncode(responseMessage));
    }
  }
}
