using System;
using System.IO;
using System.Linq;
using PaymentServers;
using PaymentSystems.IdramClient;
using PaymentSystems.TelcellClient;

namespace PaymentSystemsExample
{
    /// <summary>
    /// Does a till's part for two of the payment clients, on the stand-in of the payment services
    /// (App.config points the clients' addresses at it): an order of several items is billed through
    /// Telcell (an invoice to the buyer's phone) and through Idram's dynamic QR; each QR image is written
    /// to a file beside the program and the payment's status is read.
    /// Usage: PaymentSystemsExample [order number, default ORD-1]
    /// </summary>
    static class Program
    {
        const string MerchantKey = "merchant-key";

        static void Main(string[] args)
        {
            var order = args.Length > 0 ? args[0] : "ORD-1";
            var items = new[]
            {
                new { Name = "Coffee", Quantity = 2, Price = 700m },
                new { Name = "Cheesecake", Quantity = 1, Price = 1500m },
                new { Name = "Water", Quantity = 3, Price = 300m },
            };
            var amount = items.Sum(i => i.Quantity * i.Price);
            var description = string.Join(", ", items.Select(i => $"{i.Name} x{i.Quantity}"));
            Console.WriteLine($"Order {order}: {description}; {amount} AMD");

            using (new PaymentServices(MerchantKey))
            {
                var telcell = new TelcellClient("shop-1", MerchantKey, amount, order, description);
                Console.WriteLine("Telcell invoice: " + telcell.CreateTransaction("37499000000"));
                Console.WriteLine("Telcell QR: " + SaveQR(telcell.GetQRUri(), "Telcell-" + order));
                Console.WriteLine("Telcell paid: " + telcell.PaymentConfirmed());

                var idram = new IdramClient("M-100", MerchantKey, amount, order, "Shop");
                Console.WriteLine("Idram QR: " + SaveQR(idram.GetQRUri(), "Idram-" + order));
                Console.WriteLine("Idram paid: " + idram.PaymentConfirmed());
            }
        }

        static string SaveQR(string file, string name)
        {
            var target = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, name + ".png");
            File.Copy(file, target, true);
            return target;
        }
    }
}
