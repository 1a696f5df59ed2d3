/*
 * Inputs for a gateway's StartPayment, including the customer-redirect callback.
 */
namespace GarreMex.Payment
{
    public record StartPaymentRequest(string IdPayment, PaymentInfo Info, string ReturnUrl, string CallbackUrl, Action<string> Forward);
}
