// Stand-in for DevExpress.Xpf.Utils (DevExpress.Xpf.Core.v19.1): dependency property registration.
using System;
using System.Windows;

namespace DevExpress.Xpf.Utils
{
    public static class DependencyPropertyManager
    {
        public static DependencyProperty Register(string name, Type propertyType, Type ownerType) { return DependencyProperty.Register(name, propertyType, ownerType); }
        public static DependencyProperty Register(string name, Type propertyType, Type ownerType, PropertyMetadata typeMetadata) { return DependencyProperty.Register(name, propertyType, ownerType, typeMetadata); }
    }
}
