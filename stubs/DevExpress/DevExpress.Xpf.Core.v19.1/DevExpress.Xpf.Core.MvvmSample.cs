// Stand-in for the DevExpress.Xpf.Core.MvvmSample namespace (DevExpress.Xpf.Core.v19.1, as the client's XAML names it):
// the module host of the navigation window. MvvmRoot keeps the module descriptions, makes the first one the main
// module at EndInit, and shows the view of whichever module the main module makes current (the main module's own
// view while none is); persistent modules keep their view.
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.ComponentModel;
using System.Windows.Controls;
using System.Windows.Markup;
using DevExpress.Mvvm;

[assembly: XmlnsDefinition("http://schemas.devexpress.com/winfx/2008/xaml/mvvm", "DevExpress.Xpf.Core.MvvmSample")]

namespace DevExpress.Xpf.Core.MvvmSample
{
    public class ModuleView : UserControl { }

    public class Module : BindableBase
    {
        Module currentModule;
        public bool IsPersistentModule { get; set; }
        /// <summary>The module shown in the host; Nothing shows this module's own view.</summary>
        public Module CurrentModule
        {
            get { return currentModule; }
            set { if (currentModule != value) { currentModule = value; RaisePropertyChanged(); } }
        }
    }

    public class ModuleDescription
    {
        public Type ModuleType { get; set; }
        public Type ViewType { get; set; }
    }

    public class MvvmRoot : ContentControl
    {
        readonly ObservableCollection<ModuleDescription> modules = new ObservableCollection<ModuleDescription>();
        readonly Dictionary<Module, ModuleView> views = new Dictionary<Module, ModuleView>();
        Module mainModule;

        public ObservableCollection<ModuleDescription> Modules { get { return modules; } }
        public Module MainModule { get { return mainModule; } }

        public override void EndInit()
        {
            base.EndInit();
            if (mainModule != null || modules.Count == 0) return;
            mainModule = (Module)Activator.CreateInstance(modules[0].ModuleType);
            mainModule.PropertyChanged += MainModulePropertyChanged;
            Show(mainModule);
        }

        void MainModulePropertyChanged(object sender, PropertyChangedEventArgs e)
        {
            if (e.PropertyName == "CurrentModule") Show(mainModule.CurrentModule ?? mainModule);
        }

        void Show(Module module)
        {
            ModuleView view;
            if (!views.TryGetValue(module, out view))
            {
                ModuleDescription description = null;
                foreach (var d in modules) if (d.ModuleType == module.GetType()) { description = d; break; }
                if (description == null) return;
                view = (ModuleView)Activator.CreateInstance(description.ViewType);
                view.DataContext = module;
                if (module.IsPersistentModule) views[module] = view;
            }
            Content = view;
        }
    }
}
