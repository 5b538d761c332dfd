namespace PrivoLor
{
    using Welvidex.WelneRel;
    using PrivoLor;
    using System;
    using System.Windows;

    /// <summary>
    /// Hosts a StartPage and forwards its button clicks to GarroNoStartPageManager as commands.
    /// </summary>
    public class StartPageWindow : Window
    {
        private Strings m_Strings;
        private eApplicationEX m_nApplication;

        private string m_strProductDate = "";

        public string ProductDate
        {
            get { return m_strProductDate; }
            set { m_strProductDate = value; }
        }

        public eApplicationEX CurrentApplication
        {
            get { return m_nApplication; }
            set { m_nApplication = value; }
        }

        public bool ShouldBeVisible { get; set; }

        public StartPageWindow(eApplicationEX app, eLanguageEX nLanguage, string appName = null, string imgPathBackground = null)
        {
            // Content must be set before RegisterCommands, which casts Content to StartPage.
            Content = new StartPage(app, nLanguage, appName, imgPathBackground);
            RegisterCommands();
            IsVisibleChanged += Window_IsVisibleChanged;
            Closed += delegate (object e, EventArgs x)
            {
                CreatePage.getInstance().GetStartedEvent -= OnGetStarted;
            };
        }

        private void OnGetStarted(object e, EventArgs x)
        {
            IssueCommand(eCommandsEX.kNew, "New");
        }

        void RegisterCommands()
        {
            (Content as StartPage).StackButtons.getButton(eCommandsEX.kNew).ClickEvent += delegate (object e, EventArgs x)
            {
                IssueCommand(eCommandsEX.kNew, "New");         
            };
            (Content as StartPage).StackButtons.getButton(eCommandsEX.kOpen).ClickEvent += delegate (object e, EventArgs x)
            {
                IssueCommand(eCommandsEX.kOpen, "Open");
            };
            (Content as StartPage).StackButtons.HelpButtonEvent += delegate (object e, EventArgs x)
            {
                IssueCommand(eCommandsEX.kHelp, "Help");
            };

            // CreatePage is a shared singleton, so the handler is removed when this window closes.
            // Get Started sends the same kNew command as the New button.
            CreatePage.getInstance().GetStartedEvent += OnGetStarted;

        }

        public string GetString(int nId, string strDefault)
        {
            return m_Strings.GetString(nId, strDefault);
        }
        public void IssueCommand(eCommandsEX nCommand, string strData)
        {          
            // Exceptions from the manager are swallowed so a click never throws into the UI
            // thread.
            try
            {
                GarroNoStartPageManager manager = GarroNoStartPageManager.GetInstance();
                if(manager != null)
                {
                    manager.IssueCommand(nCommand, strData);
                }

            }
            catch (Exception )
            { }
        }

        /**************************************************************************
         * Method Name: Window_IsVisibleChanged(object sender, DependencyPropertyChangedEventArgs e)
         * Description: If StartPage should not be visible and it is changed to visibility then set visibility to hidden
         *              that is default setting.
         * Parameters : sender - The element that sent the event e- event data
         * Returns    : void -              
         *************************************************************************/
        private void Window_IsVisibleChanged(object sender, DependencyPropertyChangedEventArgs e)
        {
            // While ShouldBeVisible is false, any attempt to show the window is reverted to
            // Hidden.
            if (!this.ShouldBeVisible && this.Visibility == Visibility.Visible)
            {
                this.Visibility = Visibility.Hidden;           
            }           
        }

        /// <summary>
        /// This method sets one of the top buttons on the start page according to the
        /// representative enum value eCommandsEX. The SetContent and SetImage methods of
        /// the button are called with the passed in content and iamge strings.
        /// </summary>
        /// <param name="commandCode">Determines which button is being set. External applications
        /// should use the Custom enum value in eCommandsEx.</param>
        /// <param name="content">The content of the button.</param>
        /// <param name="image">The path of the image associated with the button.</param>
        public void SetButton(eCommandsEX commandCode, string content, string image)
        {
            // Any failure is swallowed, including a command code with no button, which leaves the
            // buttons unchanged.
            try
            {
             
                ImageButton buttonToBeSet = (Content as StartPage).StackButtons.getButton(commandCode);
                buttonToBeSet.SetContent(content);
                buttonToBeSet.SetImage(image);

            }
            catch (Exception )
            { }
        }

        public void AddCustomCommandButton(eCommandsEX customCommandCode, string content, string image)
        {
            // An existing button only gets new content and image. Its click handler still sends
            // the content captured when it was first added.
            if ((Content as StartPage).StackButtons.getButton(customCommandCode) is null)
            {
                (Content as StartPage).StackButtons.AddButton(customCommandCode, content, image).ClickEvent += delegate (object e, EventArgs x)
                {
                    IssueCommand(customCommandCode, content);
                };
            }
            else
            {
                ImageButton existingButton = (Content as StartPage).StackButtons.getButton(customCommandCode);
                existingButton.SetContent(content);
                existingButton.SetImage(image);
            }
        }

        public void RemoveCommandButton(eCommandsEX commandCode)
        {


            (Content as StartPage).StackButtons.RemoveButton(commandCode);
        }

        public void AddItemRecentlyClosed(string imgPath, string Text, string filePath)
        {
            try
            {
                CascadeGroup cg = CreatePage.getInstance().RecentlyOpenCascadeGroup;
                // The file path serves as both the Tag and the tooltip. The Tag is what
                // CascadeGroup reads to get the date and folder.
                cg.AddItem(imgPath, Text, filePath, filePath);
                // getItem returns the first label match. AddItem inserts at index 0, so the item
                // just added is found first even if an older item has the same label.
                cg.getItem(Text).ClickEvent += delegate (object e, EventArgs x)
                {
                    IssueCommand(eCommandsEX.kOpenFile, filePath);
                };
            }
            catch (Exception)
            {
 
            }
        }
        public void AddSubcategory(string subcategoryKey, string subcategoryName = null)
        {
            try
            { 
                CreatePage.getInstance().addSubcategory(subcategoryKey, subcategoryName);
            }
            catch (Exception ) 
            { }
        }
        public void AddItemSubcategory(string subcategoryKey, string imgPath = null, string name = null, string filePath = null )
        {
            try
            {
                // An unknown key makes getSubCategory return null. The resulting exception is
                // swallowed and no item is added.
                CreatePage.getInstance().getSubCategory(subcategoryKey).AddItem(imgPath, name, null, filePath);
                CreatePage.getInstance().getSubCategory(subcategoryKey).getItem(name).ClickEvent += delegate (object e, EventArgs x)
                {
                    // If no file path is given, the item name is sent as the command data.
                    IssueCommand(eCommandsEX.kOpenFile, (filePath != null)?filePath:name);
                };
            }
            catch (Exception ) 
            { }

        }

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
            CreatePage createPageInstance = CreatePage.getInstance();

            if(createPageInstance is null)
            {
                return;
            }

            createPageInstance.HideGetStartedGroupBox();

        }

    }
}
