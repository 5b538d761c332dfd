/*
 * Window that hosts a navigator: its constructor creates the NavigatorDataContext, which opens the
 * generator's home page at once.
 */
using resourcesGui;
using System.Collections.Generic;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Documents;

namespace LicenseUtility.GUI
{
	public partial class NavigatorWindow : Window
	{
		public NavigatorWindow(List<object> services, ITranslator translator, INavigatorHomePageGenerator homePageGenerator)
		{
			InitializeComponent();
			DataContext = new NavigatorDataContext(this, services, translator, homePageGenerator);
		}
	}
}
