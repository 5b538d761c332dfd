/*
 * A button control for one entry of a CascadeGroup, whose layout depends on whether that group
 * holds recently opened files. For recent files the image sits in column 0 and the label in column
 * 1, otherwise the other way round. With large images the button height follows its width through
 * SizeChanged, while small images get a fixed 140 by 90 size. Clicks are passed on to ClickEvent
 * subscribers, with the control as sender.
 */
using System;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Media.Animation;
using System.IO;
using Microsoft.Win32;

namespace PrivoLor
{
    /// <summary>
    /// Interaction logic for TextButton.xaml
    /// </summary>
    public partial class TextButton : GUserControl
    {
        public CascadeGroup ParentItem;
        public event EventHandler ClickEvent;

        public Button ButtonItem
        {
            get { return this.Button; }
            set { this.Button = value; }
        }
        public Button LabelItem
        {
            get { return this.Label; }
            set { this.Label = value; }
        }

        /// <summary>
        /// True if and only if the button is a recent file
        /// </summary>
        public bool IsRecentFile
        {
            // Reads the parent on every call, so ParentItem must be set before any of the layout
            // properties are used.
            get
            {
                return ParentItem.IsRecentlyOpen;
            }
        }

        /// <summary>
        /// Image column
        /// </summary>
        public int ButtonColumn
        {
            get
            {
                return IsRecentFile ? 0 : 1;
            }
        }
        /// <summary>
        /// Label column
        /// </summary>
        public int LabelColumn
        {
            get
            {
                return IsRecentFile ? 1 : 0;
            }
        }

        public static double ImageRation
        {
            get { return 1.553191489361702; }
        }

        public TextButton(CascadeGroup parent)
        {
           
            this.InitializeComponent();
            this.DataContext = this;
            ParentItem = parent;

            // Large recent-file images keep their proportion as the control resizes. Every other
            // case gets a fixed width of 140, and only recent files also get a fixed height of 90.
            if ((IsRecentFile) && (!parent.UseSmallImages))
            {
                this.SizeChanged += ComputeHeight;
            }
            else
            {
                ButtonItem.Width = 140;
                if (IsRecentFile)
                    ButtonItem.Height = 90;
            }

            if (IsRecentFile && parent.UseSmallImages)
            {
                // Fixes the image column at 170, which is the 140-wide button plus 30.
                Container.ColumnDefinitions[0].Width = new GridLength(140 + 30);
            }
            
        }

        public void UseSmallImages() {
            // Detaches the resize handler so that the next resize does not overwrite the fixed
            // size set below.
            this.SizeChanged -= ComputeHeight;
            ButtonItem.Width = 140;
            ButtonItem.Height = 90;
            if (IsRecentFile)
            {
                Container.ColumnDefinitions[0].Width = new GridLength(140 + 30);
            }
        }

        // Function to perform when the Button is clicked
        private void Button_Click(object sender, RoutedEventArgs e)
        {
            // If somebody is subscribed to Click, the event is raised
            if (ClickEvent != null)
            {
                ClickEvent(this, e);
            }
        }

        private void ComputeHeight(object sender, RoutedEventArgs e)
        {
            // For example, a width of 146 gives a height of 146 / 1.553191489361702 = 94.
            ButtonItem.Height = (ButtonItem.ActualWidth / TextButton.ImageRation);
        }

        public string OpenFileFolderStr
        {
            get { return Translator.GetTranslation("Open File Folder"); }
        }
    }
}
