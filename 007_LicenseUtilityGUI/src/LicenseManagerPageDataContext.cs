/*
 * Backs the license manager page: it keeps the list type being shown, rebuilds the bound
 * LicenseList from the registered license services, and exposes commands for online and offline
 * deactivation, signing out of all devices, refreshing, and applying a year range for additional
 * licenses. Changing ListType rebuilds the list and, through the page's own PropertyChanged
 * handler, makes the header and list content controls select their templates again. Named-user
 * rows call back into ActivateNamedUserLicense and DeactivateNamedUserLicense, which rebuild the
 * list on success and show a message box on failure. Connection status is cached in isOnline and
 * recomputed after RefreshConnectionStatus clears it.
 */
using Welvidex.Protection.Managed;
using Microsoft.Win32;
using resourcesGui;
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.ComponentModel;
using System.Linq;
using System.Threading.Tasks;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;
using System.Windows.Media;

namespace LicenseUtility.GUI
{
    public class LicenseManagerPageDataContext : NavigatorPageDataContext
    {
        /// <summary>
        /// Starts at the enum's default value; the constructor builds the first list for it, and
        /// UpdateLicenseList sends any value other than NamedUser or CloudFloating to the standard
        /// list.
        /// </summary>
        LicenseListType listType;
        ObservableCollection<LicenseListItem> licenseList = null;
        LicenseListItem selectedLicense = null;
        /// <summary>
        /// Cached online state: null means not yet queried, and RefreshConnectionStatus resets it
        /// to null so the next IsOnline read asks the service again.
        /// </summary>
        bool? isOnline = null;
        public override string Title { get => NavigatorDataContext.Translator.Translate(TranslatableStringIds.StrLicenseManagerTitle, "License Manager"); }
        public override bool IsFullBanner { get => true; }

        public MWFFilterProperties MWFFilterProperties { get => mwfFilterProperties; }
        /// <summary>
        /// Created at the end of the constructor with a reference back to this page, so it is still
        /// null while the first list is built.
        /// </summary>
        MWFFilterProperties mwfFilterProperties;

        public LicenseListType ListType
        {
            get => listType;
            set
            {
                // Assigning the current type again does nothing, so the list is not rebuilt and
                // the search text is kept.
                if (listType != value)
                {
                    listType = value;
                    // The list is rebuilt before the notifications below, so when
                    // OnAnyPropertyChanged makes the templates be selected again the new rows are
                    // already in LicenseList.
                    UpdateLicenseList();
                    MWFFilterProperties.SearchLicenseInfo = string.Empty; // Reset the search info on each change
                    FirePropertiesChanged(nameof(ListType), nameof(StrLicensesTitle), nameof(MWFFilterProperties.SearchLicenseInfo));
                }
            }
        }
        public ObservableCollection<LicenseListItem> LicenseList
        {
            get => licenseList;
            set
            {
                licenseList = value;
                FirePropertyChanged(nameof(LicenseList));
            }
        }
        public LicenseListItem SelectedLicense
        {
            get => selectedLicense;
            set
            {
                selectedLicense = value;
                FirePropertyChanged(nameof(SelectedLicense));
            }
        }
        public CryptlexLicenseUtilityManagerCs CryptlexService => NavigatorDataContext.GetService<CryptlexLicenseUtilityManagerCs>();

        /// <summary>
        /// Each read returns a new command object; the parameter is the row the command was invoked
        /// for, and anything that is not a LicenseListItem is ignored.
        /// </summary>
        public ICommand DeactivateLicenseOfflineCommand { get => new MVVMCommand(parameter =>
        {
            LicenseListItem licenseItem = parameter as LicenseListItem;
            if (licenseItem == null)
            {
                return;
            }
            if (parameter is QlmLicenseListItem) // Disable offline deactivation for QLM for now
            {
                return;
            }
            // The list is rebuilt only when the child navigator returns true; false or null leaves
            // it unchanged.
            if (NavigatorDataContext.ShowChildNavigator(new OfflineDeactivationPageGenerator(licenseItem), out NavigatorWindow navigatorWindow) == true)
            {
                UpdateLicenseList();
            }
        }); }

        public ICommand DeactivateLicenseOnlineCommand
        {
            get => new MVVMCommand(parameter =>
            {
                LicenseListItem licenseItem = parameter as LicenseListItem;
                if (licenseItem == null)
                {
                    return;
                }
                // Cloud-floating rows are released rather than deactivated, so they get the
                // release wording; any answer other than OK aborts before any service is called.
                string strDeactivationConfirmation = parameter is CloudFloatingLicenseListItem ? StrLicenseReleaseConfirmation : StrLicenseDeactivationConfirmation;
                if (MessageBox.Show(strDeactivationConfirmation, StrWarning, MessageBoxButton.OKCancel, MessageBoxImage.Exclamation) != MessageBoxResult.OK)
                {
                    return;
                }
                // The service fills message on failure; if no branch runs, for example a row with
                // no system flag set or a missing QLM or Nalpeiron service, ret stays false and
                // the generic failure text is shown.
                string message = string.Empty;
                bool ret = false;
                if (licenseItem.IsFlex)
                {
                    FlexLicenseUtilityManagerCs flexService = NavigatorDataContext.GetService<FlexLicenseUtilityManagerCs>();
                    // IsFlex rows have no product id, so the activation key identifies the license
                    // here.
                    ret = flexService.DeactivateOnline(licenseItem.ActivationKey, ref message);
                }
                else if (licenseItem.IsCryptlex)
                {
                    CryptlexLicenseUtilityManagerCs cryptlexService = NavigatorDataContext.GetService<CryptlexLicenseUtilityManagerCs>();
                    ret = cryptlexService.Deactivate(licenseItem.ProductId, ref message);
                }
                else if (licenseItem.IsQlm)
                {
                    QlmLicenseUtilityManagerCs qlmService = NavigatorDataContext.GetService<QlmLicenseUtilityManagerCs>();
                    // The version numbers exist only on QlmLicenseListItem, so an IsQlm row of
                    // another class is left unhandled and reported as failed.
                    if (qlmService != null && licenseItem is QlmLicenseListItem qlmLicenseItem)
                    {
                        ret = qlmService.Deactivate(qlmLicenseItem.ProductId, qlmLicenseItem.Major, qlmLicenseItem.Minor, qlmLicenseItem.ActivationKey, ref message);
                    }
                }
                else if (licenseItem.IsNalpeiron)
                {
                    NalpeironLicenseUtilityManagerCs nalpeironService = NavigatorDataContext.GetService<NalpeironLicenseUtilityManagerCs>();
                    if (nalpeironService != null)
                    {
                        ret = nalpeironService.Deactivate(licenseItem.ProductId, ref message);
                    }
                }
                // Success rebuilds the list from the services so the rows reflect the new state;
                // failure leaves the list as it was.
                if (ret)
                {
                    UpdateLicenseList();
                }
                else
                {
                    ShowDeactivationFailureMessage(message);
                }
            });
        }
        public ICommand BackCommand
        {
            get => new MVVMCommand(parameter => NavigatorDataContext.GoBack());
        }
        public ICommand RefreshConnectionStatusCommand
        {
            get => new MVVMCommand(parameter => RefreshConnectionStatus());
        }

        public ICommand RefreshActiveCloudFloatingCommand
        {
            // What this does depends on ListType through Refresh; on the standard list it does
            // nothing.
            get => new MVVMCommand(parameter => Refresh());
        }

        public ICommand SignOutOfAllDevicesCommand
        {
            get => new MVVMCommand(parameter =>
            {
                var cryptlexLicenseUtilityManager = CryptlexService;
                if (cryptlexLicenseUtilityManager == null)
                {
                    return;
                }
                // Uses the cached connection state, which can be stale until
                // RefreshConnectionStatus runs; when offline no request is sent.
                if (IsOnline == false)
                {
                    string strOffline = NavigatorDataContext.Translator.Translate(TranslatableStringIds.StrSignInOutNotPossibleOffline, "Sign-in or sign-out is not possible while offline.");
                    MessageBox.Show(strOffline, string.Empty, MessageBoxButton.OK, MessageBoxImage.Hand);
                    return;
                }
                // 90 is only the starting value; GetFlushDevicesInterval may overwrite it through
                // ref, and since its return value is ignored, the prompt shows 90 whenever the
                // service leaves it untouched.
                int days = 90;
                cryptlexLicenseUtilityManager.GetFlushDevicesInterval(ref days);
                string strFlushAllDevices = string.Format(NavigatorDataContext.Translator.Translate(TranslatableStringIds.StrFlushAllDevices, "You can only perform this action once every {0} days. Are you sure you want to continue?"), days);
                if (MessageBox.Show(strFlushAllDevices, string.Empty, MessageBoxButton.YesNo, MessageBoxImage.Exclamation) == MessageBoxResult.No)
                {
                    return;
                }
                // FlushAllDevices can update days and fills daysLeft, and both go into the failure
                // text; for example days 90 and daysLeft 12 read as once every 90 days with 12
                // days remaining.
                int daysLeft = 0;
                if (!cryptlexLicenseUtilityManager.FlushAllDevices(ref days, ref daysLeft))
                {
                    strFlushAllDevices = string.Format(NavigatorDataContext.Translator.Translate(TranslatableStringIds.StrFlushAllDevicesFailure, "Sign out from all devices failed. You can only do this once every {0} days. {1} days remain until you can try again."), days, daysLeft);
                    MessageBox.Show(strFlushAllDevices, StrError, MessageBoxButton.OK, MessageBoxImage.Hand);
                    return;
                }
                // The list is rebuilt only after a successful flush.
                UpdateLicenseList();
            });
        }

        public ICommand ApplyMWFLicensesInterval
        {
            get => new MVVMCommand(parameter =>
            {
                // Set on the calling thread before the task starts, and each exit path inside the
                // task clears it again.
                mwfFilterProperties.IsSearchingForMWFLicenses = true;
                // Validation, the registry write and the service call run on a thread-pool thread,
                // so the command returns at once.
                Task.Run(() =>
                {
                    // Both bounds must be non-empty; their content is not checked further here.
                    if (string.IsNullOrEmpty(mwfFilterProperties.MinYearMWFLicenses) || string.IsNullOrEmpty(mwfFilterProperties.MaxYearMWFLicenses))
                    {
                        mwfFilterProperties.SearchLicenseInfo = mwfFilterProperties.StrFetchErrorAdditionalMWFLicenses;
                        mwfFilterProperties.IsSearchingForMWFLicenses = false;
                        return;
                    }

                    try
                    {
                        RegistryKey currUserKey = Registry.CurrentUser;
                        // Opens the key writable under the current user, creating it if it does
                        // not exist; any registry exception below ends in the same error text.
                        RegistryKey softSubKey = currUserKey.OpenSubKey("Software\\Welvidex\\License Manager", true) ?? currUserKey.CreateSubKey("Software\\Welvidex\\License Manager");
                        if (softSubKey == null)
                        {
                            mwfFilterProperties.SearchLicenseInfo = mwfFilterProperties.StrFetchErrorAdditionalMWFLicenses;
                            mwfFilterProperties.IsSearchingForMWFLicenses = false;
                            return;
                        }
                        // The year bounds are stored as strings, exactly as entered.
                        softSubKey.SetValue("minYearMWFLicense", mwfFilterProperties.MinYearMWFLicenses);
                        softSubKey.SetValue("maxYearMWFLicense", mwfFilterProperties.MaxYearMWFLicenses);
                    }
                    catch (Exception)
                    {
                        mwfFilterProperties.SearchLicenseInfo = mwfFilterProperties.StrFetchErrorAdditionalMWFLicenses;
                        mwfFilterProperties.IsSearchingForMWFLicenses = false;
                        return;
                    }

                    // A missing QLM service counts as no additional licenses found, yet the list
                    // is still rebuilt below.
                    QlmLicenseUtilityManagerCs qlmService = NavigatorDataContext.GetService<QlmLicenseUtilityManagerCs>();
                    bool ret = false;
                    if (qlmService != null)
                    {
                        ret = qlmService.ApplyMWFInterval();
                    }

                    UpdateLicenseList();                   

                    if (ret)
                    {
                        mwfFilterProperties.SearchLicenseInfo = mwfFilterProperties.StrAdditionalMWFLicensesFound;
                    }
                    else
                    {
                        mwfFilterProperties.SearchLicenseInfo = mwfFilterProperties.StrNoAdditionalMWFLicensesFound;
                    }
                    mwfFilterProperties.IsSearchingForMWFLicenses = false;
                });
            });
        }

        /// <summary>
        /// Queried once and then cached; with no CryptlexService the expression null != true holds,
        /// so the page reports online. The field is set just above, so the default of
        /// GetValueOrDefault is never used.
        /// </summary>
        public bool IsOnline
        {
            get
            {
                if (isOnline == null)
                {
                    isOnline = CryptlexService?.IsOffline() != true;
                }
                return isOnline.GetValueOrDefault(true);
            }
        }
        public string StrConnectionStatus
        {
            get
            {
                if (IsOnline)
                {
                    return NavigatorDataContext.Translator.Translate(TranslatableStringIds.StrOnline, "Online");
                }
                // When offline, the named-user grace period in seconds decides the text; zero, a
                // negative value or no service gives plain Offline.
                long secondsLeft = CryptlexService?.GetNamedUserGraceSeconds() ?? 0;
                if (secondsLeft <= 0)
                {
                    return NavigatorDataContext.Translator.Translate(TranslatableStringIds.StrOffline, "Offline");
                }
                // TimeSpan.Days truncates: 259200 seconds shows 3 days, while 86399 seconds shows
                // 0 days yet still counts as offline access.
                TimeSpan timeLeft = TimeSpan.FromSeconds(secondsLeft);
                return string.Format(NavigatorDataContext.Translator.Translate(TranslatableStringIds.StrOfflineAccessEnabled, "Offline Access: You have {0} days remaining."), timeLeft.Days);
            }
        }

        /// <summary>
        /// Reads the same cached IsOnline, so it changes only when RefreshConnectionStatus clears
        /// that cache and raises its notification.
        /// </summary>
        public Brush ConnectionStatusColor
        {
            get => IsOnline ? Brushes.Green : Brushes.Red;
        }

        public string StrClickToRefresh
        {
            get => NavigatorDataContext.Translator.Translate(TranslatableStringIds.StrClickToRefreshConnectionStatus, "Click here to refresh connection status.");
        }

        public string StrSignOutOfAllDevices
        {
            get => NavigatorDataContext.Translator.Translate(TranslatableStringIds.StrSignOutOfAllDevices, "Sign out of all devices");
        }

        public string StrSignOutOfAllDevicesToolip
        {
            // The interval wording is used only when GetFlushDevicesInterval returns true; a false
            // result or no service falls back to the plain button label.
            get
            {
                int days = 90;
                if (CryptlexService?.GetFlushDevicesInterval(ref days) == true)
                {
                    return string.Format(NavigatorDataContext.Translator.Translate(TranslatableStringIds.StrSignOutOfAllDevicesToolip, "Click here to sign out from all devices. You can do this only once every {0} days."), days);
                }
                return StrSignOutOfAllDevices;
            }
        }

        public string StrLicensesTitle
        {
            get
            {
                // Named-user and cloud-floating lists use the Available Licenses title and every
                // other type uses Active Licenses; the ListType setter raises a change for this
                // property so the header updates.
                return ListType switch
                {
                    LicenseListType.NamedUser or LicenseListType.CloudFloating => NavigatorDataContext.Translator.Translate(TranslatableStringIds.StrAvailableLicenses, "Available Licenses"),
                    _ => NavigatorDataContext.Translator.Translate(TranslatableStringIds.StrActiveLicenses, "Active Licenses"),
                };
            }
        }
        public string StrActivateOnline { get => NavigatorDataContext.Translator.Translate(TranslatableStringIds.StrOnlineActivation, "Online Activation"); }

        public string StrProductName { get => NavigatorDataContext.Translator.Translate(TranslatableStringIds.StrProductName, "Product Name"); }
        public string StrSerialNumber { get => NavigatorDataContext.Translator.Translate(TranslatableStringIds.StrSerialNumber, "Serial Number"); }
        public string StrActivationKey { get => NavigatorDataContext.Translator.Translate(TranslatableStringIds.StrActivationCode, "Activation Code"); }
        public string StrType { get => NavigatorDataContext.Translator.Translate(TranslatableStringIds.StrType, "Type"); }
        public string StrDaysLeft { get => NavigatorDataContext.Translator.Translate(TranslatableStringIds.StrDaysLeft, "Days Left"); }
        public string StrExpirationDate { get => NavigatorDataContext.Translator.Translate(TranslatableStringIds.StrExpirationDate, "Expiration Date"); }
        public string StrActivateOffline { get => NavigatorDataContext.Translator.Translate(TranslatableStringIds.StrOfflineActivation, "Offline Activation"); }
        public string StrOfflineDeactivation { get => NavigatorDataContext.Translator.Translate(TranslatableStringIds.StrOfflineDeactivation, "Offline Deactivation"); }
        public string StrReturn { get => NavigatorDataContext.Translator.Translate(TranslatableStringIds.StrReturn, "Return"); }
        public string StrRelease { get => NavigatorDataContext.Translator.Translate(TranslatableStringIds.StrRelease, "Release"); }
        public string StrOnlineDeactivation { get => NavigatorDataContext.Translator.Translate(TranslatableStringIds.StrOnlineDeactivation, "Online Deactivation"); }
        public string StrLicenseDeactivationConfirmation { get => NavigatorDataContext.Translator.Translate(TranslatableStringIds.StrLicenseDeactivationConfirmation, "Are you sure you want this license deactivated?"); }
        public string StrLicenseReleaseConfirmation { get => NavigatorDataContext.Translator.Translate(TranslatableStringIds.StrLicenseReleaseConfirmation, "Are you sure you want to release this license?"); }
        public string StrActivationFailed { get => NavigatorDataContext.Translator.Translate(TranslatableStringIds.StrActivationFailed, "Activation failed!"); }
        public string StrDeactivationFailed { get => NavigatorDataContext.Translator.Translate(TranslatableStringIds.StrDeactivationFailed, "Deactivation failed!"); }
        public string StrActivationFailedFollowingError { get => NavigatorDataContext.Translator.Translate(TranslatableStringIds.StrActivationFailedFollowingError, "Activation failed with the following error:"); }
        public string StrDeactivationFailedFollowingError { get => NavigatorDataContext.Translator.Translate(TranslatableStringIds.StrDeactivationFailedFollowingError, "Deactivation failed with the following error:"); }
        public string StrWarning { get => NavigatorDataContext.Translator.Translate(TranslatableStringIds.StrWarning, "Warning"); }
        public string StrError { get => NavigatorDataContext.Translator.Translate(TranslatableStringIds.StrError, "Error"); }
        public string StrActive { get => NavigatorDataContext.Translator.Translate(TranslatableStringIds.StrActive, "Active"); }
        public string StrStandardLicenses { get => NavigatorDataContext.Translator.Translate(TranslatableStringIds.StrStandardLicenses, "Standard Licenses"); }
        public string StrNamedUserLicenses { get => NavigatorDataContext.Translator.Translate(TranslatableStringIds.StrNamedUserLicenses, "Named User Licenses"); }
        public string StrCloudFloatingLicenses { get => NavigatorDataContext.Translator.Translate(TranslatableStringIds.StrCloudFloatingLicenses, "Cloud Floating Licenses"); }

        public override string StrBack => "<<< " + base.StrBack;
        /// <summary>
        /// The first list is built from the default list type before the handler is attached and
        /// before mwfFilterProperties exists, so nothing on that path may touch the filter
        /// properties.
        /// </summary>
        public LicenseManagerPageDataContext(NavigatorDataContext navigatorDataContext, UserControl parentControl) : base(navigatorDataContext, parentControl)
        {
            UpdateLicenseList();
            PropertyChanged += OnAnyPropertyChanged;
            mwfFilterProperties = new MWFFilterProperties(this);
        }

        private void OnAnyPropertyChanged(object sender, PropertyChangedEventArgs e)
        {
            // Only ListType changes are acted on, and this runs after the setter has already
            // rebuilt the list.
            if (e.PropertyName == nameof(ListType))
            {
                RefreshContentTemplateSelector();
            }
        }

        private void RefreshContentTemplateSelector()
        {
            foreach (var contentControl in GetContentControls())
            {
                // force DataTemplateSelector refresh in LicenseManagerPageControl.xaml
                var selector = contentControl.ContentTemplateSelector;
                // Setting null first is needed because assigning the same selector instance is not
                // a property change, so the selector would not run again.
                contentControl.ContentTemplateSelector = null;
                contentControl.ContentTemplateSelector = selector;
            }
        }

        /// <summary>
        /// Yields nothing when the page is hosted by another control type, which makes the template
        /// refresh do nothing.
        /// </summary>
        private IEnumerable<ContentControl> GetContentControls()
        {
            if (ParentControl is LicenseManagerPageControl licenseManagerPageControl)
            {
                yield return licenseManagerPageControl.headerContentControl;
                yield return licenseManagerPageControl.listViewContentControl;
            }
        }

        /// <summary>
        /// Always builds a new collection and replaces LicenseList, so bindings get a single
        /// change; SelectedLicense is not cleared and may still refer to a row from the old list.
        /// </summary>
        private void UpdateLicenseList()
        {
            List<LicenseListItem> licenseListItems = new List<LicenseListItem>();
            switch (listType)
            {
                case LicenseListType.NamedUser:
                    // Named-user licenses come only from CryptlexService; a missing service or a
                    // null result gives an empty list.
                    List<NamedUserLicenseDataCs> namedUserLicenses = CryptlexService?.GetNamedUserLicenses();
                    if (namedUserLicenses != null)
                    {
                        licenseListItems.AddRange(namedUserLicenses.Select(GenerateLicenseListItem));
                    }
                    break;
                case LicenseListType.CloudFloating:
                    // Cloud-floating licenses are gathered from each registered license service in
                    // turn, skipping null or empty results.
                    foreach (LicenseUtilityManagerCs licenseUtilityManagerCs in NavigatorDataContext.GetServices<LicenseUtilityManagerCs>())
                    {
                        List<LicenseDataCs> cloudFloatingLicenses = licenseUtilityManagerCs.GetCloudFloatingLicenses();
                        if (cloudFloatingLicenses != null && cloudFloatingLicenses.Count > 0)
                        {
                            licenseListItems.AddRange(cloudFloatingLicenses.Select(GenerateLicenseListItem));
                        }
                    }
                    break;
                case LicenseListType.Standard:
                default:
                    // Standard and any other type: the active licenses of each registered service
                    // are appended in service order.
                    foreach (LicenseUtilityManagerCs licenseUtilityManagerCs in NavigatorDataContext.GetServices<LicenseUtilityManagerCs>())
                    {
                        licenseListItems.AddRange(licenseUtilityManagerCs.GetAllActiveLicenses().Select(GenerateLicenseListItem));
                    }
                    break;
            }
            LicenseList = new ObservableCollection<LicenseListItem>(licenseListItems);
        }

        /// <summary>
        /// The order of checks decides the row class: named-user first, then any cloud-floating
        /// record or NalpeironLicenseDataCs record flagged cloudFloating, then QLM, and everything
        /// else becomes a plain row; the row class in turn decides which template and commands
        /// apply.
        /// </summary>
        private LicenseListItem GenerateLicenseListItem(LicenseDataCs license)
        {
            if (license is NamedUserLicenseDataCs namedUserLicense)
            {
                return new NamedUserLicenseListItem(NavigatorDataContext.Translator, namedUserLicense, this);
            }
            if (license is CloudFloatingLicenseDataCs || ((license as NalpeironLicenseDataCs) is NalpeironLicenseDataCs nalpeironLicense && nalpeironLicense.cloudFloating))
            {
                return new CloudFloatingLicenseListItem(NavigatorDataContext.Translator, license);
            }
            if (license is QlmLicenseDataCs qlmLicense)
            {
                return new QlmLicenseListItem(NavigatorDataContext.Translator, qlmLicense);
            }
            return new LicenseListItem(NavigatorDataContext.Translator, license);
        }

        /// <summary>
        /// Called from NamedUserLicenseListItem.Active, whose stored state follows this return
        /// value; an empty product id returns false without contacting the service or showing a
        /// message.
        /// </summary>
        public bool ActivateNamedUserLicense(NamedUserLicenseListItem namedUserLicenseItem)
        {
            if (!string.IsNullOrEmpty(namedUserLicenseItem?.ProductId))
            {
                string message = string.Empty;
                // A missing service makes the comparison false, which leads to the generic
                // activation failure text.
                bool success = CryptlexService?.ActivateNamedUserLicense(namedUserLicenseItem.ProductId, ref message) == true;
                if (success)
                {
                    UpdateLicenseList();
                }
                else
                {
                    ShowActivationFailureMessage(message);
                }
                return success;
            }
            return false;
        }

        public bool DeactivateNamedUserLicense(NamedUserLicenseListItem namedUserLicenseItem)
        {
            // Same rules as activation: an empty id returns false silently, success rebuilds the
            // list and failure shows the deactivation message.
            if (!string.IsNullOrEmpty(namedUserLicenseItem?.ProductId))
            {
                string message = string.Empty;
                bool success = CryptlexService?.DeactivateNamedUserLicense(namedUserLicenseItem.ProductId, ref message) == true;
                if (success)
                {
                    UpdateLicenseList();
                }
                else
                {
                    ShowDeactivationFailureMessage(message);
                }
                return success;
            }
            return false;
        }

        private void ShowActivationFailureMessage(string errorMessage)
        {
            // A non-blank service message is shown after the lead-in text and a line break;
            // otherwise only the short failure text appears.
            MessageBox.Show(!string.IsNullOrWhiteSpace(errorMessage) ? StrActivationFailedFollowingError + Environment.NewLine + errorMessage : StrActivationFailed, StrError, MessageBoxButton.OK, MessageBoxImage.Hand);
        }

        private void ShowDeactivationFailureMessage(string errorMessage)
        {
            MessageBox.Show(!string.IsNullOrWhiteSpace(errorMessage) ? StrDeactivationFailedFollowingError + Environment.NewLine + errorMessage : StrDeactivationFailed, StrError, MessageBoxButton.OK, MessageBoxImage.Hand);
        }

        /// <summary>
        /// Named-user lists refresh the connection state, which also rebuilds the list;
        /// cloud-floating lists only rebuild; the standard list ignores the call.
        /// </summary>
        public void Refresh()
        {
            switch (listType)
            {
                case LicenseListType.NamedUser:
                    RefreshConnectionStatus();
                    break;
                case LicenseListType.CloudFloating:
                    UpdateLicenseList();
                    break;
            }
        }

        /// <summary>
        /// Does nothing without CryptlexService. The service refreshes first so the rebuilt list
        /// and the recomputed connection state both see current data, and clearing isOnline makes
        /// IsOnline query again when the raised notifications cause bindings to reread it.
        /// </summary>
        private void RefreshConnectionStatus()
        {
            var cryptlexLicenseUtilityManager = CryptlexService;
            if (cryptlexLicenseUtilityManager != null)
            {
                cryptlexLicenseUtilityManager.Refresh();
                UpdateLicenseList();
                isOnline = null;
                FirePropertiesChanged(nameof(IsOnline), nameof(StrConnectionStatus), nameof(ConnectionStatusColor));
            }
        }
    }
}
