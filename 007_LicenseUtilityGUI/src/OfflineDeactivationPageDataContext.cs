using resourcesGui;
using System.Windows.Controls;
using System.Windows.Input;

namespace LicenseUtility.GUI
{
    /// <summary>
    /// Offline deactivation page of one licence. The licence back-end offers no offline exchange to
    /// run from here, so nothing is deactivated: the page goes back with no dialog result and the
    /// licence list is left as it is.
    /// </summary>
    public class OfflineDeactivationPageDataContext : NavigatorPageDataContext
    {
        private LicenseListItem license;

        public override string Title => NavigatorDataContext.Translator.Translate(TranslatableStringIds.StrOfflineDeactivation, "Offline Deactivation");
        public override bool IsFullBanner => true;

        public LicenseListItem License => license;
        public string StrProductName => NavigatorDataContext.Translator.Translate(TranslatableStringIds.StrProductName, "Product Name");
        public string StrSerialNumber => NavigatorDataContext.Translator.Translate(TranslatableStringIds.StrSerialNumber, "Serial Number");
        public string StrActivationKey => NavigatorDataContext.Translator.Translate(TranslatableStringIds.StrActivationCode, "Activation Code");

        public ICommand CancelCommand => new MVVMCommand(parameter => NavigatorDataContext.GoBack());

        public OfflineDeactivationPageDataContext(NavigatorDataContext navigatorDataContext, UserControl parentControl, LicenseListItem license) : base(navigatorDataContext, parentControl)
        {
            this.license = license;
        }
    }
}
