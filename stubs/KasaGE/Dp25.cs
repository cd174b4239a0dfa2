// Stand-in for KasaGE (Datecs DP-25 fiscal printer library): the printer on a serial port. Nothing is sent to the
// port or printed; the receipt being made and the printer's document number (kept per port for the run) answer
// each command as a printer that took it would. A command that the printer would refuse answers
// CommandPassed = false with an error code that ReadError explains.
using System;
using System.Collections.Generic;
using KasaGE.Commands;

namespace KasaGE
{
    public class FiscalResponse
    {
        public bool CommandPassed { get; set; } = true;
        public string ErrorCode { get; set; } = "";
    }

    public class DateTimeResponse : FiscalResponse
    {
        public DateTime DateTime { get; set; }
    }

    public class CloseFiscalReceiptResponse : FiscalResponse
    {
        public int DocNumber { get; set; }
    }

    public class ErrorCodeResponse : FiscalResponse
    {
        public string ErrorMessage { get; set; } = "";
    }

    public class Dp25 : IDisposable
    {
        private const string NoReceiptOpen = "-1";
        private const string ReceiptAlreadyOpen = "-2";
        private const string NotPaid = "-3";
        private const string WrongOperator = "-4";
        private const string PortClosed = "-5";

        private static readonly Dictionary<string, string> Errors = new Dictionary<string, string>
        {
            { NoReceiptOpen, "No fiscal receipt is open." },
            { ReceiptAlreadyOpen, "A fiscal receipt is already open." },
            { NotPaid, "The payment does not cover the receipt's total." },
            { WrongOperator, "Wrong operator number." },
            { PortClosed, "The port is closed." },
        };

        private static readonly Dictionary<string, int> DocNumbers = new Dictionary<string, int>(StringComparer.OrdinalIgnoreCase);

        private readonly string portName;
        private bool open;
        private bool receiptOpen;
        private decimal receiptTotal;
        private decimal receiptPaid;

        public Dp25(string portName)
        {
            this.portName = portName ?? "";
            open = true;
        }

        private static FiscalResponse Failed(string errorCode)
        {
            return new FiscalResponse { CommandPassed = false, ErrorCode = errorCode };
        }

        public DateTimeResponse ReadDateTime()
        {
            // The time is this computer's clock, not the printer's, and the port is not asked.
            return new DateTimeResponse { CommandPassed = open, ErrorCode = open ? "" : PortClosed, DateTime = DateTime.Now };
        }

        public FiscalResponse OpenFiscalReceipt(int operatorNumber, string operatorPassword, ReceiptType receiptType)
        {
            if (!open) return Failed(PortClosed);
            if (receiptOpen) return Failed(ReceiptAlreadyOpen);
            // The operator password is not checked here; only an operator number of zero or less
            // is refused, whereas a fiscal printer also checks the operator's password.
            if (operatorNumber <= 0) return Failed(WrongOperator);
            receiptOpen = true;
            receiptTotal = 0;
            receiptPaid = 0;
            return new FiscalResponse();
        }

        public FiscalResponse RegisterSale(string pluName, decimal price, decimal quantity, int department, TaxCode taxCode)
        {
            return RegisterSale(pluName, price, quantity, department, DiscountType.Percent, 0, taxCode);
        }

        /// <summary>A sale line; the percent discount lowers the line's value.</summary>
        public FiscalResponse RegisterSale(string pluName, decimal price, decimal quantity, int department, DiscountType discountType, decimal discountValue, TaxCode taxCode)
        {
            if (!open) return Failed(PortClosed);
            if (!receiptOpen) return Failed(NoReceiptOpen);
            // The name, department and tax code are not kept, and the discount is read as a
            // percent whatever its type; a fiscal printer records the tax group of each sale line.
            var line = Math.Round(price * quantity, 2, MidpointRounding.AwayFromZero);
            receiptTotal += line - Math.Round(line * discountValue / 100, 2, MidpointRounding.AwayFromZero);
            return new FiscalResponse();
        }

        public FiscalResponse Total(PaymentMode paymentMode, decimal amount)
        {
            if (!open) return Failed(PortClosed);
            if (!receiptOpen) return Failed(NoReceiptOpen);
            receiptPaid += amount;
            return new FiscalResponse();
        }

        /// <summary>Closes a receipt that is paid in full and answers its document number.</summary>
        public CloseFiscalReceiptResponse CloseFiscalReceipt()
        {
            string error = !open ? PortClosed : !receiptOpen ? NoReceiptOpen : receiptPaid < receiptTotal ? NotPaid : null;
            if (error != null) return new CloseFiscalReceiptResponse { CommandPassed = false, ErrorCode = error };
            receiptOpen = false;
            int number;
            lock (DocNumbers)
            {
                DocNumbers.TryGetValue(portName, out number);
                DocNumbers[portName] = ++number;
            }
            return new CloseFiscalReceiptResponse { DocNumber = number };
        }

        public ErrorCodeResponse ReadError(string errorCode)
        {
            Errors.TryGetValue(errorCode ?? "", out var message);
            return new ErrorCodeResponse { ErrorCode = errorCode, ErrorMessage = message ?? "Unknown error." };
        }

        /// <summary>A report (X or Z) of the day: a document of its own.</summary>
        public FiscalResponse PrintReport(int reportType)
        {
            if (!open) return Failed(PortClosed);
            if (receiptOpen) return Failed(ReceiptAlreadyOpen);
            lock (DocNumbers)
            {
                DocNumbers.TryGetValue(portName, out var number);
                DocNumbers[portName] = number + 1;
            }
            return new FiscalResponse();
        }

        public void Dispose()
        {
            open = false;
        }
    }
}
