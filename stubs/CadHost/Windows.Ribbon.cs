// Stands in for the CAD host's ribbon library (Autodesk.Windows) and its UI framework (UIFramework): ribbon objects as plain data.
// Values of presentation types (images, orientation) are kept as objects so that the classes load where WPF is absent.
using System;
using System.Collections.ObjectModel;
using System.Linq;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Media;

namespace Autodesk.Windows
{
    public enum RibbonItemSize { Standard = 0, Large = 1 }

    public class RibbonItem : DependencyObject
    {
        public static readonly DependencyProperty IdProperty = DependencyProperty.Register("Id", typeof(string), typeof(RibbonItem));
        public static readonly DependencyProperty ImageProperty = DependencyProperty.Register("Image", typeof(object), typeof(RibbonItem));
        public static readonly DependencyProperty ParentProperty = DependencyProperty.Register("Parent", typeof(object), typeof(RibbonItem));

        private object _largeImage, _orientation;

        // (Mono's dependency properties refuse a null value: null clears the property instead.)
        public string Id { get => (string)GetValue(IdProperty); set { if (value == null) ClearValue(IdProperty); else SetValue(IdProperty, value); } }
        public string Name { get; set; }
        public string Text { get; set; }
        public object ToolTip { get; set; }
        public ImageSource Image { get => (ImageSource)GetValue(ImageProperty); set { if (value == null) ClearValue(ImageProperty); else SetValue(ImageProperty, value); } }
        public ImageSource LargeImage { get => (ImageSource)_largeImage; set => _largeImage = value; }
        public Orientation Orientation { get => _orientation == null ? default(Orientation) : (Orientation)_orientation; set => _orientation = value; }
        public RibbonItemSize Size { get; set; } = RibbonItemSize.Standard;
        public bool IsEnabled { get; set; } = true;
        /// <summary>
        /// Tag has no setter here, so it is always null, whereas the ribbon library's items take a
        /// tag that code can set.
        /// </summary>
        public object Tag { get; }
        public object Parent => GetValue(ParentProperty);

        public void ApplyTemplate() { }

        /// <summary>The property's value as the item currently holds it.</summary>
        public object GetCurrentValue(DependencyProperty dp) => GetValue(dp);
        public object GetCurrentPropertyValue(DependencyProperty dp) => ReadLocalValue(dp) == DependencyProperty.UnsetValue ? null : GetValue(dp);
    }

    public class RibbonItemCollection : ObservableCollection<RibbonItem> { }

    public class RibbonSeparator : RibbonItem { }

    /// <summary>Ends a row of a row panel: stacked items sit in one row panel with a break between each two.</summary>
    public class RibbonRowBreak : RibbonItem { }

    public class RibbonButton : RibbonItem
    {
        public static readonly DependencyProperty LargeImageProperty = DependencyProperty.Register("LargeImage", typeof(object), typeof(RibbonButton));
    }

    public class RibbonToggleButton : RibbonButton
    {
        public bool IsChecked { get; set; }
        public bool Checked { get => IsChecked; set => IsChecked = value; }
    }

    public class RibbonListButton : RibbonButton
    {
        public RibbonItemCollection Items { get; } = new RibbonItemCollection();
        public RibbonButton Current { get; set; }
        public bool IsSplit { get; set; } = true;
        public bool IsSynchronizedWithCurrentItem { get; set; }
    }

    public class RibbonSplitButton : RibbonListButton { }

    public class RibbonRowPanel : RibbonItem
    {
        public RibbonItemCollection Items { get; } = new RibbonItemCollection();
    }

    public class RibbonTextBox : RibbonItem
    {
        public string TextValue { get; set; }
        public double Width { get; set; } = 100;
    }

    public class RibbonToolTip
    {
        private object _expandedImage;
        public ImageSource ExpandedImage { get => (ImageSource)_expandedImage; set => _expandedImage = value; }
    }

    public class RibbonPanelSource
    {
        public string Name { get; set; }
        public string Title { get; set; }
        public RibbonItemCollection Items { get; } = new RibbonItemCollection();
        internal RibbonItemCollection SlideOutItems { get; } = new RibbonItemCollection();
    }

    public class RibbonPanel
    {
        public RibbonPanelSource Source { get; } = new RibbonPanelSource();
    }

    public class RibbonTab
    {
        public string Id { get; set; }
        public string Title { get; set; }
        public ObservableCollection<RibbonPanel> Panels { get; } = new ObservableCollection<RibbonPanel>();
        public bool IsVisible { get; set; } = true;
    }

    public class RibbonControl
    {
        public ObservableCollection<RibbonTab> Tabs { get; } = new ObservableCollection<RibbonTab>();
        public RibbonTab FindTab(string id) => Tabs.FirstOrDefault(t => t.Id == id);
    }

    public static class ComponentManager
    {
        public static RibbonControl Ribbon { get; internal set; } = new RibbonControl();
        public static DockablePaneProviderManager DockablePaneProviderManager { get; } = new DockablePaneProviderManager();
    }

    /// <summary>The host's document windows and the docking manager that holds them; this host shows no window.</summary>
    public class DockablePaneProviderManager
    {
        public UIFramework.MFCMDIChildFrameControl[] GetActivities() => new UIFramework.MFCMDIChildFrameControl[0];
        public object GetDockingManager(UIFramework.MFCMDIChildFrameControl frame) => frame?.DockingManager;
    }
}

namespace UIFramework
{
    using Autodesk.Windows;

    public class ExternalCommandRibbonButton : Autodesk.Windows.RibbonButton
    {
        public static new readonly DependencyProperty LargeImageProperty = DependencyProperty.Register("LargeImage", typeof(object), typeof(ExternalCommandRibbonButton));
        public string ExternalCommandAssembly { get; set; }
        public string ExternalCommandName { get; set; }
        public string ExternalCommandDisplayName { get; set; }
        public string ImageSourceInt { get; set; }
    }

    public static class MainWindow
    {
        /// <summary>No main window here.</summary>
        public static IntPtr getMainWnd() => IntPtr.Zero;
    }

    public class MFCMDIChildFrameControl : Control
    {
        public object DockingManager { get; }
    }
}
