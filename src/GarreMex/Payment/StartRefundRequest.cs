/*
 * Pairs a payment identifier with the refund details that are passed to StartRefund.
 */
namespace GarreMex.Payment;

public record StartRefundRequest(string IdPayment, RefundInfo Info);
