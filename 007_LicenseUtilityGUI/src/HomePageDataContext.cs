/*
 * Backs the home page of the utility. Its buttons open the online, offline and license-server
 * pages in modal child windows, open the license manager inside the same window, and sign a named
 * user in or out through the CryptlexManager service. Authentication state is not stored:
 * IsAuthenticated, HasExistingUser, AuthenticatedUsername and StrNamedUser query the manager on
 * every read. RefreshAuthenticationUI therefore raises their change notifications after a sign-in
 * or sign-out attempt and each time the page is shown again. CanGoBack is false, so Escape or Back
 * never leaves or closes this page.
 */
using Welvidex.Protection.Managed;
using resourcesGui;
using System;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;

namespace LicenseUtility.GUI
{
	public class HomePageDataContext : NavigatorPageDataContext
	{
		public override string Title => NavigatorDataContext.Translator.Translate(TranslatableStringIds.For_License_Utility__HomePage__WindowTitle, "Home");
		public override bool IsFullBanner => true;
		public override bool CanGoBack => false;

		public ICommand ActivateOnlineLicenseCommand
		{
			get
			{
				// ShowChildNavigator blocks until the child window closes; its result and the
				// window are not used here.
				return new MVVMCommand(((parameter) =>
				{
					NavigatorWindow newWindow;
					NavigatorDataContext.ShowChildNavigator(new OnlineActivationPageGenerator(), out newWindow);
				}), null);
			}
		}

		public ICommand ConnectToLicenseServerCommand
		{
			get
			{
				return new MVVMCommand(((parameter) =>
				{
					NavigatorWindow newWindow;
					NavigatorDataContext.ShowChildNavigator(new ConnectToLicenseServerPageGenerator(), out newWindow);
				}), null);
			}
		}

		/// <summary>
		/// Cryptlex implementation Command method for NamedUser sign in or sign out
		/// </summary>
		public ICommand NamedUserCommand
		{
			get
			{
				return new MVVMCommand((parameter) =>
				{
					// Offline is checked first, and the early return means no UI refresh runs in
					// this case.
					if (IsOffline)
					{
						MessageBox.Show(StrSignInOutWhileOffline, string.Empty, MessageBoxButton.OK, MessageBoxImage.Error);
						return;
					}
					
					string message = string.Empty;
					// Same test as StrNamedUser, so the action matches the button label: sign in
					// only when there is neither an authenticated session nor a stored existing
					// user, otherwise sign out.
					if (!IsAuthenticated && !HasExistingUser)
					{
						// A missing manager yields false and leaves message empty, so neither
						// dialog below appears.
						bool signInRes = CryptlexManager?.Authenticate(ref message) ?? false;
						// Make sure License Utility window would be active after returning from web browser, losing the focus is kind of expected here and nor ok
						var mainWindow = NavigatorDataContext?.ParentWindow;
						if (mainWindow != null)
							NativeMethods.BringWindowToFront(mainWindow);

						if (signInRes)
						{
							var messageBuilder = new System.Text.StringBuilder(StrSignedInSuccessfully);
							// The manager's message, if any, goes on a new line under the success
							// text.
							if (!string.IsNullOrEmpty(message))
								messageBuilder.AppendLine().Append(message);
							MessageBox.Show(messageBuilder.ToString(), StrAuthentication, MessageBoxButton.OK, MessageBoxImage.Information);
						}
						else if (!string.IsNullOrEmpty(message))
							MessageBox.Show(message, StrAuthentication, MessageBoxButton.OK, MessageBoxImage.Error);
					}
					else
					{
						// Sign out
						bool result = CryptlexManager?.CleanupExistingAuthentication(ref message) ?? false;
						if (result)
						{
							MessageBox.Show(StrSignedOutSuccessfully, StrSignOut, MessageBoxButton.OK, MessageBoxImage.Information);
						}
						else
						{
							// On a failed sign-out the manager is asked to resync before the error
							// is shown, with any detail appended after a line break.
							CryptlexManager?.ForceWatcherSync();
							MessageBox.Show(StrSignOutFailed + (!string.IsNullOrEmpty(message) ? System.Environment.NewLine + message : string.Empty), StrSignOut, MessageBoxButton.OK, MessageBoxImage.Error);
						}
					}
					// Runs after both sign-in and sign-out attempts, whether they succeed or fail,
					// so label and username bindings re-read the manager.
					RefreshAuthenticationUI();
				}, null);
			}
		}

		public ICommand ActivateOfflineLicenseCommand
		{
			get
			{
				return new MVVMCommand(((parameter) =>
				{
					NavigatorWindow newWindow;
					NavigatorDataContext.ShowChildNavigator(new OfflineActivationPageGenerator(), out newWindow);
				}), null);
			}
		}

		public ICommand LicenseManagerCommand
		{
			get
			{
				return new MVVMCommand(((parameter) =>
				{
					// Unlike the other buttons, this pushes a page onto this window's own stack;
					// going back from it makes this page current again, which calls
					// OnPageDisplayed and refreshes authentication state.
					NavigatorDataContext.OpenPage(new LicenseManagerPageControl(NavigatorDataContext));
				}), null);
			}
		}

		/// <summary>
		/// Looked up in the shared service list on each access, so it is null when no such service
		/// was registered; the members below fall back to false or empty then.
		/// </summary>
		public CryptlexLicenseUtilityManagerCs CryptlexManager => NavigatorDataContext.GetService<CryptlexLicenseUtilityManagerCs>();

		public bool IsAuthenticated => CryptlexManager?.IsAuthenticated() ?? false;

		public bool IsOffline => CryptlexManager?.IsOffline() ?? false;

		public bool HasExistingUser
		{
			get
			{
				string username = string.Empty;
				// Comparing to true also covers a null manager, where the expression is null; a
				// successful call that returns a blank name still counts as no user.
				if (CryptlexManager?.GetExistingUser(ref username) != true)
					return false;

				return !string.IsNullOrWhiteSpace(username);
			}
		}

		public string AuthenticatedUsername
		{
			get
			{
				// Priority: the authenticated user's name, then a stored existing user's name,
				// then empty; null names become empty.
				var luManager = CryptlexManager;
				if (luManager == null) return string.Empty;

				if (luManager.IsAuthenticated())
					return luManager.GetAuthenticatedUserName() ?? string.Empty;

				string existingUser = string.Empty;
				if (luManager.GetExistingUser(ref existingUser))
					return existingUser ?? string.Empty;

				return string.Empty;
			}
		}

		public string StrActivateALicense => NavigatorDataContext.Translator.Translate(TranslatableStringIds.For_Hopage_ActivateLicenseButton__ActivateALicense, "ACTIVATE A LICENSE");
		public string StrHaveALicense => NavigatorDataContext.Translator.Translate(TranslatableStringIds.For_Hopage__HaveALicenceKeyToActivate, "Have a license key to activate?");
		public string StrOnline => NavigatorDataContext.Translator.Translate(TranslatableStringIds.For_Hopage__Online, "Online");
		public string StrInternetRequired => NavigatorDataContext.Translator.Translate(TranslatableStringIds.For_Hopage__InternetAccessRequired, "(Internet access required)");
		public string StrConnectToLicenceServer => NavigatorDataContext.Translator.Translate(TranslatableStringIds.For_LicensUtility__ConnectToLicenceServer, "CONNECT TO A LICENSE SERVER");
		public string StrWantToConnectToServer => NavigatorDataContext.Translator.Translate(TranslatableStringIds.For_LicenseUtility__WantToConnectToLicenceServer, "Want to connect to a licence server?");
		public string StrLocalNetworkAccess => NavigatorDataContext.Translator.Translate(TranslatableStringIds.For_License_Uility__LocalNetworkAccess, "Local Network Access");
		public string StrHostNameRequired => NavigatorDataContext.Translator.Translate(TranslatableStringIds.For_LicenseUtility__ServerHostNameRequired, "(Server host name required)");
		public string StrDeactivateOnline => NavigatorDataContext.Translator.Translate(TranslatableStringIds.For_Homepage_Deactivatonlinebutton__DeactivateOnline, "Offline Licensing");
		public string StrLicenseManager => NavigatorDataContext.Translator.Translate(TranslatableStringIds.For_HomePage__LicenseManagerButton__LicenseManager, "License Manager");
		public string StrUseOfflineLicensing => NavigatorDataContext.Translator.Translate(TranslatableStringIds.For_Homepage_Deactivatonlinebutton__UseAnOfflineLicenceIfInternetUnAvailable, "Use an offline license if connection to the internet is not available");

		/// <summary>
		/// Translation for Sign Out
		/// </summary>
		public string StrSignOut => NavigatorDataContext.Translator.Translate(TranslatableStringIds.For_HomePage_NamedUserButton_SignOut, "Sign Out");

		/// <summary>
		/// Translation for Signed Out Successfully!
		/// </summary>
		public string StrSignedOutSuccessfully => NavigatorDataContext.Translator.Translate(TranslatableStringIds.For_HomePage_NamedUserButton_SuccessfullySignOut, "Signed Out Successfully!");

		/// <summary>
		/// Translation for Sign out failed!
		/// </summary>
		public string StrSignOutFailed => NavigatorDataContext.Translator.Translate(TranslatableStringIds.For_HomePage_NamedUserButton_FailedToSignOut, "Sign out failed!");

		/// <summary>
		/// Translation: Sign-in or sign-out is not possible while offline.
		/// </summary>
		public string StrSignInOutWhileOffline => NavigatorDataContext.Translator.Translate(TranslatableStringIds.For_Homepage__NamedUserButton__SignInOrOutNotWhileOffline, "Sign-in or sign-out is not possible while offline.");

		/// <summary>
		/// Translation for Sign Out/Sign In depending on user status
		/// </summary>
		public string StrNamedUser
		{
			get
			{
				// no authenticated user yet, use "Sign in", otherwise "Sign out"
				if (!IsAuthenticated && !HasExistingUser)
					return NavigatorDataContext.Translator.Translate(TranslatableStringIds.For_HomePage_NamedUserButton_SignIn, "Sign In");
				else
					return NavigatorDataContext.Translator.Translate(TranslatableStringIds.For_HomePage_NamedUserButton_SignOut, "Sign out");
			}
		}

		/// <summary>
		/// Translation for Signed in successfully!
		/// </summary>
		public string StrSignedInSuccessfully => NavigatorDataContext.Translator.Translate(TranslatableStringIds.For_HomePage_NamedUserButton_SuccessfullySignIn, "Signed in successfully!");

		/// <summary>
		/// Translation for Authentication
		/// </summary>
		public string StrAuthentication => NavigatorDataContext.Translator.Translate(TranslatableStringIds.For_HomePage_NamedUserButton_Authentication, "Authentication");

		public HomePageDataContext(NavigatorDataContext parentWindow, UserControl parent) : base(parentWindow, parent)
		{ }

		/// <summary>
		/// Updates existing authentication UI
		/// </summary>
		public void RefreshAuthenticationUI()
		{
			// check if there is any logged in user
			FirePropertiesChanged(new string[] { nameof(IsAuthenticated), nameof(AuthenticatedUsername), nameof(StrNamedUser), nameof(HasExistingUser) });
		}

		/// <summary>
		/// Ensure updated authentication UI when displaying Home Page
		/// </summary>
		public override void OnPageDisplayed()
		{
			base.OnPageDisplayed();
			// The navigator calls OnPageDisplayed whenever this page becomes current, including on
			// return from the license manager page, so the shown authentication state is re-read
			// each time.
			RefreshAuthenticationUI();
		}
	}
}
