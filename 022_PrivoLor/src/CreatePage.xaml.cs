/*
 * Shared start-page frame with a recent-files group and a grid of template subcategory groups; a
 * combo box picks which subcategory is shown. One instance lives in a static field. getInstance
 * creates it on first use, and Dispose clears the field so the next call builds a fresh page.
 * Callers add subcategories first and then add items to them by key; adding a recent file hides
 * the Get Started box. On a language change, items are relabelled from CascadeGroupItem lists,
 * dates are recomputed and PropertyChanged is raised for the translated strings.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.IO;
using System.Linq;
using System.Runtime.CompilerServices;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Markup;

namespace PrivoLor
{
    /// <summary>
    /// Interaction logic for CreatePage.xaml
    /// </summary>
    public partial class CreatePage : Frame, IDisposable, INotifyPropertyChanged
    {
        private static CreatePage m_Instance;

        /// <summary>
        /// Event handled from startpage window
        /// </summary>
        public event EventHandler GetStartedEvent;

        public CascadeGroup RecentlyOpenCascadeGroup
        {
            get
            {
                return cgRecentlyOpenGroup;
            }
            set
            {
                cgRecentlyOpenGroup = value;
            }
        }

        public Grid Subcategory
        {
            get
            {
                return stkSubcategory;
            }
            set
            {
                stkSubcategory = value;
            }
        }


        public TextBlock TxtRecentFiles
        {
            get
            {
                return txtRecentFiles;
            }
            set
            {
                txtRecentFiles = value;
            }
        }

        public TextBlock TxtTemplates
        {
            get
            {
                return txtTemplates;
            }
            set
            {
                txtTemplates = value;
            }
        }

        public ComboBox TemplatesComboBox
        {
            get
            {
                return templatesComboBox;
            }
            set
            {
                templatesComboBox = value;
            }
        }


        public static CreatePage getInstance()
        {
            if (m_Instance == null)
            {
                m_Instance = new CreatePage();
            }
            return m_Instance;
        }
        /// <summary>
        /// Starts with the combo box hidden and the Get Started box shown instead of recent files.
        /// addSubcategory and HideGetStartedGroupBox change these later.
        /// </summary>
        private CreatePage()
        {
            InitializeComponent();
            DataContext = this;
            Grd.DataContext = this;
            cgRecentlyOpenGroup.DataContext = this;

            templatesComboBox.Visibility = Visibility.Collapsed;
            getStartedGroupBox.Visibility = Visibility.Visible;
            recentFilesGroupBox.Visibility = Visibility.Collapsed;
        }
        public void Dispose()
        {
            m_Instance = null;
        }

        /// <summary>
        /// Returns null, rather than throwing, when index is at or past the number of children.
        /// </summary>
        public CascadeGroup getSubCategory(int index)
        {
            if (index < Subcategory.Children.Count)
            {
                return Subcategory.Children[index] as CascadeGroup;
            }

            return null;
        }

        /// <summary>
        /// Returns the first group whose key equals subcategoryKey, or null if none does. Every
        /// child of the grid is cast to CascadeGroup.
        /// </summary>
        public CascadeGroup getSubCategory(string subcategoryKey)
        {
            foreach (CascadeGroup subcategory in Subcategory.Children)
            {
                if (subcategory.SubategoryKey.Equals(subcategoryKey))
                {
                    return subcategory;
                }
            }

            return null;
        }

        /// <summary>
        /// Adds a combo entry whose Tag is the key, plus a matching group. The first subcategory
        /// becomes the selection and is visible; later ones start collapsed. The combo appears only
        /// from the second entry: adding A shows A with no combo, then adding B keeps B collapsed
        /// and shows the combo.
        /// </summary>
        public void addSubcategory(string subcategoryKey, string subcategoryName = null)
        {
            System.Windows.Controls.ComboBoxItem comboBoxItem= new System.Windows.Controls.ComboBoxItem();

            comboBoxItem.Content = subcategoryName != null ? subcategoryName : subcategoryKey;
            comboBoxItem.Tag = subcategoryKey; 
            TemplatesComboBox.Items.Add(comboBoxItem);

            CascadeGroup newSubcategory =  new CascadeGroup(subcategoryKey, subcategoryName);
            Subcategory.Children.Add(newSubcategory);

            if (TemplatesComboBox.SelectedItem == null){
                TemplatesComboBox.SelectedItem = comboBoxItem;
                newSubcategory.Visibility = Visibility.Visible;
            }
            else
            {
                newSubcategory.Visibility = Visibility.Collapsed;

            }
            if (TemplatesComboBox.Items.Count > 1){
                templatesComboBox.Visibility = Visibility.Visible;
            }
        }

        public void HideGetStartedGroupBox()
        {
            getStartedGroupBox.Visibility = Visibility.Collapsed;
            recentFilesGroupBox.Visibility = Visibility.Visible;
        }

        public void SetTemplatesTitle(string title)
        {
            TxtTemplates.Text = title;
        }

        /// <summary>
        /// Does nothing when the key is unknown. Tags are compared with == on object, which is
        /// reference equality, so the list must carry the same tag objects that were given to
        /// AddItem. Buttons without a match keep their text.
        /// </summary>
        public void UpdateTemplatesGroupUponTranslationChange(
            List<CascadeGroupItem> cascadeGroupItems, string subcategoryKey)
        {
            CascadeGroup subcategory = getSubCategory(subcategoryKey);

            if (subcategory == null)
            {
                return;
            }

            foreach (TextButton textButton in subcategory.Container.Children.OfType<TextButton>())
            {
                CascadeGroupItem cgi = cascadeGroupItems
                                .FirstOrDefault(x => x.Tag == textButton.ButtonItem.Tag);

                if (cgi != null)
                {
                    textButton.LabelText.Text = cgi.Text;
                }
            }
        }

        /// <summary>
        /// Recomputes each recent item's date line in the new language from the path stored on
        /// Button.Tag. It then raises change notifications so bound properties re-read the
        /// translated strings.
        /// </summary>
        public void UpdateRecentFilesGroupUponTranslationChange()
        {
            if (RecentlyOpenCascadeGroup == null)
            {
                return;
            }

            var textButtons = RecentlyOpenCascadeGroup.Container.Children.OfType<TextButton>();

            foreach (TextButton textButton in textButtons)
            {
                string strFile = textButton.Button.Tag as string;

                if(strFile!= null)
                {
                    textButton.Date.Text = RecentlyOpenCascadeGroup.GetDateModifiedTextFromDateTime(File.GetLastWriteTime(strFile));

                }

                textButton.NotifyPropertyChanged("OpenFileFolderStr");
            }

            NotifyPropertyChanged("GetStartedStr");
            NotifyPropertyChanged("StartStr");
            NotifyPropertyChanged("RecentFilesStr");
            NotifyPropertyChanged("TemplatesStr");

        }

        /// <summary>
        /// Shows every group whose key equals the selected item's Tag and collapses all others. A
        /// selection without a string Tag leaves visibility unchanged.
        /// </summary>
        public void Template_SelectionChanged(object sender, EventArgs e)
        {
            var comboBox = (sender as ComboBox);


            if (comboBox.SelectedItem is System.Windows.Controls.ComboBoxItem selectedItem)
            {
                string subcategoryKey = selectedItem.Tag as string;

                if (subcategoryKey == null)
                {
                    return;
                }

                foreach (CascadeGroup subcategory in Subcategory.Children)
                {
                    if (subcategory.SubategoryKey.Equals(subcategoryKey))
                    {
                        subcategory.Visibility = Visibility.Visible;
                        continue;
                    }
                    subcategory.Visibility = Visibility.Collapsed;
                }
            }
        }

        /*
         * Events
         */

        private void GetStarted_Click(object sender, RoutedEventArgs e)
        {
            // The event is raised only when a handler is attached; StartPageWindow attaches one
            // per page instance that issues the New command.
            if(GetStartedEvent != null)
            {
                GetStartedEvent(this, e);
            }
        }
        /*
         * Properties for translation change
         */
        public String GetStartedStr
        {
            // Each of these getters looks up the translation on every read, so raising
            // PropertyChanged for its name is enough to show the new language.
            get
            {
                return Translator.GetTranslation("Get Started");
            }
        }

        public String StartStr
        {
            get
            {
                return Translator.GetTranslation("Start");
            }
        }
        public String RecentFilesStr
        {
            get
            {
                return Translator.GetTranslation("Recent Files");
            }
        }

        public String TemplatesStr
        {
            get
            {
                return Translator.GetTranslation("Templates");
            }
        }

        public event PropertyChangedEventHandler PropertyChanged;

        /// <summary>
        /// CallerMemberName supplies the calling member's name when no name is passed.
        /// UpdateRecentFilesGroupUponTranslationChange passes the names explicitly.
        /// </summary>
        public void NotifyPropertyChanged([CallerMemberName] String propertyName = "")
        {
            if (PropertyChanged != null)
                PropertyChanged(this, new PropertyChangedEventArgs(propertyName));
        }
    }
}
