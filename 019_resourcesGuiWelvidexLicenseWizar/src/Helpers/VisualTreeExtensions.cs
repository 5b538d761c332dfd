using System.Collections.Generic;
using System.Windows;
using System.Windows.Media;

namespace Welvidex.CentralLicense.Common.Helpers
{
    public static class VisualTreeExtensions
    {
        /// <summary>
        /// Every visual descendant of type T, depth first in child order, so the boxes of a panel
        /// come out left to right.
        /// </summary>
        public static IEnumerable<T> FindVisualChildren<T>(this DependencyObject parent) where T : DependencyObject
        {
            if (parent == null)
            {
                yield break;
            }
            for (int i = 0; i < VisualTreeHelper.GetChildrenCount(parent); i++)
            {
                DependencyObject child = VisualTreeHelper.GetChild(parent, i);
                if (child is T found)
                {
                    yield return found;
                }
                foreach (T descendant in FindVisualChildren<T>(child))
                {
                    yield return descendant;
                }
            }
        }
    }
}

namespace Welvidex.CentralLicense.Common.Enums
{
    // The wizard files import this namespace; none of its types is used by them.
}
