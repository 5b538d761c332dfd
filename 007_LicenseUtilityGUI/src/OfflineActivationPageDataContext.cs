using resourcesGui;
using System.Windows.Controls;
using System.Windows.Input;

namespace LicenseUtility.GUI
{
    /// <summary>
    /// Offline activation page, opened from the home page or offered after an online activation
    /// failed for lack of network; it shows the key and serial it was opened with. The licence
    /// back-end offers no offline exchange to run from here, so the page only goes back.
    /// </summary>
    public class OfflineActivationPageDataContext : NavigatorPageDataContext
    {
        private string activationKey;
        private string serialNumber;

        public override string Title => NavigatorDataContext.Translator.Translate(TranslatableStringIds.StrOfflineActivation, "Offline Activation");
        public override bool IsFullBanner => true;

        public string ActivationKey => activationKey;
        public string SerialNumber => serialNumber;
        public string StrActivationKey => NavigatorDataContext.Translator.Translate(TranslatableStringIds.StrActivationCode, "Activation Code");
        public string StrSerialNumber => NavigatorDataContext.Translator.Translate(TranslatableStringIds.StrSerialNumber, "Serial Number");

        public ICommand CancelCommand => new MVVMCommand(parameter => NavigatorDataContext.GoBack());

        public OfflineActivationPageDataContext(NavigatorDataContext navigatorDataContext, UserControl parentControl, string activationKey, string serialNumber) : base(navigatorDataContext, parentControl)
        {
            this.activationKey = activationKey;
            this.serialNumber = serialNumber;
        }
    }
}
