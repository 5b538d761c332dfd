// Stand-in for the licence data types of the licence back-ends (Cryptlex, Flex, QLM, Nalpeiron)
// behind Welvidex.Protection.Managed. The refusing stand-in never licenses anything, so no licence
// data is ever handed out: an instance has no days left and no expiration date.
namespace Welvidex.Protection.Managed
{
    public enum LicenseModeCs
    {
        none,
        demo,
        evaluation,
        education,
        commercial,
        reseller,
        internalUse,
        homeUse
    }

    public class LicenseDataCs
    {
        public string serialNumber;
        public string key;
        public string releaseVersion;
        public string productName;
        public LicenseModeCs licenseMode = LicenseModeCs.none;

        public int GetDaysLeft()
        {
            return 0;
        }

        public string GetExpirationDate()
        {
            return string.Empty;
        }

        public bool IsCryptlex()
        {
            return this is CryptlexLicenseDataCs;
        }

        public bool IsFlex()
        {
            return GetType() == typeof(LicenseDataCs);
        }

        public bool IsQlm()
        {
            return this is QlmLicenseDataCs;
        }

        public bool IsNalpeiron()
        {
            return this is NalpeironLicenseDataCs;
        }
    }

    public class CryptlexLicenseDataCs : LicenseDataCs
    {
        public string productId;
        public string productVersionName;
    }

    public class NamedUserLicenseDataCs : CryptlexLicenseDataCs
    {
        public bool active;
    }

    public class QlmLicenseDataCs : LicenseDataCs
    {
        public string productId;
        public int majorVersion;
        public int minorVersion;
    }

    public class NalpeironLicenseDataCs : LicenseDataCs
    {
        public string productId;
        public bool active;
        public bool cloudFloating;
    }

    public class CloudFloatingLicenseDataCs : LicenseDataCs
    {
        public bool active;
        public bool fetched;
    }
}
