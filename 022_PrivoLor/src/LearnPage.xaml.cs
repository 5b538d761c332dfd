/*
 * Shared page hosting a WebView2 control that shows learning content for the current application
 * and language. On Loaded, it creates a WebView2 environment whose user data folder sits under the
 * local application data directory, with one folder per application code. It waits for the core to
 * be ready and then sets the page URL. On a language change, the URL is reset and reloaded only
 * once the core exists; until then, the pending initialisation reads the current language itself.
 */
using Welvidex.WelneRel;
using Microsoft.Web.WebView2.Core;
using System;
using System.IO;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Markup;

namespace PrivoLor
{
    public partial class LearnPage : Frame, IDisposable
    {
        /// <summary>
        /// Single shared page hosting the WebView2. Dispose releases the WebView2 and clears this reference.
        /// </summary>
        private static LearnPage m_Instance;
        public static LearnPage getInstance()
        {
            if (m_Instance == null)
            {
                m_Instance = new LearnPage();
            }
            return m_Instance;
        }
        private LearnPage()
        {
            InitializeComponent();
            Loaded += LearnPage_Loaded;
        }
        public void Dispose()
        {
            Loaded -= LearnPage_Loaded;
            webPage?.Dispose();
            m_Instance = null;
        }
        /// <summary>
        /// Maps the running application to the short code used in the URL query and in the data
        /// folder name. Applications not listed here get an empty string.
        /// </summary>
        private string getStringApplication()
        {
            switch (StartPage.m_IdApplication)
            {
                case eApplicationEX.kAdvanceDesign:  return "AD";

                case eApplicationEX.kConcreteBimDesigners: return "BDC";

                case eApplicationEX.kAdvanceCAD: return "AA";

                case eApplicationEX.kCADKON: return "CK";

                case eApplicationEX.kSteelConnectionBimDesigners:   return "BDSC";

                case eApplicationEX.kArchiWizard:  return "AE";

                case eApplicationEX.kRevitPowerPack:  return "PPR";

                case eApplicationEX.kAdvanceSteelPowerPack: return "PPAS";

                default:
                    {
                        return string.Empty;
                    }
            }
        }

        public void UpdateLearnPageUponTranslationChange()
        {
            if (webPage.CoreWebView2 != null)
            {
                InitLearnPage();
                webPage.Reload();
            }
            else
            {
                // Source stays unset until InitializeWebView has applied the custom environment; it
                // then sets the link in the current language.
            }
        }

        private void InitLearnPage()
        {
            // The query carries softCode and langCode. An invalid URI is reported to the console
            // and leaves Source unchanged.
            string strPage = $"https://startpage-content.example/startpage/index.html" +
                $"#?softCode={getStringApplication()}&langCode={StartPage.GetStringLanguage()}";
            try
            {
                webPage.Source = new Uri(strPage);
            }
            catch(Exception e)
            {
                Console.WriteLine(e.Message);
            }
        }

        /// <summary>
        /// This method is async void, so failures cannot reach the caller; they are caught here and
        /// written to the console.
        /// </summary>
        private async void InitializeWebView()
        {
            string folder = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData),
                                        @"Welvidex\WebView2\" + getStringApplication());

            // Initialize WebView with the custom environment
            try
            {
                // Create environment with custom User Data Folder
                var environment = await Microsoft.Web.WebView2.Core.CoreWebView2Environment
                    .CreateAsync(null, folder);

                if (webPage != null)
                    await webPage.EnsureCoreWebView2Async(environment);

                //Init page
                InitLearnPage();
            }
            catch (Exception e)
            {
                Console.WriteLine(e.Message);
            }
        }

        /// <summary>
        /// Runs each time the page is loaded into the visual tree, not only the first time.
        /// </summary>
        private void LearnPage_Loaded(object sender, RoutedEventArgs e)
        {
            InitializeWebView();
        }
    }
}
