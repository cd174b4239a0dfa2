// Stand-in for Excel's calculation (part of the Excel object model, Microsoft.Office.Interop.Excel): a small formula
// evaluator for numbers, text, TRUE/FALSE, cell and block references (also on other sheets of the workbook), + - * / &,
// parentheses and SUM. A function of an add-in workbook (for example 'C:\AddIns\Book.xla'!F(1)) is answered by the
// automation object of a loaded COM add-in that has a method of that name, as the add-in workbook's code forwards it.
// A reference into another workbook keeps the value the cell already holds. Errors are kept as "#NAME?", "#VALUE!"...
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using System.Reflection;
using System.Text.RegularExpressions;
using Microsoft.Office.Core;
using Microsoft.VisualBasic.CompilerServices;

namespace Microsoft.Office.Interop.Excel
{
    internal static class FormulaEvaluator
    {
        private static readonly Regex Strings = new Regex("\"(?:[^\"]|\"\")*\"");
        private static readonly Regex Prefixes = new Regex(@"'((?:[^']|'')*)'!|([\w.\[\]]+)!");

        /// <summary>The files a formula links to: other workbooks and add-in workbooks named before a "!".</summary>
        internal static IEnumerable<string> LinksOf(string formula)
        {
            foreach (Match m in Prefixes.Matches(Strings.Replace(formula, "\"\"")))
            {
                string source = ExternalSource(m.Groups[1].Success ? m.Groups[1].Value.Replace("''", "'") : m.Groups[2].Value);
                if (source != null) yield return source;
            }
        }

        /// <summary>The file a prefix such as 'C:\Dir\[Book.xls]Sheet1' or Book.xla names, or null for a sheet of this workbook.</summary>
        private static string ExternalSource(string prefix)
        {
            int lb = prefix.IndexOf('['), rb = prefix.IndexOf(']');
            if (lb >= 0 && rb > lb) return prefix.Substring(0, lb) + prefix.Substring(lb + 1, rb - lb - 1);
            return Regex.IsMatch(prefix, @"\.xl\w*$", RegexOptions.IgnoreCase) ? prefix : null;
        }

        internal static object Evaluate(Cell cell)
        {
            // Through the interop, Excel gives an error cell's value as an Int32 error code; here
            // the error's text, such as "#VALUE!", becomes the cell value.
            try
            {
                var p = new Parser(cell.Sheet, cell.Formula.Substring(1));
                object v = p.Expr();
                p.End();
                return Normalize(v is Block ? ((Block)v).Single() : v);
            }
            catch (KeepValue) { return cell.Value; }
            catch (FormulaError e) { return e.Message; }
            catch (Exception) { return "#VALUE!"; }
        }

        /// <summary>Numbers are held as Double, as Excel holds them.</summary>
        internal static object Normalize(object v)
        {
            if (v is int || v is long || v is short || v is decimal || v is float || v is byte) return Convert.ToDouble(v, CultureInfo.InvariantCulture);
            return v;
        }

        private class FormulaError : Exception { public FormulaError(string code) : base(code) { } }
        private class KeepValue : Exception { }

        /// <summary>A referenced block of cells, read when a value is needed.</summary>
        private class Block
        {
            internal Worksheet Sheet;
            internal Area Area;

            internal IEnumerable<object> Values()
            {
                for (int r = Area.Row1; r <= Area.Row2; r++)
                    for (int c = Area.Col1; c <= Area.Col2; c++)
                    {
                        Cell cell = Sheet.CellAt(r, c, false);
                        yield return cell == null ? null : cell.Value;
                    }
            }

            internal object Single()
            {
                // Excel would take the cell of a multi-cell block that lies in the formula's row
                // or column, or spill the block; here any block of more than one cell gives
                // #VALUE!.
                if (Area.Row1 != Area.Row2 || Area.Col1 != Area.Col2) throw new FormulaError("#VALUE!");
                return Values().First();
            }
        }

        private class Parser
        {
            private readonly Worksheet sheet;
            private readonly string s;
            private int pos;

            internal Parser(Worksheet sheet, string text)
            {
                this.sheet = sheet;
                s = text;
            }

            internal void End()
            {
                Skip();
                if (pos < s.Length) throw new FormulaError("#NAME?");
            }

            /// <summary>
            /// Excel also parses ^, % and comparisons such as = and &lt;&gt;; here they are left
            /// over after parsing, and End reports #NAME?.
            /// </summary>
            internal object Expr()
            {
                object v = Additive();
                while (Take('&')) v = Text(v) + Text(Additive());
                return v;
            }

            private object Additive()
            {
                object v = Multiplicative();
                while (true)
                {
                    if (Take('+')) v = Num(v) + Num(Multiplicative());
                    else if (Take('-')) v = Num(v) - Num(Multiplicative());
                    else return v;
                }
            }

            private object Multiplicative()
            {
                object v = Unary();
                while (true)
                {
                    if (Take('*')) v = Num(v) * Num(Unary());
                    else if (Take('/'))
                    {
                        double d = Num(Unary());
                        if (d == 0) throw new FormulaError("#DIV/0!");
                        v = Num(v) / d;
                    }
                    else return v;
                }
            }

            private object Unary()
            {
                if (Take('-')) return -Num(Unary());
                if (Take('+')) return Unary();
                return Primary();
            }

            private object Primary()
            {
                Skip();
                if (pos >= s.Length) throw new FormulaError("#NAME?");
                char ch = s[pos];
                if (char.IsDigit(ch) || ch == '.')
                {
                    Match m = Regex.Match(s.Substring(pos), @"^\d*\.?\d+(?:[eE][+-]?\d+)?|^\d+\.");
                    pos += m.Length;
                    return double.Parse(m.Value, CultureInfo.InvariantCulture);
                }
                if (ch == '"')
                {
                    Match m = Strings.Match(s, pos);
                    if (!m.Success || m.Index != pos) throw new FormulaError("#NAME?");
                    pos += m.Length;
                    return m.Value.Substring(1, m.Length - 2).Replace("\"\"", "\"");
                }
                if (Take('('))
                {
                    object v = Expr();
                    Expect(')');
                    return v;
                }

                string prefix = null;
                if (ch == '\'')
                {
                    int close = pos + 1;
                    while (close < s.Length && (s[close] != '\'' || (close + 1 < s.Length && s[close + 1] == '\''))) close += s[close] == '\'' ? 2 : 1;
                    prefix = s.Substring(pos + 1, close - pos - 1).Replace("''", "'");
                    pos = close + 1;
                    Expect('!');
                }
                string name = Name();
                if (prefix == null && pos < s.Length && s[pos] == '!')
                {
                    pos++;
                    prefix = name;
                    name = Name();
                }
                if (Take('(')) return Call(prefix, name, Arguments());
                if (prefix == null && name.Equals("TRUE", StringComparison.OrdinalIgnoreCase)) return true;
                if (prefix == null && name.Equals("FALSE", StringComparison.OrdinalIgnoreCase)) return false;
                // Defined names and whole-row or whole-column references, which Excel resolves,
                // give #NAME? here.
                if (!Area.IsCell(name)) throw new FormulaError("#NAME?");
                string address = name;
                if (pos < s.Length && s[pos] == ':')
                {
                    pos++;
                    address += ":" + Name();
                }
                if (prefix != null && ExternalSource(prefix) != null) throw new KeepValue();
                Worksheet target = prefix == null ? sheet : sheet.Parent.Worksheets[prefix];
                return new Block { Sheet = target, Area = Area.Parse(address) };
            }

            private List<object> Arguments()
            {
                var args = new List<object>();
                Skip();
                if (Take(')')) return args;
                do args.Add(Expr()); while (Take(','));
                Expect(')');
                return args;
            }

            private object Call(string prefix, string name, List<object> args)
            {
                // SUM is the one worksheet function built in; Excel's others, such as IF or
                // AVERAGE, are only sought on connected COM add-ins and otherwise give #NAME?.
                if (prefix == null && name.Equals("SUM", StringComparison.OrdinalIgnoreCase))
                {
                    double sum = 0;
                    foreach (object a in args)
                        if (a is Block) sum += ((Block)a).Values().Where(v => v is double).Sum(v => (double)v);
                        else sum += Num(a);
                    return sum;
                }
                object[] values = args.Select(a => a is Block ? ((Block)a).Single() : a).ToArray();
                foreach (COMAddIn addIn in sheet.Application.COMAddIns)
                {
                    if (!addIn.Connect || addIn.Object == null) continue;
                    if (addIn.Object.GetType().GetMethod(name, BindingFlags.Public | BindingFlags.Instance | BindingFlags.IgnoreCase) == null) continue;
                    return NewLateBinding.LateGet(addIn.Object, null, name, values, null, null, null);
                }
                throw new FormulaError("#NAME?");
            }

            private string Name()
            {
                Skip();
                Match m = Regex.Match(s.Substring(pos), @"^[\w.$\[\]]+");
                if (!m.Success) throw new FormulaError("#NAME?");
                pos += m.Length;
                return m.Value;
            }

            private void Skip() { while (pos < s.Length && s[pos] == ' ') pos++; }

            private bool Take(char ch)
            {
                Skip();
                if (pos < s.Length && s[pos] == ch)
                {
                    pos++;
                    return true;
                }
                return false;
            }

            private void Expect(char ch)
            {
                if (!Take(ch)) throw new FormulaError("#NAME?");
            }

            private static double Num(object v)
            {
                if (v is Block) v = ((Block)v).Single();
                if (v == null) return 0;
                if (v is bool) return (bool)v ? 1 : 0;
                if (v is DateTime) return ((DateTime)v).ToOADate();
                string t = v as string;
                if (t != null)
                {
                    if (t.StartsWith("#")) throw new FormulaError(t);
                    double d;
                    if (double.TryParse(t, NumberStyles.Float, CultureInfo.InvariantCulture, out d)) return d;
                    throw new FormulaError("#VALUE!");
                }
                return Convert.ToDouble(v, CultureInfo.InvariantCulture);
            }

            private static string Text(object v)
            {
                return Cell.Text(v is Block ? ((Block)v).Single() : v);
            }
        }
    }
}
