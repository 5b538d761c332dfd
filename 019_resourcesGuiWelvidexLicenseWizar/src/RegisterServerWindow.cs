/*
 * A license wizard window built over the shared LicenseWizardData; besides loading its XAML, it
 * can produce a fresh copy of itself over the same data.
 */
using Welvidex.CentralLicense.Common.Enums;
using System.Windows;

namespace resourcesGui.WelvidexLicenseWizard
{
    /// <summary>
    /// Interaction logic for RegisterServerWindow.xaml
    /// </summary>
    public partial class RegisterServerWindow : LicenseWizardBaseWindow
    {
        public RegisterServerWindow(LicenseWizardData data) : base(data)
        {
            InitializeComponent();
        }

        /// <summary>
        /// Returns a new instance constructed with this window's data field.
        /// </summary>
        public override LicenseWizardBaseWindow Clone()
        {
            return new RegisterServerWindow(data);
        }
    }
}
