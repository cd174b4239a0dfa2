using System;
using System.Collections.Generic;
using System.Data.SqlClient;
using System.Globalization;
using System.Linq;
using System.Text;
using Microsoft.VisualBasic;
using Microsoft.VisualBasic.CompilerServices;
using QuataVik.Core.Text;

namespace QuataVik.Core
{
    /// <summary>
    /// String helpers shared by all applications. Positions are 1-based, as in Visual Basic:
    /// "ABCDE".Mid(2, 3) is "BCD", and InStr returns 0 when the text is not found.
    /// </summary>
    public static class StringExtension
    {
        public static string Left(this string value, int length)
        {
            return Strings.Left(value, length);
        }

        public static string Right(this string value, int length)
        {
            return Strings.Right(value, length);
        }

        public static string Mid(this string value, int start)
        {
            return Strings.Mid(value, start);
        }

        public static string Mid(this string value, int start, int length)
        {
            return Strings.Mid(value, start, length);
        }

        public static int InStr(this string value, string find, bool ignoreCase = false)
        {
            return Strings.InStr(value, find, ignoreCase ? CompareMethod.Text : CompareMethod.Binary);
        }

        public static int InStrRev(this string value, string find)
        {
            return Strings.InStrRev(value, find);
        }

        /// <summary>
        /// Replaces up to count occurrences of find (all of them when count is -1), searching
        /// from the 1-based position start; the text before start is kept.
        /// </summary>
        public static string Replace(string value, string find, string replacement, int start, int count, bool ignoreCase)
        {
            if (string.IsNullOrEmpty(value) || string.IsNullOrEmpty(find))
                return value ?? "";
            StringComparison comparison = ignoreCase ? StringComparison.CurrentCultureIgnoreCase : StringComparison.Ordinal;
            StringBuilder result = new StringBuilder(value.Length);
            int from = Math.Max(start - 1, 0);
            result.Append(value, 0, Math.Min(from, value.Length));
            int found;
            while (count != 0 && from < value.Length && (found = value.IndexOf(find, from, comparison)) >= 0)
            {
                result.Append(value, from, found - from).Append(replacement);
                from = found + find.Length;
                count--;
            }
            if (from < value.Length)
                result.Append(value, from, value.Length - from);
            return result.ToString();
        }

        /// <summary>
        /// "True", "False" in any case or a number (non-zero is true); other text throws.
        /// </summary>
        public static bool CBool(this string value)
        {
            return Conversions.ToBoolean(value);
        }

        /// <summary>
        /// Pads with spaces on the right, or cuts, to exactly length characters: "AM".LeftAlign(3)
        /// is "AM ". A null value throws.
        /// </summary>
        public static string LeftAlign(this string value, int length)
        {
            return value.PadRight(length).Substring(0, length);
        }

        /// <summary>
        /// Pads with spaces on the left to length characters; a longer value keeps its first
        /// length characters.
        /// </summary>
        public static string RightAlign(this string value, int length)
        {
            return value.PadLeft(length).Substring(0, length);
        }

        /// <summary>
        /// True when value equals one of list. No form takes any class as value: Visual Basic would
        /// take an unqualified Inlist(a, b, c) as Me.Inlist(a, b, c) through it.
        /// </summary>
        public static bool Inlist(this string value, params string[] list)
        {
            return list.Contains(value);
        }

        public static bool Inlist(this short value, params short[] list)
        {
            return list.Contains(value);
        }

        public static bool Inlist(this byte value, params byte[] list)
        {
            return list.Contains(value);
        }

        public static bool Inlist(this int value, params int[] list)
        {
            return list.Contains(value);
        }

        public static bool Inlist<T>(this T value, params T[] list) where T : struct, Enum
        {
            return list.Contains(value);
        }

        /// <summary>
        /// An enum against plain codes, e.g. DocType.Inlist(New Short() {5, 7}) or EntryState.Inlist(2, 3).
        /// </summary>
        public static bool Inlist<T>(this T value, params short[] list) where T : struct, Enum
        {
            return list.Contains(Convert.ToInt16(value));
        }

        public static bool Inlist<T>(this T value, params int[] list) where T : struct, Enum
        {
            return list.Contains(Convert.ToInt32(value));
        }

        /// <summary>
        /// Increments the number that ends the text, keeping its prefix and leading zeros:
        /// "INV-0099" gives "INV-0100" and "9" gives "10". Text without a final digit gets "1"
        /// appended. When the result is longer than length, its last length characters are kept.
        /// </summary>
        public static string NextDocNum(this string docNum, int length = 13)
        {
            string value = (docNum ?? "").Trim();
            int digits = 0;
            while (digits < value.Length && value[value.Length - 1 - digits] >= '0' && value[value.Length - 1 - digits] <= '9')
                digits++;
            string prefix = value.Substring(0, value.Length - digits);
            string number = digits > 0
                ? (decimal.Parse(value.Substring(prefix.Length), CultureInfo.InvariantCulture) + 1).ToString(CultureInfo.InvariantCulture).PadLeft(digits, '0')
                : "1";
            string result = prefix + number;
            return result.Length > length ? result.Substring(result.Length - length) : result;
        }

        /// <summary>
        /// Reads the "yyyyMMdd" form written by DateExtension.FormatYYYYMMDD.
        /// </summary>
        public static DateTime YYYYMMDDToDate(this string value)
        {
            return DateTime.ParseExact(value.Trim(), "yyyyMMdd", CultureInfo.InvariantCulture);
        }

        /// <summary>
        /// Reads a day-month-year date with any one-character separators, "31.12.2020" or
        /// "31/12/2020"; anything after the year (a time) is ignored.
        /// </summary>
        public static DateTime DDMMYYYYToDate(this string value)
        {
            string text = value.Trim();
            return new DateTime(int.Parse(text.Substring(6, 4)), int.Parse(text.Substring(3, 2)), int.Parse(text.Substring(0, 2)));
        }

        /// <summary>
        /// The column's text, or an empty string for NULL.
        /// </summary>
        public static string GetstringNotNull(this SqlDataReader reader, int ordinal)
        {
            return reader.IsDBNull(ordinal) ? "" : reader.GetString(ordinal);
        }

        /// <summary>
        /// Splits a multi-select value such as "1, 2,3" into its trimmed, non-empty codes.
        /// </summary>
        public static List<string> SplitSelected(this string value)
        {
            return (value ?? "").Split(',').Select(s => s.Trim()).Where(s => s.Length > 0).ToList();
        }

        /// <summary>
        /// Builds " AND field IN ('a','b')" (NOT IN when notIn is set) for appending to a WHERE
        /// clause, with quotes doubled inside each value; an empty list adds no condition.
        /// </summary>
        public static string CreateSQLListCondition(this List<string> list, string field, bool withAnd, bool notIn)
        {
            if (list == null || list.Count == 0)
                return "";
            return (withAnd ? " AND " : " ") + field + (notIn ? " NOT IN (" : " IN (")
                + string.Join(",", list.Select(s => "'" + s.Replace("'", "''") + "'")) + ") ";
        }

        /// <summary>
        /// The list form written in the applications: "+ 920 921" gives "fFEEHOLD IN ('920','921')",
        /// "- I O" gives "fOP NOT IN ('I','O')"; without a sign the list is taken as "+". The codes
        /// are split by separator. With withAnd the condition starts with " AND ", so it can be
        /// appended to a WHERE clause; an empty list then adds nothing, otherwise it is "1 = 1".
        /// </summary>
        public static string CreateListCondition(this string list, string field, string separator, bool withAnd)
        {
            string value = (list ?? "").Trim();
            bool notIn = value.StartsWith("-");
            if (value.StartsWith("+") || notIn)
                value = value.Substring(1);
            List<string> codes = value.Split(new[] { separator }, StringSplitOptions.None)
                .Select(s => s.Trim()).Where(s => s.Length > 0).ToList();
            if (codes.Count == 0)
                return withAnd ? "" : " 1 = 1 ";
            return codes.CreateSQLListCondition(field, withAnd, notIn);
        }

        public static string ToArmenianUnicode(this string value)
        {
            return StringConverter.ToArmenianUnicode(value);
        }

        public static string ToGeorgianUnicode(this string value)
        {
            return StringConverter.ToGeorgianUnicode(value);
        }

        public static string FromArmenianUnicode(this string value)
        {
            return StringConverter.FromArmenianUnicode(value);
        }

        public static string FromGeorgianUnicode(this string value)
        {
            return StringConverter.FromGeorgianUnicode(value);
        }

        /// <summary>
        /// The single-byte code page text as a string, one char per byte (see FromArmenianUnicode).
        /// </summary>
        public static string ToArmenianANSI(this string value)
        {
            return StringConverter.FromArmenianUnicode(value);
        }

        public static string ToGeorgianANSI(this string value)
        {
            return StringConverter.FromGeorgianUnicode(value);
        }

        public static string TranslitArmenian(this string value, bool withoutApostrophes = false)
        {
            return StringConverter.TranslitArmenian(value, withoutApostrophes);
        }

        public static string TranslitGeorgian(this string value)
        {
            return StringConverter.TranslitGeorgian(value);
        }

        public static string RemoveXMLRestrictedCharacters(this string value)
        {
            return StringConverter.RemoveXMLRestrictedCharacters(value);
        }
    }

    /// <summary>
    /// Number formats sized like SQL decimal(length, precision): length - precision integer
    /// digits. Currency formats group thousands, number formats do not.
    /// </summary>
    public static class DecimalExtension
    {
        /// <summary>
        /// Rounds half away from zero, so 2.345 gives 2.35 and -2.345 gives -2.35.
        /// </summary>
        public static decimal RoundAs(this decimal value, int digits)
        {
            return Math.Round(value, digits, MidpointRounding.AwayFromZero);
        }

        /// <summary>
        /// Length of an amount field with three decimals.
        /// </summary>
        public const short Size17With3D = 17;

        /// <summary>
        /// The amount in words, e.g. "one hundred twenty-five dram 50 luma" for 125.50 with the
        /// English words: the integer part, the unit name and, with showCents, the two-digit cents
        /// and the cent name. The words and separators are the StocString and StocSeparator
        /// resources of the current culture, or of English when localized is false.
        /// </summary>
        public static string STOC(this decimal value, string unit, string cent, bool showCents = true, bool localized = true)
        {
            CultureInfo culture = localized ? Resources.Culture : SettingsHelper.EN_Culture;
            Func<string, string> word = key => Resources.ResourceManager.GetString(key, culture);
            decimal amount = Math.Round(Math.Abs(value), 2, MidpointRounding.AwayFromZero);
            decimal whole = Math.Truncate(amount);
            string separator = word("StocSeparatorWords");
            StringBuilder result = new StringBuilder(value < 0 ? "-" : "");
            result.Append(NumberInWords(whole, word)).Append(separator).Append(unit);
            if (showCents)
                result.Append(word("StocSeparatorDecimals")).Append(((int)((amount - whole) * 100)).ToString("00"))
                      .Append(separator).Append(cent);
            return result.ToString();
        }

        private static string NumberInWords(decimal number, Func<string, string> word)
        {
            if (number == 0)
                return word("StocString00");
            bool showOne;
            bool.TryParse(word("StocShowOneHundredInTheMiddle"), out showOne);
            string separator = word("StocSeparatorWords");
            string[] groupWords = { "StocStringTrillion", "StocStringMilliard", "StocStringMillion", "StocStringThousand", "" };
            decimal[] groupSizes = { 1000000000000m, 1000000000m, 1000000m, 1000m, 1m };
            List<string> parts = new List<string>();
            for (int i = 0; i < groupSizes.Length; i++)
            {
                int group = (int)(Math.Truncate(number / groupSizes[i]) % 1000);
                if (group == 0)
                    continue;
                // "One" before a hundred or a thousand is left out in the middle of the number
                // unless StocShowOneHundredInTheMiddle is true.
                bool omitOne = group == 1 && groupWords[i] != "" && parts.Count > 0 && !showOne;
                if (!omitOne)
                    parts.Add(HundredsInWords(group, parts.Count > 0 || groupWords[i] != "", showOne, word));
                if (groupWords[i] != "")
                    parts.Add(word(groupWords[i]));
            }
            return string.Join(separator, parts);
        }

        private static string HundredsInWords(int number, bool inTheMiddle, bool showOne, Func<string, string> word)
        {
            StringBuilder result = new StringBuilder();
            int hundreds = number / 100, rest = number % 100;
            if (hundreds > 0)
            {
                if (hundreds > 1 || showOne || !inTheMiddle)
                    result.Append(word("StocString" + hundreds.ToString("00"))).Append(word("StocSeparatorWords"));
                result.Append(word("StocStringHundred"));
                if (rest > 0)
                    result.Append(word("StocSeparatorHundreds"));
            }
            if (rest > 20 && rest % 10 > 0)
                result.Append(word("StocString" + (rest / 10 * 10).ToString("00"))).Append(word("StocSeparatorTwoDigits"))
                      .Append(word("StocString" + (rest % 10).ToString("00")));
            else if (rest > 0)
                result.Append(word("StocString" + rest.ToString("00")));
            return result.ToString();
        }

        public static string GetCurrencyFormat()
        {
            return GetCurrencyFormat(16, 2);
        }

        /// <summary>
        /// GetCurrencyFormat(16, 2) is "##,###,###,###,##0.00".
        /// </summary>
        public static string GetCurrencyFormat(this int length, int precision)
        {
            return GetFormat(length, precision, true);
        }

        /// <summary>
        /// GetNumberFormat(6, 2) is "###0.00".
        /// </summary>
        public static string GetNumberFormat(this int length, int precision)
        {
            return GetFormat(length, precision, false);
        }

        public static string CurrencyFormat(this decimal value, int length = 16, int precision = 2)
        {
            return value.ToString(GetCurrencyFormat(length, precision));
        }

        public static string NumberFormat(this decimal value, int length = 16, int precision = 2)
        {
            return value.ToString(GetNumberFormat(length, precision));
        }

        private static string GetFormat(int length, int precision, bool grouped)
        {
            precision = Math.Max(precision, 0);
            // A length that leaves no integer digits sets no bound: four places are shown.
            int integerDigits = length - precision > 0 ? length - precision : 4;
            StringBuilder format = new StringBuilder("0");
            for (int i = 1; i < integerDigits; i++)
            {
                if (grouped && i % 3 == 0)
                    format.Insert(0, ',');
                format.Insert(0, '#');
            }
            if (precision > 0)
                format.Append('.').Append('0', precision);
            return format.ToString();
        }
    }

    /// <summary>
    /// Fixed date forms that do not depend on the culture: FormatDDMMYY gives "31/12/20",
    /// FormatDDMMYYYY "31/12/2020", FormatYYYYMMDD "20201231" and FormatHHMMSS "235959".
    /// A null date gives an empty string.
    /// </summary>
    public static class DateExtension
    {
        public static string FormatDDMMYY(this DateTime value)
        {
            return value.ToString("dd/MM/yy", CultureInfo.InvariantCulture);
        }

        public static string FormatDDMMYY(this DateTime? value)
        {
            return value.HasValue ? value.Value.FormatDDMMYY() : "";
        }

        public static string FormatDDMMYYYY(this DateTime value)
        {
            return value.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture);
        }

        public static string FormatDDMMYYYY(this DateTime? value)
        {
            return value.HasValue ? value.Value.FormatDDMMYYYY() : "";
        }

        public static string FormatYYYYMMDD(this DateTime value)
        {
            return value.ToString("yyyyMMdd", CultureInfo.InvariantCulture);
        }

        public static string FormatYYYYMMDD(this DateTime? value)
        {
            return value.HasValue ? value.Value.FormatYYYYMMDD() : "";
        }

        /// <summary>
        /// The month's name from the resources: the plain one (January...), with genitive the form
        /// used inside a date (DtocString01...), with abbreviate the short form (DtocShortString01...).
        /// </summary>
        public static string MonthName(this DateTime value, bool abbreviate = false, bool genitive = false)
        {
            return value.Month.MonthName(abbreviate, genitive);
        }

        public static string MonthName(this int month, bool abbreviate = false, bool genitive = false)
        {
            if (abbreviate)
                return Resources.ResourceManager.GetString("DtocShortString" + month.ToString("00"), Resources.Culture);
            if (genitive)
                return Resources.ResourceManager.GetString("DtocString" + month.ToString("00"), Resources.Culture);
            return Resources.ResourceManager.GetString(CultureInfo.InvariantCulture.DateTimeFormat.GetMonthName(month), Resources.Culture);
        }

        /// <summary>
        /// The date in words: the day, the month's name as used inside a date and the year, with
        /// the year's short word (DtocShortYear) when withYearWord is set.
        /// </summary>
        public static string DateToSymbol(this DateTime value, bool abbreviate = false, bool withYearWord = true)
        {
            return value.Day.ToString() + " " + value.MonthName(abbreviate, true) + " " + value.Year.ToString()
                + (withYearWord ? Resources.DtocShortYear : "");
        }

        public static string FormatHHMMSS(this DateTime value)
        {
            return value.ToString("HHmmss", CultureInfo.InvariantCulture);
        }

        public static string FormatHHMMSS(this DateTime? value)
        {
            return value.HasValue ? value.Value.FormatHHMMSS() : "";
        }
    }
}
