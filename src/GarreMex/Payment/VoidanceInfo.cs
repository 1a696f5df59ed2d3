/*
 * Names a transaction to void and its provider, with an optional reason.
 */
namespace GarreMex.Payment;

public class VoidanceInfo
{
  public required string ID;
  // TransactionInfo - Ngenius
  public required string TransactionID;
  public required string ProviderCode;

  public string Reason;
}
