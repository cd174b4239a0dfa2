// Stand-in for DevExpress.Xpf.Editors.DateNavigator (DevExpress.Xpf.Core.v19.1): the calendar of date editors:
// the focused date and the selected dates.
using System;
using System.Collections.Generic;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Markup;

[assembly: XmlnsDefinition("http://schemas.devexpress.com/winfx/2008/xaml/editors", "DevExpress.Xpf.Editors.DateNavigator")]

namespace DevExpress.Xpf.Editors.DateNavigator
{
    public class DateNavigator : Control
    {
        public static readonly DependencyProperty SelectedDatesProperty = DependencyProperty.Register("SelectedDates", typeof(IList<DateTime>), typeof(DateNavigator), new PropertyMetadata(null));
        public static readonly DependencyProperty FocusedDateProperty = DependencyProperty.Register("FocusedDate", typeof(DateTime), typeof(DateNavigator),
            new FrameworkPropertyMetadata(DateTime.Today, FrameworkPropertyMetadataOptions.BindsTwoWayByDefault, (d, e) => ((DateNavigator)d).SelectedDates = new List<DateTime> { (DateTime)e.NewValue }));
        public IList<DateTime> SelectedDates { get { return (IList<DateTime>)GetValue(SelectedDatesProperty); } set { SetValue(SelectedDatesProperty, value); } }
        public DateTime FocusedDate { get { return (DateTime)GetValue(FocusedDateProperty); } set { SetValue(FocusedDateProperty, value); } }
        /// <summary>
        /// In this stub IsMultiSelect is a plain property, while DevExpress makes it a dependency
        /// property, so a XAML Binding on it fails here.
        /// </summary>
        public bool IsMultiSelect { get; set; }
    }
}
