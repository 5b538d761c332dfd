/*
 * Turns license records from the protection layer into bindable rows for a WPF license list.
 * LicenseListItem copies and formats a record's fields once in its constructor, translating the
 * lifetime label and the license mode through the injected translator. It also records which
 * license system the record came from, so views and commands can branch on IsFlex, IsCryptlex,
 * IsQlm or IsNalpeiron. Subclasses add state per kind: named-user rows route Active changes back
 * to the page data context, cloud-floating rows expose active and fetched flags, and QLM rows keep
 * the version numbers that deactivation needs. ListTypeTemplateSelector picks the list layout from
 * the page's current list type.
 */
using System;
using System.Runtime.CompilerServices;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Media;
using resourcesGui;
using Welvidex.Protection.Managed;
using Microsoft.Win32;

namespace LicenseUtility.GUI
{
    public class LicenseListItem : DataContextBase
    {
        /// <summary>
        /// Needed by GetLicenseTypeString, which already runs inside the constructor, so it is
        /// assigned first there.
        /// </summary>
        private ITranslator translator;
        /// <summary>
        /// Filled only from CryptlexLicenseDataCs, QlmLicenseDataCs and NalpeironLicenseDataCs
        /// records; for any other record it stays null, which is why IsFlex rows are identified by
        /// ActivationKey instead.
        /// </summary>
        private string productId;
        private string productName;
        private string serialNumber;
        private string activationKey;
        /// <summary>
        /// Display text, not a number: either the translated lifetime label or the day count
        /// rendered as a string.
        /// </summary>
        private string daysLeft;
        /// <summary>
        /// Also display text: the lifetime label, a reformatted date or the raw string from the
        /// record, and IsExpired parses it back on each read.
        /// </summary>
        private string expirationDate;
        private string licenseType;
        /// <summary>
        /// Left at the enum's default when the record matches none of the four checks at the end of
        /// the constructor.
        /// </summary>
        private LicenseSystem licenseSystem;

        public string ProductId 
        {
            get => productId; 
            set
            {
                productId = value;
                FirePropertyChanged();
            }
        }
        public string ProductName
        {
            get => productName;
            set
            {
                productName = value;
                FirePropertyChanged();
            }
        }
        public string SerialNumber
        {
            get => serialNumber;
            set
            {
                serialNumber = value;
                FirePropertyChanged();
            }
        }
        public string ActivationKey
        {
            get => activationKey;
            set
            {
                activationKey = value;
                FirePropertyChanged();
            }
        }
        public string DaysLeft
        {
            get => daysLeft;
            set
            {
                daysLeft = value;
                FirePropertyChanged();
            }
        }

        /// <summary>
        /// Parses the display string again, so the lifetime label or any unparseable text counts as
        /// not expired; only a date strictly before the current local time counts as expired.
        /// </summary>
        public bool IsExpired => !string.IsNullOrWhiteSpace(expirationDate) && DateTime.TryParse(expirationDate, out DateTime result) && result < DateTime.Now;

        public string ExpirationDate
        {
            get => expirationDate;
            set
            {
                expirationDate = value;
                // Both derived properties are computed from expirationDate on every read and have
                // no setter, so they are notified here for bindings to refresh.
                FirePropertiesChanged(nameof(IsExpired), nameof(ExpirationDateColor));
                FirePropertyChanged();
            }
        }

        /// <summary>
        /// Red only for an expired date; lifetime, blank and unparseable values all show green.
        /// </summary>
        public Brush ExpirationDateColor => IsExpired ? Brushes.Red : Brushes.Green;

        public string LicenseType
        {
            get => licenseType;
            set
            {
                licenseType = value;
                FirePropertyChanged();
            }
        }
        /// <summary>
        /// Each flag compares the single stored licenseSystem, so views and commands can branch on
        /// these instead of testing the record's type.
        /// </summary>
        public bool IsFlex => licenseSystem == LicenseSystem.Flex;
        public bool IsCryptlex => licenseSystem == LicenseSystem.Cryptlex;
        public bool IsQlm => licenseSystem == LicenseSystem.Qlm;
        public bool IsNalpeiron => licenseSystem == LicenseSystem.Nalpeiron;

        /// <summary>
        /// Fields are assigned directly rather than through the setters, so no change notifications
        /// fire during construction.
        /// </summary>
        public LicenseListItem(ITranslator translator, LicenseDataCs licenseData)
        {
            this.translator = translator;

            if (licenseData is CryptlexLicenseDataCs cryptlexLicenseData)
            {
                productId = cryptlexLicenseData.productId;
            }
            else if (licenseData is QlmLicenseDataCs qlmLicenseDataCs)
            {
                productId = qlmLicenseDataCs.productId;
            }
            else if (licenseData is NalpeironLicenseDataCs nalpeironLicenseData)
            {
                productId = nalpeironLicenseData.productId;
            }

            productName = GetProductDisplayName(licenseData);
            serialNumber = licenseData.serialNumber;
            activationKey = licenseData.key;
            var daysLeftValue = licenseData.GetDaysLeft();
            // Lifetime is detected by comparing the day count against the value
            // CryptlexLicenseUtilityManagerCs reports for lifetime, and that one value is used for
            // every license system here.
            var isLifetime = daysLeftValue == CryptlexLicenseUtilityManagerCs.GetLifetimeDaysLeft();

            // IsFlex records are not in this check, so such a record whose day count equals that
            // value still shows the raw number and its own expiration date.
            if (isLifetime && (licenseData.IsCryptlex() || licenseData.IsQlm() || licenseData.IsNalpeiron()))
            {
                // Both columns get the same translated label, which IsExpired cannot parse, so
                // lifetime rows show as not expired.
                expirationDate = daysLeft = translator.Translate((TranslatableStringIds)11038, $"Lifetime");
            }
            else
            {
                daysLeft = daysLeftValue.ToString();
                expirationDate = licenseData.GetExpirationDate();
                // Dates the current culture can parse are rewritten as two-digit day,
                // culture-specific abbreviated month and four-digit year; anything else is shown
                // exactly as returned.
                if (DateTime.TryParse(expirationDate, out DateTime dateTime))
                {
                    expirationDate = dateTime.ToString("dd-MMM-yyyy");
                }
            }

            licenseType = GetLicenseTypeString(licenseData.licenseMode);
            if (licenseData.IsCryptlex()) licenseSystem = LicenseSystem.Cryptlex;
            else if (licenseData.IsFlex()) licenseSystem = LicenseSystem.Flex;
            else if (licenseData.IsQlm()) licenseSystem = LicenseSystem.Qlm;
            else if (licenseData.IsNalpeiron()) licenseSystem = LicenseSystem.Nalpeiron;
        }

        /// <summary>
        /// Cryptlex records use productVersionName plus the release, NalpeironLicenseDataCs records
        /// use productName alone, and all others use productName plus the release; for example a
        /// name "Editor" with release "5" gives "Editor 5", with release "0" gives "Editor DTS",
        /// and with no release gives "Editor " with a trailing space.
        /// </summary>
        public static string GetProductDisplayName(LicenseDataCs licenseData)
        {
            var releaseVersion = licenseData?.releaseVersion ?? string.Empty;
            if (releaseVersion == "0")
            {
                releaseVersion = "DTS";
            }

            string productName;
            if (licenseData is CryptlexLicenseDataCs cryptlexLicenseData)
            {
                productName = $"{cryptlexLicenseData.productVersionName} {releaseVersion}";
            }
            else if (licenseData is NalpeironLicenseDataCs nalpeironLicenseData)
            {
                productName = licenseData.productName;
            }
            else
            {
                productName = $"{licenseData.productName} {releaseVersion}";
            }

            // The interpolated forms always contain a space, so this fallback applies only when
            // both parts are blank or a NalpeironLicenseDataCs name is blank, and then only for an
            // inactive named-user or unfetched cloud-floating record; the raw productName it
            // returns may itself be null or blank.
            if (string.IsNullOrWhiteSpace(productName) && ShouldDisplayOnlyProductName(licenseData))
            {
                productName = licenseData.productName;
            }

            return productName;
        }

        private static bool ShouldDisplayOnlyProductName(LicenseDataCs licenseData)
        {
            // True only for a named-user record that is not active or a cloud-floating record that
            // is not fetched; every other record returns false.
            if (licenseData is NamedUserLicenseDataCs namedUserLicenseData && namedUserLicenseData.active == false)
            {
                return true;
            }

            if (licenseData is CloudFloatingLicenseDataCs cloudFloatingLicenseData && cloudFloatingLicenseData.fetched == false)
            {
                return true;
            }

            return false;
        }

        /// <summary>
        /// Both the none case and any value not listed fall to default and yield a plain dash that
        /// is not translated.
        /// </summary>
        private string GetLicenseTypeString(LicenseModeCs licenseType)
        {
            switch (licenseType)
            {
                case LicenseModeCs.demo: return translator.Translate((TranslatableStringIds)5068, "Demo");
                case LicenseModeCs.evaluation: return translator.Translate((TranslatableStringIds)5072, "Evaluation");
                case LicenseModeCs.education: return translator.Translate((TranslatableStringIds)5069, "Educational");
                case LicenseModeCs.commercial: return translator.Translate((TranslatableStringIds)5067, "Commercial");
                case LicenseModeCs.reseller: return translator.Translate((TranslatableStringIds)5070, "Reseller");
                case LicenseModeCs.internalUse: return translator.Translate((TranslatableStringIds)5071, "Internal");
                case LicenseModeCs.homeUse: return translator.Translate((TranslatableStringIds)5073, "Home Use");
                case LicenseModeCs.none:
                default: return "-";
            }
        }
    }

    /// <summary>
    /// Row for a named-user license whose Active value activates or deactivates the license through
    /// the owning page instead of only storing a flag.
    /// </summary>
    public class NamedUserLicenseListItem : LicenseListItem
    {
        bool active;

        private LicenseManagerPageDataContext parent;

        public bool Active
        {
            get => active;
            set
            {
                // Assigning the current value again does nothing, so no service call is repeated.
                if (active != value)
                {
                    var success = false;
                    if (value == true)
                    {
                        // Without a parent the call counts as failed and the new value is not
                        // stored.
                        success = parent?.ActivateNamedUserLicense(this) ?? false;
                    }
                    else
                    {
                        success = parent?.DeactivateNamedUserLicense(this) ?? false;
                    }

                    // Only a successful call changes the stored flag; on failure the getter keeps
                    // returning the old value. On success the parent has already rebuilt the whole
                    // license list, so this object may no longer be part of it.
                    if (success)
                    {
                        active = value;
                        FirePropertyChanged();
                    }
                }
            }
        }

        public NamedUserLicenseListItem(ITranslator translator, NamedUserLicenseDataCs licenseData, LicenseManagerPageDataContext parent) : base(translator, licenseData)
        {
            // The initial state comes straight from the record without calling the parent, so
            // construction never triggers activation.
            active = licenseData?.active ?? false;
            this.parent = parent;
        }
    }
    /// <summary>
    /// Row for a cloud-floating license; active and fetched come from a CloudFloatingLicenseDataCs
    /// record, or active alone from a NalpeironLicenseDataCs record flagged as cloud floating.
    /// </summary>
    public class CloudFloatingLicenseListItem : LicenseListItem
    {
        bool active;
        /// <summary>
        /// Starts true, so records that carry no fetched flag, such as NalpeironLicenseDataCs ones,
        /// count as fetched.
        /// </summary>
        bool fetched = true;

        /// <summary>
        /// Inverse of active, so controls bound to it are disabled while the row is active.
        /// </summary>
        public bool Enabled => !active;

        public bool Active
        {
            get => active;
            set
            {
                FirePropertyChanged();
            }
        }

        public bool IsFetched => fetched;

        public CloudFloatingLicenseListItem(ITranslator translator, LicenseDataCs licenseData) : base(translator, licenseData)
        {
            if (licenseData is CloudFloatingLicenseDataCs cloudFloatingLicenseData)
            {
                active = cloudFloatingLicenseData.active;
                fetched = cloudFloatingLicenseData.fetched;
            }
            else if (licenseData is NalpeironLicenseDataCs nalpeironLicenseData)
            {
                active = nalpeironLicenseData.active;
            }
        }
    }

    /// <summary>
    /// Keeps the record's major and minor version because deactivation in the IsQlm branch passes
    /// them along with product id and key.
    /// </summary>
    public class QlmLicenseListItem : LicenseListItem
    {
        int major;
        int minor;

        public int Major => major;
        public int Minor => minor;

        public QlmLicenseListItem(ITranslator translator, QlmLicenseDataCs licenseData) : base(translator, licenseData)
        {
            major = licenseData?.majorVersion ?? 0;
            minor = licenseData?.minorVersion ?? 0;
        }
    }

    /// <summary>
    /// Chooses the list layout from the page data context's ListType; the page makes it run again
    /// whenever ListType changes.
    /// </summary>
    public class ListTypeTemplateSelector : DataTemplateSelector
    {
        public DataTemplate DefaultTemplate { get; set; }
        public DataTemplate NamedUserTemplate { get; set; }
        public DataTemplate CloudFloatingTemplate { get; set; }

        public override DataTemplate SelectTemplate(object item, DependencyObject container)
        {
            // Any item that is not the page data context gets no template at all.
            var dataContext = item as LicenseManagerPageDataContext;
            if (dataContext == null)
            {
                return null;
            }

            DataTemplate template = null;
            switch (dataContext.ListType)
            {
                case LicenseListType.NamedUser:
                    template = NamedUserTemplate;
                    break;
                case LicenseListType.CloudFloating:
                    template = CloudFloatingTemplate;
                    break;
                default:
                    template = null;
                    break;
            }

            // Standard lists, other list types and an unset named-user or cloud-floating template
            // all fall back to DefaultTemplate.
            return template ?? DefaultTemplate;
        }
    }
}
