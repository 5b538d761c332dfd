/*
 * Hosts a borderless WPF start-page window owned by a parent window given as a handle, and relays
 * between the two. The host calls the public methods on one shared instance, and commands from the
 * window go back through the proxy set by SetStartPageManagerProxy. Initialize creates the window
 * and returns its handle. SetSize, ShowStartPage and the button and list methods then act on that
 * window, and most of them do nothing while it does not exist. Passing a null proxy tears the
 * window down, and most methods swallow exceptions, so a failure shows only as no effect or a zero
 * result.
 */
using PrivoLor;
using System;
using System.Linq;
using System.Windows;
using System.Windows.Input;
using System.Windows.Interop;
using System.Windows.Threading;
using System.Windows.Controls;

namespace PrivoLor
{
	public class GarroNoStartPageManager
	{	
		/// <summary>
		/// Receives commands and preview requests from the window; while it is null, IssueCommand
		/// does nothing and GetDWGPreviewBitmap returns 0.
		/// </summary>
		private IGarroNoStartPageManagerProxy m_StartPageManagerProxy;

		//Singleton part
		private static GarroNoStartPageManager m_StartPageManager = null;

		/// <summary>
		/// Creates the instance on the first call and returns the same object afterwards, so every
		/// caller shares one window and one proxy.
		/// </summary>
		public static GarroNoStartPageManager GetInstance()
		{
			if (m_StartPageManager == null)
				m_StartPageManager = new GarroNoStartPageManager();
			return m_StartPageManager;
		}

		//Constructor
		private GarroNoStartPageManager()
		{

		}

		/// <summary>
		/// A null proxy with a live window tears that window down: the owner link is cut before
		/// Close, the window is dropped, and a full collection runs. The field is assigned last in
		/// every case, so a non-null proxy never closes anything.
		/// </summary>
		public void SetStartPageManagerProxy(IGarroNoStartPageManagerProxy startPageManagerProxy)
		{
			//If there is an existing instance of the window we should close it
			if (startPageManagerProxy == null && m_MainWindow != null)
			{
				m_MainWindow.Owner = null;
				// Frees the shared create/learn pages, so a later Initialize builds its own.
				(m_MainWindow.Content as StartPage).Dispose();
				m_MainWindow.Close();
				m_MainWindow = null;
				helper = null;
				// Collect memory allocated from managed code
				GC.Collect();
				// Wait for pending finalizers to run
				GC.WaitForPendingFinalizers();
			}

			m_StartPageManagerProxy = startPageManagerProxy;
		}

		private StartPageWindow m_MainWindow;
		private WindowInteropHelper helper;

		/// <summary>
		/// handleWindow is set to 0 first and stays 0 if building the window throws, because the
		/// exception is swallowed; callers can test for 0.
		/// </summary>
		public void Initialize(Int64 parentHwnd, eLanguageEX nLanguage, eApplicationEX nApplication, out Int64 handleWindow, String appName = null, String imgPathBackground = null)
		{
			handleWindow = 0;
			try
			{
				m_MainWindow = new StartPageWindow(nApplication, nLanguage, appName, imgPathBackground);
				m_MainWindow.WindowStyle = WindowStyle.None;
				m_MainWindow.ResizeMode = ResizeMode.NoResize;
				m_MainWindow.WindowStartupLocation = WindowStartupLocation.CenterOwner;
				m_MainWindow.SizeToContent = SizeToContent.Manual;
				m_MainWindow.AllowsTransparency = false;
				m_MainWindow.ShowInTaskbar = false;
				m_MainWindow.KeyDown += OnKeyDown_StartPageWindow;


				helper = new WindowInteropHelper(m_MainWindow);
				// EnsureHandle creates the native window without showing it, so the handle and
				// owner exist before ShowStartPage is first called.
				helper.EnsureHandle();
				helper.Owner = (IntPtr)parentHwnd;

				handleWindow = (Int64)helper.Handle;

			}
			catch (Exception)
			{

			}
		}

		/// <summary>
		/// The last bounds passed to SetSize while a window existed; ShowStartPage reapplies them
		/// because hiding sets the size to zero.
		/// </summary>
		Int32 m_nLeft;
		Int32 m_nTop;
		Int32 m_nWidth;
		Int32 m_nHeight;
		Boolean m_bUseSmallImages;

		public void ShowStartPage(Boolean bShow)
		{
			try
			{
				if (m_MainWindow != null)
				{
					// Invoke is synchronous: the call returns only after the change has run on the
					// window's thread at ContextIdle priority.
					m_MainWindow.Dispatcher.Invoke(DispatcherPriority.ContextIdle, new Action(() =>
					{
						m_MainWindow.ShouldBeVisible = bShow;
						if (bShow)
						{							
							m_MainWindow.Show();
							m_MainWindow.Visibility = Visibility.Visible;

							// Example: SetSize(10, 20, 800, 600), then a hide shrinks the window
							// to 0 by 0, and the next show restores 800 by 600 at 10, 20.
							if (m_nHeight > 0 && m_nWidth > 0)
								SetSize(m_nLeft, m_nTop, m_nWidth, m_nHeight);
						}
						else
						{
							m_MainWindow.Width = 0;
							m_MainWindow.Height = 0;
							m_MainWindow.Visibility = Visibility.Hidden;
						}	
					}));
				}

			}
			catch (Exception)
			{

			}
		}

		/// <summary>
		/// Alt+F4 is forwarded as kSysCloseAppCommand with the data "AltF4", so the host decides
		/// whether to close.
		/// </summary>
		void OnKeyDown_StartPageWindow(object sender, KeyEventArgs e)
		{
			if (((Keyboard.Modifiers & ModifierKeys.Alt) == ModifierKeys.Alt) && Keyboard.IsKeyDown(Key.F4))					
				IssueCommand(eCommandsEX.kSysCloseAppCommand, "AltF4");
		}

		/// <summary>
		/// Bounds are stored only when a window exists, so a call made before Initialize leaves
		/// nothing for ShowStartPage to restore.
		/// </summary>
		public void SetSize(Int32 nLeft, Int32 nTop, Int32 nWidth, Int32 nHeight)
		{
			try
			{
				if (m_MainWindow != null)
				{
					m_nLeft = nLeft;
					m_nTop = nTop;
					m_nWidth = nWidth;
					m_nHeight = nHeight;

					m_MainWindow.Left = nLeft;
					m_MainWindow.Top = nTop;
					m_MainWindow.Width = nWidth;
					m_MainWindow.Height = nHeight;
				}
			}
			catch (Exception)
			{

			}
		}

		/// <summary>
		/// The flag is stored even when there is no window, but it reaches the recently-open group
		/// of the shared CreatePage only when a window exists.
		/// </summary>
		public void UseSmallImages(Boolean value)
		{
			try
			{
				m_bUseSmallImages = value;
				if (m_MainWindow != null)
				{
					CascadeGroup recentlyOpen = CreatePage.getInstance().RecentlyOpenCascadeGroup;
					if (recentlyOpen != null)
						recentlyOpen.UseSmallImages = value;
				}
			}
			catch (Exception)
			{

			}
		}

		public void IssueCommand(eCommandsEX nCommand, String strData)
		{
			try
			{
				if (m_StartPageManagerProxy != null)
					m_StartPageManagerProxy.IssueCommand(nCommand, strData);
			}
			catch (Exception)
			{

			}
		}

		/// <summary>
		/// Returns the proxy's 64-bit result, or 0 when no proxy is set or the call throws.
		/// </summary>
		public Int64 GetDWGPreviewBitmap(String strFullFileName, Int32 nWidth, Int32 nHeight)
		{
			Int64 pBitmap = 0;
			pBitmap = 0;
			try
			{
				if (m_StartPageManagerProxy != null)
					pBitmap = m_StartPageManagerProxy.GetDWGPreviewBitmap(strFullFileName, nWidth, nHeight);
			}
			catch (Exception)
			{

			}
			return pBitmap;
		}
		public void GetDisplayStartPageRegistryPath(ref String strRegPath)
		{
			// There is no null check or catch here, so without a proxy this throws to the caller.
			m_StartPageManagerProxy.GetDisplayStartPageRegistryPath(ref strRegPath);
		}

		// Set button on the top left
		public void SetButton(eCommandsEX command, String content, String image = null)
		{
			try
			{
				if (m_MainWindow != null)
					m_MainWindow.SetButton(command, content, image);
			}
			catch (Exception)
			{
			}
		}

		// Add button on the top left
		public void AddCustomButton(eCommandsEX command, String content, String image = null)
		{
			try
			{
				if (m_MainWindow != null)
					m_MainWindow.AddCustomCommandButton(command, content, image);
			}
			catch (Exception)
			{
			}
		}

		// Remove button from the top left
		public void RemoveButton(eCommandsEX command)
		{
			try
			{
				if (m_MainWindow != null)
					m_MainWindow.RemoveCommandButton(command);
			}
			catch (Exception)
			{
			}
		}	

		//Add element to "Recently Closed Files"
		public void AddItemRecentlyClosed(String imgPath, String Text, String filePath)
		{
			try
			{
				if (m_MainWindow != null)
					m_MainWindow.AddItemRecentlyClosed(imgPath, Text, filePath);
			}
			catch (Exception)
			{
			}
		}

		//Add an subcategory
		public void AddSubcategory(String subcategoryKey, String subcategoryName = null)
		{
			try
			{
				if (m_MainWindow != null)
					m_MainWindow.AddSubcategory(subcategoryKey, subcategoryName);
			}
			catch (Exception)
			{
			}
		}

		//Add element in subcategory
		public void AddItemSubcategory(String subcategoryKey, String imgPath = null, String name = null, String filePath = null)
		{
			try
			{
				if (m_MainWindow != null)
					m_MainWindow.AddItemSubcategory(subcategoryKey, imgPath, name, filePath);
			}
			catch (Exception)
			{
			}
		}

		//Clear RecentlyGroup
		public void clearRecentlyGroup()
		{
			// There is no guard here, so this throws when no window exists.
			m_MainWindow.clearRecentlyGroup();
		}

		//Set the name of the template category
		public void SetNameCategoryTemplate(String Name)
		{
			try
			{
				m_MainWindow.SetNameCategoryTemplate(Name);
			}
			catch (Exception)
			{
			}
		}

		public void HideGetStartedSection()
		{
			try {
				m_MainWindow.HideGetStartedSection();
			}
			catch (Exception) {
			}
		}
	}
}
