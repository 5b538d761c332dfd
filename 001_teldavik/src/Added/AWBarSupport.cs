// Added: the results bar (AWBar) calls its support classes with public constructors and camel-case members, while
// the classes offer factories and PascalCase members. These pieces give the classes the calls AWBar makes, each one
// built on the existing factory or member of the same role.
using System.Collections.Generic;
using System.Linq;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Interop;
using System.Windows.Media;
using Xceed.Wpf.AvalonDock;
using Xceed.Wpf.AvalonDock.Layout;

namespace teldavik
{
    public partial class AWBarIndicator
    {
        /// <summary>
        /// An empty name makes update reject every parameter, and setParameterName stores null as
        /// empty, so an indicator takes values only after a non-empty name is set.
        /// </summary>
        private string _parameterName = "";
        /// <summary>
        /// Stays -1.0 until setMaxValue is called.
        /// </summary>
        private double _maxValue = -1.0;
        private bool _compact;
        private bool _showBar = true;
        private bool _showUnit;

        /// <summary>An indicator with an icon file, as Create(source, ...) makes it.</summary>
        public AWBarIndicator(string source, RoutedEventHandler onClick, string prefix, string text, string suffix, string tooltip)
            : this(null, null, null, prefix, text, suffix, onClick)
        {
            // The chained constructor leaves the elements empty. The factory then builds a
            // complete indicator, and Adopt moves its controls into this instance. A null tooltip
            // is passed on as an empty string.
            Adopt(Create(source, onClick, prefix, text, suffix, tooltip ?? ""));
        }

        /// <summary>An indicator without icon whose label takes the style of another indicator's element.</summary>
        public AWBarIndicator(Style style, RoutedEventHandler onClick, string prefix, string text, string suffix, string tooltip)
            : this(null, null, null, prefix, text, suffix, onClick)
        {
            // With a null image source the factory builds a label-only indicator. The style is
            // applied afterwards, and only to that label.
            Adopt(Create((ImageSource)null, onClick, prefix, text, suffix, tooltip ?? ""));
            // The style is applied only when its TargetType is TextBlock or one of its bases. WPF
            // raises an error when a Style's target type does not match the element it is assigned
            // to.
            if (_label != null && style != null && style.TargetType.IsAssignableFrom(typeof(TextBlock)))
                _label.Style = style;
        }

        /// <summary>
        /// Copies the element references of the factory-built indicator (button, image, label,
        /// prefix and suffix values). The built object is then dropped, so its controls now belong
        /// to this instance.
        /// </summary>
        private void Adopt(AWBarIndicator built)
        {
            _button = built._button;
            _image = built._image;
            _label = built._label;
            _prefixValue = built._prefixValue;
            _suffixValue = built._suffixValue;
        }

        /// <summary>
        /// Each setter returns this so calls chain, e.g. new
        /// AWBarIndicator(...).setParameterName("x").setShowBar(false).
        /// </summary>
        public AWBarIndicator setParameterName(string name) { _parameterName = name ?? ""; return this; }
        public string getParameterName() => _parameterName;
        public AWBarIndicator setMaxValue(double max) { _maxValue = max; return this; }
        public AWBarIndicator setShowBar(bool show) { _showBar = show; return this; }
        public AWBarIndicator setShowUnit(bool show) { _showUnit = show; return this; }
        public AWBarIndicator setCompact(bool compact) { _compact = compact; return this; }

        /// <summary>Shows the value when the parameter is this indicator's.</summary>
        public bool update(string parameter_name, string value)
        {
            // The match is exact and case-sensitive. False tells the caller that the value belongs
            // to another indicator, or that this one has no parameter name.
            if (string.IsNullOrEmpty(_parameterName) || parameter_name != _parameterName)
                return false;
            // A null value is shown as empty text, and UpdateValue's result is passed back to the
            // caller.
            return UpdateValue(value ?? "");
        }

        /// <summary>The reference the shown value is divided by (e.g. the zone surface).</summary>
        public void setReferenceValue(string value)
        {
            // The surface flag is raised before the value is handed to UpdateSurface.
            _showSurface = true;
            UpdateSurface(value);
        }

        public void setCaption(string caption) => UpdatePrefix(caption);

        /// <summary>
        /// Each element is checked on its own, since an indicator may have a label without a button
        /// or a button without a label.
        /// </summary>
        public void setEnabled(bool enabled)
        {
            if (_button != null) _button.IsEnabled = enabled;
            if (_label != null) _label.IsEnabled = enabled;
        }

        /// <summary>
        /// An indicator counts as valid when Adopt gave it at least one element.
        /// </summary>
        public bool isValid() => _label != null || _image != null || _button != null;

        /// <summary>
        /// Returns the adopted label instead of creating one, and it may be null.
        /// </summary>
        public TextBlock addStackLabel() => _label;
        /// <summary>
        /// Returns the button for a clickable indicator, otherwise the bare image, which may be
        /// null.
        /// </summary>
        public FrameworkElement addStackPair() => _button != null ? _button : (FrameworkElement)_image;
        /// <summary>
        /// Exposes the image only for a labelled indicator without a button; a clickable indicator
        /// returns null here.
        /// </summary>
        public Image GetIcon() => _button == null && _label != null ? _image : null;
    }

    public partial class AWBarButton
    {
        /// <summary>
        /// The factory's result is unpacked into its button and image by the private constructor,
        /// and a null tooltip becomes an empty string.
        /// </summary>
        public AWBarButton(string source, RoutedEventHandler onClick, string toolTip, Style style)
            : this(Create(source, onClick, toolTip ?? "", style))
        {
        }

        public AWBarButton(ImageSource source, RoutedEventHandler onClick, string toolTip, Style style)
            : this(Create(source, onClick, toolTip ?? "", style))
        {
        }

        /// <summary>
        /// Hands the built object's button and image to the main constructor, so the new instance
        /// holds the same controls.
        /// </summary>
        private AWBarButton(AWBarButton built) : this(built.m_button, built.m_image)
        {
        }

        public Image GetImage() => m_image;
        public Button GetPanel() => m_button;
        /// <summary>
        /// Dereferences m_button, so callers check isValid first.
        /// </summary>
        public void setEnabled(bool enabled) => m_button.IsEnabled = enabled;
        public bool isValid() => m_button != null;
    }

    public partial class AWBarComboBox
    {
        /// <summary>
        /// Only the factory's ComboBox is kept; the factory object itself is dropped.
        /// </summary>
        public AWBarComboBox(List<string> items, SelectionChangedEventHandler callback, int width, int height)
            : this(Create(items, callback, width, height).ComboBox)
        {
        }

        public ComboBox getComboBox() => _comboBox;
        public bool isValid() => _comboBox != null;
        /// <summary>
        /// Dereferences _comboBox, so it relies on isValid being true.
        /// </summary>
        public void setEnabled(bool enabled) => _comboBox.IsEnabled = enabled;
    }

    public partial class AWBarZoneComboBox
    {
        /// <summary>
        /// Starts with an empty item list; OpenComboBox then runs each time the drop-down is
        /// opened.
        /// </summary>
        public AWBarZoneComboBox(bool addBuilding, SelectionChangedEventHandler callback, int width, int height)
            : this(addBuilding, Create(new List<string>(), callback, width, height))
        {
            ComboBox.DropDownOpened += OpenComboBox;
        }

    }

    public partial class AWBarRT12CalcComboBox
    {
        /// <summary>
        /// The list starts with the single entry "RT12".
        /// </summary>
        public AWBarRT12CalcComboBox(bool addBuilding, SelectionChangedEventHandler callback, int width, int height)
            : this(addBuilding, AWBarComboBox.Create(new List<string>() { "RT12" }, callback, width, height))
        {
        }
    }

    public partial class AWBarACVCalcComboBox
    {
        /// <summary>
        /// The list starts with the single entry "ACV".
        /// </summary>
        public AWBarACVCalcComboBox(SelectionChangedEventHandler callback, int width, int height)
            : this(AWBarComboBox.Create(new List<string>() { "ACV" }, callback, width, height))
        {
        }
    }

    public partial class AWBarRTExCalcComboBox
    {
        /// <summary>
        /// The list starts with TID.RTEX_KEY as its only entry.
        /// </summary>
        public AWBarRTExCalcComboBox(SelectionChangedEventHandler callback, int width, int height)
            : this(AWBarComboBox.Create(new List<string> { TID.RTEX_KEY }, callback, width, height))
        {
        }
    }

    public partial class AWBarSpacer
    {
        private bool _useLine;

        /// <summary>A flexible spacer, drawn as a vertical line of this height when use_line.</summary>
        public AWBarSpacer(bool use_line, double line_height)
            : this(new System.Windows.Shapes.Rectangle
            {
                VerticalAlignment = VerticalAlignment.Center,
                HorizontalAlignment = HorizontalAlignment.Stretch,
                Height = line_height,
                Width = 0,
                Stroke = use_line ? Brushes.LightGray : null,
                StrokeThickness = use_line ? 1 : 0
            }, false)
        {
            // The rectangle has zero width and stretches horizontally. Only use_line gives it a
            // 1-pixel LightGray stroke, so without it the spacer draws nothing.
            _useLine = use_line;
        }

        public bool getUseLine() => _useLine;
        public System.Windows.Shapes.Rectangle getRectangle() => Rect;
    }

    /// <summary>Bar labels: the indicator's label factory and the bar's title weight.</summary>
    public static class AWControlFactory
    {
        public static FontWeight getTitleStyle() => FontWeights.Bold;

        /// <summary>
        /// A null tooltip is passed to the indicator's factory as an empty string.
        /// </summary>
        public static TextBlock createLabel(string text, FontWeight weight, string tooltip, RoutedEventHandler onClick, double margin, int normalFontSize, int subFontSize)
            => AWBarIndicator.CreateLabel(text, weight, tooltip ?? "", onClick, margin, normalFontSize, subFontSize);
    }

    /// <summary>The host window's document frames and their docking manager.</summary>
    public static class WindowsHandleMethods
    {
        public static System.IntPtr GetRevitMainWindow() => UIFramework.MainWindow.getMainWnd();

        public static UIFramework.MFCMDIChildFrameControl[] GetMDIChildFrameControls(System.IntPtr main_window)
        {
            // A zero handle, or a handle with no HwndSource, yields an empty array rather than
            // null.
            HwndSource source = main_window == System.IntPtr.Zero ? null : HwndSource.FromHwnd(main_window);
            List<UIFramework.MFCMDIChildFrameControl> frames = new List<UIFramework.MFCMDIChildFrameControl>();
            if (source != null && source.RootVisual != null)
                Collect(source.RootVisual, frames);
            return frames.ToArray();
        }

        /// <summary>
        /// Depth-first walk in visual child order. It does not descend into a frame once found, so
        /// frames nested inside another frame are not collected.
        /// </summary>
        private static void Collect(DependencyObject parent, List<UIFramework.MFCMDIChildFrameControl> frames)
        {
            for (int i = 0; i < VisualTreeHelper.GetChildrenCount(parent); i++)
            {
                DependencyObject child = VisualTreeHelper.GetChild(parent, i);
                if (child is UIFramework.MFCMDIChildFrameControl frame)
                    frames.Add(frame);
                else
                    Collect(child, frames);
            }
        }

        public static LayoutRoot GetLayoutRoot(DockingManager manager) => manager.Layout;

        /// <summary>
        /// The new anchorable is empty and not attached to any layout.
        /// </summary>
        public static LayoutAnchorable CreateNewAnchorablePane() => new LayoutAnchorable();
    }

    public static class Function
    {
        public static UIFramework.MFCMDIChildFrameControl[] getChildFrameControls(System.IntPtr main_window) => WindowsHandleMethods.GetMDIChildFrameControls(main_window);

        /// <summary>The docking manager holding the frame.</summary>
        public static object getParentx(UIFramework.MFCMDIChildFrameControl frame)
        {
            // Prefers the frame's own DockingManager property, otherwise walks up the visual tree.
            // The result is null when no ancestor is a DockingManager.
            if (frame.DockingManager != null)
                return frame.DockingManager;
            DependencyObject parent = frame;
            while (parent != null && !(parent is DockingManager))
                parent = VisualTreeHelper.GetParent(parent);
            return parent;
        }
    }
}
