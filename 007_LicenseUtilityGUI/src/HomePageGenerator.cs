/*
 * Builds the home page for a navigator by constructing its control and returning that control's
 * HomePageDataContext.
 */
using System.Windows.Controls;

namespace LicenseUtility.GUI
{
	public class HomePageGenerator : INavigatorHomePageGenerator
	{
		public NavigatorPageDataContext GenerateHomePage(NavigatorDataContext navigatorDataContext)
		{
			return (new HomePageControl(navigatorDataContext).DataContext as HomePageDataContext); 
		}
	}

}
