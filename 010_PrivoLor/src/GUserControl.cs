/*
 * Adds property-change notification to UserControl, so a derived control can tell its bindings to
 * re-read a property. Calling NotifyPropertyChanged from a property fills in that property's name
 * automatically.
 */
using System.Runtime.CompilerServices;
using System.Windows.Controls;
using System.Windows;
using System.ComponentModel;

namespace PrivoLor
{
    public class GUserControl : UserControl, INotifyPropertyChanged
    {
        #region Implement INotifyPropertyChanged
        public event PropertyChangedEventHandler PropertyChanged;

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
