/*
 * Holds four bindable values, each with a setter that stores the new value before calling
 * FirePropertyChanged from DataContextBase, so any handler reading the property then sees the new
 * value. The year bounds are kept as strings; nothing here parses or checks them. The three result
 * texts are fixed English, not passed through a translator.
 */
using resourcesGui;

namespace LicenseUtility.GUI
{
    /// <summary>
    /// Year range of the additional MWF licences searched from the licence manager page, the busy
    /// flag of that search and its result text.
    /// </summary>
    public class MWFFilterProperties : DataContextBase
    {
        /// <summary>
        /// Starts as an empty string rather than null, so the result text has a value before any
        /// search runs.
        /// </summary>
        private string searchLicenseInfo = string.Empty;
        private bool isSearchingForMWFLicenses;
        /// <summary>
        /// No initial value, so both year bounds stay null until a caller sets them.
        /// </summary>
        private string minYearMWFLicenses;
        private string maxYearMWFLicenses;

        public MWFFilterProperties(LicenseManagerPageDataContext parent)
        {
        }

        public string SearchLicenseInfo
        {
            get => searchLicenseInfo;
            set
            {
                searchLicenseInfo = value;
                FirePropertyChanged();
            }
        }

        public bool IsSearchingForMWFLicenses
        {
            get => isSearchingForMWFLicenses;
            set
            {
                isSearchingForMWFLicenses = value;
                FirePropertyChanged();
            }
        }

        public string MinYearMWFLicenses
        {
            get => minYearMWFLicenses;
            set
            {
                minYearMWFLicenses = value;
                FirePropertyChanged();
            }
        }

        public string MaxYearMWFLicenses
        {
            get => maxYearMWFLicenses;
            set
            {
                maxYearMWFLicenses = value;
                FirePropertyChanged();
            }
        }

        public string StrFetchErrorAdditionalMWFLicenses => "Could not search for additional MWF licenses.";
        public string StrAdditionalMWFLicensesFound => "Additional MWF licenses found.";
        public string StrNoAdditionalMWFLicensesFound => "No additional MWF licenses found.";
    }
}
