/*
 * A license wizard window built over the shared LicenseWizardData; besides loading its XAML, it
 * can produce a fresh copy of itself over the same data.
 */
using Welvidex.CentralLicense.Common.Enums;
using System.Windows;

namespace resourcesGui.WelvidexLicenseWizard
{
    /// <summary>
    /// Interaction logic for TrialActivatedWindow.xaml
    /// </summary>
    public partial class TrialActivatedWindow : LicenseWizardBaseWindow
    {
        public TrialActivatedWindow(LicenseWizardData data) : base(data)
        {
            InitializeComponent();
        }

        /// <summary>
        /// Returns a new instance constructed with this window's data field.
        /// </summary>
        public override LicenseWizardBaseWindow Clone()
        {
            return new TrialActivatedWindow(data);
        }
    }
}
