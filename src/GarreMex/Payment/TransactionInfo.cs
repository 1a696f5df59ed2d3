/*
 * Describes one transaction, as passed to IGateway.OnTransaction or carried by
 * TransactionSucceeded, with its state, amount and optional card and verification details.
 */
using System;

namespace GarreMex.Payment;

public class TransactionInfo
{
  public required string ID;
  public required string TransactionID;
  
  // Member Refund.IdPayment
  public string OriginalID;

  // VoidanceInfo.TransactionID
  // RefundInfo.OriginalTransactionID
  public string OriginalTransactionID;
  
  // StartPaymentRequest.Info.Context.ProviderCode
  // StartVoidanceRequest.Info.TransactionInfo.ProviderCode
  // StartRefund.RefundInfo.TransactionID.TransactionInfo.ProviderCode
  public required string ProviderCode;

  public TransactionType Type;
  public string Reason;
  public DateTimeOffset Timestamp;
  public TransactionState State;
  /// <summary>
  /// Paid is computed, not stored, and is true only for Success, so Authorized or Settling still
  /// read as unpaid.
  /// </summary>
  public bool Paid => State == TransactionState.Success;
  public decimal Amount;
  public string Currency;
  public ITransactionDetails Details;
  public IVerificationDetails Verification;
}
