// Stand-in for DevExpress.Utils.Serializing.Helpers (DevExpress.Data.v19.1): the converter of object-typed properties.
namespace DevExpress.Utils.Serializing.Helpers
{
    /// <summary>Converts a value to and from its string form; a string stays as it is.</summary>
    public class ObjectConverter : System.ComponentModel.TypeConverter
    {
        public override bool CanConvertFrom(System.ComponentModel.ITypeDescriptorContext context, System.Type sourceType) { return sourceType == typeof(string) || base.CanConvertFrom(context, sourceType); }
        public override object ConvertFrom(System.ComponentModel.ITypeDescriptorContext context, System.Globalization.CultureInfo culture, object value) { return value; }
    }
}
