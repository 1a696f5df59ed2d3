/*
 * Data carriers shared by the engine and gateways. PaymentInfo holds customer and order details
 * for a payment. RefundInfo identifies the payment to refund by its id, PSP transaction id and
 * provider code, and the RefundResult records report the outcome.
 */
using ALBELOR.Net;
using ALBELOR.Sys;

namespace Payment
{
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
    public string Description;
    public Languages Language;
    public PaymentMethod PaymentMethod;
  }

  /// <summary>
  /// Required fields must be set in every object initializer, so a refund always names its original
  /// payment and gateway.
  /// </summary>
  public class RefundInfo
  {
    public required string OriginalID; // original ID passed to PSP
    public required string OriginalTransactionID; // transaction id returned from PSP
    public required string ProviderCode;
    public string Reason;
    public decimal Amount;
    public string Currency;
  }

  public abstract record RefundResult(string Message);
  public sealed record RefundSuccess(string TransactionID, decimal Amount, string Currency, string Message = null) : RefundResult(Message);
  public sealed record RefundPending(string Message) : RefundResult(Message);
  public sealed record RefundFailed(string Message) : RefundResult(Message);
}
