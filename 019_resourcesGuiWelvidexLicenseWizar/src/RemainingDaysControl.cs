/*
 * A user control whose shown code only loads its XAML layout through InitializeComponent.
 */
using Welvidex.CentralLicense.Common.Enums;
using System.Windows;
using System.Windows.Controls;

namespace resourcesGui.WelvidexLicenseWizard
{
    public partial class RemainingDaysControl : UserControl
    {
        public RemainingDaysControl()
        {
            InitializeComponent();
        }
    }
}
