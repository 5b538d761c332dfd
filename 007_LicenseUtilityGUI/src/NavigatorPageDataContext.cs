/*
 * Base for every page shown in a navigator. It holds the owning navigator and control, and its
 * virtual members tell the navigator how to treat the page: by default a thin banner, closable,
 * back allowed and a null dialog result. InitLastKeyAndSerial gives derived pages the last used
 * activation key and serial number, but only when that pair is not already active.
 */
using Welvidex.Protection.Managed;
using System.Collections.Generic;
using System.Windows.Controls;
using resourcesGui;

namespace LicenseUtility.GUI
{
	public abstract class NavigatorPageDataContext : DataContextBase
	{
		private NavigatorDataContext navigatorDataContext;
		private UserControl parentControl;

		public NavigatorDataContext NavigatorDataContext { get { return navigatorDataContext; } }
		public UserControl ParentControl { get { return parentControl; } }

		public abstract string Title { get; }
		public virtual bool IsFullBanner { get { return false; } }
		public virtual bool CanClose => true;
		public virtual bool? ClosingDialogResult => null;
		public virtual bool CanGoBack => true;

		public virtual string StrBack => NavigatorDataContext.Translator.Translate(TranslatableStringIds.For_Navigation_BackButton__Back, "Back");
		public virtual string StrCancel => NavigatorDataContext.Translator.Translate(TranslatableStringIds.For_Navigation_CancelButton__Cancel, "Cancel");
		public virtual string StrOk => NavigatorDataContext.Translator.Translate(TranslatableStringIds.For_Navigation_OkButton__Ok, "Ok");

		public NavigatorPageDataContext(NavigatorDataContext navigatorDataContext, UserControl parentControl)
		{
			this.navigatorDataContext = navigatorDataContext;
			this.parentControl = parentControl;
		}

		protected bool InitLastKeyAndSerial(ref string activationKey, ref string serialNumber)
		{
			string lastActivationKey = null;
			string lastSerialNumber = null;
			// The ref arguments stay untouched whenever false is returned.
			if (LicenseUtilityManagerCs.GetLastActivationKeyAndSerial(ref lastActivationKey, ref lastSerialNumber))
			{
				bool hasActiveLicense = false;
				// Every registered LicenseUtilityManagerCs is searched, and a license matches only
				// when both serial and key are equal; the same serial with a different key does
				// not count.
				foreach (LicenseUtilityManagerCs luManager in NavigatorDataContext.GetServices<LicenseUtilityManagerCs>())
				{
					List<LicenseDataCs> activeLicenses = luManager.GetAllActiveLicenses();
					foreach (LicenseDataCs license in activeLicenses)
					{
						if (license.serialNumber == lastSerialNumber && license.key == lastActivationKey)
						{
							hasActiveLicense = true; break;
						}
					}
					if (hasActiveLicense) break;
				}
				if (!hasActiveLicense)
				{
					activationKey = lastActivationKey;
					serialNumber = lastSerialNumber;
					return true;
				}
			}
			return false;

		}
		/// <summary>
		/// Called by the navigator each time this page becomes current; it does nothing by default.
		/// </summary>
		public virtual void OnPageDisplayed()
		{

		}
	}
}
