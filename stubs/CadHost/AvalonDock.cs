// Stands in for the docking library the CAD host ships (Xceed.Wpf.AvalonDock): the layout model as plain data.
// Values of presentation types (grid lengths, orientation, icons) are kept as objects so that the classes load where WPF is absent.
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Linq;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Media;
using Xceed.Wpf.AvalonDock.Layout;

namespace Xceed.Wpf.AvalonDock
{
    public class DockingManager : Control
    {
        /// <summary>
        /// Get-only in this stub; in AvalonDock, Layout can be set to a new LayoutRoot.
        /// </summary>
        public LayoutRoot Layout { get; } = new LayoutRoot();
    }
}

namespace Xceed.Wpf.AvalonDock.Layout
{
    public interface ILayoutElement
    {
        ILayoutContainer Parent { get; }
    }

    public interface ILayoutContainer : ILayoutElement
    {
        IEnumerable<ILayoutElement> Children { get; }
        int ChildrenCount { get; }
        void RemoveChild(ILayoutElement element);
        void ReplaceChild(ILayoutElement oldElement, ILayoutElement newElement);
    }

    public interface ILayoutRoot { }
    public interface ILayoutPane : ILayoutContainer, ILayoutElement { }
    public interface ILayoutDocumentPane : ILayoutPane { }
    public interface ILayoutPositionableElement : ILayoutElement { }

    public interface ILayoutPositionableElementWithActualSize : ILayoutPositionableElement
    {
        double ActualWidth { get; }
        double ActualHeight { get; }
    }

    public abstract class LayoutElement : ILayoutElement
    {
        public ILayoutContainer Parent { get; internal set; }
    }

    /// <summary>A container keeping its children's parent link up to date.</summary>
    public abstract class LayoutGroup<T> : LayoutElement, ILayoutContainer where T : class, ILayoutElement
    {
        private object _dockWidth;

        protected LayoutGroup()
        {
            Children.CollectionChanged += (s, e) =>
            {
                if (e.OldItems != null) foreach (T c in e.OldItems) if (c is LayoutElement le && le.Parent == this) le.Parent = null;
                if (e.NewItems != null) foreach (T c in e.NewItems) if (c is LayoutElement le) le.Parent = this;
                ChildrenCollectionChanged?.Invoke(this, EventArgs.Empty);
            };
        }

        public ObservableCollection<T> Children { get; } = new ObservableCollection<T>();
        IEnumerable<ILayoutElement> ILayoutContainer.Children => Children.Cast<ILayoutElement>();
        public int ChildrenCount => Children.Count;
        public event EventHandler ChildrenCollectionChanged;

        public GridLength DockWidth { get => _dockWidth == null ? new GridLength(1, GridUnitType.Star) : (GridLength)_dockWidth; set => _dockWidth = value; }
        /// <summary>
        /// ActualWidth and ActualHeight are always 0 in this stub, unlike AvalonDock, which sets
        /// them from the rendered size.
        /// </summary>
        public double ActualWidth { get; }
        public double ActualHeight { get; }

        public void InsertChildAt(int index, ILayoutElement element) => Children.Insert(index, (T)element);
        public void RemoveChild(ILayoutElement element) => Children.Remove((T)element);
        public void ReplaceChild(ILayoutElement oldElement, ILayoutElement newElement)
        {
            var i = Children.IndexOf((T)oldElement);
            if (i >= 0) Children[i] = (T)newElement;
        }
    }

    public class LayoutPanel : LayoutGroup<ILayoutElement>
    {
        public LayoutPanel(ILayoutElement firstChild) { Children.Add(firstChild); }
    }

    public class LayoutDocumentPane : LayoutGroup<LayoutContent>, ILayoutDocumentPane, ILayoutPositionableElementWithActualSize
    {
        public LayoutDocumentPane() { }
        public LayoutDocumentPane(LayoutContent firstChild) { Children.Add(firstChild); }
    }

    public class LayoutDocumentPaneGroup : LayoutGroup<ILayoutDocumentPane>, ILayoutDocumentPane, ILayoutPositionableElementWithActualSize
    {
        private object _orientation;
        public LayoutDocumentPaneGroup() { }
        public Orientation Orientation { get => _orientation == null ? default(Orientation) : (Orientation)_orientation; set => _orientation = value; }
    }


    public class LayoutRoot : LayoutElement, ILayoutContainer, ILayoutRoot
    {
        private LayoutPanel _rootPanel;
        public LayoutRoot() { RootPanel = new LayoutPanel(new LayoutDocumentPane()); }
        public LayoutPanel RootPanel { get => _rootPanel; set { _rootPanel = value; if (value != null) value.Parent = this; } }
        public IEnumerable<ILayoutElement> Children { get { if (_rootPanel != null) yield return _rootPanel; } }
        public int ChildrenCount => _rootPanel == null ? 0 : 1;
        public void RemoveChild(ILayoutElement element) { if (element == _rootPanel) _rootPanel = null; }
        public void ReplaceChild(ILayoutElement oldElement, ILayoutElement newElement) { if (oldElement == _rootPanel) RootPanel = (LayoutPanel)newElement; }
    }

    public abstract class LayoutContent : LayoutElement
    {
        private object _iconSource;
        private bool _isActive;
        public string Title { get; set; }
        public object Content { get; set; }
        /// <summary>
        /// Always null in this stub, which gives it no setter, unlike AvalonDock, where ContentId
        /// can be set.
        /// </summary>
        public string ContentId { get; }
        public object ToolTip { get; set; }
        public bool IsSelected { get; set; }
        public bool IsActive
        {
            get => _isActive;
            set { if (_isActive == value) return; _isActive = value; IsActiveChanged?.Invoke(this, EventArgs.Empty); }
        }
        /// <summary>
        /// Always false in this stub, unlike AvalonDock, where it is true while the content floats.
        /// </summary>
        public bool IsFloating { get; }
        public double FloatingHeight { get; set; }
        public ImageSource IconSource { get => (ImageSource)_iconSource; set => _iconSource = value; }
        public event EventHandler Closed;
        public event EventHandler IsActiveChanged;

        public void Close()
        {
            (Parent as ILayoutContainer)?.RemoveChild(this);
            Closed?.Invoke(this, EventArgs.Empty);
        }
    }

    public class LayoutDocument : LayoutContent
    {
        public bool IsVisible => Parent != null;
    }

    public class LayoutAnchorable : LayoutContent
    {
    }

    public static class LayoutExtensions
    {
        public static IEnumerable<ILayoutElement> Descendents(this ILayoutElement element)
        {
            if (!(element is ILayoutContainer container)) yield break;
            foreach (var child in container.Children)
            {
                yield return child;
                foreach (var d in child.Descendents()) yield return d;
            }
        }
    }
}

// The add-in names this namespace in using directives and uses none of its types: it holds only a marker.
namespace Xceed.Wpf.AvalonDock.Layout.Serialization { internal static class Marker { } }
