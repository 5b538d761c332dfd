/*
 * Supplies the navigator's offline activation home page by building an
 * OfflineActivationPageControl from the stored key and serial number, then returning that
 * control's data context.
 */
namespace LicenseUtility.GUI
{
    public class OfflineActivationPageGenerator : INavigatorHomePageGenerator
    {
        private string activationKey;
        private string serialNumber;
        /// <summary>
        /// Both fields stay null here, and the page control receives them unchanged.
        /// </summary>
        public OfflineActivationPageGenerator() : base() { }
        public OfflineActivationPageGenerator(string activationKey, string serialNumber)
        {
            this.activationKey = activationKey;
            this.serialNumber = serialNumber;
        }
        public NavigatorPageDataContext GenerateHomePage(NavigatorDataContext navigatorDataContext)
        {
            return new OfflineActivationPageControl(navigatorDataContext, activationKey, serialNumber).DataContext as OfflineActivationPageDataContext;
        }
    }
}
