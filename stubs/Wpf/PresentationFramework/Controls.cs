// Stands in for WPF's PresentationFramework under Mono (which has no WPF): the plain values the ribbon code sets and
// the bases of the add-in's two dockable panes, so that their classes load; a pane's content cannot be built here
// (no XAML runtime), and the add-in's own code catches that.
using System.Reflection;

[assembly: AssemblyVersion("4.0.0.0")]

namespace System.Windows
{
    public class FrameworkElement : UIElement
    {
        public object DataContext { get; set; }
    }

    public enum GridUnitType
    {
        Auto = 0,
        Pixel = 1,
        Star = 2
    }

    /// <summary>A row or column size: a value and its unit.</summary>
    public struct GridLength
    {
        public GridLength(double value, GridUnitType type) { Value = value; GridUnitType = type; }

        public double Value { get; }
        public GridUnitType GridUnitType { get; }
    }
}

namespace System.Windows.Controls
{
    public enum Orientation
    {
        Horizontal = 0,
        Vertical = 1
    }

    public class Control : FrameworkElement
    {
    }

    public class ContentControl : Control
    {
    }

    public class UserControl : ContentControl
    {
    }

    public class Page : FrameworkElement
    {
    }

    public class HeaderedContentControl : ContentControl
    {
    }

    public class GroupBox : HeaderedContentControl
    {
    }

    public abstract class Panel : FrameworkElement
    {
    }

    public class StackPanel : Panel
    {
    }

    public class TextBlock : FrameworkElement
    {
    }

    public class Button : ContentControl
    {
    }

    /// <summary>An image element: it keeps its source, nothing is drawn.</summary>
    public class Image : FrameworkElement
    {
        public System.Windows.Media.ImageSource Source { get; set; }
    }
}

namespace System.Windows.Shapes
{
    public abstract class Shape : FrameworkElement
    {
    }

    public sealed class Rectangle : Shape
    {
    }
}
