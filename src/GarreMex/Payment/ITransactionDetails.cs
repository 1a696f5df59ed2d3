namespace GarreMex.Payment;

/// <summary>
/// Gateway-specific details of a transaction, such as CreditCardDetails.
/// </summary>
public interface ITransactionDetails
{
}

/// <summary>
/// Gateway-specific verification results, such as CardVerificationDetails.
/// </summary>
public interface IVerificationDetails
{
}
