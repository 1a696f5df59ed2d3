namespace Payment

{
    class Program
    {
        /// <summary>
        /// Always returns null for any arguments; no payment is started.
        /// </summary>
        private static string DoPay(decimal amount, string idpayment, string description, string baseUrl) => null;
    }
}
