using System.Windows;

namespace resourcesGui.WelvidexLicenseWizard
{
    /// <summary>
    /// Base of the licence wizard windows: each window binds to the wizard data it is given and
    /// takes its title from GetTitle when it loads.
    /// </summary>
    public abstract class LicenseWizardBaseWindow : Window
    {
        protected LicenseWizardData data;

        protected LicenseWizardBaseWindow(LicenseWizardData data)
        {
            this.data = data;
            DataContext = data;
            Loaded += (sender, e) => Title = GetTitle();
        }

        /// <summary>A new window of the same kind over the same wizard data.</summary>
        public abstract LicenseWizardBaseWindow Clone();

        public virtual string GetTitle()
        {
            return data?.Translate(TranslatableStringIds.For_Offline_Activation__LicenseDeactivationInfo__LicenseUtility, "License Utility");
        }
    }
}
