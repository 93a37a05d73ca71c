// STAND-IN for the outside licence manager library (ActivationManager, KeyGenerator, KeyHelper).
// The real one talks to a licence server that cannot be had here. This stand-in always refuses:
// no product is ever activated, no trial is granted and no key is accepted, so every licence,
// trial and expiry check of the program stays in force. Only the members the program calls.
using System;
using System.Security.Cryptography;
using System.Text;

namespace Visual.Micro.Utils.LicenseShared
{
    /// <summary>Licence state per product id. Always answers "not activated".</summary>
    public class ActivationManager
    {
        /// <summary>Client kind sent with update checks.</summary>
        public static string k = "none";

        public const string Refused = "The licence server is not available: the product was not activated.";

        public bool SilentMode { get; set; }
        public bool AutoRollout { get; set; }
        public bool IsDateBoundLicense { get { return false; } }
        public string LastLicenseKey { get; private set; } = "";
        public ActivationSettings Settings { get; } = new ActivationSettings();

        public bool ProductActivated(string productId) { return false; }
        public string ProductActivationStatus(string productId) { return "NOT_ACTIVATED"; }
        public string getLicenseKey(string productId) { return ""; }
        public bool isTrialLicenseKey(string productId) { return false; }
        // Without a licence there is nothing that could still be valid.
        public bool isLicenseExpired(string productId) { return true; }
        public string GetLicenseExpirationDateAsString() { return ""; }
        public int GetLicenseExpirationDaysRemaining() { return 0; }

        public string ActivateProduct(string productId, string key)
        {
            LastLicenseKey = key ?? "";
            return Refused;
        }

        public string StartTrial(string productId) { return Refused; }
        public string DeActivateProductFully(string productId, string key) { return Refused; }
        public void DeleteProductRegistration(string productId) { LastLicenseKey = ""; }
    }

    /// <summary>Settings the licence manager keeps for the program; it keeps none.</summary>
    public class ActivationSettings
    {
        public object GetWinRegProperty(string section, string name, object defaultValue) { return defaultValue; }
    }
}

namespace Visual.Micro.Utils.Licensing
{
    /// <summary>Proxy used to reach the licence server.</summary>
    public static class KeyGenerator
    {
        public static string ProxyUrl { get; set; } = "";
        public static string ProxyUserName { get; set; } = "";
        public static string ProxyPassword { get; set; } = "";
    }

    public static class KeyHelper
    {
        /// <summary>An id for this machine, shown to the user (a hash of machine and user names).</summary>
        public static string GetCurrentHardwareId()
        {
            using (var sha = SHA1.Create())
            {
                byte[] h = sha.ComputeHash(Encoding.UTF8.GetBytes(Environment.MachineName + "|" + Environment.UserName));
                return BitConverter.ToString(h, 0, 8).Replace("-", "");
            }
        }
    }
}
