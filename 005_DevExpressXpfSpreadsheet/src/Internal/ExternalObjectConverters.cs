/*
 * Two binding converters turn a ChartPlaceType into a bool that is true for one placement, New or
 * Object, and turn the bool back, so each one can drive one of two complementary on/off controls.
 */
using DevExpress.Xpf.Spreadsheet.Commands;
using DevExpress.Xpf.Spreadsheet.Dialogs.FormatObject.ViewModel;
using DevExpress.XtraSpreadsheet.Model;
using System;
using System.Windows.Data;

namespace DevExpress.Xpf.Spreadsheet.Internal {
	public class ChartPlaceTypeNewSheetConverter : IValueConverter {
		public object Convert(object value, Type targetType, object parameter, System.Globalization.CultureInfo culture) {
			ChartPlaceType place = (ChartPlaceType)value;
			return place == ChartPlaceType.New;
		}
		public object ConvertBack(object value, Type targetType, object parameter, System.Globalization.CultureInfo culture) {
			bool place = (bool)value;
			// False gives the other placement, Object, so clearing this flag selects the
			// alternative instead of leaving the value unset.
			return place ? ChartPlaceType.New : ChartPlaceType.Object;
		}
	}
	public class ChartPlaceTypeObjectInConverter : IValueConverter {
		public object Convert(object value, Type targetType, object parameter, System.Globalization.CultureInfo culture) {
			ChartPlaceType place = (ChartPlaceType)value;
			return place == ChartPlaceType.Object;
		}
		public object ConvertBack(object value, Type targetType, object parameter, System.Globalization.CultureInfo culture) {
			bool place = (bool)value;
			return place ? ChartPlaceType.Object : ChartPlaceType.New;
		}
	}
}
