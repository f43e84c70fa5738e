using System;
using System.Threading.Tasks;
using Connection.Layer.Csharp.Lib;
using Connection.Layer.Csharp.Lib.src.Model;

namespace Connection.Layer.Csharp.Lib.Example
{
    /// <summary>
    /// Pays an amount on the terminal through JalreraLibApi: starts up the adapter, connects the
    /// terminal (device 1), pays, prints the result and the receipt rows, shuts down. The gateway
    /// (005) must be running; the native client finds it at MPOS_GATEWAY_HOST / MPOS_GATEWAY_PORT
    /// (default 127.0.0.1:10000).
    ///
    ///     dotnet run --project 002_ConnectionLayerCsharpLib/Example -- AMOUNT
    ///
    /// AMOUNT is in cents: 1500 pays 15,00.
    /// </summary>
    public static class Program
    {
        /// <summary>Transaction result codes 1..9 of the connection layer.</summary>
        private static readonly string[] RESULTS =
        {
            "PERFORMED", "DENIED", "POS COMMUNICATION ERROR", "BANK HOST COMMUNICATION ERROR", "ABORTED BY USER",
            "INACTIVITY TIMEOUT", "POS ERROR", "POS BUSY", "NONE"
        };

        public static async Task<int> Main(string[] args)
        {
            int amount;
            if (args.Length != 1 || !int.TryParse(args[0], out amount) || amount <= 0)
            {
                Console.Error.WriteLine("usage: Example AMOUNT   (in cents: 1500 pays 15,00)");
                return 2;
            }

            JalreraLibApi api = new JalreraLibApi();
            if (!await api.Startup())
            {
                Console.Error.WriteLine("the adapter did not start: is the gateway running?");
                return 1;
            }
            int exitCode = 1;
            if (!await api.Connect(1))
            {
                Console.Error.WriteLine("the terminal did not connect");
            }
            else
            {
                Console.WriteLine("terminal " + api.GetPosId() + ", terminal id " + api.GetPosTerminalId());
                PaymentResult payment = await api.Payment(amount, 1, "", "");
                if (payment == null)
                {
                    Console.Error.WriteLine("no payment result");
                }
                else
                {
                    TransactionResult result = payment.responseBase;
                    int code = result.transactionResult;
                    Console.WriteLine("payment of " + (payment.amount / 100) + "," + (payment.amount % 100).ToString("D2") + ": "
                        + (code >= 1 && code <= RESULTS.Length ? RESULTS[code - 1] : code.ToString()));
                    Console.WriteLine("transaction " + result.transactionId + ", STAN " + result.stan + ", approval code "
                        + payment.approvalCode + ", card " + payment.pan);
                    for (int i = 0; i < result.receipt.numReceiptRows; i++)
                    {
                        Console.WriteLine("  | " + result.receipt.rows[i].text);
                    }
                    exitCode = code == 1 ? 0 : 1;
                }
            }

            // Shutdown returns at once; the adapter reports STOPPED once it has let the terminal go,
            // and only then can it be started again.
            api.Shutdown();
            DateTime end = DateTime.Now.AddSeconds(15);
            while (api.GetPosEvent() != "MOBILE_POS_ADAPTER_EVENT_STOPPED" && DateTime.Now < end)
            {
                await Task.Delay(100);
            }
            return exitCode;
        }
    }
}
