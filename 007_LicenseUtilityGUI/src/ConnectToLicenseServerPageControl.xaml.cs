/*
 * Page control whose constructor loads its markup and binds it to a new connect-to-license-server
 * data context tied to the given navigator.
 */
using System.Windows.Controls;

namespace LicenseUtility.GUI
{
	public partial class ConnectToLicenseServerPageControl : UserControl
	{
		public ConnectToLicenseServerPageControl(NavigatorDataContext navigatorDataContext)
		{
			InitializeComponent();
			DataContext = new ConnectToLicenseServerPageDataContext(navigatorDataContext, this);
		}
	}
}
