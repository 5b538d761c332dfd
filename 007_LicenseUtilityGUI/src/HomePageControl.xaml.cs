/*
 * Control for the home page; each construction binds a new HomePageDataContext and records the
 * instance in the static Current, so Current is the last one built.
 */
using System.Windows.Controls;

namespace LicenseUtility.GUI
{
	public partial class HomePageControl : UserControl
	{
		private static HomePageControl current;
		public static HomePageControl Current => current;

		public HomePageControl(NavigatorDataContext navigatorDataContext)
		{
			InitializeComponent();
			DataContext = new HomePageDataContext(navigatorDataContext, this);
			current = this;
		}
	}
}
