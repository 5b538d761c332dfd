/*
 * Builds the license manager page: it loads its XAML, binds a LicenseManagerPageDataContext that
 * gets the navigator and this control, and refreshes that context when F5 is released.
 */
using Welvidex.Protection.Managed;
using System.Windows.Controls;
using System.Windows.Input;

namespace LicenseUtility.GUI
{
    /// <summary>
    /// Interaction logic for LicenseManagerPageControl.xaml
    /// </summary>
    public partial class LicenseManagerPageControl : UserControl
    {
        public LicenseManagerPageControl(NavigatorDataContext navigatorDataContext)
        {
            InitializeComponent();
            DataContext = new LicenseManagerPageDataContext(navigatorDataContext, this);
            KeyUp += (sender, e) =>
            {
                // If DataContext no longer holds a LicenseManagerPageDataContext, the refresh is
                // silently skipped.
                if (e.Key == Key.F5)
                {
                    (DataContext as LicenseManagerPageDataContext)?.Refresh();
                }
            };
        }
    }
}
