/*
 * Defines payment gateway contracts, a small HTTP listener, a webhook reconciler, shared payment
 * records, HTML, hash and amount helpers, and a simulated gateway. A gateway's StartPayment hands
 * the customer a URL through the request's Forward delegate. Its HandleCallback later turns the
 * provider's request into a TransactionInfo and passes it to the OnTransaction sink. In the
 * simulation, StartPayment forwards to the callback URL itself, and that page offers links that
 * come back with a State parameter. WebHookManager keeps one registered webhook URL per instance
 * and serialises provider calls with a lock.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.Linq;
using ACL.Net;
using ACL.Sys;
using ACL.UI;
using ACL.UI.Web;
// ReSharper disable InconsistentNaming

namespace Payment
{
    #region Infrastructure
    #region Interfaces
    public interface IGateway
    {
        string Name { get; }
        string ProviderCode { get; }   // must be unique for each gateway
        void StartPayment(StartPaymentRequest request);
        HttpResponse HandleCallback(HttpRequest request);
        /// <summary>
        /// Write-only sink; SimulatedGateway calls it directly from HandleCallback, so it must be
        /// assigned before any callback is handled or that call throws.
        /// </summary>
        Action<TransactionInfo> OnTransaction { set; }
        PaymentMethod[] PaymentMethods { get; }
        bool Active { get; }
    }
    /// <summary>
    /// Refunds complete synchronously and return a RefundResult, unlike payments, which report back
    /// later through OnTransaction.
    /// </summary>
    public interface IRefundGateway : IGateway
    {
        RefundResult StartRefund(StartRefundRequest request);
    }
    #endregion

    #region WebServer
    public class WebServer
    {
        /// <summary>
        /// Read on every request by RequestCallback, so replacing it after construction changes how
        /// later requests are handled.
        /// </summary>
        public Action<HttpHandlerArgs> HandleRequest;

        public WebServer(Action<HttpHandlerArgs> handleRequest)
        {
            HandleRequest = handleRequest;
        }

        /// <summary>
        /// One ProtocolSocket is created per address string; the sockets are not stored, and with
        /// no arguments nothing listens.
        /// </summary>
        public void Listen(params string[] addrPorts)
        {
            foreach (var addrPort in addrPorts)
#pragma warning disable CA1416
                new ProtocolSocket(new IPAddressAndPort(addrPort), RequestCallback);
#pragma warning restore CA1416
        }

        /// <summary>
        /// A request that is not yet Ready yields null; a ready one is cast to HttpRequest, given
        /// to HandleRequest, and whatever response the handler set on args is returned.
        /// </summary>
        private IProtocolResponse RequestCallback(ProtocolRequest request)
        {
            if (!request.Ready)
                return null;
#pragma warning disable CA1416
            var args = new HttpHandlerArgs(null, (HttpRequest)request);
            HandleRequest(args);
            return args.Response;
#pragma warning restore CA1416
        }
    }
    #endregion

    #region WebHookManager

    /// <summary>
    /// Subclasses supply the provider calls; Register reuses a webhook whose URL matches, otherwise
    /// deletes every listed webhook and creates one for the URL.
    /// </summary>
    public abstract class WebHookManager<T>
    {
        /// <summary>
        /// URL last confirmed or created; repeated Register calls with the same URL return without
        /// touching the provider.
        /// </summary>
        private string RegisteredWebhookUrl;

        private readonly object Lock = new();

        protected abstract IEnumerable<T?> GetList();
        protected abstract T Create(string url);
        protected abstract void Delete(T webhook);
        protected abstract string GetInfo(T webhook);

        protected abstract string GetUrl(T webhook);

        public void Register(string url)
        {
            // Unlocked fast path; the check is repeated inside the lock so two threads registering
            // the same URL cannot both create a webhook.
            if (RegisteredWebhookUrl == url)
                return;
            lock (Lock)
            {
                if (RegisteredWebhookUrl == url)
                    return;
                // Materialised once so the match search and the cleanup loop see the same list.
                var webhooks = GetList().ToArray();
                var existing = webhooks.FirstOrDefault(h => GetUrl(h) == url);
                if (existing != null)
                {
                    RegisteredWebhookUrl = url;
                    Trace.WriteLine("existing webhook " + GetInfo(existing));
                    return;
                }
                // Reached only when no webhook matches, so every listed webhook is removed, not
                // just ones this manager created.
                foreach (var webhook in webhooks)
                {
                    Trace.WriteLine("cleanup stale webhook " + GetInfo(webhook));
                    Delete(webhook);
                }
                var newhook = Create(url);
                Trace.WriteLine("new webhook " + GetInfo(newhook));
                RegisteredWebhookUrl = url;
            }
        }
    }
    #endregion

    #endregion

    #region Implementation
    public enum PaymentMethod { None, CreditCard, PayPal, DebitCard, Sofort, BankTransfer, SEPA, GiroPay }
    /// <summary>
    /// Unknown is the default value; SimulatedGateway uses it to tell that no State parameter
    /// arrived.
    /// </summary>
    public enum TransactionState { Unknown, Success, Fail, Pending, Authorized }

    #region Transaction Context
    public record TransactionContext(string ID, string ProviderCode); // everything we get in the callback (in addition to the Transaction data)
    #endregion

    #region Transaction Info
    public record CreditCardDetails(string CardNumberLastDigits, string CardHolder, string CardCompany, string CardExpiry) : ITransactionDetails;
    /// <summary>
    /// Paid is true only for Success; Pending and Authorized count as not paid.
    /// </summary>
    public class TransactionInfo
    {
        public required string ID;               // our payment ID (part of the query url)
        public required string TransactionID;    // provider defined transaction ID

        public string OriginalID;                // our payment ID for the original transaction (if this is a refund)
        public string OriginalTransactionID;     // provider transaction ID for the original transaction (if this is a refund)
        public DateTimeOffset Timestamp;
        public TransactionState State;
        public decimal Amount;                   // as received from gateway can be in sub unit
        public string Currency;                  // iso code
        public ITransactionDetails Details;
        public bool Paid => State == TransactionState.Success;
    }
    #endregion

    #region Terminal Transaction
    public class TerminalTransaction
    {
        public bool Ok;
        public string CardType;
        public string CardNumber;
        public string CardHolder;
        public string CardExpiry;
        public string IDPayment;
        public string TransactionID;
        public string Status;
        public decimal Amount;
        public string Currency;
    }
    #endregion

    #region Start Payment Request 
    /// <summary>
    /// Forward receives the URL the customer should be sent to next; the simulation passes its own
    /// callback URL with query parameters.
    /// </summary>
    public record StartPaymentRequest(string IdPayment, PaymentInfo Info, string ReturnUrl, string CallbackUrl, Action<string> Forward);

    #endregion

    #region Start Refund Request

    public record StartRefundRequest(string IdPayment, RefundInfo Info);
    #endregion

    #region Helper
    public static class Tools
    {
        /// <summary>
        /// Replaced by GetFormPage; the only placeholder handled.
        /// </summary>
        private const string FormPlaceholder = "${form}";

        public const string URLParameter = "url";
        public const string PaymentMethodParameter = "pm";

        /// <summary>
        /// Appends field, value and delimiter with nothing in between, so field must carry its own
        /// "=", and a trailing delimiter remains: EncodeVal(sb, "a=", "x y") appends "a=x+y&amp;".
        /// Null or empty values skip the field entirely, and the value is URL-encoded only for the
        /// "&amp;" delimiter.
        /// </summary>
        public static void EncodeVal(System.Text.StringBuilder sb, string field, string val, string delimiter = "&")
        {
            if (string.IsNullOrEmpty(val))
                return;
            sb.Append(field);

            if (delimiter == "&")
                val = System.Net.WebUtility.UrlEncode(val);

            sb.Append(val);
            sb.Append(delimiter);
        }

        private static string GetHiddenInputField(string name, string value)

        {
            return $"<input type=\"hidden\" name=\"{name}\" value=\"{System.Net.WebUtility.HtmlEncode(value)}\">";
        }

        /// <summary>
        /// The action URL and each value are HTML-encoded; each tuple becomes one hidden input in
        /// the order given.
        /// </summary>
        public static string GetPostFormHtml(string url, params (string, string)[] formFields)
        {
            var inputFields = formFields.Select(kvp => GetHiddenInputField(kvp.Item1, kvp.Item2));
            return $"<form method=\"post\" action=\"{System.Net.WebUtility.HtmlEncode(url)}\">{string.Concat(inputFields)}</form>";
        }

        /// <summary>
        /// The body's onload submits the first form, so the browser posts it without user action.
        /// </summary>
        public static string GetFormSubmitPage(string formHtml)
        {
            return "<html><body onload=\"document.forms[0].submit()\">" + formHtml +
                   "</body></html>";
        }

        // Formhtml is inserted as replacement for ${form} in the page template
        public static string GetFormPage(string formHtml, string pageTemplateHtml = null)
        {
            // A null template falls back to a minimal page with a viewport meta tag; every
            // "${form}" occurrence is replaced, and a template without it comes back unchanged.
            var pageTemplate = pageTemplateHtml ??
                               "<html>\n" +
                               "<head>\n" +
                               "    <meta name=\"viewport\" content=\"width=device-width, initial-scale=1\">\n" +
                               "</head>\n" +
                               "<body>${form}</body>\n" +
                               "</html>";
            // currently the only replacement supported
            return pageTemplate.Replace(FormPlaceholder, formHtml);
        }
        // return hexadecimal string representation
        public static string SHA1HashStringForString(string s, System.Text.Encoding encoding = null)
        {
            using var sha = System.Security.Cryptography.SHA1.Create();
            return SHAHashStringForString(s, sha, encoding);
        }

        private static string SHAHashStringForString(string s, System.Security.Cryptography.HashAlgorithm hashAlgo, System.Text.Encoding encoding = null)
        {
            // A null encoding means UTF-8.
            return HexStringFromBytes(hashAlgo.ComputeHash((encoding ?? System.Text.Encoding.UTF8).GetBytes(s)));
        }
        /// <summary>
        /// Two uppercase hex digits per byte, e.g. bytes 0x0A, 0xFF give "0AFF".
        /// </summary>
        public static string HexStringFromBytes(byte[] bytes)
        {
            var sb = new System.Text.StringBuilder(bytes.Length * 2);
            foreach (var b in bytes)
            {
                var hex = b.ToString("X2");
                sb.AppendFormat(hex);
            }
            return sb.ToString();
        }

        /// <summary>
        /// Parses with the invariant culture and NumberStyles.Number, then scales: "1,234.50" gives
        /// 1234.50, and factor 0.01 turns "1250" into 12.50. A parse failure is traced and
        /// rethrown.
        /// </summary>
        public static decimal GetAmountFromString(string text, decimal factor = 1.0m)
        {
            try
            {
                return decimal.Parse(text, System.Globalization.NumberStyles.Number, System.Globalization.CultureInfo.InvariantCulture) * factor;
            }
            catch
            {
                Trace.WriteLine("error parsing amount value " + text);
                throw;
            }
        }

        /// <summary>
        /// Uppercase hex unless lowerCase is set.
        /// </summary>
        public static string GetMD5Hash(string text, bool lowerCase = false)
        {
            var result = HexStringFromBytes(System.Security.Cryptography.MD5.HashData(System.Text.Encoding.UTF8.GetBytes(text)));

            return lowerCase
                ? result.ToLower()
                : result;
        }

        /// <summary>
        /// The return URL is Base64Url-encoded so it travels as a single query value; pm carries
        /// the enum name, e.g. "CreditCard".
        /// </summary>
        public static string GetCallbackUrlWithBase64ReturnUrlParameter(StartPaymentRequest request)
        {
            return $"{request.CallbackUrl}?{URLParameter}={Base64UrlEncoder.Encode(request.ReturnUrl)}&{PaymentMethodParameter}={request.Info.PaymentMethod}";
        }

        /// <summary>
        /// Reverses GetCallbackUrlWithBase64ReturnUrlParameter: decodes the url parameter and
        /// redirects there, or returns null when it is absent so the caller can respond another
        /// way.
        /// </summary>
        public static HttpResponse? ForwardToBase64ReturnUrlParameter(HttpRequest request)
        {
            var urlParam = request[URLParameter];
            if (urlParam != null)
            {
                return HttpResponse.Redirect(Base64UrlEncoder.Decode(urlParam), false);
            }
            return null;
        }

        /// <summary>
        /// Resolves &lt;exe directory&gt;/../etc/&lt;pluginName&gt;.json to an absolute path.
        /// </summary>
        public static string GetFullEtcPath(string pluginName)
        {
            return System.IO.Path.GetFullPath(System.IO.Path.Combine(ACL.Sys.Tools.ExeDirectory, "..", "etc", pluginName + ".json"));
        }
    }
    #endregion

    #region Simulation
    public class SimulatedGateway : IGateway, IRefundGateway
    {
        /// <summary>
        /// When null, PaymentMethods fills it with every enum value, None included; assigning it
        /// first restricts the list.
        /// </summary>
        public PaymentMethod[] _PaymentMethods;

        public override string ToString() => Name;
        public bool Active => true;

        public PaymentMethod[] PaymentMethods => _PaymentMethods ??= Enum.GetValues<PaymentMethod>().ToArray();

        public string Name => "Simulation";
        public string ProviderCode => "simulation";

        public Action<TransactionInfo> OnTransaction { private get; set; }
        public Action<RefundInfo> OnRefund { private get; set; }

        public void StartPayment(StartPaymentRequest request)
        {
            var pInfo = request.Info;
            // Amount is written with the invariant culture so GetAmountFromString can parse it
            // back on the callback; HandleCallback reads these parameters under lower-case names.
            var forward = $"{request.CallbackUrl}?idpayment={request.IdPayment}&paymentMethod={pInfo.PaymentMethod}&amount={pInfo.Amount.ToString(System.Globalization.CultureInfo.InvariantCulture)}&ReturnUrl={System.Net.WebUtility.UrlEncode(request.ReturnUrl)}";
            Trace.WriteLine("start payment transaction simulation " + forward);
            request.Forward(forward);
        }

        /// <summary>
        /// Always reports success with a fresh GUID as refund ID, echoing the requested amount and
        /// currency.
        /// </summary>
        public RefundResult StartRefund(StartRefundRequest request)
        {
            var info = request.Info;
            Trace.WriteLine($"simulated refund for payment {info.OriginalID} trans:{info.OriginalTransactionID} amount {info.Amount} {info.Currency} reason {info.Reason}");
            return new RefundSuccess(Guid.NewGuid().ToString(), info.Amount, info.Currency, "simulated refund");
        }

        public HttpResponse HandleCallback(HttpRequest request)
        {
            // The first visit has no State, so parsing fails and paymentState stays Unknown; the
            // page then shows three links that reload this URL with State appended. A parsed
            // value, even "Unknown", is reported to OnTransaction.
            if (Enum.TryParse<TransactionState>(request.HeaderAction["State".ToLower()], out var paymentState))
            {
                var tid = request.HeaderAction["idpayment"];
                var amount = request.HeaderAction["amount"];
                Trace.WriteLine($"incoming simulated callback idpayment:{tid} amount:{amount} {paymentState} {request.FullRequestLine}");
                var forward = new TransactionInfo { ID = tid, TransactionID = Guid.NewGuid().ToString(), State = paymentState };
                // Only CreditCard gets fixed sample card details.
                if (Enum.TryParse<PaymentMethod>(request.HeaderAction["paymentmethod"], out var method) && method == PaymentMethod.CreditCard)
                {
                    forward.Details = new CreditCardDetails("XXXX-XXXX-XXXX-1234", "Donald Duck", "Visa", "06/2030");
                }

                // Amount, currency and timestamp are filled only for Success; other states report
                // a zero amount and default timestamp.
                if (forward.State == TransactionState.Success)
                {
                    forward.Amount = Tools.GetAmountFromString(amount);
                    forward.Currency = "EUR";
                    forward.Timestamp = DateTime.UtcNow;
                }
                OnTransaction(forward);
            }
            // The page shows either the reported state or the three simulation links, followed by
            // a Return link to the returnurl parameter.
            var fullRequestLine = request.FullRequestLine;
            var returnUrl = request.HeaderAction["ReturnUrl".ToLower()];
            var response = new HttpResponse(
                TagHtml("html", 
                TagHtml("body",
                TagHtml("h1",
                    TagHtml("p", "Gateway Simulation") +
                    (paymentState != TransactionState.Unknown
                        ? TagHtml("p", paymentState.ToString())
                        : SimulateCallback(fullRequestLine, TransactionState.Pending) +
                          SimulateCallback(fullRequestLine, TransactionState.Fail) +
                          SimulateCallback(fullRequestLine, TransactionState.Success)) +
                    TagHRef(returnUrl, "Return")
                )
                )),
                HttpCompressionModes.None
            );

            return response;
        }
        /// <summary>
        /// Content is inserted as given, without HTML encoding.
        /// </summary>
        public static string TagHtml(string tag, string content)
        {
            return $"<{tag}>{content}</{tag}>";
        }
        public static string TagHRef(string href, string text)
        {
            return TagHtml("p", $"<a href=\"{System.Net.WebUtility.HtmlEncode(href)}\">{text}</a>");
        }
        /// <summary>
        /// Appends "&amp;State=" directly, relying on the URL already having a query string, as the
        /// StartPayment forward URL does.
        /// </summary>
        static string SimulateCallback(string url, TransactionState state)
        {
            return TagHtml("p", TagHRef($"{url}&State={state}", state.ToString()));
        }
    }
    #endregion

    #endregion
}
