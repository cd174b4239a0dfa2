/*
 * Holds one error entry: a numeric Id, its Text and a short Type.
 */
using System;

namespace QuataVik.Core.GE.eWayBills
{
    public class ErrorCode
    {
        public int Id { get; set; }
        public string Text { get; set; }
        public Int16 Type { get; set; }
    }
}
