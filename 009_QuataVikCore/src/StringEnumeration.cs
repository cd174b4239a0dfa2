using System;
using System.Linq;
using System.Reflection;

namespace QuataVik.Core
{
    /// <summary>
    /// Base of enumerations whose values are strings: each value is a public static readonly field
    /// of the derived type, e.g. public static readonly Kind Retail = new Kind("R"). A value reads
    /// as its string and two values are equal when their strings are.
    /// </summary>
    public abstract class StringEnumeration<T> where T : StringEnumeration<T>
    {
        private readonly string mValue;

        protected StringEnumeration(string value)
        {
            mValue = value;
        }

        public string Value { get { return mValue; } }

        public static readonly EnumerationInfo Enum = new EnumerationInfo();

        public class EnumerationInfo
        {
            /// <summary>
            /// The public static fields of T that hold a T, in declaration order.
            /// </summary>
            public FieldInfo[] GetSharedFieldsInfo()
            {
                return typeof(T).GetFields(BindingFlags.Public | BindingFlags.Static)
                    .Where(fi => fi.FieldType == typeof(T)).ToArray();
            }
        }

        public static implicit operator string(StringEnumeration<T> value)
        {
            return value == null ? null : value.mValue;
        }

        public override string ToString()
        {
            return mValue;
        }

        public override bool Equals(object obj)
        {
            StringEnumeration<T> other = obj as StringEnumeration<T>;
            return other != null && other.mValue == mValue;
        }

        public override int GetHashCode()
        {
            return mValue == null ? 0 : mValue.GetHashCode();
        }
    }
}
