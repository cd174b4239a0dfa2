// Stand-in for AclasConnector (Aclas fiscal printer library): the printer on a serial port. Nothing is sent to a
// port or printed; the printer's document number and the day's total are kept per port for the run, and each
// command answers as a printer that took it would.
using System;
using System.Collections.Generic;
using System.IO.Ports;
using AclasConnector.Utilities;

namespace AclasConnector
{
    public class AClas
    {
        private class Memory
        {
            public int DocNumber;
            public decimal DayTotal;
        }

        private static readonly Dictionary<string, Memory> Printers = new Dictionary<string, Memory>(StringComparer.OrdinalIgnoreCase);

        private readonly string portName;
        private bool connected;
        private int loggedOperator;

        public AClas(string portName, int baudRate, Parity parity, int dataBits, StopBits stopBits, int millisecondsDelay)
        {
            this.portName = portName ?? "";
        }

        private Memory Printer
        {
            get
            {
                if (!connected) throw new InvalidOperationException("The printer on " + portName + " is not connected.");
                lock (Printers)
                {
                    if (!Printers.TryGetValue(portName, out var memory)) Printers[portName] = memory = new Memory();
                    return memory;
                }
            }
        }

        public void Connect()
        {
            if (string.IsNullOrWhiteSpace(portName)) throw new InvalidOperationException("No port is given for the printer.");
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

        public void OperatorLogin(int operatorID, string operatorPassword)
        {
            _ = Printer;
            if (operatorID <= 0) throw new InvalidOperationException("Wrong operator number " + operatorID + ".");
            loggedOperator = operatorID;
        }

        /// <summary>
        /// A fiscal (or return) receipt of the items, paid in cash and by card; answers the receipt's document number.
        /// paidCode answers "R" with the change when the payment covers the total, "D" with the amount still due.
        /// </summary>
        public string PrintReceipt(List<Item> items, bool isReturnReceipt, string totalText1, string totalText2, string customerTIN, decimal amountCash, decimal amountCard, ref string paidCode, ref decimal change, bool showOnDisplay)
        {
            var memory = Printer;
            if (loggedOperator == 0) throw new InvalidOperationException("No operator is logged in.");
            decimal total = 0;
            foreach (var item in items ?? new List<Item>())
            {
                var line = Math.Round(item.Price * item.Qty, 2, MidpointRounding.AwayFromZero);
                total += line + Math.Round(line * item.Percent / 100, 2, MidpointRounding.AwayFromZero);
            }
            var paid = amountCash + amountCard;
            // A receipt without lines is paid for its sum alone.
            if (items == null || items.Count == 0) total = paid;
            if (total < 0) throw new InvalidOperationException("The receipt's total is negative.");
            paidCode = paid >= total ? "R" : "D";
            change = Math.Abs(paid - total);
            memory.DocNumber++;
            memory.DayTotal += isReturnReceipt ? -total : total;
            return memory.DocNumber.ToString();
        }

        /// <summary>Cancels the open receipt; with none open there is nothing to cancel.</summary>
        public void CancleReceipt()
        {
            _ = Printer;
        }

        /// <summary>X report: the day's total, left as it is.</summary>
        public void XReport()
        {
            Printer.DocNumber++;
        }

        /// <summary>Z report: the day's total, then cleared.</summary>
        public void ZReport()
        {
            var memory = Printer;
            memory.DocNumber++;
            memory.DayTotal = 0;
        }
    }
}
