// Stand-in for DevExpress.Xpf.Editors.Settings (DevExpress.Xpf.Core.v19.1): the editor settings a grid column
// or bar edit item holds to say how its cells are shown and edited. They only keep their values.
using System.Windows;
using System.Windows.Markup;

[assembly: XmlnsDefinition("http://schemas.devexpress.com/winfx/2008/xaml/editors", "DevExpress.Xpf.Editors.Settings")]

namespace DevExpress.Xpf.Editors.Settings
{
    public enum EditSettingsHorizontalAlignment { Default, Left, Right, Center, Stretch }

    /// <summary>
    /// These settings are plain properties in this stub, while DevExpress backs them with
    /// dependency properties. A XAML Binding on any of them therefore fails here, because WPF
    /// accepts a Binding only on a dependency property. The values are only kept here, and nothing
    /// applies them to a column's cells.
    /// </summary>
    public class BaseEditSettings : FrameworkContentElement
    {
        public string DisplayFormat { get; set; }
        public EditSettingsHorizontalAlignment HorizontalContentAlignment { get; set; }
        public bool AllowNullInput { get; set; } = true;
        public object NullValue { get; set; }
        public string NullText { get; set; }
        public double MaxWidth { get; set; } = double.PositiveInfinity;
        public bool ShowBorder { get; set; } = true;
        public bool ValidateOnTextInput { get; set; }
    }

    public class TextEditSettings : BaseEditSettings
    {
        public string Mask { get; set; }
        public MaskType MaskType { get; set; }
        public bool MaskUseAsDisplayFormat { get; set; }
        public int MaxLength { get; set; }
        public TextWrapping TextWrapping { get; set; }
    }

    public class ButtonEditSettings : TextEditSettings
    {
        public ButtonInfoCollection Buttons { get; } = new ButtonInfoCollection();
        public event RoutedEventHandler DefaultButtonClick;
        public void RaiseDefaultButtonClick() { DefaultButtonClick?.Invoke(this, new RoutedEventArgs()); }
        public bool IsTextEditable { get; set; } = true;
        public bool AllowSpinOnMouseWheel { get; set; }
    }

    public class ComboBoxEditSettings : ButtonEditSettings
    {
        public object ItemsSource { get; set; }
        public string DisplayMember { get; set; }
        public string ValueMember { get; set; }
        public DataTemplate ItemTemplate { get; set; }
        public bool ApplyItemTemplateToSelectedItem { get; set; }
        public double PopupMaxHeight { get; set; } = double.PositiveInfinity;
    }

    public class CalcEditSettings : ButtonEditSettings
    {
        public int Precision { get; set; } = 2;
    }

    public class SpinEditSettings : TextEditSettings
    {
        public decimal? MinValue { get; set; }
        public decimal? MaxValue { get; set; }
        public bool IsFloatValue { get; set; } = true;
    }

    public class DateEditSettings : ButtonEditSettings { }
    public class ImageEditSettings : BaseEditSettings
    {
        public bool ShowMenu { get; set; } = true;
    }

    public class CheckEditSettings : BaseEditSettings
    {
        public bool IsThreeState { get; set; }
    }

    public class ProgressBarEditSettings : BaseEditSettings
    {
        public double Minimum { get; set; }
        public double Maximum { get; set; } = 100;
    }
}
