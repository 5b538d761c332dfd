/*
 * Wraps a button that shows a text and an optional image and forwards its click through the public
 * ClickEvent field. The Command value lets SampleButtons find and remove this button by command.
 */
using System;
using System.CodeDom.Compiler;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Media.Imaging;
using System.Windows.Threading;
using System.Windows.Interop;

namespace PrivoLor
{
  /// <summary>
  /// Interaction logic for ImageButton.xaml
  /// </summary>
  public partial class ImageButton : UserControl
  {
    /// <summary>
    /// Plain delegate field rather than an event, so any holder can replace or invoke it; it is
    /// raised with null event args.
    /// </summary>
    public EventHandler ClickEvent;
    public eCommandsEX Command;

    public ImageButton()
    {
      InitializeComponent();

      DataContext= this;
    }

    public ImageButton(eCommandsEX command, string content, string imageSource)
    {
      InitializeComponent();
      DataContext = this;

      Content.Text = content;
      if (imageSource != null)
      {
        // Relative and absolute URIs are both accepted; a null source leaves the XAML default
        // image.
        Image.Source = new BitmapImage(new Uri(imageSource, UriKind.RelativeOrAbsolute));
      }
      Command = command;
    }

    public void SetContent(string content)
    {
      Content.Text = content;
    }

    public void SetImage(string imageSource)
    {
      if (imageSource != null)
      {
        Image.Source = new BitmapImage(new Uri(imageSource, UriKind.RelativeOrAbsolute));
      }
    }

    /// <summary>
    /// Does nothing when no handler is attached.
    /// </summary>
    private void Button_Click(object sender, RoutedEventArgs e)
    {
      if (ClickEvent != null)
      {
          ClickEvent(this, null);
      }
    }
  }
}
