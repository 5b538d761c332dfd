/*
 * Holds a list of TextButton items in Container and builds each one from an image path, a label, a
 * tag and a tooltip. When the control's element name is cgRecentlyOpenGroup, AddItem builds
 * recent-file entries with a last-modified date and an open-folder button, and tells the shared
 * CreatePage to swap its get-started box for the recent-files box; otherwise it builds plain
 * template buttons. Both kinds are inserted at the top of the list. The date text is localized
 * through StartPage.GetStringLanguage and Translator, and CreatePage calls
 * GetDateModifiedTextFromDateTime again when the language changes.
 */
using Welvidex.WelneRel;
using System;
using System.Diagnostics;
using System.Globalization;
using System.IO;
using System.Windows.Controls;
using System.Windows.Media.Imaging;
using System.Windows;

namespace PrivoLor
{
    public partial class CascadeGroup : UserControl
    {
        private bool useSmallImages = false;

        /// <summary>
        /// Counts every child of Container, whatever its type.
        /// </summary>
        public int Count
        {
            get
            {
                return Container.Children.Count;
            }
        }

        public string SubategoryKey { get; set; }

        public string SubategoryName { get; set; }

        /// <summary>
        /// Depends only on the element name, so the group named cgRecentlyOpenGroup switches
        /// AddItem to the recent-file layout.
        /// </summary>
        public bool IsRecentlyOpen
        {
            get
            {
                return Name == "cgRecentlyOpenGroup";
            }
        }

        public bool UseSmallImages
        {
            get
            {
                return this.useSmallImages;
            }
            set
            {
                this.useSmallImages = value;
                // Applies the new setting to the items already in the list.
                ModifyToUseSmallerImages();
            }
        }

        /// <summary>
        /// A null display name falls back to the key, so new CascadeGroup("a") has both
        /// SubategoryKey and SubategoryName equal to "a".
        /// </summary>
        public CascadeGroup(string subcategoryKey, string subcategoryName = null)
        {
            InitializeComponent();
            SubategoryKey = subcategoryKey;
            if (subcategoryName == null)
            {
                SubategoryName = subcategoryKey;
            }
            else
            {
                SubategoryName = subcategoryName;
            }
            // Makes the control its own binding source, so its markup can bind to properties such
            // as SubategoryName.
            DataContext = this;
        }

        /// <summary>
        /// Leaves SubategoryKey and SubategoryName null.
        /// </summary>
        public CascadeGroup()
        {
            InitializeComponent();
            DataContext = this;
        }

        public void AddItem(string ImagePath = null, string Text = null, object Tag = null, string tooltip = null)
        {
            // Recently Opened Button
            if (IsRecentlyOpen)
            {

                // getInstance creates the page if none exists. The page then shows the
                // recent-files box in place of the get-started box.
                CreatePage createPageInstance = CreatePage.getInstance();

                if (createPageInstance != null)
                {
                    createPageInstance.HideGetStartedGroupBox();
                }

                // The tag is expected to be the file path; a non-string tag gives null here.
                string fileName = Tag as string;

                TextButton itemStackPanel = new TextButton(this);
    
                if (ImagePath == null)
                {
                    ImagePath = "/PrivoLor;component/Images/defaultButton.png";
                }

                System.Windows.Controls.Image imageItem = new System.Windows.Controls.Image();
                // RelativeOrAbsolute accepts both the pack path used as the default and an
                // absolute file path.
                imageItem.Source = new BitmapImage(new Uri(ImagePath, UriKind.RelativeOrAbsolute));
                imageItem.Stretch = System.Windows.Media.Stretch.UniformToFill;
                itemStackPanel.Button.Content = imageItem;
                itemStackPanel.Button.Tag = Tag;
                itemStackPanel.LabelText.Text = Text;
              
                if (tooltip != null)
                {
                    imageItem.ToolTip = tooltip;
                    itemStackPanel.Label.ToolTip = tooltip;
                }

                // A null fileName makes File.GetLastWriteTime throw; the catch only traces it, so
                // the date text is left unset.
                try
                {
                    itemStackPanel.Date.Text = GetDateModifiedTextFromDateTime(File.GetLastWriteTime(fileName));
                }
                catch (Exception ex)
                {
                    Trace.WriteLine(ex.Message);
                }

                if (fileName != null)
                {
                    try
                    {
                        // If the path can't be parsed, the catch collapses the open-folder button
                        // instead of wiring it.
                        string directory = Path.GetDirectoryName(fileName);
                        itemStackPanel.OpenFileFolder.ToolTip = directory;
                        itemStackPanel.OpenFileFolder.Tag = directory;
                        itemStackPanel.OpenFileFolder.Click += OpenFileEvent;
                    }
                    catch (Exception ex)
                    {
                        Trace.WriteLine(ex.Message);
                        itemStackPanel.OpenFileFolder.Visibility = Visibility.Collapsed;
                    }
                }
                // Inserting at index 0 puts the newest item first: adding A and then B shows B
                // above A.
                Container.Children.Insert(0, itemStackPanel);
            }
            else // Normal Buttons
            {
                // Template items use ButtonItem instead of Button and Uniform instead of
                // UniformToFill, and get no date or folder button.
                TextButton itemStackPanel = new TextButton(this);
              
                if (ImagePath == null)
                {
                    ImagePath = "/PrivoLor;component/Images/defaultButton.png";
                }

                System.Windows.Controls.Image imageItem = new System.Windows.Controls.Image();
                imageItem.Stretch = System.Windows.Media.Stretch.Uniform;
                imageItem.Source = new BitmapImage(new Uri(ImagePath, UriKind.RelativeOrAbsolute));
                itemStackPanel.ButtonItem.Content = imageItem;
                itemStackPanel.ButtonItem.Tag = Tag;
                itemStackPanel.LabelText.Text = Text;

                if (tooltip != null)
                {
                    imageItem.ToolTip = tooltip;
                    itemStackPanel.Label.ToolTip = tooltip;
                }

                Container.Children.Insert(0, itemStackPanel);
            }

        }

        /// <summary>
        /// Formats with the "f" pattern (long date plus short time) in the UI language's culture.
        /// If the culture can't be built, it falls back to the current culture's long date only.
        /// </summary>
        private string GetDateStr(DateTime lastModified)
        {
            string dateStr = "";

            try
            {
                string languageISO = StartPage.GetStringLanguage();
                // "en-UK" is not a culture name .NET accepts, so it is mapped to "en-GB" before
                // the CultureInfo is built.
                if (languageISO.Equals("en-UK"))
                {
                    languageISO = "en-GB";
                }
                CultureInfo provider = new CultureInfo(languageISO);
                dateStr = lastModified.ToString("f", provider);
            }
            catch (Exception ex)
            {
                Trace.WriteLine(ex.Message);
                dateStr = lastModified.ToLongDateString();
            }

            return dateStr;
        }

        private void ModifyToUseSmallerImages()
        {
            // Every child of Container must be a TextButton, or the loop's cast throws.
            foreach (TextButton item in this.Container.Children)
            {
                item.UseSmallImages();
            }
        }

        public void Clear()
        {
            Container.Children.Clear();
        }

        /// <summary>
        /// The index must lie within 0 to Count-1. A child that isn't a TextButton gives null.
        /// </summary>
        public TextButton getItem(int index)
        {
            return Container.Children[index] as TextButton;
        }
        /// <summary>
        /// Returns the first child whose label equals text, or null. Because new items go to index
        /// 0, the newest of several same-labelled items is the one found.
        /// </summary>
        public TextButton getItem(string text)
        {
            foreach(TextButton item in Container.Children)
            {
                if (item.LabelText.Text.Equals(text))
                {
                    return item;
                }
            }
            return null;
        }

        public string GetDateModifiedTextFromDateTime(DateTime lastModified)
        {
            // Translates the "Date modified:" prefix and appends the localized date.
            return Translator.GetTranslation("Date modified:") + " " + GetDateStr(lastModified);
        }

        private void OpenFileEvent(object sender, EventArgs e)
        {

            // The Tag holds the directory set in AddItem.
            string path = (sender as System.Windows.Controls.Button).Tag as string;

            // A missing directory is ignored; an existing one is opened through the shell.
            if (Directory.Exists(path))
            {
                Process.Start(new ProcessStartInfo(path)
                {
                    UseShellExecute = true
                });
            }
        }
    }

}
