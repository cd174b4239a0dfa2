// Stand-in for the Armenian fiscal cash register: a plain TCP listener on 127.0.0.1 and a free port
// that answers the ECR client of QuataVik.ECRConnector as the device does, for every operation the
// client sends (1 cashiers and departments, 2 login, 3 logout, 4 receipt, 5 last receipt, 6 return
// receipt, 7 header/footer, 8 logo, 9 fiscal X/Z report, 10 get receipt, 11 cash in/out). It keeps the
// receipts it takes (numbers, lines, totals, payments, returned quantities) and the cash moves, refuses
// what the register refuses with the register's codes, and prints each document as text on Paper.
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Net;
using System.Net.Sockets;
using System.Runtime.Serialization.Json;
using System.Security.Cryptography;
using System.Text;
using System.Threading;

namespace ECRSimulator
{
    public sealed class CashRegister : IDisposable
    {
        static readonly byte[] Header = { 0xD5, 0x80, 0xD4, 0xB4, 0xD5, 0x84, 0x00, 0x05 };

        const int OK = 200, WrongPassword = 101, WrongSession = 102, WrongHeader = 103, WrongSeq = 104,
            WrongUserPin = 111, NoSuchUser = 112, NoUser = 121, LastReceiptOfAnotherCashier = 142, NoDepartment = 151,
            PaidLess = 152, AmountNotPositive = 154, PriceQtyNotPositive = 159, NonCashOverTotal = 167,
            WrongReportFilters = 169, WrongReportPeriod = 170, NotAProductReceipt = 172, NoReturnReceipt = 174,
            WrongReturnCrn = 175, NoLastReceipt = 176, BadReturnAmount = 178, NoReturnList = 180,
            BadReturnQuantity = 181, ReturnOfAReturn = 182, BadPrepaymentSum = 186, ListDuringPrepayment = 187,
            CashInOutNotPositive = 191, BadRequest = 400, BadOpCode = 404;
        const int ModePrepayment = 3;

        readonly TcpListener listener = new TcpListener(IPAddress.Loopback, 0);
        readonly object sync = new object();
        readonly string password;
        readonly byte[] passwordKey = new byte[24];
        byte[] sessionKey;
        int lastSeq;
        Cashier loggedIn;
        readonly Dictionary<int, Sale> receipts = new Dictionary<int, Sale>();
        readonly List<CashMove> cashMoves = new List<CashMove>();
        List<HeaderFooter> headers = new List<HeaderFooter>(), footers = new List<HeaderFooter>();
        byte[] logo;

        public List<Cashier> Cashiers { get; } = new List<Cashier>();
        public List<Department> Departments { get; } = new List<Department>();
        public string Crn { get; set; } = "00000001";
        public int Port => ((IPEndPoint)listener.LocalEndpoint).Port;
        /// <summary>The register's printer: every receipt, copy, report and cash slip is written here.</summary>
        public TextWriter Paper { get; set; } = TextWriter.Null;

        /// <summary>A receipt the register took. Time is the register's own clock, which fiscal reports filter on.</summary>
        sealed class Sale
        {
            public int Number, Mode, Cashier, Ref;
            public bool IsReturn;
            public DateTime Time;
            public double TimeMs;
            public List<ReceiptItem> Items = new List<ReceiptItem>();
            public decimal[] Returned = new decimal[0];
            public decimal Total, Cash, Card, Prepayment;
        }

        sealed class CashMove
        {
            public DateTime Time;
            public int Cashier;
            public decimal Amount;
        }

        public CashRegister(string password)
        {
            this.password = password;
            using (var sha = SHA256.Create())
                Array.Copy(sha.ComputeHash(Encoding.UTF8.GetBytes(password)), passwordKey, 24);
            listener.Start();
            new Thread(Accept) { IsBackground = true }.Start();
        }

        void Accept()
        {
            try
            {
                while (true)
                {
                    var client = listener.AcceptTcpClient();
                    new Thread(() => Serve(client)) { IsBackground = true }.Start();
                }
            }
            catch (SocketException) { }
            catch (ObjectDisposedException) { }
        }

        void Serve(TcpClient client)
        {
            using (client)
            using (var stream = client.GetStream())
            {
                try
                {
                    byte[] head;
                    while ((head = ReadExactly(stream, 12)) != null)
                    {
                        byte[] body = ReadExactly(stream, (head[10] << 8) | head[11]);
                        if (body == null) return;
                        int status;
                        byte[] reply;
                        lock (sync)
                            status = Handle(head, body, out reply);
                        Answer(stream, status, reply);
                    }
                }
                catch (IOException) { }
            }
        }

        static byte[] ReadExactly(Stream stream, int count)
        {
            var buffer = new byte[count];
            for (int read = 0, n; read < count; read += n)
                if ((n = stream.Read(buffer, read, count - read)) == 0) return null;
            return buffer;
        }

        /// <summary>Reply: 11-byte header with the status at 5-6 and the payload length at 7-8, then the payload.</summary>
        static void Answer(Stream stream, int status, byte[] payload)
        {
            payload = payload ?? new byte[0];
            var message = new byte[11 + payload.Length];
            Array.Copy(Header, message, 5);
            message[5] = (byte)(status >> 8); message[6] = (byte)status;
            message[7] = (byte)(payload.Length >> 8); message[8] = (byte)payload.Length;
            payload.CopyTo(message, 11);
            stream.Write(message, 0, message.Length);
        }

        int Handle(byte[] head, byte[] body, out byte[] reply)
        {
            reply = null;
            if (!head.Take(8).SequenceEqual(Header)) return WrongHeader;
            byte op = head[8];
            bool byPassword = op == 1 || op == 2;
            byte[] key = byPassword ? passwordKey : sessionKey;
            if (key == null) return WrongSession;
            Request request;
            try
            {
                request = Read<Request>(Crypt(key, body, false));
            }
            catch (Exception)
            {
                return byPassword ? WrongPassword : WrongSession;
            }
            if (byPassword && request.Password != password) return WrongPassword;
            // Header/footer and logo requests carry no sequence number.
            if (!byPassword && op != 7 && op != 8)
            {
                if (request.Seq <= lastSeq) return WrongSeq;
                lastSeq = request.Seq;
            }

            object answer = null;
            int status = OK;
            switch (op)
            {
                case 1:
                    answer = new OperatorsReply { Cashiers = Cashiers, Departments = Departments };
                    break;
                case 2:
                    var cashier = Cashiers.FirstOrDefault(c => c.Id == request.Cashier);
                    if (cashier == null) return NoSuchUser;
                    if (cashier.Pin != request.Pin) return WrongUserPin;
                    using (var des = TripleDES.Create())
                        sessionKey = des.Key;
                    loggedIn = cashier;
                    lastSeq = 0;
                    answer = new LoginReply { Key = Convert.ToBase64String(sessionKey) };
                    break;
                case 3:
                    sessionKey = null;
                    loggedIn = null;
                    break;
                case 4:
                    status = Receipt(request, out answer);
                    break;
                case 5:
                    if (receipts.Count == 0) return NoLastReceipt;
                    Sale last = receipts[receipts.Count];
                    if (last.Cashier != loggedIn.Id) return LastReceiptOfAnotherCashier;
                    Paper.WriteLine("COPY");
                    Print(last);
                    break;
                case 6:
                    status = Return(request, out answer);
                    break;
                case 7:
                    headers = request.Headers ?? new List<HeaderFooter>();
                    footers = request.Footers ?? new List<HeaderFooter>();
                    break;
                case 8:
                    try { logo = Convert.FromBase64String(request.HeaderLogo ?? ""); }
                    catch (FormatException) { return BadRequest; }
                    break;
                case 9:
                    status = FiscalReport(request);
                    break;
                case 10:
                    status = GetReceipt(request, out answer);
                    break;
                case 11:
                    if (request.Amount <= 0) return CashInOutNotPositive;
                    if (!Cashiers.Any(c => c.Id == request.CashierId)) return NoUser;
                    var move = new CashMove { Time = DateTime.Now, Cashier = request.CashierId, Amount = (decimal)request.Amount * (request.IsCashIn ? 1 : -1) };
                    cashMoves.Add(move);
                    Paper.WriteLine("{0} {1:0.00}  cashier {2}  {3}", request.IsCashIn ? "CASH IN" : "CASH OUT", request.Amount, move.Cashier, request.Description);
                    break;
                default:
                    return BadOpCode;
            }
            if (status == OK && answer != null) reply = Crypt(key, Write(answer), true);
            return status;
        }

        /// <summary>Op 4: a sale (mode 1 simple, 2 product) or a prepayment (mode 3, no lines, its total is what is paid).</summary>
        int Receipt(Request request, out object answer)
        {
            answer = null;
            var items = request.Items ?? new List<ReceiptItem>();
            decimal cash = (decimal)request.PaidAmount, card = (decimal)request.PaidAmountCard, prepayment = (decimal)request.PrePaymentAmount;
            decimal total, change;
            if (request.Mode == ModePrepayment)
            {
                if (items.Count > 0) return ListDuringPrepayment;
                if (cash + card <= 0) return BadPrepaymentSum;
                total = cash + card;
                change = 0;
            }
            else
            {
                if (items.Count == 0) return AmountNotPositive;
                if (items.Any(i => !Departments.Any(d => d.Id == i.Dep))) return NoDepartment;
                if (items.Any(i => i.Qty <= 0 || i.Price <= 0)) return PriceQtyNotPositive;
                total = items.Sum(LineTotal);
                // A partly paid receipt is due its partial amount now.
                decimal due = request.PartialAmount > 0 ? (decimal)request.PartialAmount : total;
                if (card + prepayment > due) return NonCashOverTotal;
                if (cash + card + prepayment < due) return PaidLess;
                change = cash + card + prepayment - due;
                cash -= change;
            }
            var sale = Take(new Sale { Mode = request.Mode, Items = items, Total = total, Cash = cash, Card = card, Prepayment = prepayment });
            answer = Reply(sale, change);
            return OK;
        }

        /// <summary>Op 6: returns quantities of lines of a sold receipt (rpid = the line's position, from 0).</summary>
        int Return(Request request, out object answer)
        {
            answer = null;
            Sale sold;
            if (!receipts.TryGetValue(request.ReturnTicketId, out sold)) return NoReturnReceipt;
            if (!string.IsNullOrEmpty(request.Crn) && request.Crn != Crn) return WrongReturnCrn;
            if (sold.IsReturn) return ReturnOfAReturn;
            var lines = request.ReturnItemList;
            if (lines == null || lines.Count == 0) return NoReturnList;
            if (lines.Any(r => r.Rpid < 0 || r.Rpid >= sold.Items.Count || r.Quantity <= 0
                || r.Quantity > sold.Items[(int)r.Rpid].Qty - sold.Returned[(int)r.Rpid]
                    - lines.Where(o => o != r && o.Rpid == r.Rpid).Sum(o => o.Quantity))) return BadReturnQuantity;
            var items = lines.Select(r => Part(sold.Items[(int)r.Rpid], r.Quantity)).ToList();
            decimal returned = items.Sum(LineTotal);
            decimal cash = request.CashAmountForReturn, card = request.CardAmountForReturn;
            if (cash + card == 0) cash = returned;
            else if (cash + card != returned) return BadReturnAmount;
            foreach (var r in lines) sold.Returned[(int)r.Rpid] += r.Quantity;
            var sale = Take(new Sale { Mode = sold.Mode, IsReturn = true, Ref = sold.Number, Items = items, Total = returned, Cash = cash, Card = card });
            answer = Reply(sale, 0);
            return OK;
        }

        /// <summary>Op 9: an X (1) or Z (2) report of the receipts and cash moves of the days from startDate to endDate,
        /// by one department, cashier or payment (1 cash, 2 card) at most; the period is two months at most.</summary>
        int FiscalReport(Request request)
        {
            if (request.ReportType != 1 && request.ReportType != 2) return BadRequest;
            if ((request.DeptId != 0 ? 1 : 0) + (request.CashierId != 0 ? 1 : 0) + (request.TransactionTypeId != 0 ? 1 : 0) > 1) return WrongReportFilters;
            DateTime from = Epoch.AddMilliseconds(request.StartDate).Date, to = Epoch.AddMilliseconds(request.EndDate).Date;
            if (to < from || to > from.AddMonths(2)) return WrongReportPeriod;
            var sales = receipts.Values.Where(r => r.Time.Date >= from && r.Time.Date <= to
                && (request.CashierId == 0 || r.Cashier == request.CashierId)
                && (request.TransactionTypeId != 1 || r.Cash != 0) && (request.TransactionTypeId != 2 || r.Card != 0)).ToList();
            Func<Sale, decimal> amount = r => request.DeptId != 0 ? r.Items.Where(i => i.Dep == request.DeptId).Sum(LineTotal)
                : request.TransactionTypeId == 1 ? r.Cash : request.TransactionTypeId == 2 ? r.Card : r.Total;
            var moves = cashMoves.Where(m => m.Time.Date >= from && m.Time.Date <= to && (request.CashierId == 0 || m.Cashier == request.CashierId)).ToList();
            Paper.WriteLine("{0} REPORT  {1:dd.MM.yyyy} - {2:dd.MM.yyyy}  CRN {3}", request.ReportType == 1 ? "X" : "Z", from, to, Crn);
            Paper.WriteLine("sales    {0,4}  {1,12:0.00}", sales.Count(r => !r.IsReturn), sales.Where(r => !r.IsReturn).Sum(amount));
            Paper.WriteLine("returns  {0,4}  {1,12:0.00}", sales.Count(r => r.IsReturn), sales.Where(r => r.IsReturn).Sum(amount));
            Paper.WriteLine("cash in        {0,12:0.00}", moves.Where(m => m.Amount > 0).Sum(m => m.Amount));
            Paper.WriteLine("cash out       {0,12:0.00}", -moves.Where(m => m.Amount < 0).Sum(m => m.Amount));
            Paper.WriteLine("cash in drawer {0,12:0.00}", sales.Sum(r => r.IsReturn ? -r.Cash : r.Cash) + moves.Sum(m => m.Amount));
            return OK;
        }

        /// <summary>Op 10: a receipt taken by this register, by its number.</summary>
        int GetReceipt(Request request, out object answer)
        {
            answer = null;
            int number;
            Sale sale;
            if (!int.TryParse(request.ReceiptId, out number) || !receipts.TryGetValue(number, out sale)) return NoReturnReceipt;
            if (!string.IsNullOrEmpty(request.Crn) && request.Crn != Crn) return WrongReturnCrn;
            if (sale.Mode == ModePrepayment) return NotAProductReceipt;
            answer = new GetReceiptReply
            {
                Cid = sale.Cashier.ToString(),
                Time = sale.TimeMs.ToString("0"),
                Ta = Money(sale.Total),
                Cash = Money(sale.Cash),
                Card = Money(sale.Card),
                Ppa = Money(sale.Prepayment),
                Type = sale.IsReturn ? "2" : "1",
                Ref = sale.IsReturn ? sale.Ref.ToString() : "",
                RefCrn = sale.IsReturn ? Crn : "",
                SaleType = sale.Mode.ToString(),
                Totals = sale.Items.Select((i, n) => new SubTotal
                {
                    Did = i.Dep.ToString(), T = Money(LineTotal(i)), Gc = i.ProductCode, Gn = i.ProductName,
                    Qty = i.Qty.ToString(System.Globalization.CultureInfo.InvariantCulture), P = Money(i.Price),
                    Adg = i.AdgCode, Mu = i.Unit, Rpid = n.ToString()
                }).ToList()
            };
            return OK;
        }

        static readonly DateTime Epoch = new DateTime(1970, 1, 1);

        static string Money(decimal value) => value.ToString("0.00", System.Globalization.CultureInfo.InvariantCulture);

        /// <summary>A line's total after its discount (1 percent, 2 off the price, 4 off the total) and additional discount (8 percent, 16 off the price).</summary>
        static decimal LineTotal(ReceiptItem i)
        {
            decimal price = i.Price;
            if (i.DiscountType == 2) price -= i.Discount;
            if (i.AdditionalDiscountType == 16) price -= i.AdditionalDiscount;
            decimal total = i.Qty * price;
            if (i.DiscountType == 1) total -= total * i.Discount / 100;
            if (i.DiscountType == 4) total -= i.Discount;
            if (i.AdditionalDiscountType == 8) total -= total * i.AdditionalDiscount / 100;
            return Math.Round(total, 2);
        }

        /// <summary>The same line with another quantity; a discount off the line total goes in proportion.</summary>
        static ReceiptItem Part(ReceiptItem i, decimal qty) => new ReceiptItem
        {
            Dep = i.Dep, Qty = qty, Price = i.Price, ProductCode = i.ProductCode, ProductName = i.ProductName, AdgCode = i.AdgCode, Unit = i.Unit,
            Discount = i.DiscountType == 4 ? i.Discount * qty / i.Qty : i.Discount, DiscountType = i.DiscountType,
            AdditionalDiscount = i.AdditionalDiscount, AdditionalDiscountType = i.AdditionalDiscountType
        };

        /// <summary>Registers a receipt under the next number, for the cashier logged in, and prints it.</summary>
        Sale Take(Sale sale)
        {
            sale.Number = receipts.Count + 1;
            sale.Cashier = loggedIn.Id;
            sale.Time = DateTime.Now;
            sale.TimeMs = (DateTime.UtcNow - Epoch).TotalMilliseconds;
            sale.Returned = new decimal[sale.Items.Count];
            receipts[sale.Number] = sale;
            Print(sale);
            return sale;
        }

        ReceiptReply Reply(Sale sale, decimal change) => new ReceiptReply
        {
            Rseq = sale.Number,
            Crn = Crn,
            Time = sale.TimeMs,
            Fiscal = (10000000 + sale.Number).ToString(),
            Total = (double)sale.Total,
            Change = (double)change
        };

        void Print(Sale sale)
        {
            if (logo != null) Paper.WriteLine("[logo, {0} bytes]", logo.Length);
            foreach (var h in headers) Paper.WriteLine(h.Text);
            Paper.WriteLine("{0} {1}  fiscal {2}  CRN {3}  cashier {4}  {5:dd.MM.yyyy HH:mm}", sale.IsReturn ? "RETURN of " + sale.Ref + ", receipt" : sale.Mode == ModePrepayment ? "PREPAYMENT receipt" : "Receipt",
                sale.Number, 10000000 + sale.Number, Crn, sale.Cashier, sale.Time);
            foreach (var i in sale.Items)
                Paper.WriteLine("  {0,-24} {1,8} x {2,10:0.00} = {3,12:0.00}", i.ProductName, i.Qty, i.Price, LineTotal(i));
            Paper.WriteLine("  total {0:0.00}  cash {1:0.00}  card {2:0.00}  prepayment {3:0.00}", sale.Total, sale.Cash, sale.Card, sale.Prepayment);
            foreach (var f in footers) Paper.WriteLine(f.Text);
        }

        static byte[] Crypt(byte[] key, byte[] data, bool encrypt)
        {
            using (var des = TripleDES.Create())
            {
                des.Key = key;
                des.Mode = CipherMode.ECB;
                des.Padding = PaddingMode.PKCS7;
                using (var transform = encrypt ? des.CreateEncryptor() : des.CreateDecryptor())
                    return transform.TransformFinalBlock(data, 0, data.Length);
            }
        }

        static T Read<T>(byte[] json)
        {
            using (var stream = new MemoryStream(json))
                return (T)new DataContractJsonSerializer(typeof(T)).ReadObject(stream);
        }

        static byte[] Write(object value)
        {
            using (var stream = new MemoryStream())
            {
                new DataContractJsonSerializer(value.GetType()).WriteObject(stream, value);
                return stream.ToArray();
            }
        }

        public void Dispose() => listener.Stop();
    }
}
