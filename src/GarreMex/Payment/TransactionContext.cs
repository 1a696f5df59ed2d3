/*
 * Pairs a transaction ID with the code of the provider that handles it.
 */
namespace GarreMex.Payment;

public record TransactionContext(string ID, string ProviderCode);
