namespace LicenseUtility.GUI
{
    /// <summary>
    /// Builds the offline deactivation page for one licence of the licence manager list.
    /// </summary>
    public class OfflineDeactivationPageGenerator : INavigatorHomePageGenerator
    {
        private LicenseListItem licenseItem;

        public OfflineDeactivationPageGenerator(LicenseListItem licenseItem)
        {
            this.licenseItem = licenseItem;
        }

        public NavigatorPageDataContext GenerateHomePage(NavigatorDataContext navigatorDataContext)
        {
            return new OfflineDeactivationPageControl(navigatorDataContext, licenseItem).DataContext as OfflineDeactivationPageDataContext;
        }
    }
}
