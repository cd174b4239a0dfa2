/*
 * Holds one exchange rate row and the nested date-and-currency key used to look it up and match
 * it.
 */
using System;

namespace QuataVik.Core.Directories
{
    public class RatesOfExchangeRow : IMatchedUpdateKey
    {
        #region columns
        public DateTime Date { get; set; }
        public string Curr { get; set; }
        public decimal Rate { get; set; }
        public decimal Base { get; set; }
        #endregion

        #region IMatchedUpdateKey Members

        /// <summary>
        /// The key must be a RatesOfExchangeRowKey; another type throws InvalidCastException, and
        /// null throws NullReferenceException.
        /// </summary>
        public bool Matched(object key)
        {
          RatesOfExchangeRowKey Key = (RatesOfExchangeRowKey)key;
          return (Key.Curr == Curr && Key.Date == Date);
        }
        #endregion

        /// <summary>
        /// Preallocated to 8 bytes so that a reader can copy the timestamp straight in.
        /// </summary>
        public byte[] TS = new byte[8];  //: timestamp
        
        public RatesOfExchangeRow()
        {
          Curr = "";
        }

        public class RatesOfExchangeRowKey
        {
          public DateTime Date { get; set; }
          public string Curr { get; set; }
        }
    }
}
