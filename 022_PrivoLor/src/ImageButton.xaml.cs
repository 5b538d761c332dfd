/*
 * User control with a text label, an optional image and a command code. Clicks are passed on
 * through the public ClickEvent delegate, which StartPageWindow subscribes to.
 */
using System;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Media.Imaging;

namespace PrivoLor
{
    /// <summary>
    /// Interaction logic for ImageButton.xaml
    /// </summary>
    public partial class ImageButton : UserControl
    {
        public EventHandler ClickEvent;
        public eCommandsEX Command;


        public ImageButton()
        {
            InitializeComponent();
            DataContext = this;
        }
        public ImageButton(eCommandsEX command, string content, string imageSource)
        {
            InitializeComponent();
            DataContext = this;

            Content.Text = content;

            // A null image source keeps whatever image the XAML already set.
            if(imageSource!=null)
            Image.Source = new BitmapImage(new Uri(@imageSource, UriKind.RelativeOrAbsolute));

            Command = command;
        }

        public void SetContent(string content)
        {
            Content.Text = content;
        }

        public void SetImage(string imageSource)
        {
            if (imageSource != null)
                Image.Source = new BitmapImage(new Uri(@imageSource, UriKind.RelativeOrAbsolute));
        }

        /// <summary>
        /// ClickEvent is raised only when something is subscribed, with this control as sender and
        /// null event arguments.
        /// </summary>
        private void Button_Click(object sender, RoutedEventArgs e)
        {
            if (this.ClickEvent != null)
                ClickEvent.Invoke(this, null);
        }
    }
}
