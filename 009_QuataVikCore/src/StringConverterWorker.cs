using System;
using System.Globalization;
using System.Windows.Data;

namespace QuataVik.Core {
    /// <summary>
    ///   Binding converter that shows a number in the currency format. The converter parameter gives
    ///   "length,precision" as CurrencyFormat takes them: {x:Static Core:StringConverterWorker.Instance}.
    /// </summary>
    public class StringConverterWorker : IValueConverter {

        public static readonly StringConverterWorker Instance = new StringConverterWorker();

        public object Convert(object value, Type targetType, object parameter, CultureInfo culture) {
            if (value == null || value == DBNull.Value)
                return "";
            string[] format = (parameter ?? "").ToString().Split(',');
            int length = format.Length > 0 && int.TryParse(format[0], out length) ? length : 16;
            int precision = format.Length > 1 && int.TryParse(format[1], out precision) ? precision : 2;
            return System.Convert.ToDecimal(value, culture).CurrencyFormat(length, precision);
        }

        public object ConvertBack(object value, Type targetType, object parameter, CultureInfo culture) {
            throw new NotSupportedException();
        }
    }
}
