// Stands in for WPF's PresentationCore under Mono (which has no WPF): image sources as plain data, nothing drawn.
using System;
using System.Reflection;

[assembly: AssemblyVersion("4.0.0.0")]

namespace System.Windows.Media
{
    public abstract class ImageSource
    {
    }
}

namespace System.Windows.Media.Imaging
{
    public abstract class BitmapSource : System.Windows.Media.ImageSource
    {
    }

    /// <summary>An image named by its URI; it is never decoded here.</summary>
    public sealed class BitmapImage : BitmapSource
    {
        private bool _initializing;

        public BitmapImage() { }

        public BitmapImage(Uri uriSource)
        {
            UriSource = uriSource ?? throw new ArgumentNullException(nameof(uriSource));
        }

        public Uri UriSource { get; set; }

        public void BeginInit()
        {
            if (_initializing) throw new InvalidOperationException("BeginInit was already called.");
            _initializing = true;
        }

        public void EndInit()
        {
            if (!_initializing) throw new InvalidOperationException("EndInit without BeginInit.");
            _initializing = false;
            if (UriSource == null) throw new InvalidOperationException("The image has no source.");
        }
    }
}

namespace System.Windows.Media
{
    /// <summary>A colour as its four channels.</summary>
    public struct Color
    {
        public byte A { get; set; }
        public byte R { get; set; }
        public byte G { get; set; }
        public byte B { get; set; }

        public static Color FromRgb(byte r, byte g, byte b) => new Color { A = 255, R = r, G = g, B = b };
        public static Color FromArgb(byte a, byte r, byte g, byte b) => new Color { A = a, R = r, G = g, B = b };
    }

    /// <summary>Base of what can be shown; nothing is drawn here.</summary>
    public abstract class Visual : DependencyObject
    {
    }

    public abstract class DrawingContext
    {
    }
}

namespace System.Windows
{
    public class UIElement : System.Windows.Media.Visual
    {
        protected virtual void OnRender(System.Windows.Media.DrawingContext drawingContext) { }

        public bool IsEnabled { get; set; } = true;

        // Nothing is drawn here, so there is nothing to draw again.
        public void InvalidateVisual() { }
    }
}

namespace System.Windows
{
    /// <summary>Where a visual is presented: nothing is presented here, so no visual has one.</summary>
    public abstract class PresentationSource
    {
        public static PresentationSource FromVisual(System.Windows.Media.Visual visual) => null;
        public System.Windows.Media.Visual RootVisual => null;
    }
}

namespace System.Windows.Interop
{
    /// <summary>A presentation in a native window; none exists here.</summary>
    public abstract class HwndSource : System.Windows.PresentationSource
    {
        public IntPtr Handle => IntPtr.Zero;
        public static HwndSource FromHwnd(IntPtr hwnd) => null;
    }
}

namespace System.Windows.Media
{
    /// <summary>Walks the visual tree; elements here have no visual children.</summary>
    public static class VisualTreeHelper
    {
        public static int GetChildrenCount(DependencyObject reference) => 0;
        public static DependencyObject GetChild(DependencyObject reference, int childIndex) => throw new ArgumentOutOfRangeException(nameof(childIndex));
        public static DependencyObject GetParent(DependencyObject reference) => null;
    }
}
