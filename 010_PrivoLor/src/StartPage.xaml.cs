/*
 * Hosts the start page: a side panel of SampleButtons and a pages area where a Create page and the
 * shared LearnPage sit side by side in StkPnl and are switched by the left and right buttons. The
 * constructor stores the application and language in static fields that LearnPage and
 * GetStringLanguage read, so the last StartPage built decides both. Switching pages animates the
 * Create page's left margin to slide between pages, unless the window is narrower than
 * MinPageWidth, in which case it mostly swaps visibility directly. CrtPage records the target page
 * so repeated clicks on the current button do nothing.
 */
using System;
using System.Diagnostics;
using System.IO;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Media;
using System.Windows.Threading;
using System.Windows.Media.Animation;

namespace PrivoLor
{
  /// <summary>
  /// StartPage class
  /// </summary>
  public partial class StartPage : GUserControl, IDisposable
  {
    #region Public Members
    /// <summary>
    /// Exposes the side panel so hosts can add buttons or subscribe to HelpButtonEvent.
    /// </summary>
    public SampleButtons StackButtons
    {
      get
      {
        return smpButtons;
      }
    }
    #endregion

    #region Private Members
    /// <summary>
    /// Initial texts for the two navigation buttons; the setters notify bindings of changes.
    /// </summary>
    private string leftButtonContent = "CREATE";
    private string rightButtonContent = "LEARN";
    #endregion

    #region Properties
    /// <summary>
    /// Starts as eNone so the first click on either button always runs.
    /// </summary>
    public enum CurrentPage { CreatePage, LearnPage, eNone };
    public CurrentPage CrtPage { get; set; }

    /// <summary>
    /// Threshold below which the horizontal scroll bar shows and page switches skip or shorten the
    /// slide.
    /// </summary>
    public int MinPageWidth
    {
      get { return 1300; }
    }

    public string LeftButtonContent
    {
      get { return leftButtonContent; }

      set 
      { 
        leftButtonContent = value;
        NotifyPropertyChanged("LeftButtonContent");
      }
    }


    public string RightButtonContent
    {
      get { return rightButtonContent; }

      set
      {
        rightButtonContent = value;
        NotifyPropertyChanged("RightButtonContent");
      }
    }
    #endregion

    /// <summary>
    /// Static, so every StartPage and the LearnPage share one application and language; a new
    /// StartPage overwrites them.
    /// </summary>
    public static eApplicationEX m_IdApplication;
    public static eLanguageEX m_IdLanguage;
    private static string m_sName = "";
    //Constructor
    public StartPage(eApplicationEX app, eLanguageEX nLanguage, string appName = null, string imgPathBackground = null)
    {
      // Set before InitializeComponent and before LearnPage is added, so LearnPage sees the
      // current application when it loads.
      m_IdApplication = app;
      m_IdLanguage = nLanguage;
      InitializeComponent();

      CrtPage = CurrentPage.eNone;
      btnLeft.Foreground = Brushes.White;
    
      // Child 0 is always the Create page and child 1 the Learn page; the navigation and sizing
      // code index them by these positions.
      StkPnl.Children.Add(CreatePage.getInstance());
      StkPnl.Children.Add(LearnPage.getInstance());
      // Learn starts collapsed; btnLeft was already highlighted white above, though CrtPage stays
      // eNone.
      StkPnl.Children[1].Visibility = Visibility.Collapsed;

      //Set the scroll bar visibility property when the control is resized
      this.SizeChanged += new SizeChangedEventHandler(MakeDoublePanel);

      //DataContext for the Bindings;
      DataContext = this;
      // Bindings inside the panel resolve against StartPage, while its Grd still binds to the
      // panel itself.
      smpButtons.DataContext= this;

      // With no name given, the panel title keeps its XAML text and the static name is left
      // unchanged.
      if (appName != null)
      {
        m_sName = appName;
        this.smpButtons.AppTitle.Text = appName;
      }
    }

    /// <summary>
    /// Changing the language only refreshes the panel's translated strings; the navigation button
    /// texts and the LearnPage are not touched here.
    /// </summary>
    public eLanguageEX LanguageID
    {
      get { return m_IdLanguage; }
      set 
      {
        m_IdLanguage = value;
        smpButtons.NotifyPropertyChanged("LicenseManagerStr");
        smpButtons.NotifyPropertyChanged("HelpStr");
        smpButtons.NotifyPropertyChanged("WelvidexBlogStr");
        smpButtons.NotifyPropertyChanged("WelvidexLinkedinPageStr");
        smpButtons.NotifyPropertyChanged("WelvidexFacebookPageStr");
        smpButtons.NotifyPropertyChanged("WelvidexTwitterPageStr");
      }
    }

    //Set the pages width equal to the PagesContainer actual width
    private void MakeDoublePanel(object sender, SizeChangedEventArgs e)
    {
      (StkPnl.Children[0] as Frame).Width = PagesContainer.ActualWidth;
      (StkPnl.Children[1] as Frame).Width = PagesContainer.ActualWidth;

      // Both visibilities depend on ActualWidth, so they are re-announced on every resize.
      NotifyPropertyChanged("HorizontalScrollingVisibility");
      NotifyPropertyChanged("VerticalScrollingVisibility");
    }

    #region Horizontal Scrolling Bar
    /// <summary>
    /// For example, an ActualWidth of 1200 is below 1300 and gives Visible; 1400 gives Disabled.
    /// </summary>
    public ScrollBarVisibility HorizontalScrollingVisibility
    {
      get
      {
        //Display the scroll bar when the ActualWidth is lower than the desired value
        if (ActualWidth < MinPageWidth)
          return ScrollBarVisibility.Visible;

        return ScrollBarVisibility.Disabled;
      }
    }

    public bool HorizontalScrollIsVisible
    {
      get { return HorizontalScrollingVisibility == ScrollBarVisibility.Visible; }
    }

    #endregion

    #region Button Click Events (Left - Right)
    //Navigation buttons event handlers
    private void BtnNavigate_ClickLeft(object sender, RoutedEventArgs e)
    {
      // Clicking the already active page does nothing.
      if (CrtPage == CurrentPage.CreatePage)
      { return; }

      btnLeft.Foreground = Brushes.White;
      // The inactive button is drawn in grey (114, 114, 114) at full opacity.
      btnRight.Foreground = new SolidColorBrush(Color.FromArgb((byte)255, (byte)114, (byte)114, (byte)114));

      // When narrow and the Create page is already at margin 0, there is nothing to slide, so only
      // visibility is swapped.
      if (HorizontalScrollIsVisible && (StkPnl.Children[0] as Frame).Margin.Left == 0)
      {
        SetCreateVisibility(null, null);
      }
      else
      {
        //Update the UI and move to the Create Page
        this.Dispatcher.BeginInvoke(DispatcherPriority.ContextIdle, (Action)(() =>
        {
          StkPnl.Children[0].Visibility = Visibility.Visible;
          // A narrow window gets a near-instant 0.1 s slide, a wide one 0.6 s.
          double duration = HorizontalScrollIsVisible ? 0.1 : 0.6;
          // Slides from wherever the margin is now, so a click during a running slide reverses
          // from its current position.
          ThicknessAnimation thicknessA = new ThicknessAnimation()
          {
            From = (StkPnl.Children[0] as Frame).Margin,
            To = new Thickness(0, 0, 0, 0),
            Duration = TimeSpan.FromSeconds(duration)
          };
          // Clears any frame-rate cap so the animation uses the default rate.
          thicknessA.SetValue(Timeline.DesiredFrameRateProperty, null);
          // Learn is collapsed only after the slide finishes, so both pages are visible while it
          // moves.
          thicknessA.Completed += SetCreateVisibility;
          (StkPnl.Children[0] as Frame).BeginAnimation(Frame.MarginProperty, thicknessA);
        }));
      }

      // Set right away, before the queued animation runs, so a second click is ignored at once.
      CrtPage = CurrentPage.CreatePage;
    }

    private void BtnNavigate_ClickRight(object sender, RoutedEventArgs e)
    {
      if (CrtPage == CurrentPage.LearnPage)
      { return; }

      btnRight.Foreground = Brushes.White;
      btnLeft.Foreground = new SolidColorBrush(Color.FromArgb(255, 114, 114, 114));

      // The slide runs only when no horizontal scroll bar is shown; otherwise visibility is
      // swapped without animating.
      if (!HorizontalScrollIsVisible)
      {
        //Update the UI and move to the Learn Page
        this.Dispatcher.BeginInvoke(DispatcherPriority.ContextIdle, (Action)(() =>
        {
          StkPnl.Children[1].Visibility = Visibility.Visible;
          double duration = 0.6;
          ThicknessAnimation thicknessA = new ThicknessAnimation()
          {
            From = (StkPnl.Children[0] as Frame).Margin,
            To = new Thickness(-this.PagesContainer.ActualWidth, 0, 0, 0),
            Duration = TimeSpan.FromSeconds(duration)
          };
          thicknessA.SetValue(Timeline.DesiredFrameRateProperty, null);
          // Create is collapsed once the slide ends, leaving Learn alone in view.
          thicknessA.Completed += SetLearnVisibility;
          (StkPnl.Children[0] as Frame).BeginAnimation(Frame.MarginProperty, thicknessA);
        }));
      }
      else
      {
        SetLearnVisibility(null, null);
      }

      CrtPage = CurrentPage.LearnPage;
    }

    public void SetCreateVisibility(object sender, EventArgs e)
    {
      // Learn is collapsed first, then Create made visible, ending with only the Create page
      // shown.
      StkPnl.Children[1].Visibility = Visibility.Collapsed;
      StkPnl.Children[0].Visibility = Visibility.Visible;
    }

    public void SetLearnVisibility(object sender, EventArgs e)
    {
      StkPnl.Children[0].Visibility = Visibility.Collapsed;
      StkPnl.Children[1].Visibility = Visibility.Visible;
    }
    #endregion

    /// <summary>
    /// Releases both shared pages; after LearnPage.Dispose its next getInstance builds a new page.
    /// </summary>
    public void Dispose()
    {
      CreatePage.getInstance().Dispose();
      LearnPage.getInstance().Dispose();
    }

    #region Static Functions
    public static string GetStringLanguage()
    {
      // Turns the enum name into a tag by replacing underscores, so a member named xx_YY becomes
      // "xx-YY"; LearnPage puts this in its URL.
      return m_IdLanguage.ToString().Replace("_", "-");
    }

    public static void ShowLicenceUtility()
    {
      try
      {
        // Looks in the 32-bit common program files folder; nothing happens if the executable is
        // absent.
        string lmshowPath = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.CommonProgramFilesX86), "Welvidex", "LicenseUtility.exe");

        if (File.Exists(lmshowPath))
        {
          Process.Start(lmshowPath);
        }
      }
      catch (Exception exception) 
      {
        // Start failures are only traced, never shown to the user.
        Trace.WriteLine(exception.Message);
      }
    }
    #endregion
  }
}
