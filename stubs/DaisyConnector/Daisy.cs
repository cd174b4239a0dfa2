// Stand-in for DaisyConnector (Daisy fiscal printer library): the printer on a serial port. Nothing is sent to
// a port or printed; the printer's memory (document number, receipt counters, the day's totals) is kept per port
// for the run, and each command answers as a printer that took it would.
using System;
using System.Collections.Generic;
using System.IO.Ports;
using DaisyConnector.Utilities;

namespace DaisyConnector
{
    public class DaisyException : Exception
    {
        public DaisyException(string message) : base(message) { }
    }

    public class Daisy
    {
        private class Memory
        {
            public int DocNumber;
            public int AllReceipts;
            public int FiscalReceipts;
            public decimal DayTotal;
        }

        private static readonly Dictionary<string, Memory> Printers = new Dictionary<string, Memory>(StringComparer.OrdinalIgnoreCase);

        private readonly string portName;
        private bool connected;
        private int loggedOperator;

        public Daisy(string portName, int baudRate, Parity parity, int dataBits, StopBits stopBits, int millisecondsDelay)
        {
            this.portName = portName ?? "";
        }

        private Memory Printer
        {
            get
            {
                if (!connected) throw new DaisyException("The printer on " + portName + " is not connected.");
                lock (Printers)
                {
                    if (!Printers.TryGetValue(portName, out var memory)) Printers[portName] = memory = new Memory();
                    return memory;
                }
            }
        }

        public void Connect()
        {
            if (string.IsNullOrWhiteSpace(portName)) throw new DaisyException("No port is given for the printer.");
            connected = true;
        }

        public void DisConnect()
        {
            connected = false;
            loggedOperator = 0;
        }

        /// <summary>The printer's clock: date as dd-MM-yy, hour as HH:mm:ss.</summary>
        public void GetDateAndTime(ref string date, ref string hour)
        {
            _ = Printer;
            var now = DateTime.Now;
            date = now.ToString("dd-MM-yy");
            hour = now.ToString("HH:mm:ss");
        }

        public void OperatorLogin(int operatorID, string operatorPassword, ref int allReceipt, ref int fiscReceipt)
        {
            var memory = Printer;
            if (operatorID <= 0) throw new DaisyException("Wrong operator number " + operatorID + ".");
            loggedOperator = operatorID;
            allReceipt = memory.AllReceipts;
            fiscReceipt = memory.FiscalReceipts;
        }

        public void OperatorLogout(ref int allReceipt, ref int fiscReceipt)
        {
            var memory = Printer;
            loggedOperator = 0;
            allReceipt = memory.AllReceipts;
            fiscReceipt = memory.FiscalReceipts;
        }

        public string LastDocNumber()
        {
            return Printer.DocNumber.ToString();
        }

        /// <summary>
        /// A fiscal (or return) receipt of the items, paid in cash and by card. paidCode answers "R" with the change
        /// when the payment covers the total, "D" with the amount still due when it doesn't.
        /// </summary>
        public void PrintReceipt(List<Item> items, bool isReturnReceipt, string totalText1, string totalText2, decimal amountCash, decimal amountCard, ref string paidCode, ref decimal change, bool showOnDisplay)
        {
            var memory = Printer;
            if (loggedOperator == 0) throw new DaisyException("No operator is logged in.");
            decimal total = 0;
            foreach (var item in items ?? new List<Item>())
            {
                var line = Math.Round(item.Price * item.Qty, 2, MidpointRounding.AwayFromZero);
                total += line + Math.Round(line * item.Percent / 100, 2, MidpointRounding.AwayFromZero);
            }
            var paid = amountCash + amountCard;
            // A receipt without lines is paid for its sum alone.
            if (items == null || items.Count == 0) total = paid;
            if (total < 0) throw new DaisyException("The receipt's total is negative.");
            paidCode = paid >= total ? "R" : "D";
            change = Math.Abs(paid - total);
            memory.DocNumber++;
            memory.AllReceipts++;
            memory.FiscalReceipts++;
            memory.DayTotal += isReturnReceipt ? -total : total;
        }

        /// <summary>X report: the day's totals, left as they are.</summary>
        public void XReport(bool printDetails)
        {
            Printer.DocNumber++;
        }

        /// <summary>Z report: the day's totals, then cleared.</summary>
        public void ZReport(bool printDetails)
        {
            var memory = Printer;
            memory.DocNumber++;
            memory.DayTotal = 0;
        }
    }
}
