/*
 * Checks a list of (field name, value) pairs: null or empty values count as empty, and more than
 * one non-empty value throws ASException naming those fields, joined with quote-comma separators.
 */
using System;
using System.Collections.Generic;
using System.Linq;

namespace QuataVik.Core
{
    public static class FieldListValidator
    {
        public static void OnlyOneNotEmpty(IList<Tuple<string, string>> list)
        {
            var notEmptyList = list.Where(p => !string.IsNullOrEmpty(p.Item2));

            if (notEmptyList.Count() > 1)
            {
                var listNames = string.Join("\", \"", notEmptyList.Select(p => p.Item1).ToArray());

                throw new ASException(string.Format(Resources.OnlyOneFieldFromListCanBeNotEmpty, listNames));
            }
        }
    }
}
