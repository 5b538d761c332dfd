/*
 * Shows a group of TextButton items in its Container panel. Each new item is inserted at the
 * front, so the newest item is shown first. The group named cgRecentlyOpenGroup in XAML acts as
 * the recent-files list. Its items show a localized last-modified date and a button that opens the
 * file's folder. Adding a recent file also makes the shared CreatePage show the recent-files box
 * in place of Get Started. Other groups hold template items whose image and tag sit on a different
 * inner button.
 */
using System;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Media;
using System.Windows.Media.Imaging;
using System.Windows.Markup;
using System.IO;
using System.Diagnostics;

namespace PrivoLor
{
    /// <summary>
    /// Interaction logic for CascadeGroup.xaml
    /// </summary>
    public partial class CascadeGroup : UserControl
    {
        public int Count
        {
            get { return Container.Children.Count; }
        }
        /// <summary>
        /// Used to identify the different categories
        /// </summary>
        public string SubategoryKey { get; set; }

        public string SubategoryName { get; set; }
        /// <summary>
        /// True only for the control whose XAML name is cgRecentlyOpenGroup. Groups built through
        /// the key constructor have no name, so they take the template branch of AddItem.
        /// </summary>
        public bool IsRecentlyOpen
        {
            get
            {
                return this.Name == "cgRecentlyOpenGroup";
            }
        }
        /// <summary>
        /// Setting either value calls UseSmallImages on every TextButton already in Container.
        /// AddItem never reads the flag, so items added later keep their default size.
        /// </summary>
        public bool UseSmallImages
        {
            get
            {
                return useSmallImages;
            }
            set
            {
                useSmallImages = value;
                ModifyToUseSmallerImages();
            }
        }


        private bool useSmallImages = false;

        /// <summary>
        /// When no display name is given, the key is also used as the name: key "Walls" gives
        /// SubategoryName "Walls".
        /// </summary>
        public CascadeGroup(string subcategoryKey, string subcategoryName = null)
        {
            InitializeComponent();

            SubategoryKey = subcategoryKey;
            if(subcategoryName == null)
            {
                SubategoryName = subcategoryKey;
            }
            else
            {
                SubategoryName = subcategoryName;
            }

            DataContext = this;
        }
        public CascadeGroup()
        {
            InitializeComponent();
            DataContext = this;
        }
        /// <summary>
        /// A null ImagePath falls back to the packaged default button image. Recent-file items put
        /// the image and Tag on Button, while template items use ButtonItem.
        /// UpdateRecentFilesGroupUponTranslationChange and
        /// UpdateTemplatesGroupUponTranslationChange each read the matching one.
        /// </summary>
        public void AddItem(string ImagePath = null, string Text = null, Object Tag = null, string tooltip=null)
        {
            if (IsRecentlyOpen)
            {
                var dashboardPage=CreatePage.getInstance();
                if (dashboardPage != null) { 
                    dashboardPage.HideGetStartedGroupBox();
                }
                string str = Tag as string;
                var tb = new TextButton(this);
                if (ImagePath == null)
                {
                    ImagePath = @"/PrivoLor.v2;component/Images/defaultButton.png";
                }
                var kk = new Image();
                
                kk.Source = new BitmapImage(new Uri(@ImagePath, UriKind.RelativeOrAbsolute));
                kk.Stretch = System.Windows.Media.Stretch.UniformToFill;
                tb.Button.Content = kk;
                tb.Button.Tag = Tag;
                tb.LabelText.Text = Text;
                if (tooltip != null)
                {
                    kk.ToolTip = tooltip;
                    tb.Label.ToolTip = tooltip;
                }

                // Only a string Tag is treated as a file path. For C:\Work\plan.txt, the date line
                // comes from the file's last write time, and the folder button gets C:\Work as
                // both tooltip and Tag for OpenFileEvent.
                if (str != null)
                {
                    tb.Date.Text = GetDateModifiedTextFromDateTime(File.GetLastWriteTime(str));

                    string str_file_pathway = System.IO.Path.GetDirectoryName(str);
                    tb.OpenFileFolder.ToolTip = str_file_pathway;
                    tb.OpenFileFolder.Tag = str_file_pathway;
                    tb.OpenFileFolder.Click += new RoutedEventHandler(OpenFileEvent);
                }

                // Inserting at index 0 puts the item first, so getItem(string) finds it before any
                // older item with the same label.
                Container.Children.Insert(0,tb);
            }
            else
            {
                TextButton bt = new TextButton(this);
                if (ImagePath == null)
                {
                    ImagePath = @"/PrivoLor.v2;component/Images/defaultButton.png";
                }
                var img = new Image();
                img.Stretch = System.Windows.Media.Stretch.Uniform;
                img.Source = new BitmapImage(new Uri(@ImagePath, UriKind.RelativeOrAbsolute));
                bt.ButtonItem.Content = img;
                bt.ButtonItem.Tag = Tag;
                bt.LabelText.Text = Text;
                if (tooltip != null)
                {
                    img.ToolTip = tooltip;
                    bt.Label.ToolTip = tooltip;
                }
                Container.Children.Insert(0, bt);


            }
        }

        /// <summary>
        /// Formats the date with the "f" pattern (long date, short time) in the StartPage language.
        /// en-UK is mapped to en-GB, the UK culture name that CultureInfo accepts. Any failure
        /// falls back to the long date in the current culture, with no time.
        /// </summary>
        private string GetDateStr(DateTime lastModified)
        {
            var dateModifiedStr = "";
            try
            {
                var cultureStr = StartPage.GetStringLanguage();
                if (cultureStr.Equals("en-UK"))
                {
                    cultureStr = "en-GB";
                }
                var timeCulture = new System.Globalization.CultureInfo(cultureStr);
                dateModifiedStr = lastModified.ToString("f", timeCulture);
            }
            catch (Exception e) 
            { 
                dateModifiedStr = lastModified.ToLongDateString();
            }
            return dateModifiedStr;
        }

        private void ModifyToUseSmallerImages()
        {
                foreach (TextButton button in Container.Children)
                {
                    button.UseSmallImages();
                }
        }

        public void Clear()
        {
            Container.Children.Clear();
        }

        public TextButton getItem(int index)
        {
            return Container.Children[index] as TextButton;
        }

        /// <summary>
        /// Searches the items by label text and returns the first match, which is the most recently
        /// added one, or null if nothing matches.
        /// </summary>
        public TextButton getItem(string text)
        {
            foreach(TextButton textButton in Container.Children)
            {
                if (textButton.LabelText.Text.Equals(text))
                {
                    return textButton;
                }
            }
            return null;
        }

        public string GetDateModifiedTextFromDateTime(DateTime lastModified) {
            return Translator.GetTranslation("Date modified:") + " " + GetDateStr(lastModified);
        }

        private void OpenFileEvent(object sender, EventArgs e)
        {
            // Tag holds the directory set in AddItem; nothing is started when that folder no
            // longer exists.
            string strLocation = (sender as Button).Tag as string;

            if (Directory.Exists(strLocation))
            {
                Process.Start(strLocation);
            }
        }
    }
}
