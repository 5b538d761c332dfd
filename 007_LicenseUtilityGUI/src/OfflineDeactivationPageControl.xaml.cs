/*
 * Loads the XAML layout first, then binds a new data context that receives this control and the
 * chosen licence item.
 */
using System.Windows.Controls;

namespace LicenseUtility.GUI
{
    public partial class OfflineDeactivationPageControl : UserControl
    {
        public OfflineDeactivationPageControl(NavigatorDataContext navigatorDataContext, LicenseListItem licenseItem)
        {
            InitializeComponent();
            DataContext = new OfflineDeactivationPageDataContext(navigatorDataContext, this, licenseItem);
        }
    }
}
