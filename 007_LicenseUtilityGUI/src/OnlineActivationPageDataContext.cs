/*
 * Backs the online activation page: it holds the serial number and activation key the user typed,
 * supplies translated labels, and runs activation through the registered license manager services.
 * Activate is enabled when a key is present and either a serial is present or the Qlm or Nalpeiron
 * manager accepts the key on its own. On execution, the first manager whose CheckKey(key, true)
 * passes performs the online activation and sets the key type. Success shows a message and
 * navigates back. A Cryptlex failure while its server reports offline offers offline activation,
 * and any other failure shows an error message.
 */
using Welvidex.Protection.Managed;
using resourcesGui;
using System;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;

namespace LicenseUtility.GUI
{
    public class OnlineActivationPageDataContext : NavigatorPageDataContext
    {
        /// <summary>
        /// Both fields hold trimmed text when set through the properties, but the constructor fills
        /// them through ref from InitLastKeyAndSerial, which bypasses trimming and change
        /// notification.
        /// </summary>
        private string serialNumber;
        private string activationKey;

        /// <summary>
        /// Assigned once in the constructor; both property setters raise CanExecuteChanged on it so
        /// bound buttons re-query ActivateCommandCanExecute.
        /// </summary>
        private MVVMCommand activateCommand;

        public override string Title
        {
            get
            {
                return NavigatorDataContext.Translator.Translate(TranslatableStringIds.kAutodeskSignIn, "Online Activation");
            }
        }
        public override bool IsFullBanner
        {
            get
            {
                return true;
            }
        }

        public string SerialNumber
        {
            get
            {
                return serialNumber;
            }
            set
            {
                // Trim is called directly on value, so a null assignment throws; surrounding
                // spaces are dropped, e.g. " AB-12 " is stored as "AB-12".
                serialNumber = value.Trim();
                FirePropertyChanged("SerialNumber");
                // Enablement depends on both fields, so every edit must re-raise
                // CanExecuteChanged.
                activateCommand.OnCanExecuteChanged();
            }
        }

        public string ActivationKey
        {
            get
            {
                return activationKey;
            }
            set
            {
                // Same trimming and null behaviour as SerialNumber, and it also triggers
                // CanExecuteChanged.
                activationKey = value.Trim();
                FirePropertyChanged("ActivationKey");
                activateCommand.OnCanExecuteChanged();
            }
        }
        /// <summary>
        /// Each label is translated on every read, and the English text is used when no translation
        /// is found.
        /// </summary>
        public string StrActivationKey
        {
            get
            {
                return NavigatorDataContext.Translator.Translate(TranslatableStringIds.kActivationKey, "Activation Key");
            }
        }
        public string StrSerialNumber
        {
            get
            {
                return NavigatorDataContext.Translator.Translate(TranslatableStringIds.kSerialNumber, "Serial Number");
            }
        }
        public string StrActivationDone
        {
            get
            {
                return NavigatorDataContext.Translator.Translate(TranslatableStringIds.kActivationDone, "Activation done!");
            }
        }
        public string StrActivationFailed
        {
            get
            {
                return NavigatorDataContext.Translator.Translate(TranslatableStringIds.kActivationFailed, "Activation failed!");
            }
        }
        public string StrResult
        {
            get
            {
                return NavigatorDataContext.Translator.Translate(TranslatableStringIds.kResult, "Result");
            }
        }
        public string StrNetworkError
        {
            get
            {
                return NavigatorDataContext.Translator.Translate(TranslatableStringIds.kNetworkError, "Failed to connect to the server due to network error.");
            }
        }
        public string StrWannaTryOffline
        {
            get
            {
                return NavigatorDataContext.Translator.Translate(TranslatableStringIds.kWannaTryOfflineActivation, "Do you want to activate offline?");
            }
        }
        public ICommand ActivateCommand
        {
            get
            {
                return activateCommand;
            }
        }

        /// <summary>
        /// A new command is built on every read; executing it only navigates back and keeps no
        /// state.
        /// </summary>
        public ICommand CancelCommand
        {
            get
            {
                return new MVVMCommand(
                    parameter =>
                    {
                        NavigatorDataContext.GoBack();
                    });
            }
        }

        /// <summary>
        /// Example: with key "K" and serial "S" the result is true without checking the key. With
        /// key "K" and an empty serial, the result is true only if the Qlm or Nalpeiron manager
        /// accepts "K". An empty key always gives false.
        /// </summary>
        public bool ActivateCommandCanExecute
        {
            get
            {
                if (string.IsNullOrEmpty(activationKey))
                {
                    return false;
                }

                if (string.IsNullOrEmpty(serialNumber) )
                {
                    // GetService can return null when no such manager is registered, so each check
                    // is skipped in that case rather than failing.
                    QlmLicenseUtilityManagerCs qlmLicenseUtilityManagerCs = NavigatorDataContext.GetService<QlmLicenseUtilityManagerCs>();
                    if (qlmLicenseUtilityManagerCs != null && qlmLicenseUtilityManagerCs.CheckKey(activationKey))
                    {
                        return true;
                    }
                    
                    NalpeironLicenseUtilityManagerCs nalpeironLicenseUtilityManagerCs = NavigatorDataContext.GetService<NalpeironLicenseUtilityManagerCs>();
                    if (nalpeironLicenseUtilityManagerCs != null && nalpeironLicenseUtilityManagerCs.CheckKey(activationKey))
                    {
                        return true;
                    }

                    return false;
                }

                return true;
            }
        }

        public OnlineActivationPageDataContext(NavigatorDataContext navigatorDataContext, UserControl parentControl) : base(navigatorDataContext, parentControl)
        {
            // Preloads the previous key and serial before the command exists; because the fields
            // are written directly, no setter runs and nothing touches the still-null
            // activateCommand.
            InitLastKeyAndSerial(ref activationKey, ref serialNumber);

            activateCommand = new MVVMCommand(
                    parameter =>
                    {
                        // Execute rechecks the rule, so a direct invocation cannot activate with
                        // missing input.
                        if (!ActivateCommandCanExecute)
                        {
                            return;
                        }

                        // activate
                        string title = StrResult;
                        string errorMsg = null;
                        bool bActivated = false;
                        // Stays CrazyKey when no manager accepts the key, or when an unlisted
                        // manager type accepts it. That value later selects the "invalid license
                        // key" message.
                        ActivationKeyType activationKeyType = ActivationKeyType.CrazyKey;
                        // Order of the registered services decides which manager handles a key
                        // that several of them accept, because every matching branch breaks after
                        // the first hit.
                        foreach (LicenseUtilityManagerCs licenseUtilityManager in NavigatorDataContext.GetServices<LicenseUtilityManagerCs>())
                        {
                            if (licenseUtilityManager.CheckKey(activationKey, true))
                            {
                                // Uses the trimmed property values; errorMsg may be filled by the
                                // manager through ref and is shown later if activation fails.
                                bActivated = licenseUtilityManager.ActivateOnline(ActivationKey, SerialNumber, ref errorMsg);

                                if (licenseUtilityManager is CryptlexLicenseUtilityManagerCs)
                                {
                                    activationKeyType = ActivationKeyType.CryptlexKey;
                                    break;
                                }
                                else if (licenseUtilityManager is FlexLicenseUtilityManagerCs)
                                {
                                    activationKeyType = ActivationKeyType.FlexKey;
                                    break;
                                }
                                else if (licenseUtilityManager is QlmLicenseUtilityManagerCs)
                                {
                                    activationKeyType = ActivationKeyType.QlmKey;
                                    break;
                                }
                                else if (licenseUtilityManager is NalpeironLicenseUtilityManagerCs)
                                {
                                    activationKeyType = ActivationKeyType.NalpeironKey;
                                    break;
                                }
                                else
                                {
                                    // An accepting manager of any other type still ends the
                                    // search, and the key type is left as CrazyKey.
                                    break;
                                }
                            }
                        }

                        if (bActivated)
                        {
                            MessageBox.Show(StrActivationDone, title, MessageBoxButton.OK, MessageBoxImage.Information);
                            NavigatorDataContext.GoBack();
                        }
                        else
                        {
                            // Only a failed Cryptlex activation consults the server state; a
                            // failure from any other manager goes straight to the error message.
                            if (activationKeyType == ActivationKeyType.CryptlexKey &&
                                CryptlexLicenseUtilityManagerCs.GetCryptlexServerState(true) == WelvidexLicenseWizard.CryptlexServerStateCs.kCryptlexServerStateOffline)
                            {
                                // network issue, offer offline activation
                                if (MessageBox.Show(StrActivationFailed +
                                    System.Environment.NewLine + StrNetworkError +
                                    System.Environment.NewLine + StrWannaTryOffline,
                                    title, MessageBoxButton.OKCancel, MessageBoxImage.Error) == MessageBoxResult.OK)
                                {
                                    // Leaves this page first, then opens offline activation in a
                                    // child navigator from the home page, carrying over the same
                                    // key and serial. If there is no current home page or its
                                    // context is missing, the null-conditional chain opens
                                    // nothing.
                                    NavigatorDataContext.GoBack();
                                    NavigatorWindow navigatorWindow;
                                    (HomePageControl.Current?.DataContext as HomePageDataContext)?.NavigatorDataContext?.ShowChildNavigator(new OfflineActivationPageGenerator(activationKey, serialNumber), out navigatorWindow);
                                }
                            }
                            else
                            {
                                // connection to the license server is fine but the license can't be activated
                                if (activationKeyType == ActivationKeyType.CrazyKey)
                                {
                                    // An unrecognized key replaces any manager message. Otherwise
                                    // the manager's errorMsg, which may be null, is appended after
                                    // the failure text.
                                    errorMsg = NavigatorDataContext.Translator.Translate(TranslatableStringIds.kWrongActivationKey, "Invalid license key");
                                }

                                MessageBox.Show(StrActivationFailed +
                                    System.Environment.NewLine + errorMsg,
                                    title, MessageBoxButton.OK, MessageBoxImage.Error);
                            }
                        }
                    },
                    parameter => ActivateCommandCanExecute
                    );
        }
    }
}
