namespace Payment

{
    class Program
    {
        /// <summary>
        /// Starts the payment test web server: the simulated gateway on the address given as the
        /// first argument, by default 127.0.0.1:8080; each reported transaction is printed.
        /// </summary>
        static void Main(string[] args)
        {
            PaymentEngine.Init(trans => Console.WriteLine("transaction " + Newtonsoft.Json.JsonConvert.SerializeObject(trans, new Newtonsoft.Json.Converters.StringEnumConverter())), simulate: true);
            PaymentEngine.TestListen(args.Length > 0 ? args[0] : "127.0.0.1:8080", PaymentEngine.Gateways[0]);
        }

        /// <summary>
        /// Starts a payment for the amount and description on the first payment method offered and
        /// returns the URL the payer is sent to. The payer comes back to baseUrl's return page with
        /// idpayment.
        /// </summary>
        private static string DoPay(decimal amount, string idpayment, string description, string baseUrl)
        {
            string url = null;
            PaymentEngine.StartPayment(
                new PaymentInfo { Amount = amount, Description = description, PaymentMethod = PaymentEngine.PaymentMethods.FirstOrDefault() },
                baseUrl,
                ctx => $"{baseUrl}/{PaymentEngine.ReturnCommand}?{PaymentEngine.IdPaymentParameterName}={idpayment}",
                u => url = u);
            return url;
        }
    }
}
