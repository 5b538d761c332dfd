/*
 * Code-behind for the online activation page; it loads the XAML and binds it to a new activation
 * data context built over the shared navigator.
 */
using System.Windows;
using System.Windows.Controls;

namespace LicenseUtility.GUI
{
    public partial class OnlineActivationPageControl : UserControl
    {
        public OnlineActivationPageControl(NavigatorDataContext navigatorDataContext)
        {
            InitializeComponent();
            DataContext = new OnlineActivationPageDataContext(navigatorDataContext, this);
        }
    }
}
