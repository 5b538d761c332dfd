using System.ComponentModel;
using System.Runtime.CompilerServices;

namespace resourcesGui
{
    /// <summary>
    /// Base of the view models and list items bound by the licence screens: raises PropertyChanged
    /// for one name (the calling member's by default) or for several names at once.
    /// </summary>
    public class DataContextBase : INotifyPropertyChanged
    {
        public event PropertyChangedEventHandler PropertyChanged;

        protected void FirePropertyChanged([CallerMemberName] string propertyName = "")
        {
            PropertyChanged?.Invoke(this, new PropertyChangedEventArgs(propertyName));
        }

        protected void FirePropertiesChanged(params string[] propertyNames)
        {
            foreach (string propertyName in propertyNames)
            {
                FirePropertyChanged(propertyName);
            }
        }
    }
}
