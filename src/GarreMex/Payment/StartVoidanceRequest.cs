/*
 * Wraps the voidance details that are passed to IVoidanceGateway.StartVoidance.
 */
namespace GarreMex.Payment;

public record StartVoidanceRequest(VoidanceInfo Info);
