/*
 * Backs the connect-to-license-server page. The user types a server address and port and can tick
 * overwrite, and the connect command hands these to the floating-license manager service, shows a
 * success box and navigates back. Address and port are trimmed on every set, and each set
 * re-raises the connect command's can-execute state. The constructor creates that command, so it
 * exists before any binding writes them. The home page opens this page as the home page of its own
 * child navigator, so going back closes that child window.
 */
using Welvidex.Protection.Managed;
using resourcesGui;
using System;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Controls.Primitives;
using System.Windows.Input;

namespace LicenseUtility.GUI
{
	public class ConnectToLicenseServerPageDataContext : NavigatorPageDataContext
	{
		private string serverAddress;
		private string port;
		private bool overwrite;
		private MVVMCommand connectCommand;
		public override string Title => NavigatorDataContext.Translator.Translate(TranslatableStringIds.For_LicenseUtility__ConnectToLicenseServer__WindowTitle, "Connect to license server");
		public override bool IsFullBanner => true;

		public string ServerAddress
		{
			get
			{
				return serverAddress;
			}
			set
			{
				// Trim runs on the incoming value, so assigning null throws; surrounding blanks
				// are stripped, e.g. " host1 " is stored as "host1".
				serverAddress = value.Trim();
				FirePropertyChanged(nameof(ServerAddress));
				// Tells anything bound to the connect command that its can-execute state may have
				// changed after this edit.
				connectCommand.OnCanExecuteChanged();
			}
		}

		public string Port
		{
			get
			{
				return port;
			}
			set
			{
				port = value.Trim();
				FirePropertyChanged(nameof(Port));
				connectCommand.OnCanExecuteChanged();
			}
		}

		public bool Overwrite
		{
			get
			{
				return overwrite;
			}
			set
			{
				overwrite = value;
				FirePropertyChanged(nameof(Overwrite));
			}
		}

		public string StrServerAddress => NavigatorDataContext.Translator.Translate(TranslatableStringIds.For_License_Utility__ConnectToLicenceServer__ServerAddress, "Server Address");
		public string StrPort => NavigatorDataContext.Translator.Translate(TranslatableStringIds.For_License_Utility__ConnectToLicenceServer__Port, "Port");
		public string StrOverwrite => NavigatorDataContext.Translator.Translate(TranslatableStringIds.For_License_Utility__ConnectToLicenceServer__Overwrite, "Overwrite");
		public string StrConnectionDone => NavigatorDataContext.Translator.Translate(TranslatableStringIds.For_Licence_Utility_Connect_To_Licence_Server__Connection_Done, "Connected to license server!");
		public string StrConnectionFailed => NavigatorDataContext.Translator.Translate(TranslatableStringIds.For_Lincene_Uility_Connect_To_Lincence_Server__Connection_Failed, "Connection failed!");
		public string StrLicenseServerUpdatedSuccessfully => NavigatorDataContext.Translator.Translate(TranslatableStringIds.For_License_Utility__ConnectToLicenseServer__ServerUpdate, "License server has been updated successfully!");
		public string StrResult => NavigatorDataContext.Translator.Translate(TranslatableStringIds.For_Navigation_Result__Result, "Result");
		public string StrInvalidIp => NavigatorDataContext.Translator.Translate(TranslatableStringIds.For_License_Utility__ConnectToLicenceServer__InvalidIp, "Invalid IP address");
		public string StrInvalidPort => NavigatorDataContext.Translator.Translate(TranslatableStringIds.For_License_Utility__ConnectToLicenceServer__InvalidPort, "Invalid Port number");
		public string StrInvalidIpAndPort => NavigatorDataContext.Translator.Translate(TranslatableStringIds.For_License_Utility_Connect_To_Licence_Server__InvalidIp_Port, "Invalid IP address and Port number");
		public string StrIpWarningTitle => NavigatorDataContext.Translator.Translate(TranslatableStringIds.For_Navigation_Warning__Warning, "Warning");
		public ICommand ConnectCommand => connectCommand; 
		public ICommand CancelCommand
		{
			get
			{
				// A new command is built on each get; it only navigates back, which for this page
				// closes the child window.
				return new MVVMCommand(((parameter) =>
				{
					NavigatorDataContext.GoBack();
				}), null);
			}
		}

		public bool IsValidServer()
		{
			// Null, empty or blank addresses fail; any other text passes, without checking that it
			// is a host name or IP.
			return !string.IsNullOrWhiteSpace(ServerAddress);
		}

		public bool IsValidPort()
		{
			int port;
			// Port is already trimmed, and a null or non-numeric Port fails to parse. Examples:
			// "8080" gives true, while "70000" and "-1" give false.
			if (int.TryParse(Port, out port))
			{
				return port >= 0 && port <= 65535;
			}

			return false;
		}

		public ConnectToLicenseServerPageDataContext(NavigatorDataContext navigatorDataContext, UserControl parentControl) : base(navigatorDataContext, parentControl)
		{
			connectCommand = new MVVMCommand(((parameter) =>
			{
				// The manager is looked up among the navigator's shared services each time the
				// command runs.
				FlexLicenseUtilityManagerCs flexLicenseUtilityManager = NavigatorDataContext.GetService<FlexLicenseUtilityManagerCs>();
				// Passes the trimmed address and port strings as typed, unparsed, plus the
				// overwrite field's value.
				flexLicenseUtilityManager.RegisterFloatingServer(ServerAddress, Port, overwrite);
				MessageBox.Show(StrLicenseServerUpdatedSuccessfully, StrResult, MessageBoxButton.OK, MessageBoxImage.Information);
				// With this page alone on the child navigator's stack, GoBack pops it and closes
				// the child window.
				NavigatorDataContext.GoBack();
			}), null);
		}
	}
}
