/*
 * Holds an AWP's name, caption and System flag. Matched casts the key to string and compares it
 * with Name, so a key of any other type throws InvalidCastException.
 */
using System;

namespace QuataVik.Core.MetaData
{
    public class AWPDefinitionRow : IMatchedUpdateKey
    {
        public string Name { get; set; }
        public string CaptionId { get; set; }
        public string Caption { get; set; }
        public bool System { get; set; }
       
        public bool Matched(object key)
        {
            return (string)key == Name;
        }

        public Byte[] TS = new Byte[8];
    }
}
