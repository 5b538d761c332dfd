/*
 * Loads the XAML layout first, then binds a new data context that receives this control and the
 * key and serial to display.
 */
using System.Windows.Controls;

namespace LicenseUtility.GUI
{
    public partial class OfflineActivationPageControl : UserControl
    {
        public OfflineActivationPageControl(NavigatorDataContext navigatorDataContext, string activationKey, string serialNumber)
        {
            InitializeComponent();
            DataContext = new OfflineActivationPageDataContext(navigatorDataContext, this, activationKey, serialNumber);
        }
    }
}
