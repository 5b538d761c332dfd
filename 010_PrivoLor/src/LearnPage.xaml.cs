using System;
using System.Diagnostics;
using System.IO;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Shapes;
using Microsoft.Web.WebView2.Core;
using Microsoft.Web.WebView2.Wpf;

namespace PrivoLor
{
  /// <summary>
  /// Interaction logic for LearnPage.xaml
  /// </summary>
  public partial class LearnPage : Frame, IDisposable
  {

    /// <summary>
    /// This is a single shared page. Dispose releases its WebView2 and clears it, so the next
    /// getInstance builds a fresh page.
    /// </summary>
    private static LearnPage m_Instance;

    public static LearnPage getInstance()
    {
      if (m_Instance == null)
      {
        m_Instance = new LearnPage();
      }
      return m_Instance;
    }

    private LearnPage()
    {
      InitializeComponent();
      this.Loaded += LearnPage_Loaded;
    }

    public void Dispose()
    {
      this.Loaded -= LearnPage_Loaded;
      webPage?.Dispose();
      m_Instance = null;
    }

    /// <summary>
    /// The code is used both in the page URL and in the WebView2 data folder name. An unlisted
    /// application gives an empty code.
    /// </summary>
    private string getStringApplication()
    {
      switch (StartPage.m_IdApplication)
      {
        case eApplicationEX.kAdvanceDesign:
          return "AD";
        case eApplicationEX.kConcreteBimDesigners:
          return "BDC";
        case eApplicationEX.kAdvanceCAD:
          return "AA";
        case eApplicationEX.kCADKON:
          return "CK";
        case eApplicationEX.kSteelConnectionBimDesigners:
          return "BDSC";
				case eApplicationEX.kArchiWizard:
					return "AE";
        case eApplicationEX.kRevitPowerPack:
          return "PPR";
        case eApplicationEX.kAdvanceSteelPowerPack:
          return "PPAS";
        default:
          return string.Empty;
      }
    }

    public void UpdateLearnPageUponTranslationChange()
    {
      if (this.webPage.CoreWebView2 != null)
      {
        InitLearnPage(); // this will set the link to the correct language
        webPage.Reload(); // this will load the new page
      }
      else
      {
        // nothing is set yet: InitializeWebView sets the link in the current language once the WebView is ready
      }
    }

    private void InitLearnPage()
    {
      string str = string.Format("https://startpage.example/startpage/index.html#?softCode={0}&langCode={1}", getStringApplication(), StartPage.GetStringLanguage());

      try
      {
        // A malformed URL makes the Uri constructor throw. The exception is traced, and the
        // previous Source is kept.
        webPage.Source = new Uri(str);
      }
      catch (Exception ex)
      {
        Trace.WriteLine(ex.Message);
      }
    }

    private async void InitializeWebView()
    {
      try
      {
        // Each product gets its own WebView2 user data folder under LocalApplicationData.
        string path = System.IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "Welvidex\\WebView2\\" + getStringApplication());
        var environment = await CoreWebView2Environment.CreateAsync(null, path);
        if (webPage != null)
        {
          // The custom environment must be applied before anything sets Source. Setting Source
          // first would start WebView2 with the default environment, so InitLearnPage runs only
          // after this await.
          await webPage.EnsureCoreWebView2Async(environment);
        }
        InitLearnPage();
      }
      catch (Exception ex)
      {
        Trace.WriteLine(ex.Message);
      }
    }

    /// <summary>
    /// InitializeWebView is async void, which is why it catches its own exceptions.
    /// </summary>
    private void LearnPage_Loaded(object sender, RoutedEventArgs e)
    {
      InitializeWebView();
    }
  }
}
