/*
 * Builds the start page's side panel: a stack of command ImageButtons plus social links, license
 * manager and help entries whose texts come from Translator. The constructor adds the New and Open
 * buttons before binding the grid to this control, and callers can then look up, add or remove
 * buttons by index or command. Translated string properties are re-read when StartPage.LanguageID
 * raises change notifications for them, and hyperlinks open through the shell.
 */
using System;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Navigation;
using System.Diagnostics;

namespace PrivoLor
{
  /// <summary>
  /// SampleButtons class
  /// </summary>
  public partial class SampleButtons : GUserControl
  {
    /// <summary>
    /// Raised by HelpButton_Click with the original routed args; the panel itself does nothing else
    /// on help.
    /// </summary>
    public event EventHandler HelpButtonEvent;

    /// <summary>
    /// Read by bindings each time, so the link always reflects SocialMediaLinks at read time.
    /// </summary>
    public string FacebookLink
    {
      get
      {
        return SocialMediaLinks.GetFacebookLink();
      }
    }

    public string TwitterLink
    {
      get
      {
        return SocialMediaLinks.GetTwitterLink();
      }
    }
    
    public string LinkedinLink
    {
      get
      {
        return SocialMediaLinks.GetLinkedinLink();
      }
    }

    public string BlogLink
    {
      get
      {
        return SocialMediaLinks.GetBlogLink();
      }
    }

    public SampleButtons()
    {
      InitializeComponent();
      InitializeDefaultButtons();

      // Only the grid is bound here; StartPage later also sets this control's own DataContext to
      // itself.
      Grd.DataContext = this;
    }
    
    //Initialize the default start page buttons
    private void InitializeDefaultButtons()
    {
      // Pack URIs need the assembly short name so the images resolve from this assembly's embedded
      // resources.
      string sAssemblyName = typeof(SampleButtons).Assembly.GetName().Name;

      AddButton(eCommandsEX.kNew, Translator.GetTranslation("New"), "pack://application:,,,/" + sAssemblyName + ";component/Images/NewFile.png");
      AddButton(eCommandsEX.kOpen, Translator.GetTranslation("Open"), "pack://application:,,,/" + sAssemblyName + ";component/Images/Browse.png");
    }

    /// <summary>
    /// Index follows insertion order, so 0 is New and 1 is Open unless buttons were removed; an
    /// out-of-range index gives null instead of throwing, though a negative one is not checked.
    /// </summary>
    public ImageButton getButton(int index)
    {
      if (ButtonsContainer.Children.Count > index)
      {
        return ButtonsContainer.Children[index] as ImageButton;
      }
      return null;
    }

    /// <summary>
    /// Returns the first match, so with duplicate commands only the earliest added button is found;
    /// every child is cast to ImageButton, so the container is expected to hold only ImageButtons.
    /// </summary>
    public ImageButton getButton(eCommandsEX command)
    {
      foreach (ImageButton button in ButtonsContainer.Children)
      {
        if (button.Command == command)
        {
          return button;
        }
      }
      return null;
    }

    /// <summary>
    /// The button is returned so the caller can attach ClickEvent or change its text and image.
    /// </summary>
    public ImageButton AddButton(eCommandsEX command, string content, string imageSource)
    {
      ImageButton imgButton = new ImageButton(command, content, imageSource);
      ButtonsContainer.Children.Add(imgButton);

      return imgButton;
    }

    /// <summary>
    /// Removes only the first button with this command; an unknown command is a no-op.
    /// </summary>
    public void RemoveButton(eCommandsEX command)
    {
      ImageButton imgButton = getButton(command);
      if (imgButton != null && ButtonsContainer.Children.Contains(imgButton))
      {
        ButtonsContainer.Children.Remove(imgButton);
      }
    }

    private void Hyperlink_RequestNavigate(object sender, RequestNavigateEventArgs e)
    {
      // UseShellExecute is needed on .NET Core and later to open a URL in the default browser
      // rather than treat it as an executable.
      Process.Start(new ProcessStartInfo(e.Uri.AbsoluteUri) { UseShellExecute = true });
      e.Handled = true;
    }

    /// <summary>
    /// These translated strings are fetched on every binding read, so a NotifyPropertyChanged for
    /// the name refreshes the shown text.
    /// </summary>
    public string LicenseManagerStr
    {
      get
      {
        return Translator.GetTranslation("License Manager");
      }
    }

    public string HelpStr
    {
      get
      {
        return Translator.GetTranslation("Help");
      }
    }

    public string WelvidexBlogStr
    {
      get
      {
        return Translator.GetTranslation("Welvidex blog");
      }
    }

    public string WelvidexLinkedinPageStr
    {
      get
      {
        return Translator.GetTranslation("Welvidex Linkedin page");
      }
    }

    public string WelvidexFacebookPageStr
    {
      get
      {
        return Translator.GetTranslation("Welvidex Facebook page");
      }
    }

    public string WelvidexTwitterPageStr
    {
      get
      {
        return Translator.GetTranslation("Welvidex Twitter page");
      }
    }

    private void LicenseManagerButton_Click(object sender, RoutedEventArgs e)
    {
      StartPage.ShowLicenceUtility();
    }

    /// <summary>
    /// Forwards only to subscribers; with none the click is ignored.
    /// </summary>
    private void HelpButton_Click(object sender, RoutedEventArgs e)
    {
      if (HelpButtonEvent != null)
      {
        HelpButtonEvent(this, e);
      }
    }
  }
}
