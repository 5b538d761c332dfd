/*
 * Builds the start screen's create page as a single shared instance. It holds the recent-files
 * group and a grid of CascadeGroup subcategories, one of which is shown at a time through the
 * templates combo box. addSubcategory registers a combo entry and a group under the same key, and
 * Template_SelectionChanged uses that key to pick the visible group. When the language changes,
 * the Update methods rewrite the button labels and dates and raise PropertyChanged so bindings
 * re-read the translated strings.
 */
using Welvidex.WelneRel;
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Runtime.CompilerServices;
using System.Windows;
using System.Windows.Controls;

namespace PrivoLor
{
    public partial class CreatePage : Frame, IDisposable, INotifyPropertyChanged
    {
        /// <summary>
        /// Lazily created by getInstance and cleared by Dispose.
        /// </summary>
        private static CreatePage m_Instance;
        /// <summary>
        /// Raised by the Get Started button; StartPageWindow subscribes to it and issues the New
        /// command.
        /// </summary>
        public event EventHandler GetStartedEvent;
        public CascadeGroup RecentlyOpenCascadeGroup
        {
            get { return cgRecentlyOpenGroup; }
            set { cgRecentlyOpenGroup = value; }
        }

        public Grid Subcategory
        {
            get { return stkSubcategory; }
            set { stkSubcategory = value; }
        }

        public TextBlock TxtRecentFiles
        {
            get { return txtRecentFiles; }
            set { txtRecentFiles = value; }
        }

        public TextBlock TxtTemplates
        {
            get { return txtTemplates; }
            set { txtTemplates = value; }
        }

        public ComboBox TemplatesComboBox
        {
            get { return templatesComboBox; }
            set { templatesComboBox = value; }
        }

        /// <summary>
        /// Creates the page on first use; after Dispose clears the reference, the next call builds
        /// a fresh page.
        /// </summary>
        public static CreatePage getInstance()
        {
            if (m_Instance == null)
            {
                m_Instance = new CreatePage();
            }
            return m_Instance;
        }

        private CreatePage()
        {
            InitializeComponent();
            DataContext = this;
            Grd.DataContext = this;
            // The recent-files group binds to this page rather than to itself.
            cgRecentlyOpenGroup.DataContext = this;

            // The page starts with only the get-started box; the combo box appears once there is a
            // second subcategory, and the recent-files box appears once a recent item is added.
            templatesComboBox.Visibility = Visibility.Collapsed;
            getStartedGroupBox.Visibility = Visibility.Visible;
            recentFilesGroupBox.Visibility = Visibility.Collapsed;

        }
        public void Dispose()
        {
            m_Instance = null;
        }

        public CascadeGroup getSubCategory(int index)
        {
            // Indices at or past the end give null instead of throwing.
            if (index < Subcategory.Children.Count)
            {
                return Subcategory.Children[index] as CascadeGroup;
            }
            return null;
        }

        public CascadeGroup getSubCategory(string subcategoryKey)
        {
            // Returns the first group with the key, or null. Each child must be a CascadeGroup
            // with a non-null key.
            foreach (CascadeGroup group in Subcategory.Children)
            {
                if ((group as CascadeGroup).SubategoryKey.Equals(subcategoryKey))
                {
                    return group;
                }
            }
            return null;
        }

        /// <summary>
        /// The combo item's Tag and the group's SubategoryKey share the same key, which links the
        /// selection to the group.
        /// </summary>
        public void addSubcategory(string subcategoryKey, string subcategoryName = null) 
        {
            ComboBoxItem item = new ComboBoxItem();
            item.Content = (subcategoryName != null)? subcategoryName: subcategoryKey;
            item.Tag = subcategoryKey;
            TemplatesComboBox.Items.Add(item);

            CascadeGroup group = new CascadeGroup(subcategoryKey, subcategoryName);
            Subcategory.Children.Add(group);
            // The first subcategory added is selected and shown, and later ones start collapsed.
            // Example: adding "A" and then "B" shows A, and the combo box becomes visible once B
            // makes the count 2.
            if(TemplatesComboBox.SelectedItem == null)
            {
                TemplatesComboBox.SelectedItem = item;
                group.Visibility = Visibility.Visible;
            }
            else
            {
                group.Visibility = Visibility.Collapsed;
            }

            if(TemplatesComboBox.Items.Count > 1)
            {
                templatesComboBox.Visibility = Visibility.Visible;
            }
        }

        public void HideGetStartedGroupBox()
        {
            getStartedGroupBox.Visibility = Visibility.Collapsed;

            recentFilesGroupBox.Visibility = Visibility.Visible;
        }

        public void SetTemplatesTitle( string title )
        {
            TxtTemplates.Text = title;
        }

        /// <summary>
        /// Does nothing if no group has the key.
        /// </summary>
        public void UpdateTemplatesGroupUponTranslationChange( List<CascadeGroupItem> cascadeGroupItems, string subcategoryKey )
        {
            CascadeGroup currentTemplateGroup = getSubCategory(subcategoryKey);

            if( currentTemplateGroup == null )
            {
                return;
            }

            foreach (TextButton textButton in currentTemplateGroup.Container.Children.OfType<TextButton>() )
            {
                
                // Tags are compared as object references, so the list must carry the same Tag
                // objects given to AddItem. Buttons with a null Tag all match the first entry
                // whose Tag is null.
                var matchingCascadeGroupItem = cascadeGroupItems.FirstOrDefault(x => x.Tag == textButton.ButtonItem.Tag);

                if (matchingCascadeGroupItem != null)
                {
                    textButton.LabelText.Text = matchingCascadeGroupItem.Text;
                }

            }
        }

        public void UpdateRecentFilesGroupUponTranslationChange()
        {
            if( RecentlyOpenCascadeGroup == null )
            {
                return;
            }

            // Rewrites each recent item's date in the new language and notifies the button's
            // folder-button string.
            foreach (TextButton textButton in RecentlyOpenCascadeGroup.Container.Children.OfType<TextButton>())
            {
                string fileName = textButton.Button.Tag as string;
                if(fileName != null)
                { 
                    try
                    {
                        textButton.Date.Text = RecentlyOpenCascadeGroup.GetDateModifiedTextFromDateTime(File.GetLastWriteTime(fileName));
                    }
                    catch (Exception ex)
                    {
                        Trace.WriteLine(ex.Message);
                    }
                }
                textButton.NotifyPropertyChanged("OpenFileFolderStr");
            }

            // Notify property changes for the strings defined on the top
            NotifyPropertyChanged("GetStartedStr");
            NotifyPropertyChanged("StartStr");
            NotifyPropertyChanged("RecentFilesStr");
            NotifyPropertyChanged("TemplatesStr");
        }

        public void Template_SelectionChanged(object sender, EventArgs e)
        {
            // The sender must be a ComboBox; an empty selection or an item without a string tag
            // leaves the groups as they are.
            ComboBoxItem selectedComboBoxItem = (sender as ComboBox).SelectedItem as ComboBoxItem;
            if (selectedComboBoxItem == null)
            {
                return;
            }

            string subcategoryKey = selectedComboBoxItem.Tag as string;
            if (subcategoryKey == null)
            {
                return;
            }

            // Shows only the group whose key matches the selected item and collapses every other
            // group.
            foreach (CascadeGroup group in Subcategory.Children)
            {
                if ((group as CascadeGroup).SubategoryKey.Equals(subcategoryKey))
                {
                    ((group as CascadeGroup)).Visibility = Visibility.Visible;
                }
                else
                {
                    ((group as CascadeGroup)).Visibility = Visibility.Collapsed;
                }
            }
        }
        
        private void GetStarted_Click( object sender, RoutedEventArgs e )
        {
            if( GetStartedEvent != null )
            {
                GetStartedEvent( this, e );
            }
        }

        #region Common UI Screen Translations
        /// <summary>
        /// Not cached: each read asks Translator again.
        /// </summary>
        public string GetStartedStr
        {
            get
            {
                return Translator.GetTranslation("Get Started");
            }
        }

        public string StartStr
        {
            get
            {
                return Translator.GetTranslation("Start");
            }
        }

        public string RecentFilesStr
        {
            get
            {
                return Translator.GetTranslation("Recent Files");
            }
        }

        public string TemplatesStr
        {
            get
            {
                return Translator.GetTranslation("Templates");
            }
        }
        #endregion

        #region Implement INotifyPropertyChanged
        public event PropertyChangedEventHandler PropertyChanged;

        /// <summary>
        /// Called without an argument, the caller's member name becomes the property name.
        /// </summary>
        public void NotifyPropertyChanged([CallerMemberName] string propertyName = "")
        {
            if (PropertyChanged != null)
            {
                PropertyChanged(this, new PropertyChangedEventArgs(propertyName));
            }
        }
        #endregion
    }
}
