/*
 * Describes a refund: the identifiers and provider code are required at creation, and the other
 * fields are optional.
 */
namespace GarreMex.Payment;

public class RefundInfo
{
    public required string OriginalID;
    public required string OriginalTransactionID;
    public required string ProviderCode;

    public string Reason;
    public decimal Amount;
    public string Currency;
}
