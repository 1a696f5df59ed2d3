/*
 * Holds the card data for a transaction and is attached through the ITransactionDetails interface.
 */
namespace GarreMex.Payment;


public class CreditCardDetails : ITransactionDetails
{
    public string CardNumberLastDigits;
    public string CardHolder;
    public string CardCompany;
    public string CardExpiry;
}
