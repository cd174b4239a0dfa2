using System;
using System.Windows.Markup;

namespace QuataVik.Core {
    /// <summary>
    ///   XAML markup extension that reads a string of <see cref="Resources"/> by its key:
    ///   {Core:Resources ResourceKey=Database}.
    /// </summary>
    [MarkupExtensionReturnType(typeof(string))]
    public class ResourcesExtension : MarkupExtension {
        
        public ResourcesExtension() {
        }
        
        public ResourcesExtension(string resourceKey) {
            ResourceKey = resourceKey;
        }
        
        [ConstructorArgument("resourceKey")]
        public string ResourceKey { get; set; }
        
        public override object ProvideValue(IServiceProvider serviceProvider) {
            return Resources.ResourceManager.GetString(ResourceKey, Resources.Culture);
        }
    }
}
