/*
 * Static payment hub that loads gateway plugins, sends payment, refund and voidance requests to
 * them, and passes their transaction callbacks on to the host. Init or TestListen must run first.
 * Assigning Gateways rebuilds PaymentMethods and points every gateway's OnTransaction at
 * HandleOnTransaction, which passes results to the Init callback on the thread pool. StartPayment
 * gives each gateway a callback URL of rootUrl + HandlerPrefix + provider code, and Handler later
 * maps incoming requests back to a gateway by that last path segment. The Test* members run a
 * small web server with a form for trying a gateway by hand.
 */
using ACL.Logging;
using ACL.Net;
using ACL.Sys;
using ACL.UI.Web;


namespace GarreMex.Payment
{
    public class PaymentEngine
    {
        public static string DefaultCurrency = "EUR";
        /// <summary>
        /// Only the Gateways setter rebuilds this, so it stays empty until Init or TestListen
        /// assigns gateways.
        /// </summary>
        public static PaymentMethod[] PaymentMethods = Array.Empty<PaymentMethod>();

        static IGateway[] _Gateways = Array.Empty<IGateway>();
        public static IGateway[] Gateways
        {
            get
            {
                return _Gateways;
            }
            private set
            {
                _Gateways = value;
                // Only active gateways add methods, and Distinct drops a method offered by two
                // gateways. Inactive gateways stay in the array and can still be matched by
                // provider code in Handler and GetGateway.
                PaymentMethods = _Gateways.Where(g => g.Active).SelectMany(g => g.PaymentMethods).Distinct().ToArray();

                foreach (var gateway in _Gateways)
                {
                    // Every gateway, active or not, reports through HandleOnTransaction and never
                    // calls the host callback directly.
                    gateway.OnTransaction = HandleOnTransaction;
                }
            }
        }

        static readonly object Lock = new();
        static string LastUniquePaymentID = null;
        /// <summary>
        /// IDs are UTC timestamps in yyyyMMddHHmmssfff form (17 digits), and only the previously
        /// issued ID is compared. So uniqueness depends on the clock moving forward.
        /// </summary>
        public static string GenerateUniquePaymentId()
        {
            lock (Lock)
            {
                for (; ; )
                {
                    var idPayment = DateTime.UtcNow.ToString("yyyyMMddHHmmssfff");
                    if (idPayment != LastUniquePaymentID)
                    {
                        LastUniquePaymentID = idPayment;
                        return idPayment;
                    }

                    System.Diagnostics.Trace.WriteLine($"dup idpayment {idPayment}, repeat after short wait");
                    // A second call in the same millisecond sleeps 100 ms and retries while still
                    // holding the lock, so other callers wait too.
                    Thread.Sleep(100);
                }
            }
        }

        /// <summary>
        /// StartPayment appends the provider code to this prefix, and Handler reads that code back
        /// from the last path segment.
        /// </summary>
        public static string HandlerPrefix = "/payment/";
        public static string ReturnCommand = "paymentreturn";
        public const string IdPaymentParameterName = "idpayment";
        /// <summary>
        /// When set, TestStartPayment uses this as the callback root instead of the request's own
        /// scheme and host; TestListen sets it.
        /// </summary>
        public static string TestCallbackRootURL = null;

        /// <summary>
        /// Read on a pool thread each time a transaction arrives, not captured when the gateways
        /// are wired.
        /// </summary>
        static Action<TransactionInfo> OnTransaction;
        /// <summary>
        /// The host callback is stored before Gateways is assigned, so the first gateway callback
        /// already finds it. Plugins come from the Payment.*.dll files next to this assembly. With
        /// simulate, the DLLs are still listed and counted, but only a SimulatedGateway is used.
        /// Other failures are traced and rethrown.
        /// </summary>
        public static void Init(Action<TransactionInfo> onTransaction, bool simulate = false)
        {
            try
            {
                OnTransaction = onTransaction;
                var dir = System.IO.Path.GetDirectoryName(typeof(PaymentEngine).Assembly.Location);
                var pattern = "Payment.*.dll";
                var dlls = System.IO.Directory.GetFiles(dir, pattern);
                System.Diagnostics.Trace.WriteLine($"load payment plugins [{dlls.Length}] from {dir} {pattern}");
                IGateway[] gateways = simulate ?
                    [new SimulatedGateway()] :
                    dlls.SelectMany(LoadPlugins<IGateway>).ToArray();

                Gateways = gateways;
                if (simulate)
                {
                    System.Diagnostics.Trace.WriteLine($"payment simulation activated, no plugin loaded");
                }
            }
            catch (Exception ex)
            {
                System.Diagnostics.Trace.WriteLine($"error loading payment plugins: {ex}");
                throw;
            }
        }
        /// <summary>
        /// One failing DLL is traced and adds no gateways, so Init keeps going with the rest.
        /// </summary>
        static IEnumerable<T> LoadPlugins<T>(string path)
        {
            try
            {
                return PluginFactory.CreateAllFromAssembly<T>(path);
            }
            catch (Exception ex)
            {
                System.Diagnostics.Trace.WriteLine($"error loading plugin {path}: {ex}");
            }
            return [];
        }


        /// <summary>
        /// Cleared after the first unknown-gateway reply, so only that reply lists the known
        /// provider codes.
        /// </summary>
        static bool ListGateways = true;
        /// <summary>
        /// Never returns. Listen defaults to all interfaces on port 80, and the loop only prints a
        /// heartbeat every 60 seconds while the server handles requests.
        /// </summary>
        public static void TestListen(string listen, IGateway gateway, string callbackUrl = null)
        {
            TestCallbackRootURL = callbackUrl;
            Gateways = [gateway];

            listen ??= "*:80";
            new WebServer(TestHandler).Listen(listen);
            System.Diagnostics.Trace.WriteLine($"press ctl c to stop test webserver on {listen}");

            for (; ; )
            {
                Console.WriteLine($"listen on {listen}");
                Thread.Sleep(60000);
            }
        }
        /// <summary>
        /// The gateway's call returns without waiting for the host. A missing host callback, or any
        /// exception it throws, is only traced and never reaches the gateway.
        /// </summary>
        static void HandleOnTransaction(TransactionInfo trans)
        {
            _ = ThreadPool.QueueUserWorkItem(_ =>
            {
                try
                {
                    System.Diagnostics.Trace.WriteLine($"incoming payment transaction {trans.ID} trans:{trans.TransactionID} {trans.Timestamp} {trans.State}");
                    if (OnTransaction == null)
                    {
                        throw new Exception($"{nameof(OnTransaction)} callback not set to handle incoming transaction {trans.ID}");
                    }
                    OnTransaction(trans);
                }
                catch (Exception ex)
                {
                    System.Diagnostics.Trace.WriteLine($"error handling incoming transaction {trans.ID}: {ex}");
                }
            });
        }
        /// <summary>
        /// Order matters: pay and refund are checked before the callback prefix, the return command
        /// after it, and anything else gets the test form.
        /// </summary>
        static void TestHandler(HttpHandlerArgs args)
        {
            var request = args.Request;
            var command = request.CommandName;
            var requestline = request.FullRequestLine;
            System.Diagnostics.Trace.WriteLine($"incoming direct request {request.FullRequestLine} via {request.HostName}");

            if (command == "pay")
            {
                TestStartPayment(args);
                return;
            }

            if (command == "refund")
            {
                TestStartRefund(args);
                return;
            }

            if (requestline.StartsWith(HandlerPrefix))
            {
                Handler(args);
                return;
            }

            if (command == ReturnCommand)
            {
                args.Response = WaitForPaymentCallback(request[IdPaymentParameterName]);
                return;
            }

            args.Response = PayForm();
        }
        static IProtocolResponse WaitForPaymentCallback(string id)
        {
            return new HttpResponse(
                $""" 
                <html>
                <body>
                Waiting for payment callback for id {System.Net.WebUtility.HtmlEncode(id)} 
                </body>
                </html>
                """);
        }
        static IProtocolResponse PayForm()
        {
            return new HttpResponse(
                $"""
                <html>
                <body>
                <form action='pay' method='get'>
                <div>
                    <div><label>amount <input type='number' name='amount' value='45.30' /></label></div>
                    <div><label>description <input type='text' name='description' value='Your order' /></label></div>
                    <div><label>firstname <input type='text' name='firstname' value='John' /></label></div>
                    <div><label>lastname <input type='text' name='lastname' value='Doe' /></label></div>
                    <div><label>street <input type='text' name='street' value='1500 N Market St' /></label></div>
                    <div><label>city <input type='text' name='city' value='Houston' /></label></div>
                    <div><label>zipcode <input type='text' name='zipcode' value='14233' /></label></div>
                    <div><label>state <input type='text' name='state' value='TX' /></label></div>
                    <div><label>country <input type='text' name='country' value='USA' /></label></div>
                    <div><label>language <input type='text' name='language' value='German' /></label></div>
                    <div><label>method <input type='text' name='paymentmethod' value='CreditCard' /></label></div>
                    <div><input type='submit' value='Submit'/></div>
                </div>
                </form>
                </body>
                </html>
                """);
        }

        /// <summary>
        /// The provider code is the last path segment before the query. For example,
        /// /payment/simulation?idpayment=1 splits into '', 'payment', 'simulation' and needs an
        /// exact, case-sensitive match, unlike GetGateway. A trailing slash leaves an empty segment
        /// that never matches. Always sets a response and returns true.
        /// </summary>
        public static bool Handler(HttpHandlerArgs args)
        {
            var request = args.Request;
            System.Diagnostics.Trace.WriteLine($"payment engine request {request.FullRequestLine} from {request.RemoteIP}");


            HttpResponse response = null;
            var pathAndQuery = request.FullRequestLine.Split('?');
            var cmd = pathAndQuery[0];
            var segments = cmd.Split('/');
            var providerCode = segments.Last();
            var gateway = Gateways.FirstOrDefault(g => g.ProviderCode == providerCode);
            if (gateway != null)
            {
                System.Diagnostics.Trace.WriteLine($"payment call for {gateway}");
                response = gateway.HandleCallback(request);
            }
            else
            {
                var txt = $"unknown gateway {providerCode} for {request}";
                if (ListGateways)
                {
                    txt += ", allowed:" + string.Join(",", Gateways.Select(g => g.ProviderCode));
                    ListGateways = false;

                    if (cmd.EndsWith("/"))
                    {
                        System.Diagnostics.Trace.WriteLine("invalid callback url, missing gateway - maybe unwanted 301 nginx redirect because of static location?");
                    }
                }
                System.Diagnostics.Trace.WriteLine(txt);
                response = new HttpResponse(txt);
            }

            // If the gateway returned null, the caller still gets a plain ok with the current
            // time.
            response ??= new HttpResponse("ok " + DateTime.UtcNow.ToLongTimeString());
            response.CloseSocket = true;
            args.Response = response;
            return true;
        }

        /// <summary>
        /// An unparsable or missing method falls back to the first offered method, or to the enum
        /// default if none are offered.
        /// </summary>
        private static void TestStartPayment(HttpHandlerArgs args)
        {
            var request = args.Request;
            var amount = Tools.GetAmountFromString(request.HeaderAction["amount"]);
            var invoiceNumber = request.HeaderAction["invoiceNumber"];
            var description = request.HeaderAction["description"];
            if (!Enum.TryParse<PaymentMethod>(request.HeaderAction["paymentmethod"], true, out var method))
            {
                method = PaymentMethods.FirstOrDefault();
            }

            var prefix = HttpRequest.GetProtocol(request.SecureWithProxy);
            var realHost = request.RealHost;
            // A host ending in :443 gets the secure protocol and the port is stripped, e.g.
            // host:443 becomes host, so the return URL has no explicit port.
            if (realHost.EndsWith(":443"))
            {
                prefix = HttpRequest.GetProtocol(true);
                realHost = realHost[..^":443".Length];
            }
            StartPayment(new PaymentInfo
            {
                Amount = amount,
                InvoiceNumber = invoiceNumber,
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
                Language = Local.ParseLanguage(request.HeaderAction["language"])
            },
            TestCallbackRootURL ?? prefix + realHost,
            ctx =>
            {
                System.Diagnostics.Trace.WriteLine($"payment started with id {ctx.ID}");
                // Gives prefix + host + /paymentreturn?idpayment=<id>, which TestHandler sends to
                // the waiting page; the callback root may differ through TestCallbackRootURL.
                return prefix + realHost + "/" + ReturnCommand + "?" + IdPaymentParameterName + "=" + ctx.ID;
            },
            url =>
            {
                args.Response = HttpResponse.Redirect(url);
            });
        }

        /// <summary>
        /// The ID is generated first and the caller builds the return URL from it before any
        /// gateway check, so the caller sees the ID even when no gateway is found. Exceptions,
        /// including those from the caller's delegates, become TransactionFailed.
        /// </summary>
        public static TransactionResult StartPayment(PaymentInfo paymentInfo, string rootUrl, Func<TransactionContext, string> getReturnUrl, Action<string> gotoUrl, IGateway gateway = null)
        {
            try
            {
                var idpayment = GenerateUniquePaymentId();

                // Any method other than Unknown replaces the gateway argument, with null if no
                // active gateway offers the method. Only with Unknown is the passed gateway used.
                if (paymentInfo.PaymentMethod != PaymentMethod.Unknown)
                {
                    gateway = GetGatewayForPaymentMethod(paymentInfo.PaymentMethod);
                }

                var returnUrl = getReturnUrl(new TransactionContext(idpayment, gateway?.ProviderCode));
                // With no gateway, the customer goes straight back to the return URL. Bank
                // transfer counts as delegated; every other method fails.
                if (gateway == null)
                {
                    gotoUrl(returnUrl);
                    if (paymentInfo.PaymentMethod == PaymentMethod.BankTransfer)
                    {
                        return new TransactionDelegated(null);
                    }
                    Log.Warning($"paymentengine no active gateway for payment method {paymentInfo.PaymentMethod}, going back to {returnUrl}");
                    return new TransactionFailed("no payment gateway found");
                }

                Log.Info($"paymentengine start payment {idpayment} on gateway {gateway.GetType().Name} for method {paymentInfo.PaymentMethod} {paymentInfo.Amount} {paymentInfo.Currency} {paymentInfo.FirstName} {paymentInfo.LastName}");
                // The callback URL built here is the path Handler parses to find this gateway
                // again.
                return gateway.StartPayment(new(idpayment, paymentInfo, returnUrl, rootUrl + HandlerPrefix + gateway.ProviderCode, gotoUrl));
            }
            catch (Exception ex)
            {
                Log.Error(ex, $"paymentengine error in start payment");
                return new TransactionFailed(ex.Message);
            }
        }
        /// <summary>
        /// The first active gateway in array order that lists the method wins.
        /// </summary>
        static IGateway GetGatewayForPaymentMethod(PaymentMethod paymentMethod)
        {
            return Gateways.FirstOrDefault(g => g.Active && g.PaymentMethods.Any(pm => pm == paymentMethod));
        }

        public static IGateway GetGateway(string providerCode)
        {
            // Case-insensitive and first match in array order; inactive gateways match too.
            return providerCode == null ? null : Gateways.FirstOrDefault(g => String.Equals(g.ProviderCode, providerCode, StringComparison.OrdinalIgnoreCase));
        }

        public static bool SupportsVoidance(string providerCode)
        {
            return GetGateway(providerCode) is IVoidanceGateway;
        }

        /// <summary>
        /// A null voidanceInfo throws inside the try and comes back as TransactionFailed. A gateway
        /// without IVoidanceGateway fails with a warning, not an exception.
        /// </summary>
        public static TransactionResult StartVoidance(VoidanceInfo voidanceInfo)
        {
            try
            {
                ArgumentNullException.ThrowIfNull(voidanceInfo, nameof(voidanceInfo));
                var gateway = GetGateway(voidanceInfo.ProviderCode);
                if (gateway == null)
                {
                    return WarnAndFail($"no gateway with provider code {voidanceInfo.ProviderCode} found", "voidance", voidanceInfo.ID);
                }

                var voidanceGateway = gateway as IVoidanceGateway;
                if (voidanceGateway == null)
                {
                    return WarnAndFail($"gateway {gateway.Name} does not support voiding", "voidance", voidanceInfo.ID);
                }

                Log.Info($"paymentengine start voidance for payment {voidanceInfo.ID} trans:{voidanceInfo.TransactionID} on gateway {gateway.GetType().Name}");
                return voidanceGateway.StartVoidance(new(voidanceInfo));
            }
            catch (Exception ex)
            {
                Log.Error(ex, $"paymentengine error in refund");
                return new TransactionFailed(ex.Message);
            }
        }

        public static bool SupportsRefund(string providerCode)
        {
            return GetGateway(providerCode) is IRefundGateway;
        }

        /// <summary>
        /// The refund ID is generated and reported to contextCallback before the gateway checks, so
        /// the caller gets an ID even for refunds that then fail.
        /// </summary>
        public static TransactionResult StartRefund(RefundInfo refundInfo, Action<TransactionContext> contextCallback)
        {
            try
            {
                ArgumentNullException.ThrowIfNull(refundInfo, nameof(refundInfo));
                var gateway = GetGateway(refundInfo.ProviderCode);
                var idRefund = GenerateUniquePaymentId();
                contextCallback(new TransactionContext(idRefund, gateway?.ProviderCode));

                if (gateway == null)
                {
                    return WarnAndFail($"no gateway with provider code {refundInfo.ProviderCode} found", "refund", refundInfo.OriginalID);
                }

                var refundGateway = gateway as IRefundGateway;
                if (refundGateway == null)
                {
                    return WarnAndFail($"gateway {gateway.Name} does not support refunds", "refund", refundInfo.OriginalID);
                }

                Log.Info($"paymentengine start refund for payment {refundInfo.OriginalID} trans:{refundInfo.OriginalTransactionID} amount {refundInfo.Amount} {refundInfo.Currency} on gateway {gateway.GetType().Name}");
                return refundGateway.StartRefund(new(idRefund, refundInfo));
            }
            catch (Exception ex)
            {
                Log.Error(ex, $"paymentengine error in refund");
                return new TransactionFailed(ex.Message);
            }
        }

        /// <summary>
        /// A missing amount is read as 0. The result type selects the reply text, which is traced
        /// and sent to the browser.
        /// </summary>
        private static void TestStartRefund(HttpHandlerArgs args)
        {
            var request = args.Request;
            var id = request.HeaderAction[IdPaymentParameterName];
            var result = StartRefund(new RefundInfo()
            {
                OriginalID = id,
                OriginalTransactionID = request.HeaderAction["transactionid"],
                ProviderCode = request.HeaderAction["providercode"],
                Amount = Tools.GetAmountFromString(request.HeaderAction["amount"] ?? "0"),
                Currency = request.HeaderAction["currency"],
                Reason = request.HeaderAction["reason"],
            }, ctx =>
            {
                System.Diagnostics.Trace.WriteLine($"refund started with id {ctx.ID}");
            });
            var message = result switch
            {
                TransactionFailed failed => $"refund {id} failed: {failed.Message}",
                TransactionDelegated delegated => $"refund {id} delegated to provider: {delegated.Message}",
                TransactionSucceeded success => $"refund {id} success refundid:{success.TransactionInfo.TransactionID} amount:{success.TransactionInfo.Amount} {success.TransactionInfo.Currency} {success.Message}",
            };

            System.Diagnostics.Trace.WriteLine(message);
            args.Response = new HttpResponse(message);
        }

        static TransactionFailed WarnAndFail(string msg, string action, string id)
        {
            Log.Warning($"paymentengine {msg} - {action} of payment {id} not possible");
            return new TransactionFailed(msg);
        }
    }

    public class PaymentInfo
    {
        public string FirstName;
        public string LastName;
        public string Street;
        public string City;
        public string State;
        public string ZipCode;
        public string Country;
        public decimal Amount;
        public string Currency;
        public string InvoiceNumber;
        public string Description;
        public Languages Language;
        public PaymentMethod PaymentMethod;

        /// <summary>
        /// A blank invoice number returns Description unchanged, and a blank description returns
        /// the invoice number. Otherwise INV-7 and Your order give "INV-7, Your order".
        /// </summary>
        public string DescriptionWithInvoiceNumber()
        {
            if (string.IsNullOrWhiteSpace(InvoiceNumber))
            {
                return Description;
            }

            if (string.IsNullOrWhiteSpace(Description))
            {
                return InvoiceNumber;
            }

            return InvoiceNumber + ", " + Description;
        }
    }
}
