using System;
using ACL.Net;

namespace GarreMex.Payment;

public enum TransactionState
{
    Unknown,
    Success,
    Fail,
    Held,
    Pending,
    Authorized,
    Settling,
    Voided
}

public enum TransactionType
{
    Regular,
    Refund
}

public enum PaymentMethod
{
  None,
  CreditCard,
  PayPal,
  DebitCard,
  Sofort,
  BankTransfer,
  SEPA,
  GiroPay,
  Unknown
}

public interface IGateway
{
    /// <summary>
    /// A unique name for the gateway.
    /// </summary>
    string Name { get; }

    /// <summary>
    /// Kind of custom code.
    /// </summary>
    string ProviderCode { get; }

    /// <summary>
    /// Start a new payment transaction.
    /// </summary>
    /// <param name="request"></param>
    /// <returns>The initial state of the transaction.</returns>
    TransactionResult StartPayment(StartPaymentRequest request);

    HttpResponse? HandleCallback(HttpRequest request);

    /// <summary>
    /// The OnTransaction notification.
    /// </summary>
    Action<TransactionInfo> OnTransaction { set; }

    /// <summary>
    /// Which payment methods are supported.
    /// </summary>
    PaymentMethod[] PaymentMethods { get; }

    /// <summary>
    /// False when disabled by the administrator, true otherwise.
    /// </summary>
    bool Active { get; }
}

public interface IRefundGateway : IGateway
{
  TransactionResult StartRefund(StartRefundRequest request);
}

public interface IVoidanceGateway : IGateway
{
  TransactionResult StartVoidance(StartVoidanceRequest request);
}
