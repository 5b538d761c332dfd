/*
 * Window that wraps a StartPage and lets the host add, restyle and remove command buttons. Through
 * the shared CreatePage, it also adds recent files and template subcategories and hides the Get
 * Started box. Each click passes a command code and a string, such as a file path or button label.
 * Most of these methods swallow any exception, so a failed lookup simply has no effect. The window
 * hides itself again whenever it becomes visible while ShouldBeVisible is false.
 */
using System;
using System.Linq;
using System.Text;
using System.Windows;
using System.Windows.Controls;
using Welvidex.WelneRel;
using PrivoLor;

namespace PrivoLor
{
    /// <summary>
    /// Window whose content is a StartPage. Button clicks on the page are turned into IssueCommand
    /// calls, which forward them to the GarroNoStartPageManager instance.
    /// </summary>
    public class StartPageWindow : Window
    {
        /// <summary>
        /// Constructor
        /// </summary>
        public StartPageWindow( eApplicationEX app, eLanguageEX nLanguage , String appName = null, String imgPathBackground = null)
        {
            // RegisterCommands reads StackButtons from this content, so the content must be set
            // before it is called.
            Content = new StartPage( app, nLanguage , appName, imgPathBackground);

            RegisterCommands();
            IsVisibleChanged += Window_IsVisibleChanged;
        }

        #region members

        private Welvidex.WelneRel.Strings m_Strings;

        /// <summary>
        /// Remembers which CreatePage instance already has the GetStarted handler. It is static
        /// because all windows share the page. A page rebuilt after Dispose is a new reference, so
        /// it gets its own handler.
        /// </summary>
        private static object s_getStartedPage;

        private String m_strProductDate = "";

        public String ProductDate
        {
            get { return m_strProductDate; }
            set { m_strProductDate = value; }
        }

        eApplicationEX m_nApplication;
        public eApplicationEX CurrentApplication
        {
            get { return m_nApplication; }
            set { m_nApplication = value; }
        }

        /// <summary>
        /// Defaults to false, so the window is hidden again each time it is shown until the host
        /// sets this to true.
        /// </summary>
        public bool ShouldBeVisible { set; get; }

        #endregion

        #region public methods

        /// <summary>
        /// registers events from buttons https://forums.autodesk.com/t5/net/basic-c-events-outside-of-form-window/td-p/993001
        /// </summary>
        private void RegisterCommands()
        {
            (Content as StartPage).StackButtons.getButton( eCommandsEX.kNew)
                .ClickEvent += (e, x) =>
                {
                    IssueCommand(eCommandsEX.kNew, "New");
                };
            (Content as StartPage).StackButtons.getButton(eCommandsEX.kOpen)
                .ClickEvent += (e, x) =>
                {
                    IssueCommand(eCommandsEX.kOpen, "Open");
                };
            (Content as StartPage).StackButtons.HelpButtonEvent += (e, x) =>
            {
                IssueCommand(eCommandsEX.kHelp, "Help");
            };
            // CreatePage is one shared instance, so GetStartedEvent gets one handler per instance.
            var page = CreatePage.getInstance();
            if (!ReferenceEquals(page, s_getStartedPage))
            {
                s_getStartedPage = page;
                page.GetStartedEvent += (e, x) => {
                    IssueCommand(eCommandsEX.kNew, "New");
                };
            }
        }

        /// <summary>
        /// Get a string for the id.
        /// </summary>
        /// <param name="nId">Indicate the string to return, eteIn, eteOut</param>
        /// <param name="strDefault">Default value that sould be used if not available id's</param>
        /// <returns>The string</returns>
        public string GetString(int nId, string strDefault)
        {
            return m_Strings.GetString(nId, strDefault);
        }

        /// <summary>
        /// Handle a command issued from within start page.
        /// </summary>
        /// <param name="nCommand">Command issued.</param>
        public void IssueCommand(eCommandsEX nCommand, string strData)
        {
            // Does nothing when no manager instance exists; any exception from the lookup or the
            // command is swallowed.
            try
            {
                GarroNoStartPageManager start_page_manager = GarroNoStartPageManager.GetInstance();

                if (start_page_manager != null)
                    start_page_manager.IssueCommand(nCommand, strData);
            }
            catch (Exception e)
            {
            }
        }
        #endregion

        #region private methods

        /// <summary>
        /// Fires on every visibility change but only acts on a change to visible.
        /// </summary>
        private void Window_IsVisibleChanged(object sender, DependencyPropertyChangedEventArgs e)
        {
            //if not meant to be visible but shown, hide it
            if (!ShouldBeVisible && Visibility == Visibility.Visible)
            {
                Visibility = Visibility.Hidden;
            }
        }

        /// <summary>
        /// A null image keeps the current picture. Any exception raised while finding or updating
        /// the button is swallowed.
        /// </summary>
        public void SetButton(eCommandsEX commandCode, string content, string image)
        {
            try
            {
                ImageButton imageButton = (Content as StartPage).StackButtons.getButton(commandCode);

                imageButton.SetContent(content);
                imageButton.SetImage(image);
            }
            catch (Exception e)
            {
            }
        }

        /// <summary>
        /// Only a newly created button gets a click handler. Re-adding an existing code updates the
        /// label and image, but the click still sends the content captured on the first add: added
        /// as Export, then renamed Save, clicks still send Export.
        /// </summary>
        public void AddCustomCommandButton(eCommandsEX customCommandCode, string content, string image)
        {
            if ((Content as StartPage).StackButtons.getButton(customCommandCode) == null)
            {
                (Content as StartPage).StackButtons.AddButton(customCommandCode, content, image)
                .ClickEvent += (e, x) =>
                {
                    IssueCommand(customCommandCode, content);
                };
            }
            else
            {
                ImageButton button = (Content as StartPage).StackButtons.getButton(customCommandCode);
                button.SetContent(content);
                button.SetImage(image);
            }
        }

        public void RemoveCommandButton(eCommandsEX commandCode)
        {
            (Content as StartPage).StackButtons.RemoveButton(commandCode);
        }

        /// <summary>
        /// filePath is both the item's Tag, which drives the date line and folder button, and its
        /// tooltip. getItem finds the new item by label because AddItem puts it ahead of any older
        /// item with the same text.
        /// </summary>
        public void AddItemRecentlyClosed(string imgPath, string Text, string filePath)
        {
            try
            {
                CascadeGroup cg = CreatePage.getInstance().RecentlyOpenCascadeGroup;

                cg.AddItem(imgPath, Text, filePath, filePath);

                cg.getItem(Text).ClickEvent += (e, x) =>
                {
                    IssueCommand(eCommandsEX.kOpenFile, filePath);
                };
            }
            catch (Exception e)
            {
            }
        }

        public void AddSubcategory(string subcategoryKey, string subcategoryName = null)
        {
            try
            {
                CreatePage.getInstance().addSubcategory(subcategoryKey, subcategoryName);
            }
            catch(Exception e)
            {
            }
        }

        /// <summary>
        /// Template items get a null Tag and filePath as their tooltip. A click sends filePath, or
        /// the display name when no path is given. An unknown key makes getSubCategory return null,
        /// and the resulting exception is swallowed.
        /// </summary>
        public void AddItemSubcategory(string subcategoryKey, string imgPath= null, string name = null, string filePath = null)
        {
            try
            {
                CreatePage.getInstance().getSubCategory(subcategoryKey).AddItem(imgPath, name, null, filePath);

                CreatePage.getInstance().getSubCategory(subcategoryKey).getItem(name).ClickEvent += (e, x) => {
                    IssueCommand(eCommandsEX.kOpenFile, filePath != null? filePath : name);
                };
            }
            catch (Exception e)
            {
            }
        }

        /// <summary>
        /// Removes all recent items but does not bring back the Get Started box.
        /// </summary>
        public void clearRecentlyGroup()
        {
            CreatePage.getInstance().RecentlyOpenCascadeGroup.Clear();
        }

        public void SetNameCategoryTemplate(string name)
        {
            CreatePage.getInstance().SetTemplatesTitle(name);
        }

        public void HideGetStartedSection()
        {
            CreatePage page = CreatePage.getInstance() as CreatePage;

            if (page != null)
            {
                page.HideGetStartedGroupBox();
            }
        }
        #endregion

    }
}
