using resourcesGui;

namespace LicenseUtility
{
    /// <summary>
    /// Interface implemented by services providing a message translation
    /// </summary>
    public interface ITranslator
    {
        /// <summary>Returns the value for the given string ID</summary>
        /// <param name="stringId">String identifier</param>
        /// <param name="fallbackString">Optional fallback string (in case the translation is not found)</param>
        string Translate(TranslatableStringIds stringId, string fallbackString = "");
    }
}
