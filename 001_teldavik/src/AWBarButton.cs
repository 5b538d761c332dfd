/*
 * Wraps a WPF Button that shows an icon image, built either from a file name under the
 * localization folder's ToolIcons directory or from a ready ImageSource. The string overload loads
 * a BitmapImage and passes it to the ImageSource overload, which sizes the button, makes it
 * transparent and wires the click handler.
 */
using AWLink;

using static AWLink.AW_LinkGet;

using System.Windows;
using System.Windows.Controls;
using System.Windows.Media.Imaging;
using System.Windows.Media;

namespace teldavik
{
    public partial class AWBarButton
    {
        private Button m_button;
        private Image m_image;
        private bool m_isVisible;

        private AWBarButton( Button button, Image image )
        {
            m_button = button;
            m_image = image;
            m_isVisible = true;
        }

        public static AWBarButton Create( string source, RoutedEventHandler onClick = null, string toolTip = "", Style style = null )
        {
            var bitmap = new BitmapImage();
            bitmap.BeginInit();
            // No separator is added after ToolIcons, so source must start with one, e.g.
            // "/icon.png" gives LocalizationFolder() + "/ToolIcons/icon.png"; BeginInit and
            // EndInit bracket the property set so the bitmap loads from this UriSource.
            bitmap.UriSource = new System.Uri( LocalizationFolder() + @"/ToolIcons" + source, System.UriKind.Absolute );
            bitmap.EndInit();

            return Create( bitmap, onClick, toolTip, style );
        }

        public static AWBarButton Create( ImageSource source, RoutedEventHandler onClick = null, string toolTip = "", Style style = null )
        {
            if( source == null )
            {
                throw new System.Exception(string.Concat(
                    ""));
            }

            var image = new Image();
            image.Source = source;
            image.VerticalAlignment = VerticalAlignment.Center;
            image.HorizontalAlignment = HorizontalAlignment.Left;

            var button = new Button();
            button.Width = 42;
            button.Height = 42;
            button.Margin = new Thickness( 0, 12, 0, 12 );
            button.Content = image;
            button.Foreground = new SolidColorBrush( Colors.Transparent );
            button.Background = new SolidColorBrush( Colors.Transparent );

            // toolTip must not be null, since its Length is read; an empty string leaves the
            // button with no tooltip.
            if( toolTip.Length > 0 )
            {
                button.ToolTip = toolTip;
            }

            if( style != null )
            {
                // The style is applied to the image, not to the button.
                image.Style = style;
            }

            if( onClick != null )
            {
                button.Click += onClick;
            }

            return new AWBarButton( button, image );
        }

        public Button Button
        {
            get
            {
                return m_button;
            }
        }

        public Image Image
        {
            get
            {
                return m_image;
            }
        }

        /// <summary>
        /// This is only a stored flag, true from construction; setting it does not change the
        /// Button's own Visibility.
        /// </summary>
        public bool IsVisible
        {
            get
            {
                return m_isVisible;
            }
            set
            {
                m_isVisible = value;
            }
        }
    }
}
