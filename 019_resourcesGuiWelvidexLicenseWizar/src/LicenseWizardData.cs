namespace resourcesGui.WelvidexLicenseWizard
{
    /// <summary>
    /// Data shared by the licence wizard windows (every window and its Clone work on the same
    /// instance): the trial security-code state and the texts of the screens.
    /// </summary>
    public class LicenseWizardData
    {
        public TrialValidationData TrialValidationData { get; }

        public LicenseWizardData()
        {
            TrialValidationData = new TrialValidationData(this);
        }

        /// <summary>
        /// The wizard has no translation table of its own, so every text is the given fallback.
        /// </summary>
        public string Translate(TranslatableStringIds stringId, string fallbackString)
        {
            return fallbackString;
        }
    }
}
