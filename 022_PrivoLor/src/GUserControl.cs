using System;
using System.ComponentModel;
using System.Windows;
using System.Windows.Controls;
using System.Runtime.CompilerServices;

namespace PrivoLor
{
    /// <summary>
    /// Base for controls whose bound properties are computed rather than stored.
    /// </summary>
    public class GUserControl : UserControl, INotifyPropertyChanged
    {
        #region INotifyPropertyChanged

        /// <summary>
        /// Allow objects to listen to property changes
        /// </summary>
        public event PropertyChangedEventHandler PropertyChanged;

        /// <summary>
        /// Declare the changes throuth the change event
        /// </summary>
        /// <param name="propertyName">The name of a property that have been modified</param>
        public void NotifyPropertyChanged([CallerMemberName] String propertyName = "")
        {
            if (PropertyChanged != null)
                PropertyChanged(this, new PropertyChangedEventArgs(propertyName));
        }

        #endregion

        public GUserControl() : base()
        {

        }

    }
}
