/*
 * Code-behind for the six-box verification code entry. On load it clears the code and every
 * TextBox, then focuses the first box in CodePanel. While typing, non-digit input is blocked, a
 * one-character box moves focus forward, and Backspace in an empty box moves focus back. There are
 * two paste paths: the Paste command writes digits straight into the TextBoxes, while the Paste
 * button writes them into the TrialValidationData digit properties.
 */
using Welvidex.CentralLicense.Common.Enums;
using Welvidex.CentralLicense.Common.Helpers;
using System.Collections.Generic;
using System.Linq;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;

namespace resourcesGui.WelvidexLicenseWizard
{
    /// <summary>
    /// Interaction logic for TrialVerificationWindow.xaml
    /// </summary>
    public partial class TrialVerificationWindow : LicenseWizardBaseWindow
    {
        public TrialVerificationWindow(LicenseWizardData data) : base(data)
        {
            InitializeComponent();
        }

        public override LicenseWizardBaseWindow Clone()
        {
            return new TrialVerificationWindow(data);
        }

        /// <summary>
        /// Adds " - " and the translated form name only when that text is not blank; for example,
        /// base title "T" becomes "T - Security Code Verification" when the fallback text is used.
        /// A null data field leaves the title unchanged.
        /// </summary>
        public override string GetTitle()
        {
            string details = data?.TrialValidationData.StrTrialCodeVerificationForm;

            return base.GetTitle() + (!string.IsNullOrWhiteSpace(details) ? " - " + details : string.Empty);
        }

        /// <summary>
        /// Clearing TrialVerificationCode does not clear the six digit fields, so the TextBoxes are
        /// emptied separately. Focus goes to the first box only if CodePanel's first child is a
        /// Border wrapping a TextBox.
        /// </summary>
        private void OnWindowLoaded(object sender, RoutedEventArgs e)
        {
            LicenseWizardData dtx = DataContext as LicenseWizardData;
            if (dtx != null)
            {
                dtx.TrialValidationData.TrialVerificationCode = string.Empty;
            }
            List<TextBox> textBoxes = this.FindVisualChildren<TextBox>().ToList();
            foreach (TextBox tb in textBoxes)
            {
                tb.Text = string.Empty;
            }
            if (CodePanel.Children.Count > 0)
            {
                if (CodePanel.Children[0] is Border firstBorder && firstBorder.Child is TextBox firstTextBox)
                {
                    firstTextBox.Focus();
                }
            }
        }
        /// <summary>
        /// Accepts clipboard text only if, after trimming, it is six characters long and parses as
        /// an int. For example, "123456" is accepted and "12 345" is ignored.
        /// </summary>
        private void OnPaste(object sender, ExecutedRoutedEventArgs e)
        {
            if (e.Command == ApplicationCommands.Paste)
            {
                if (Clipboard.ContainsText())
                {
                    string input = Clipboard.GetText().Trim();
                    if (input.Length == 6 && int.TryParse(input, out _))
                    {
                        // Needs at least six TextBoxes in the visual tree; the first six found, in
                        // tree order, receive the characters in order.
                        List<TextBox> textBoxes = this.FindVisualChildren<TextBox>().ToList();
                        for (int i = 0; i < 6; i++)
                        {
                            textBoxes[i].Text = input[i].ToString();
                        }

                        // Leaves focus and the caret at the end of the last TextBox found.
                        textBoxes.Last().Focus();
                        textBoxes.Last().CaretIndex = textBoxes.Last().Text.Length;
                    }
                }
                // Marks every Paste command as handled, including rejected clipboard text, so the
                // default paste never inserts into the focused box.
                e.Handled = true;
            }
        }

        /// <summary>
        /// Uses the same six-character check but writes through the view-model digit setters, so
        /// the joined code is rebuilt after each digit.
        /// </summary>
        private void OnPaste_Click(object sender, RoutedEventArgs e)
        {
            if (Clipboard.ContainsText())
            {
                string input = Clipboard.GetText().Trim();

                if (input.Length == 6 && int.TryParse(input, out _))
                {
                    LicenseWizardData dtx = DataContext as LicenseWizardData;
                    if (dtx != null && dtx.TrialValidationData != null)
                    {
                        dtx.TrialValidationData.CodeDigit1 = input[0].ToString();
                        dtx.TrialValidationData.CodeDigit2 = input[1].ToString();
                        dtx.TrialValidationData.CodeDigit3 = input[2].ToString();
                        dtx.TrialValidationData.CodeDigit4 = input[3].ToString();
                        dtx.TrialValidationData.CodeDigit5 = input[4].ToString();
                        dtx.TrialValidationData.CodeDigit6 = input[5].ToString();
                    }
                }
            }
        }
        /// <summary>
        /// Checks only the first character of the composed text; char.IsDigit also accepts Unicode
        /// decimal digits outside 0-9.
        /// </summary>
        private void TextBox_PreviewTextInput(object sender, TextCompositionEventArgs e)
        {
            if (!char.IsDigit(e.Text[0]))
            {
                e.Handled = true;
            }
        }
        /// <summary>
        /// Acts only when Backspace is pressed in an already empty box whose Border sits in a
        /// StackPanel. It then focuses the TextBox in the previous Border and puts the caret at its
        /// end, without deleting anything there.
        /// </summary>
        private void TextBox_PreviewKeyDown(object sender, KeyEventArgs e)
        {
            TextBox tb = sender as TextBox;

            if (tb != null && e.Key == Key.Back && string.IsNullOrEmpty(tb.Text))
            {
                Border currentBorder = tb.Parent as Border;
                if (currentBorder != null)
                {
                    StackPanel panel = currentBorder.Parent as StackPanel;
                    if (panel != null)
                    {
                        int currentIndex = panel.Children.IndexOf(currentBorder);

                        if (currentIndex > 0 && panel.Children[currentIndex - 1] is Border previousBorder &&
                            previousBorder.Child is TextBox previousTextBox)
                        {
                            previousTextBox.Focus();
                            previousTextBox.CaretIndex = previousTextBox.Text.Length;
                        }
                    }
                }
            }
        }

        /// <summary>
        /// Only a length of exactly one moves focus forward; clearing a box to zero characters
        /// leaves focus where it is.
        /// </summary>
        private void TextBox_TextChanged(object sender, TextChangedEventArgs e)
        {
            if (sender is not TextBox tb)
                return;

            if (tb.Text.Length == 1)
            {
                MoveFocusToNext(tb);
            }
        }

        /// <summary>
        /// Uses the visual-tree order of every TextBox in the window. The last box keeps focus. If
        /// the box is not found, IndexOf returns -1 and focus goes to the first box.
        /// </summary>
        private void MoveFocusToNext(TextBox textBox)
        {
            var textBoxes = this.FindVisualChildren<TextBox>().ToList();
            int index = textBoxes.IndexOf(textBox);
            if (index < textBoxes.Count - 1)
            {
                textBoxes[index + 1].Focus();
            }
        }
    }
}
