namespace LicenseUtility.GUI
{
    /// <summary>
    /// Makes the online activation page the root of a child navigator.
    /// </summary>
    public class OnlineActivationPageGenerator : INavigatorHomePageGenerator
    {
        public NavigatorPageDataContext GenerateHomePage(NavigatorDataContext navigatorDataContext)
        {
            return new OnlineActivationPageControl(navigatorDataContext).DataContext as OnlineActivationPageDataContext;
        }
    }
}
