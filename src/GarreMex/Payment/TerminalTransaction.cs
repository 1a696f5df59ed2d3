/*
 * Flat record of a terminal card payment: card data, payment and transaction identifiers, status,
 * amount and currency.
 */
namespace GarreMex.Payment;

public class TerminalTransaction
{
  public bool Ok;
  public string CardType;
  public string CardNumber;
  public string CardHolder;
  public string CardExpiry;
  public string IDPayment, TransactionID;
  public string Status;
  public decimal Amount;
  public string Currency;
}
