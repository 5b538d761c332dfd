/*
 * Drives one navigator window. It keeps a stack of page data contexts whose top is the current
 * page, plus a list of service objects shared with every child navigator it opens. OpenPage pushes
 * pages and GoBack pops them; popping the last page closes the window. Setting CurrentPage raises
 * change notifications for the page, title and banner, then calls the page's OnPageDisplayed. The
 * constructor hooks window closing and Escape, then opens the page built by the given generator.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Media.Imaging;
using resourcesGui;
using System.Windows.Input;

namespace LicenseUtility.GUI
{
	public class NavigatorDataContext : DataContextBase
	{
		private NavigatorWindow parentWindow;
		private ITranslator translator;
		private NavigatorPageDataContext currentPage;

		private readonly Stack<NavigatorPageDataContext> pages = new Stack<NavigatorPageDataContext>();
		/// <summary>
		/// Replaced by the list passed to the constructor; that same list object is handed to child
		/// windows, so services added through any navigator sharing it are seen by all of them.
		/// </summary>
		private List<Object> services = new List<Object>();

		const string ProjectImagesFormatablePath = "pack://application:,,,/Images/{0}.png";
		BitmapImage BannerFull { get; } = new BitmapImage(new Uri(String.Format(ProjectImagesFormatablePath, "BannerFull")));
		BitmapImage BannerThin { get; } = new BitmapImage(new Uri(String.Format(ProjectImagesFormatablePath, "BannerThin")));

		public NavigatorWindow ParentWindow { get { return parentWindow; } }
		public ITranslator Translator { get { return translator; } }

		public string Title 
		{
			get
			{
				string title = Translator.Translate(TranslatableStringIds.For_Offline_Activation__LicenseDeactivationInfo__LicenseUtility, "License Utility");
				if (currentPage != null)
				{
					string pageTitle = currentPage.Title;
					if (pageTitle != null)
					{
						// E.g. "License Utility - Home" for the home page; a null page title
						// leaves just the base text.
						title += " - " + pageTitle;
					}
				}
				return title;
			} 
		}
		public BitmapImage Banner 
		{ 
			get 
			{
				if (currentPage != null)
				{
					// Only pages that do not ask for a full banner get the thin one; with no page
					// the full banner is shown.
					if (!currentPage.IsFullBanner)
					{
						return BannerThin;
					}
					return BannerFull;
				}
				return BannerFull;
			}
		}

		public NavigatorPageDataContext CurrentPage
		{
			get
			{
				return currentPage;
			}
			set
			{
				currentPage = value;
				FirePropertyChanged(nameof(CurrentPage));
				FirePropertyChanged(nameof(Title));
				FirePropertyChanged(nameof(Banner));
				// Called after the notifications, so a page can refresh its own bindings once it
				// is current.
				currentPage?.OnPageDisplayed();
			}
		}

		public NavigatorDataContext(NavigatorWindow parentWindow, List<object> services, ITranslator translator, INavigatorHomePageGenerator homePageGenerator)
		{
			this.parentWindow = parentWindow;
			this.services = services;
			this.translator = translator;
			parentWindow.Closing += (object sender, CancelEventArgs e) =>
			{
				// The current page vetoes closing whenever it reports CanClose false.
				if (currentPage?.CanClose == false)
				{
					e.Cancel = true;
				}
			};

			parentWindow.KeyDown += (object sender, System.Windows.Input.KeyEventArgs e) =>
			{
				if (e.Key == Key.Escape)
				{
					e.Handled = true;
					// Escape acts like Back; GoBack refuses on pages with CanGoBack false.
					GoBack();
				}
			};
			// Runs last, after translator, services and window handlers are set, because the
			// generator builds the page control with this navigator and page properties read
			// Translator.
			OpenPage(homePageGenerator.GenerateHomePage(this));
		}

		public void OpenPage(UserControl userControl)
		{
			var pageDataContext = userControl.DataContext as NavigatorPageDataContext;
			if (pageDataContext == null)
			{
				// Controls whose DataContext is not a page are ignored without any error.
				return;
			}
			OpenPage(pageDataContext);
		}

		public void OpenPage(NavigatorPageDataContext pageDataContext)
		{
			pages.Push(pageDataContext);
			CurrentPage = pageDataContext;
		}

		public bool GoBack()
		{
			if(currentPage?.CanGoBack != true)
			{
				return false;
			}

			// Only the last page's CanClose is checked here; leaving a deeper page does not
			// consult it.
			if(pages.Count == 1)
			{
				if (currentPage?.CanClose == false)
				{
					return false;
				}

			}

			pages.Pop();
			if(pages.Count == 0)
			{
				// currentPage still refers to the popped page here, so its ClosingDialogResult
				// becomes the window's result, and the Closing handler then asks that same page's
				// CanClose.
				ParentWindow.DialogResult = currentPage?.ClosingDialogResult;
				ParentWindow.Close();
			}
			else
			{
				// Uses the setter so the revealed page gets notifications and OnPageDisplayed
				// again.
				CurrentPage = pages.Peek();
			}
			return true;
		}

		public bool? ShowChildNavigator(INavigatorHomePageGenerator homePageGenerator, out NavigatorWindow navigatorWindow)
		{
			// The child gets the same services list and translator and is owned by this window;
			// ShowDialog blocks until it closes.
			navigatorWindow = new NavigatorWindow(GetServices(), Translator, homePageGenerator);
			navigatorWindow.Owner = ParentWindow;
			return navigatorWindow.ShowDialog();
		}

		public List<object> GetServices()
		{
			return services;
		}

		public T GetService<T>() where T : class
		{
			foreach (object o in services)
			{
				// Returns the first entry in list order that is assignable to T, or null when none
				// is.
				T service = o as T;
				if (service != null)
				{
					return service;
				}
			}
			return null;
		}

		public bool AddService<T>(T newService) where T:class
		{
			foreach (object o in services)
			{
				// Any existing entry assignable to T blocks the add, so a second service of the
				// same type returns false and leaves the list unchanged.
				if (o is T existingService)
				{
					return false;
				}
			}
			services.Add(newService);
			return true;
		}

		public List<T> GetServices<T>() where T:class
		{
			List<T> foundServices = new List<T>();
			foreach (object o in services)
			{
				T service = o as T;
				if (service != null)
				{
					foundServices.Add(service);
				}
			}
			return foundServices;
		}
	}
}
