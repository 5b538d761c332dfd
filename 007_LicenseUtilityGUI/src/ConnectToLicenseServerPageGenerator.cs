/*
 * Builds the connect page for a navigator by creating its control and returning the data context
 * that control set on itself.
 */
using System.Windows.Controls;

namespace LicenseUtility.GUI
{
	public class ConnectToLicenseServerPageGenerator : INavigatorHomePageGenerator
	{
		public NavigatorPageDataContext GenerateHomePage(NavigatorDataContext navigatorDataContext)
		{
			return (new ConnectToLicenseServerPageControl(navigatorDataContext).DataContext as ConnectToLicenseServerPageDataContext);
		}
	}

}
