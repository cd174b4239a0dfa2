// Stand-in for DevExpress.Data.Filtering (DevExpress.Data.v19.1): filter criteria in the library's text form,
// as the suite writes them for "select by condition": [Column], Trim(...), literals ('text', 12, 1.5, #date#,
// True, Nothing), = <> < > <= >= LIKE (with %), IS NULL, IN (...), NOT, AND, OR and brackets.
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using System.Text;
using System.Text.RegularExpressions;

namespace DevExpress.Data.Filtering
{
    /// <summary>A parsed criterion; Evaluate reads column values through the getter it is given.</summary>
    public abstract class CriteriaOperator
    {
        internal abstract object Evaluate(Func<string, object> column, bool caseSensitive);

        /// <summary>
        /// The parameters are ignored in this stub, and the parser has no case for '?', so a
        /// criterion such as "[Age] &gt; ?" throws FormatException. The library's Parse instead
        /// fills each '?' placeholder, in order, with the matching parameter value.
        /// </summary>
        public static CriteriaOperator Parse(string text, params object[] parameters)
        {
            if (string.IsNullOrWhiteSpace(text)) return null;
            return new CriteriaParser(text).ParseAll();
        }

        public static CriteriaOperator And(params CriteriaOperator[] operands) { return GroupOperator.Combine(GroupOperatorType.And, operands); }
        public static CriteriaOperator Or(params CriteriaOperator[] operands) { return GroupOperator.Combine(GroupOperatorType.Or, operands); }

        internal static bool Truth(object v) { return v is bool && (bool)v; }
    }

    public enum GroupOperatorType { And, Or }

    public class GroupOperator : CriteriaOperator
    {
        public GroupOperator(GroupOperatorType type, params CriteriaOperator[] operands) { OperatorType = type; Operands = operands.Where(o => !ReferenceEquals(o, null)).ToList(); }
        public GroupOperatorType OperatorType { get; private set; }
        public IList<CriteriaOperator> Operands { get; private set; }

        internal static CriteriaOperator Combine(GroupOperatorType type, CriteriaOperator[] operands)
        {
            var list = (operands ?? new CriteriaOperator[0]).Where(o => !ReferenceEquals(o, null)).ToArray();
            if (list.Length == 0) return null;
            return list.Length == 1 ? list[0] : new GroupOperator(type, list);
        }

        internal override object Evaluate(Func<string, object> column, bool cs)
        {
            if (OperatorType == GroupOperatorType.And) return Operands.All(o => Truth(o.Evaluate(column, cs)));
            return Operands.Any(o => Truth(o.Evaluate(column, cs)));
        }

        public override string ToString() { return "(" + string.Join(OperatorType == GroupOperatorType.And ? " And " : " Or ", Operands) + ")"; }
    }

    public class NotOperator : CriteriaOperator
    {
        public NotOperator(CriteriaOperator operand) { Operand = operand; }
        public CriteriaOperator Operand { get; private set; }
        internal override object Evaluate(Func<string, object> column, bool cs) { return !Truth(Operand.Evaluate(column, cs)); }
        public override string ToString() { return "Not " + Operand; }
    }

    public class OperandProperty : CriteriaOperator
    {
        public OperandProperty(string name) { PropertyName = name; }
        public string PropertyName { get; private set; }
        internal override object Evaluate(Func<string, object> column, bool cs) { return column(PropertyName); }
        public override string ToString() { return "[" + PropertyName + "]"; }
    }

    public class OperandValue : CriteriaOperator
    {
        public OperandValue(object value) { Value = value; }
        public object Value { get; private set; }
        internal override object Evaluate(Func<string, object> column, bool cs) { return Value; }
        public override string ToString()
        {
            if (Value == null) return "Null";
            if (Value is string) return "'" + ((string)Value).Replace("'", "''") + "'";
            if (Value is DateTime) return "#" + ((DateTime)Value).ToString("yyyy-MM-dd", CultureInfo.InvariantCulture) + "#";
            return Convert.ToString(Value, CultureInfo.InvariantCulture);
        }
    }

    public enum BinaryOperatorType { Equal, NotEqual, Greater, Less, LessOrEqual, GreaterOrEqual, Like }

    public class BinaryOperator : CriteriaOperator
    {
        static readonly string[] signs = { "=", "<>", ">", "<", "<=", ">=", "Like" };
        public BinaryOperator(CriteriaOperator left, CriteriaOperator right, BinaryOperatorType type) { LeftOperand = left; RightOperand = right; OperatorType = type; }
        public CriteriaOperator LeftOperand { get; private set; }
        public CriteriaOperator RightOperand { get; private set; }
        public BinaryOperatorType OperatorType { get; private set; }

        internal override object Evaluate(Func<string, object> column, bool cs)
        {
            object l = LeftOperand.Evaluate(column, cs), r = RightOperand.Evaluate(column, cs);
            if (OperatorType == BinaryOperatorType.Like)
            {
                if (l == null || r == null) return false;
                string pattern = "^" + Regex.Escape(Convert.ToString(r)).Replace("%", ".*").Replace("_", ".") + "$";
                return Regex.IsMatch(Convert.ToString(l), pattern, cs ? RegexOptions.Singleline : RegexOptions.Singleline | RegexOptions.IgnoreCase);
            }
            if (l == null || r == null)
                return OperatorType == BinaryOperatorType.Equal ? l == r : OperatorType == BinaryOperatorType.NotEqual ? l != r : (object)false;
            int c = Compare(l, r, cs);
            switch (OperatorType)
            {
                case BinaryOperatorType.Equal: return c == 0;
                case BinaryOperatorType.NotEqual: return c != 0;
                case BinaryOperatorType.Greater: return c > 0;
                case BinaryOperatorType.Less: return c < 0;
                case BinaryOperatorType.LessOrEqual: return c <= 0;
                default: return c >= 0;
            }
        }

        internal static int Compare(object l, object r, bool cs)
        {
            if (l is string || r is string)
                return string.Compare(Convert.ToString(l, CultureInfo.InvariantCulture), Convert.ToString(r, CultureInfo.InvariantCulture),
                    cs ? StringComparison.Ordinal : StringComparison.OrdinalIgnoreCase);
            if (l is DateTime || r is DateTime) return Convert.ToDateTime(l).CompareTo(Convert.ToDateTime(r));
            if (l is bool || r is bool) return Convert.ToBoolean(l).CompareTo(Convert.ToBoolean(r));
            return Convert.ToDecimal(l).CompareTo(Convert.ToDecimal(r));
        }

        public override string ToString() { return LeftOperand + " " + signs[(int)OperatorType] + " " + RightOperand; }
    }

    public class InOperator : CriteriaOperator
    {
        public InOperator(CriteriaOperator left, IEnumerable<CriteriaOperator> operands) { LeftOperand = left; Operands = operands.ToList(); }
        public CriteriaOperator LeftOperand { get; private set; }
        public IList<CriteriaOperator> Operands { get; private set; }
        internal override object Evaluate(Func<string, object> column, bool cs)
        {
            object l = LeftOperand.Evaluate(column, cs);
            if (l == null) return false;
            return Operands.Any(o => { var v = o.Evaluate(column, cs); return v != null && BinaryOperator.Compare(l, v, cs) == 0; });
        }
        public override string ToString() { return LeftOperand + " In (" + string.Join(", ", Operands) + ")"; }
    }

    public class NullOperator : CriteriaOperator
    {
        public NullOperator(CriteriaOperator operand) { Operand = operand; }
        public CriteriaOperator Operand { get; private set; }
        internal override object Evaluate(Func<string, object> column, bool cs) { var v = Operand.Evaluate(column, cs); return v == null || v is DBNull; }
        public override string ToString() { return Operand + " Is Null"; }
    }

    public class FunctionOperator : CriteriaOperator
    {
        public FunctionOperator(string name, params CriteriaOperator[] operands) { Name = name; Operands = operands; }
        public string Name { get; private set; }
        public IList<CriteriaOperator> Operands { get; private set; }
        internal override object Evaluate(Func<string, object> column, bool cs)
        {
            var args = Operands.Select(o => o.Evaluate(column, cs)).ToArray();
            switch (Name.ToUpperInvariant())
            {
                case "TRIM": return args[0] == null ? null : Convert.ToString(args[0], CultureInfo.InvariantCulture).Trim();
                case "UPPER": return args[0] == null ? null : Convert.ToString(args[0]).ToUpperInvariant();
                case "LOWER": return args[0] == null ? null : Convert.ToString(args[0]).ToLowerInvariant();
                case "LEN": return args[0] == null ? null : (object)Convert.ToString(args[0]).Length;
                case "ISNULLOREMPTY": return args[0] == null || Convert.ToString(args[0]) == "";
                case "CONTAINS": return args[0] != null && Convert.ToString(args[0]).IndexOf(Convert.ToString(args[1]), cs ? StringComparison.Ordinal : StringComparison.OrdinalIgnoreCase) >= 0;
                case "STARTSWITH": return args[0] != null && Convert.ToString(args[0]).StartsWith(Convert.ToString(args[1]), cs ? StringComparison.Ordinal : StringComparison.OrdinalIgnoreCase);
                case "ENDSWITH": return args[0] != null && Convert.ToString(args[0]).EndsWith(Convert.ToString(args[1]), cs ? StringComparison.Ordinal : StringComparison.OrdinalIgnoreCase);
            }
            // Only the eight names above are known here, and any other function throws when it is
            // evaluated. The library also supports many more criteria functions, such as Iif,
            // Concat and Substring.
            throw new InvalidOperationException("Unknown function " + Name);
        }
        public override string ToString() { return Name + "(" + string.Join(", ", Operands) + ")"; }
    }

    /// <summary>Recursive-descent reader of the criteria text.</summary>
    sealed class CriteriaParser
    {
        readonly string s; int p;
        public CriteriaParser(string text) { s = text; }

        public CriteriaOperator ParseAll()
        {
            var c = Or();
            Skip();
            if (p < s.Length) throw new FormatException("Unexpected '" + s.Substring(p) + "' in criteria");
            return c;
        }

        void Skip() { while (p < s.Length && char.IsWhiteSpace(s[p])) p++; }
        bool Word(string w)
        {
            Skip();
            if (string.Compare(s, p, w, 0, w.Length, StringComparison.OrdinalIgnoreCase) != 0) return false;
            int e = p + w.Length;
            if (char.IsLetter(w[0]) && e < s.Length && (char.IsLetterOrDigit(s[e]) || s[e] == '_')) return false;
            p = e; return true;
        }
        void Expect(string w) { if (!Word(w)) throw new FormatException("'" + w + "' expected in criteria at " + p); }

        CriteriaOperator Or()
        {
            var l = And();
            while (Word("OR")) l = new GroupOperator(GroupOperatorType.Or, l, And());
            return l;
        }
        CriteriaOperator And()
        {
            var l = Not();
            while (Word("AND")) l = new GroupOperator(GroupOperatorType.And, l, Not());
            return l;
        }
        CriteriaOperator Not() { return Word("NOT") ? new NotOperator(Not()) : Comparison(); }

        CriteriaOperator Comparison()
        {
            var l = Operand();
            if (Word("IS"))
            {
                bool not = Word("NOT"); Expect("NULL");
                CriteriaOperator n = new NullOperator(l);
                return not ? new NotOperator(n) : n;
            }
            bool negate = Word("NOT");
            if (Word("LIKE")) { CriteriaOperator c = new BinaryOperator(l, Operand(), BinaryOperatorType.Like); return negate ? new NotOperator(c) : c; }
            if (Word("IN"))
            {
                Expect("(");
                var list = new List<CriteriaOperator>();
                if (!Word(")")) { do list.Add(Operand()); while (Word(",")); Expect(")"); }
                CriteriaOperator c = new InOperator(l, list);
                return negate ? new NotOperator(c) : c;
            }
            if (negate) throw new FormatException("LIKE or IN expected after NOT in criteria");
            // The only binary operators here are these comparisons and LIKE, unlike the library,
            // whose criteria language also has arithmetic (+ - * /) and Between. For text such as
            // "[A] + 1 > 2", this method returns [A] alone, and ParseAll then throws on the
            // leftover "+ 1 > 2".
            foreach (var op in new[] { "<>", "<=", ">=", "=", "<", ">", "!=" })
                if (Word(op))
                {
                    var t = op == "<>" || op == "!=" ? BinaryOperatorType.NotEqual : op == "<=" ? BinaryOperatorType.LessOrEqual : op == ">=" ? BinaryOperatorType.GreaterOrEqual
                        : op == "=" ? BinaryOperatorType.Equal : op == "<" ? BinaryOperatorType.Less : BinaryOperatorType.Greater;
                    return new BinaryOperator(l, Operand(), t);
                }
            return l;
        }

        CriteriaOperator Operand()
        {
            Skip();
            if (p >= s.Length) throw new FormatException("Criteria ends too early");
            char ch = s[p];
            if (ch == '(') { p++; var c = Or(); Expect(")"); return c; }
            if (ch == '[') { int e = s.IndexOf(']', p); if (e < 0) throw new FormatException("']' expected"); var n = s.Substring(p + 1, e - p - 1); p = e + 1; return new OperandProperty(n); }
            if (ch == '\'')
            {
                var sb = new StringBuilder(); p++;
                while (true)
                {
                    if (p >= s.Length) throw new FormatException("Unclosed string in criteria");
                    if (s[p] == '\'') { if (p + 1 < s.Length && s[p + 1] == '\'') { sb.Append('\''); p += 2; continue; } p++; break; }
                    sb.Append(s[p++]);
                }
                return new OperandValue(sb.ToString());
            }
            if (ch == '#')
            {
                int e = s.IndexOf('#', p + 1); if (e < 0) throw new FormatException("'#' expected");
                var d = DateTime.Parse(s.Substring(p + 1, e - p - 1), CultureInfo.InvariantCulture); p = e + 1;
                return new OperandValue(d);
            }
            if (char.IsDigit(ch) || ch == '-' || ch == '.')
            {
                int b = p++;
                while (p < s.Length && (char.IsDigit(s[p]) || s[p] == '.')) p++;
                var t = s.Substring(b, p - b);
                return new OperandValue(t.Contains(".") ? (object)decimal.Parse(t, CultureInfo.InvariantCulture) : long.Parse(t, CultureInfo.InvariantCulture));
            }
            if (char.IsLetter(ch) || ch == '_')
            {
                int b = p;
                while (p < s.Length && (char.IsLetterOrDigit(s[p]) || s[p] == '_')) p++;
                var w = s.Substring(b, p - b);
                if (Word("("))
                {
                    var args = new List<CriteriaOperator>();
                    if (!Word(")")) { do args.Add(Or()); while (Word(",")); Expect(")"); }
                    return new FunctionOperator(w, args.ToArray());
                }
                switch (w.ToUpperInvariant())
                {
                    case "TRUE": return new OperandValue(true);
                    case "FALSE": return new OperandValue(false);
                    case "NULL": case "NOTHING": return new OperandValue(null);
                }
                return new OperandProperty(w);
            }
            throw new FormatException("Unexpected '" + ch + "' in criteria");
        }
    }
}
