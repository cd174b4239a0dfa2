/*
 * Plain data holder for a calculated field's name, caption and CLR type.
 */
using System;

namespace QuataVik.Core.MetaData
{
    public class CalculatedFieldInfo
    {
        public String Name;
        public String Caption;
        public Type FieldType;
    }
}
