using System;
using System.Collections.Generic;
using System.Windows;
using LicenseUtility.GUI;
using Welvidex.Protection.Managed;

namespace LicenseUtility
{
    /// <summary>
    /// Start of LicenseUtility.exe: the navigator window on the home page, with the licence managers
    /// as its services.
    /// </summary>
    public static class App
    {
        [STAThread]
        public static void Main()
        {
            // The Application comes first: it registers the pack:// scheme the banners are loaded from.
            Application application = new Application();
            List<object> services = new List<object>
            {
                new CryptlexLicenseUtilityManagerCs(),
                new FlexLicenseUtilityManagerCs(),
                new QlmLicenseUtilityManagerCs(),
                new NalpeironLicenseUtilityManagerCs()
            };
            application.Run(new NavigatorWindow(services, new FallbackTranslator(), new HomePageGenerator()));
        }
    }
}
