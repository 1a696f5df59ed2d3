namespace GarreMex.Payment;

public class CardVerificationDetails : IVerificationDetails
{
  public string AVS; // NETS Address Verification Service results
  public string CAVV; // NETS Cardholder Authentication Verification Value
}
