/*
 * Places two shared pages side by side in StkPnl, CreatePage at index 0 and LearnPage at index 1,
 * and switches between them by animating the left margin of the first page. Its static application
 * and language fields are global state that SocialMediaLinks reads and that each new StartPage
 * overwrites. Page widths follow the container on every size change, and below MinPageWidth a
 * horizontal scrollbar appears, which changes how the switch animates.
 */
using Microsoft.Win32;
using System;
using System.Diagnostics;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Media;
using System.Windows.Media.Animation;
using System.Windows.Threading;
using System.Windows.Interop;
using System.IO;


namespace PrivoLor
{
	public partial class StartPage : GUserControl, IDisposable
	{
		public static eApplicationEX m_IdApplication;
		public static eLanguageEX m_IdLanguage;

		private static String m_sName = "";

		public static String GetStringLanguage()
		{
			// Turns the enum name into a culture-style tag, for example en_US into "en-US".
			return m_IdLanguage.ToString().Replace("_", "-");
		}

		public enum CurrentPage
		{
			CreatePage,
			LearnPage,
			eNone
		}

		public SampleButtons StackButtons
		{
			get
			{
				return smpButtons;
			}
		}

		public CurrentPage CrtPage { get; set; }

		public int MinPageWidth {
			get
			{
				return 1300;
			}
		}

		private String leftButtonContent = "CREATE";
		private String rightButtonContent = "LEARN";

		public String LeftButtonContent
		{
			get { return leftButtonContent; }
			set
			{
				leftButtonContent = value;
				this.NotifyPropertyChanged("LeftButtonContent");
			}
		}

		public String RightButtonContent
		{
			get { return rightButtonContent; }
			set
			{
				rightButtonContent = value;
				this.NotifyPropertyChanged("RightButtonContent");
			}
		}

		public eLanguageEX LanguageID
		{
			get
			{
				return m_IdLanguage;
			}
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

		public ScrollBarVisibility HorizontalScrollingVisibility
		{
			get
			{
				// Example: at an ActualWidth of 1200 the scrollbar is Visible; at 1300 or more it
				// is Disabled.
				if (this.ActualWidth < MinPageWidth)
					return ScrollBarVisibility.Visible;
				else
					return ScrollBarVisibility.Disabled;
			}
		}

		public Boolean HorizontalScrollIsVisible
		{
			get
			{
				return (HorizontalScrollingVisibility == ScrollBarVisibility.Visible);
			}
		}

		public StartPage(eApplicationEX app, eLanguageEX nLanguage, String appName = null, String imgPathBackground = null)
		{
			m_IdApplication = app;
			m_IdLanguage = nLanguage;
			InitializeComponent();
			RecordIE11();
			CrtPage = CurrentPage.eNone;

			btnLeft.Foreground = Brushes.White;
			// The order matters, because every other method reaches CreatePage as Children[0] and
			// LearnPage as Children[1].
			StkPnl.Children.Add(CreatePage.getInstance());
			StkPnl.Children.Add(LearnPage.getInstance());


			// LearnPage starts hidden and CrtPage starts as eNone, so the first click on either
			// button is never ignored.
			StkPnl.Children[1].Visibility = Visibility.Hidden;
			this.SizeChanged += MakeDoublePanel;
			this.DataContext = this;
			this.smpButtons.DataContext = this;

			if(appName != null)
			{
				m_sName = appName;
				smpButtons.AppTitle.Text = appName;
			}
		}

		/// <summary>
		/// Sizes each page frame to the full container width, so a margin of minus that width
		/// shifts the view by exactly one page.
		/// </summary>
		private void MakeDoublePanel(object sender, SizeChangedEventArgs e)
		{
			((StkPnl.Children[0]) as System.Windows.Controls.Frame).Width = PagesContainer.ActualWidth;
			((StkPnl.Children[1]) as System.Windows.Controls.Frame).Width = PagesContainer.ActualWidth;

			this.NotifyPropertyChanged("HorizontalScrollingVisibility");
			this.NotifyPropertyChanged("VerticalScrollingVisibility");
		}

		/// <summary>
		/// With no scrollbar the page slides back over 0.6 s; with a scrollbar it animates for 0.1
		/// s only if the margin is not yet 0, and otherwise it only swaps visibility.
		/// </summary>
		private void BtnNavigate_ClickLeft(Object sender, RoutedEventArgs e)
		{
			if (CrtPage == CurrentPage.CreatePage)
				return;

			btnLeft.Foreground = Brushes.White;
			btnRight.Foreground = new SolidColorBrush(Color.FromArgb(0xff, 0x72, 0x72, 0x72));

			// force the layout to be updated
			if (!HorizontalScrollIsVisible || (StkPnl.Children[0] as System.Windows.Controls.Frame).Margin.Left != 0)
			{
				 // The animation is queued behind pending layout, but CrtPage is updated at once,
				 // before the animation starts.
				 this.Dispatcher.BeginInvoke(DispatcherPriority.ContextIdle, new Action(() =>
				 {	
					StkPnl.Children[0].Visibility = Visibility.Visible;

					Double animDuration = HorizontalScrollIsVisible ? 0.1 : 0.6;

					ThicknessAnimation anim = new ThicknessAnimation();
					anim.From = (StkPnl.Children[0] as System.Windows.Controls.Frame).Margin;
					anim.To = new Thickness(0, 0, 0, 0);
					anim.Duration = TimeSpan.FromSeconds(animDuration);
					anim.SetValue(Timeline.DesiredFrameRateProperty, null);
					// When the slide ends, SetCreateVisibility hides LearnPage.
					anim.Completed += new EventHandler(SetCreateVisibility);
					(StkPnl.Children[0] as System.Windows.Controls.Frame).BeginAnimation(FrameworkElement.MarginProperty, anim);
				 }));
			}
			else
			{
				SetCreateVisibility(null, null);
			}
			CrtPage = CurrentPage.CreatePage;
		}

		/// <summary>
		/// Animates only when no scrollbar is shown. The first frame's margin moves to minus the
		/// container width, for example -1500 for a container 1500 wide, which brings LearnPage
		/// into view. With a scrollbar the two pages only swap visibility.
		/// </summary>
		private void BtnNavigate_ClickRight(Object sender, RoutedEventArgs e)
		{
			if (CrtPage == CurrentPage.LearnPage)
				return;

			btnRight.Foreground = Brushes.White;
			btnLeft.Foreground = new SolidColorBrush(Color.FromArgb(0xff, 0x72, 0x72, 0x72));

			// force the layout to be updated
			if (!HorizontalScrollIsVisible)
			{
				this.Dispatcher.BeginInvoke(DispatcherPriority.ContextIdle, new Action(() =>
				{
					StkPnl.Children[1].Visibility = Visibility.Visible;
					Double animDuration = 0.6;

					ThicknessAnimation anim = new ThicknessAnimation();
					anim.From = (StkPnl.Children[0] as System.Windows.Controls.Frame).Margin;
					anim.To = new Thickness(-PagesContainer.ActualWidth, 0, 0, 0);
					anim.Duration = TimeSpan.FromSeconds(animDuration);
					anim.SetValue(Timeline.DesiredFrameRateProperty, null);
					anim.Completed += new EventHandler(SetLearnVisibility);
					(StkPnl.Children[0] as System.Windows.Controls.Frame).BeginAnimation(FrameworkElement.MarginProperty, anim);
				}));
			}
			else
			{
				SetLearnVisibility(null, null);
			}

			CrtPage = CurrentPage.LearnPage;
		}

		public void SetCreateVisibility(Object sender, EventArgs e)
		{				
			StkPnl.Children[1].Visibility = Visibility.Hidden;
			StkPnl.Children[0].Visibility = Visibility.Visible;
		}

		public void SetLearnVisibility(Object sender, EventArgs e)
		{	
			StkPnl.Children[0].Visibility = Visibility.Hidden;
			StkPnl.Children[1].Visibility = Visibility.Visible;
		}

		/// <summary>
		/// Disposes the shared page singletons, not anything owned only by this instance.
		/// </summary>
		public void Dispose()
		{
			CreatePage.getInstance().Dispose();
			LearnPage.getInstance().Dispose();
		}

		public static void ShowLicenceUtility()
		{
			// Looks in the 32-bit common program files folder; when the file is missing, nothing
			// happens.
			String startPath = Environment.GetFolderPath(Environment.SpecialFolder.CommonProgramFilesX86);
			startPath = Path.Combine(startPath, "Welvidex", "LicenseUtility.exe");
			if (System.IO.File.Exists(startPath))
			{
				Process process = Process.Start(startPath);
			}
		}

		/// <summary>
		/// On every construction, writes a DWORD named after this AppDomain's friendly name under
		/// the current user's FEATURE_BROWSER_EMULATION key, which sets the rendering mode of
		/// embedded WebBrowser controls for that process.
		/// </summary>
		private void RecordIE11() {
			String name = System.AppDomain.CurrentDomain.FriendlyName;
			RegistryKey key = Registry.CurrentUser.CreateSubKey("Software\\Microsoft\\Internet Explorer\\Main\\FeatureControl\\FEATURE_BROWSER_EMULATION");
			key.SetValue(name, 0x2AF9, RegistryValueKind.DWord);
			key.Close();
		}
	}
}
