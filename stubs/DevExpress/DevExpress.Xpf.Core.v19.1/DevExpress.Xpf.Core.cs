// Stand-in for the DevExpress.Xpf.Core namespace (DevExpress.Xpf.Core.v19.1): themed windows, tab control,
// buttons, theme names, message box and the image markup extension, as the suite's WPF parts use them.
// Nothing is drawn: the controls are the plain WPF controls they stand for and keep the values set on them.
using System;
using System.Collections.Generic;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Markup;

[assembly: XmlnsDefinition("http://schemas.devexpress.com/winfx/2008/xaml/core", "DevExpress.Xpf.Core")]
[assembly: XmlnsPrefix("http://schemas.devexpress.com/winfx/2008/xaml/core", "dx")]

namespace DevExpress.Xpf.Core
{
    /// <summary>A window with the suite's look; here a plain Window.</summary>
    public class DXWindow : Window
    {
        public bool IsMaximizable { get; set; } = true;
        public bool IsMinimizable { get; set; } = true;
        public bool ShowIcon { get; set; } = true;
        public bool ShowTitle { get; set; } = true;
        /// <summary>The window's template parts, by number; the suite names none of them.</summary>
        public enum OtherParts { }
    }

    public class DXDialogWindow : DXWindow { }

    /// <summary>Tab control whose selected page the code moves by container.</summary>
    public class DXTabControl : TabControl
    {
        public DXTabItem GetTabItem(int index) { return index >= 0 && index < Items.Count ? (Items[index] as DXTabItem ?? ItemContainerGenerator.ContainerFromIndex(index) as DXTabItem) : null; }
        public DXTabItem SelectedContainer
        {
            get { return ItemContainerGenerator.ContainerFromItem(SelectedItem) as DXTabItem ?? SelectedItem as DXTabItem; }
            set { SelectedItem = value; }
        }
    }

    public class DXTabItem : TabItem
    {
        public DXTabControl Owner { get { return ItemsControl.ItemsControlFromItemContainer(this) as DXTabControl ?? Parent as DXTabControl; } }
    }

    public enum ScrollBars { None, Auto, Visible }

    /// <summary>A button with a drop-down part that shows PopupContent.</summary>
    public class DropDownButton : Button
    {
        public object PopupContent { get; set; }
        public bool IsPopupOpen { get; set; }
        public Dock ArrowAlignment { get; set; }
        public Thickness ArrowPadding { get; set; }
    }

    public class SplitButton : DropDownButton { }

    /// <summary>A named theme; the list holds the themes the suite offers.</summary>
    public class Theme
    {
        static readonly List<Theme> themes = new List<Theme>();
        public Theme(string name) { Name = name; FullName = name; }
        public Theme(string name, string assemblyName, string category, Uri smallGlyph, Uri largeGlyph, Uri svgGlyph) : this(name)
        { AssemblyName = assemblyName; Category = category; SmallGlyph = smallGlyph; LargeGlyph = largeGlyph; SvgGlyph = svgGlyph; }
        public string AssemblyName { get; private set; }
        public Uri SmallGlyph { get; private set; }
        public Uri LargeGlyph { get; private set; }
        public Uri SvgGlyph { get; private set; }
        public string Name { get; private set; }
        public string FullName { get; set; }
        public string Category { get; set; }
        public bool ShowInThemeSelector { get; set; } = true;
        public static IList<Theme> Themes { get { return themes; } }
        public static Theme FindTheme(string name)
        {
            foreach (var t in themes) if (t.Name == name) return t;
            return null;
        }
        public static void RegisterTheme(Theme theme) { themes.Add(theme); }
        public override string ToString() { return Name; }
    }

    /// <summary>Theme names, kept per element and for the application.</summary>
    public static class ThemeManager
    {
        public static readonly DependencyProperty ThemeNameProperty =
            DependencyProperty.RegisterAttached("ThemeName", typeof(string), typeof(ThemeManager), new PropertyMetadata(null));
        public static string GetThemeName(DependencyObject d) { return (string)d.GetValue(ThemeNameProperty); }
        public static void SetThemeName(DependencyObject d, string value) { d.SetValue(ThemeNameProperty, value); }
        public static string ApplicationThemeName { get; set; }
        public static string ActualApplicationThemeName { get { return ApplicationThemeName; } }
        /// <summary>Gives the element the theme, by its name.</summary>
        public static void SetTheme(DependencyObject d, Theme theme) { SetThemeName(d, theme == null ? null : theme.Name); }
    }

    public static class ApplicationThemeHelper
    {
        public static string ApplicationThemeName
        {
            get { return ThemeManager.ApplicationThemeName; }
            set { ThemeManager.ApplicationThemeName = value; }
        }
        public static void UpdateApplicationThemeName() { }
    }

    public enum DXMessageBoxImage { None, Error, Question, Warning, Information }

    /// <summary>Message box; shows the standard WPF one.</summary>
    public static class DXMessageBox
    {
        public static MessageBoxResult Show(string text) { return MessageBox.Show(text); }
        public static MessageBoxResult Show(string text, string caption) { return MessageBox.Show(text, caption); }
        public static MessageBoxResult Show(string text, string caption, MessageBoxButton button, MessageBoxImage icon)
        { return MessageBox.Show(text, caption, button, icon); }
        public static MessageBoxResult Show(string text, string caption, MessageBoxButton button, MessageBoxImage icon, MessageBoxResult defaultResult)
        { return MessageBox.Show(text, caption, button, icon, defaultResult); }
    }

    public enum DXMessageBoxStringId { Ok, Cancel, Yes, No }
    public class DXMessageBoxLocalizer : DevExpress.Utils.Localization.XtraLocalizer<DXMessageBoxStringId> { }

    public enum SearchPanelStringId { Search, Next, Previous, Options, CaseSensitive, WholeWord, RegularExpression, Replace, ReplaceButton, ReplaceAllButton, Close }
    public class SearchPanelLocalizer : DevExpress.Utils.Localization.XtraLocalizer<SearchPanelStringId> { }

    /// <summary>Names an image of the library's set ("Image=Add_16x16.png" or an svg path); nothing is loaded.</summary>
    public class DXImageExtension : MarkupExtension
    {
        public DXImageExtension() { }
        public DXImageExtension(string image) { Image = image; }
        public string Image { get; set; }
        public override object ProvideValue(IServiceProvider serviceProvider) { return null; }
    }

    /// <summary>A rich tooltip: header and content items.</summary>
    [ContentProperty("Items")]
    public class SuperTip
    {
        public System.Collections.ObjectModel.ObservableCollection<SuperTipItemBase> Items { get; } = new System.Collections.ObjectModel.ObservableCollection<SuperTipItemBase>();
    }
    public class SuperTipItemBase { public object Content { get; set; } }
    public class SuperTipItem : SuperTipItemBase { }
    public class SuperTipHeaderItem : SuperTipItemBase { }

    /// <summary>The splash screen shown while the program starts: whether it is shown and the state text it shows.</summary>
    public static class DXSplashScreen
    {
        public static bool IsActive { get; private set; }
        public static object State { get; private set; }
        public static Type SplashScreenType { get; private set; }
        public static void Show(Type splashScreenType) { SplashScreenType = splashScreenType; IsActive = true; }
        public static void Show<T>() { Show(typeof(T)); }
        public static void SetState(object state) { if (IsActive) State = state; }
        public static void Close() { IsActive = false; State = null; }
    }

    /// <summary>Layout serialization settings.</summary>
    public static class DXSerializer
    {
        public static object UseParentDataContext { get { return null; } }
    }

    /// <summary>A dialog window; the caller reads DialogResult after it closes.</summary>
    public class DXDialog : DXWindow { }

    /// <summary>Converts a value to and from its string form; a string stays as it is.</summary>
    public class ObjectConverter : System.ComponentModel.TypeConverter
    {
        public override bool CanConvertFrom(System.ComponentModel.ITypeDescriptorContext context, Type sourceType) { return sourceType == typeof(string) || base.CanConvertFrom(context, sourceType); }
        public override object ConvertFrom(System.ComponentModel.ITypeDescriptorContext context, System.Globalization.CultureInfo culture, object value) { return value; }
    }

    /// <summary>Whether a control is listed in the designer toolbox.</summary>
    [AttributeUsage(AttributeTargets.Class)]
    public sealed class DXToolboxBrowsableAttribute : Attribute
    {
        public DXToolboxBrowsableAttribute(bool browsable) { Browsable = browsable; }
        public bool Browsable { get; private set; }
    }

    /// <summary>Designer information of an enum member: which resource shows it.</summary>
    [AttributeUsage(AttributeTargets.Field)]
    public sealed class FieldInfoAttribute : Attribute
    {
        public string Descriptor { get; set; }
        public string FieldName { get; set; }
        public string ResourceName { get; set; }
    }
}
