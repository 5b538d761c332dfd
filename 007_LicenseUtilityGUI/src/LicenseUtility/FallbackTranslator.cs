using resourcesGui;

namespace LicenseUtility
{
    /// <summary>
    /// Translator of the stand-alone utility: it has no translation table, so every text is the
    /// fallback given at the call.
    /// </summary>
    public class FallbackTranslator : ITranslator
    {
        public string Translate(TranslatableStringIds stringId, string fallbackString = "")
        {
            return fallbackString;
        }
    }
}
