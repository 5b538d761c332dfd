// Stand-in for the licence back-end managers (Cryptlex, Flex, QLM, Nalpeiron) behind
// Welvidex.Protection.Managed. The back-ends cannot be had, so this stand-in always refuses: no key
// checks out, nothing activates or deactivates, every licence list is empty, nobody is signed in,
// the server state is not offline and a floating-server registration stores nothing.
using System.Collections.Generic;

namespace WelvidexLicenseWizard
{
    public enum CryptlexServerStateCs
    {
        kCryptlexServerStateOnline,
        kCryptlexServerStateOffline
    }
}

namespace Welvidex.Protection.Managed
{
    public abstract class LicenseUtilityManagerCs
    {
        protected const string RefusedMessage = "The licensing service refused the request.";

        /// <summary>No activation was ever stored, so there is no last key and serial.</summary>
        public static bool GetLastActivationKeyAndSerial(ref string activationKey, ref string serialNumber)
        {
            return false;
        }

        public List<LicenseDataCs> GetAllActiveLicenses()
        {
            return new List<LicenseDataCs>();
        }

        public List<LicenseDataCs> GetCloudFloatingLicenses()
        {
            return new List<LicenseDataCs>();
        }

        public bool CheckKey(string activationKey, bool online)
        {
            return false;
        }

        public bool ActivateOnline(string activationKey, string serialNumber, ref string errorMessage)
        {
            errorMessage = RefusedMessage;
            return false;
        }
    }

    public class CryptlexLicenseUtilityManagerCs : LicenseUtilityManagerCs
    {
        /// <summary>Days-left value that marks a lifetime licence.</summary>
        public static int GetLifetimeDaysLeft()
        {
            return int.MaxValue;
        }

        /// <summary>The stand-in answers, so the server is reachable: it only refuses.</summary>
        public static WelvidexLicenseWizard.CryptlexServerStateCs GetCryptlexServerState(bool refresh)
        {
            return WelvidexLicenseWizard.CryptlexServerStateCs.kCryptlexServerStateOnline;
        }

        public bool Authenticate(ref string message)
        {
            message = RefusedMessage;
            return false;
        }

        public bool CleanupExistingAuthentication(ref string message)
        {
            message = RefusedMessage;
            return false;
        }

        public void ForceWatcherSync()
        {
        }

        public bool IsAuthenticated()
        {
            return false;
        }

        public bool IsOffline()
        {
            return false;
        }

        public bool GetExistingUser(ref string userName)
        {
            return false;
        }

        public string GetAuthenticatedUserName()
        {
            return null;
        }

        public bool Deactivate(string productId, ref string message)
        {
            message = RefusedMessage;
            return false;
        }

        public bool GetFlushDevicesInterval(ref int days)
        {
            return false;
        }

        public bool FlushAllDevices(ref int days, ref int daysLeft)
        {
            return false;
        }

        public List<NamedUserLicenseDataCs> GetNamedUserLicenses()
        {
            return new List<NamedUserLicenseDataCs>();
        }

        public bool ActivateNamedUserLicense(string productId, ref string message)
        {
            message = RefusedMessage;
            return false;
        }

        public bool DeactivateNamedUserLicense(string productId, ref string message)
        {
            message = RefusedMessage;
            return false;
        }

        public void Refresh()
        {
        }

        public long GetNamedUserGraceSeconds()
        {
            return 0;
        }
    }

    public class FlexLicenseUtilityManagerCs : LicenseUtilityManagerCs
    {
        /// <summary>Stores nothing: there is no licence server to register with.</summary>
        public void RegisterFloatingServer(string serverAddress, string port, bool overwrite)
        {
        }

        public bool DeactivateOnline(string activationKey, ref string message)
        {
            message = RefusedMessage;
            return false;
        }
    }

    public class QlmLicenseUtilityManagerCs : LicenseUtilityManagerCs
    {
        public bool CheckKey(string activationKey)
        {
            return false;
        }

        public bool Deactivate(string productId, int majorVersion, int minorVersion, string activationKey, ref string message)
        {
            message = RefusedMessage;
            return false;
        }

        public bool ApplyMWFInterval()
        {
            return false;
        }
    }

    public class NalpeironLicenseUtilityManagerCs : LicenseUtilityManagerCs
    {
        public bool CheckKey(string activationKey)
        {
            return false;
        }

        public bool Deactivate(string productId, ref string message)
        {
            message = RefusedMessage;
            return false;
        }
    }
}
