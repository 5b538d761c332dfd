/*
 * A user control that holds the start page's command buttons in ButtonsContainer and exposes
 * translated labels and per-language links for binding through Grd. New and Open are added at
 * construction, and further buttons are added or removed by their command value.
 */
using System;
using System.Diagnostics;
using System.Windows;
using System.Windows.Navigation;

namespace PrivoLor
{
	/// <summary>
	/// Interaction logic for SampleButtons.xaml
	/// </summary>
	public partial class SampleButtons : GUserControl
	{
		public event EventHandler HelpButtonEvent;

		public String FacebookLink
		{
			get
			{
				return SocialMediaLinks.GetFacebookLink();
			}
		}

		public String TwitterLink
		{
			get
			{
				return SocialMediaLinks.GetTwitterLink();
			}
		}

		public String LinkedinLink
		{
			get
			{
				return SocialMediaLinks.GetLinkedinLink();
			}
		}

		public String BlogLink
		{
			get
			{
				return SocialMediaLinks.GetBlogLink();
			}
		}

		public SampleButtons()
		{
			InitializeComponent();
			InitializeDefaultButtons();

			Grd.DataContext = this;
		}


		private void InitializeDefaultButtons()
		{
			AddButton(eCommandsEX.kNew, Translator.GetTranslation("New"), "pack://application:,,,/PrivoLor.v2;component/Images/NewFile.png");
			AddButton(eCommandsEX.kOpen, Translator.GetTranslation("Open"), "pack://application:,,,/PrivoLor.v2;component/Images/Browse.png");
		}

		/// <summary>
		/// Returns null for an index past the end instead of throwing.
		/// </summary>
		public ImageButton getButton(Int32 index)
		{
			if (ButtonsContainer.Children.Count > index)
				return ButtonsContainer.Children[index] as ImageButton;
			else return null;
		}

		/// <summary>
		/// Casts every child to ImageButton and returns the first one with a matching command, or
		/// null when none matches.
		/// </summary>
		public ImageButton getButton(eCommandsEX command)
		{
			foreach (ImageButton b in ButtonsContainer.Children)
				if (b.Command == command)
					return b;

			return null;
		}

		/// <summary>
		/// Appends with no duplicate check; if two buttons share a command, getButton and
		/// RemoveButton reach only the first.
		/// </summary>
		public ImageButton AddButton(eCommandsEX command, String content, String imageSource)
		{
			ImageButton btnNewButton = new ImageButton(command, content, imageSource);
			ButtonsContainer.Children.Add(btnNewButton);
			return btnNewButton;
		}

		public void RemoveButton(eCommandsEX command)
		{
			ImageButton btnButton = getButton(command);

			if(btnButton != null && ButtonsContainer.Children.Contains(btnButton))
				ButtonsContainer.Children.Remove(btnButton);
		}

		private void Hyperlink_RequestNavigate(object sender, RequestNavigateEventArgs e)
		{
			// Opens the address through the shell and marks the event handled.
			Process.Start(new ProcessStartInfo(e.Uri.AbsoluteUri));
			e.Handled = true;
		}

		private void LicenseManagerButton_Click(object sender, RoutedEventArgs e)
		{
			StartPage.ShowLicenceUtility();
		}

		/// <summary>
		/// These labels are translated on each read, so a language change shows once
		/// StartPage.LanguageID raises a change notice for them.
		/// </summary>
		public String LicenseManagerStr { get { return Translator.GetTranslation("License Manager"); } }

		public String HelpStr { get { return Translator.GetTranslation("Help"); } }

		public String WelvidexBlogStr { get { return Translator.GetTranslation("Welvidex blog"); } }

		public String WelvidexLinkedinPageStr { get { return Translator.GetTranslation("Welvidex Linkedin page"); } }

		public String WelvidexFacebookPageStr { get { return Translator.GetTranslation("Welvidex Facebook page"); } }

		public String WelvidexTwitterPageStr { get { return Translator.GetTranslation("Welvidex Twitter page"); } }

		private void HelpButton_Click(object sender, RoutedEventArgs e)
		{
			// Raised only when there is a subscriber; the click arguments are passed through
			// unchanged.
			if (HelpButtonEvent != null)
				HelpButtonEvent(this, e);
		}
	}
}
