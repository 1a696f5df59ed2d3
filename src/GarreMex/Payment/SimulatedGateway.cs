/*
 * Simulates a gateway without an external provider: it offers every PaymentMethod and completes
 * refunds at once. For payments, it sends the customer to the engine's own callback URL, where
 * HandleCallback first shows Pending, Fail and Success links. Following a link calls
 * HandleCallback again with a state, which builds a TransactionInfo and reports it through
 * OnTransaction. The engine wires OnTransaction to its own handler.
 */
using ACL.Net;
using System.Net;

namespace GarreMex.Payment
{
    public class SimulatedGateway : IGateway, IRefundGateway
    {
        PaymentMethod[] paymentMethods;

        override public string ToString() => Name;

        public bool Active => true;

        /// <summary>
        /// Filled lazily with every enum value, so GetGatewayForPaymentMethod finds this gateway
        /// for any method.
        /// </summary>
        public PaymentMethod[] PaymentMethods => paymentMethods ??= Enum.GetValues<PaymentMethod>();

        public string Name => "Simulation";

        public string ProviderCode => "simulation";

        public Action<TransactionInfo> OnTransaction { private get; set; }

        /// <summary>
        /// Sends the customer to its own callback URL with the ID, the method, the amount in
        /// invariant culture (45.3, never 45,3) and the encoded return URL. It returns delegated
        /// because the outcome arrives later through HandleCallback.
        /// </summary>
        public TransactionResult StartPayment(StartPaymentRequest request)
        {
            var info = request.Info;
            var url = request.CallbackUrl +
                "?" + PaymentEngine.IdPaymentParameterName + "=" + request.IdPayment +
                "&paymentMethod=" + info.PaymentMethod +
                "&amount=" + info.Amount.ToString(System.Globalization.CultureInfo.InvariantCulture) +
                "&" + nameof(request.ReturnUrl) + "=" + WebUtility.UrlEncode(request.ReturnUrl);
            System.Diagnostics.Trace.WriteLine("start payment transaction simulation " + url);
            request.Forward(url);
            return new TransactionDelegated(null);
        }


        /// <summary>
        /// Succeeds at once with a new GUID as transaction ID; nothing goes through OnTransaction.
        /// </summary>
        public TransactionResult StartRefund(StartRefundRequest request)
        {
            var info = request.Info;
            System.Diagnostics.Trace.WriteLine($"simulated refund for payment {info.OriginalID} trans:{info.OriginalTransactionID} amount {info.Amount} {info.Currency} reason {info.Reason}");
            return new TransactionSucceeded(new()
            {
                ID = request.IdPayment,
                TransactionID = Guid.NewGuid().ToString(),
                OriginalID = request.Info.OriginalID,
                OriginalTransactionID = request.Info.OriginalTransactionID,
                ProviderCode = ProviderCode,
                Type = TransactionType.Refund,
                Timestamp = DateTimeOffset.UtcNow,
                State = TransactionState.Success,
                Amount = info.Amount,
                Currency = info.Currency
            }, "simulated refund");
        }

        public HttpResponse HandleCallback(HttpRequest request)
        {
            // On the first visit there is no state parameter, so nothing is reported and state
            // keeps the enum default.
            if (Enum.TryParse<TransactionState>(request.HeaderAction["State".ToLower()], out var state))
            {
                var id = request.HeaderAction[PaymentEngine.IdPaymentParameterName];
                var amount = request.HeaderAction["amount"];
                System.Diagnostics.Trace.WriteLine($"incoming simulated callback idpayment:{id} amount:{amount} {state} {request.FullRequestLine}");

                var trans = new TransactionInfo() { ID = id, TransactionID = Guid.NewGuid().ToString(), ProviderCode = ProviderCode, State = state };
                if (Enum.TryParse<PaymentMethod>(request.HeaderAction["paymentmethod"], out var method) && method == PaymentMethod.CreditCard)
                {
                    trans.Details = new CreditCardDetails()
                    {
                        CardNumberLastDigits = "XXXX-1234",
                        CardHolder = "Donald Duck",
                        CardCompany = "Visa",
                        CardExpiry = "06/30"
                    };
                }
                // Amount, a fixed EUR currency and a timestamp are set only on success.
                if (trans.State == TransactionState.Success)
                {
                    trans.Amount = Tools.GetAmountFromString(amount);
                    trans.Currency = "EUR";
                    trans.Timestamp = DateTime.UtcNow;
                }
                OnTransaction?.Invoke(trans);
            }

            var url = request.FullRequestLine;
            var returnUrl = request.HeaderAction["ReturnUrl".ToLower()];
            // If state equals Unknown, the page shows one link per outcome, each the current
            // request line plus &State=<outcome>; otherwise it shows the reported state. Return
            // leads to the URL passed on by StartPayment.
            return new HttpResponse(
                TagHtml("html",
                    TagHtml("body",
                        TagHtml("h1",
                            TagHtml("p", "Gateway Simulation") +
                            (state == TransactionState.Unknown ?
                                SimulateCallback(url, TransactionState.Pending) +
                                SimulateCallback(url, TransactionState.Fail) +
                                SimulateCallback(url, TransactionState.Success) :
                                TagHtml("p", state.ToString())) +
                            TagHRef(returnUrl, "Return")))));
        }

        public static string TagHtml(string tag, string content) => $"<{tag}>{content}</{tag}>";
        /// <summary>
        /// Only the href is HTML-encoded; the link text goes in unchanged.
        /// </summary>
        public static string TagHRef(string href, string text) => TagHtml("p", $"<a href=\"{WebUtility.HtmlEncode(href)}\">{text}</a>");
        static string SimulateCallback(string url, TransactionState state)
        {
            return TagHtml("p", TagHRef(url + $"&{nameof(TransactionInfo.State)}=" + state, state.ToString()));
        }
    }
}
