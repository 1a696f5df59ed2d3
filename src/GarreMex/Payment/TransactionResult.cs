/*
 * Of the three results here, only success carries a TransactionInfo; the other two hold just a
 * message.
 */
namespace GarreMex.Payment;

public abstract record TransactionResult(string Message);

public sealed record TransactionSucceeded(TransactionInfo TransactionInfo, string Message = null) : TransactionResult(Message);

public sealed record TransactionDelegated(string Message) : TransactionResult(Message);

public sealed record TransactionFailed(string Message) : TransactionResult(Message);
