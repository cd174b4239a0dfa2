// Stand-in for the Armenian fiscal cash register: a plain TCP listener on 127.0.0.1 and a free port
// that answers the ECR client of QuataVik.ECRConnector as the device does, for the operations the
// client's jobs use (1 cashiers and departments, 2 login, 4 receipt, 6 return receipt).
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
            WrongUserPin = 111, NoSuchUser = 112, BadOpCode = 404, NoReturnReceipt = 174, BadReturnQuantity = 181;

        readonly TcpListener listener = new TcpListener(IPAddress.Loopback, 0);
        readonly object sync = new object();
        readonly string password;
        readonly byte[] passwordKey = new byte[24];
        byte[] sessionKey;
        int lastSeq;
        readonly Dictionary<int, List<ReceiptItem>> receipts = new Dictionary<int, List<ReceiptItem>>();

        public List<Cashier> Cashiers { get; } = new List<Cashier>();
        public List<Department> Departments { get; } = new List<Department>();
        public string Crn { get; set; } = "00000001";
        public int Port => ((IPEndPoint)listener.LocalEndpoint).Port;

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
            if (!byPassword)
            {
                if (request.Seq <= lastSeq) return WrongSeq;
                lastSeq = request.Seq;
            }

            object answer;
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
                    answer = new LoginReply { Key = Convert.ToBase64String(sessionKey) };
                    break;
                case 4:
                    answer = Receipt(request.Items, request.Items.Sum(i => i.Qty * i.Price),
                        request.PaidAmount + request.PaidAmountCard + request.PrePaymentAmount);
                    break;
                case 6:
                    List<ReceiptItem> sold;
                    if (!receipts.TryGetValue(request.ReturnTicketId, out sold)) return NoReturnReceipt;
                    if (request.ReturnItemList == null || request.ReturnItemList.Any(r => r.Rpid < 0 || r.Rpid >= sold.Count
                        || r.Quantity <= 0 || r.Quantity > sold[(int)r.Rpid].Qty)) return BadReturnQuantity;
                    decimal returned = request.ReturnItemList.Sum(r => r.Quantity * sold[(int)r.Rpid].Price);
                    answer = Receipt(new List<ReceiptItem>(), returned, (double)returned);
                    break;
                default:
                    return BadOpCode;
            }
            reply = Crypt(key, Write(answer), true);
            return OK;
        }

        /// <summary>Registers a receipt under the next number and answers with its numbers.</summary>
        ReceiptReply Receipt(List<ReceiptItem> items, decimal total, double paid)
        {
            int rseq = receipts.Count + 1;
            receipts[rseq] = items;
            return new ReceiptReply
            {
                Rseq = rseq,
                Crn = Crn,
                Time = (DateTime.UtcNow - new DateTime(1970, 1, 1)).TotalMilliseconds,
                Fiscal = (10000000 + rseq).ToString(),
                Total = (double)total,
                Change = Math.Max(0, paid - (double)total)
            };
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
