// Stand-in for DevExpress.Spreadsheet.Functions (DevExpress.Spreadsheet.v19.1.Core): the custom worksheet functions
// a program registers with a workbook, their parameters and values.
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;

namespace DevExpress.Spreadsheet.Functions
{
    /// <summary>
    /// Custom worksheet functions are described by these types. In this stub, ParameterValue holds
    /// only a number, text, a boolean or an error code. DevExpress values can also hold arrays and
    /// cell ranges. The Workbook here keeps formulas as text and its Calculate does nothing, so the
    /// workbook never runs a registered function's Evaluate.
    /// </summary>
    public enum ParameterType { Value, Reference, Array, Any }
    public enum ParameterAttributes { Required, Optional, OptionalUnlimited }

    public class ParameterInfo
    {
        public ParameterInfo() : this(ParameterType.Value, ParameterAttributes.Required) { }
        public ParameterInfo(ParameterType type) : this(type, ParameterAttributes.Required) { }
        public ParameterInfo(ParameterType type, ParameterAttributes attributes) { Type = type; Attributes = attributes; }
        public ParameterType Type { get; private set; }
        public ParameterAttributes Attributes { get; private set; }
    }

    /// <summary>A function argument or result: number, text, boolean or error.</summary>
    public class ParameterValue
    {
        readonly object value;
        readonly string error;
        ParameterValue(object value, string error) { this.value = value; this.error = error; }
        public static readonly ParameterValue ErrorInvalidValueInFunction = new ParameterValue(null, "#VALUE!");
        public static readonly ParameterValue ErrorDivisionByZero = new ParameterValue(null, "#DIV/0!");
        public static readonly ParameterValue ErrorReference = new ParameterValue(null, "#REF!");
        public static readonly ParameterValue ErrorName = new ParameterValue(null, "#NAME?");
        public bool IsError { get { return error != null; } }
        public bool IsNumeric { get { return value is double; } }
        public bool IsText { get { return value is string; } }
        public bool IsBoolean { get { return value is bool; } }
        public bool IsEmpty { get { return value == null && error == null; } }
        public double NumericValue { get { return value is double ? (double)value : 0; } }
        public string TextValue { get { return value as string; } }
        public bool BooleanValue { get { return value is bool && (bool)value; } }
        public override string ToString() { return error ?? Convert.ToString(value, CultureInfo.CurrentCulture); }
        public static implicit operator ParameterValue(double v) { return new ParameterValue(v, null); }
        public static implicit operator ParameterValue(decimal v) { return new ParameterValue((double)v, null); }
        public static implicit operator ParameterValue(string v) { return new ParameterValue(v, null); }
        public static implicit operator ParameterValue(bool v) { return new ParameterValue(v, null); }
    }

    public class EvaluationContext
    {
        public EvaluationContext(IWorkbook workbook, Worksheet sheet, int row, int column) { Workbook = workbook; Sheet = sheet; Row = row; Column = column; }
        public IWorkbook Workbook { get; private set; }
        public Worksheet Sheet { get; private set; }
        public int Row { get; private set; }
        public int Column { get; private set; }
    }

    public interface ICustomFunction
    {
        string Name { get; }
        ParameterInfo[] Parameters { get; }
        ParameterType ReturnType { get; }
        bool Volatile { get; }
        ParameterValue Evaluate(IList<ParameterValue> parameters, EvaluationContext context);
        string GetName(CultureInfo culture);
    }

    /// <summary>The custom functions of a workbook, found by name.</summary>
    public class CustomFunctionCollection : List<ICustomFunction>, ICollection<ICustomFunction>
    {
        public bool Contains(string name) { return this.Any(f => string.Equals(f.Name, name, StringComparison.OrdinalIgnoreCase)); }
        public ICustomFunction this[string name] { get { return this.FirstOrDefault(f => string.Equals(f.Name, name, StringComparison.OrdinalIgnoreCase)); } }
    }
}
