// Added: the add-in's resource strings (Properties.Resources): plain captions named after their keys, and a blank
// placeholder for the logo stream. ResourceStream reads embedded placeholder art by name.
using System.IO;

namespace teldavik.Properties
{
    /// <summary>
    /// Fixed English captions, tooltips and messages, each a read-only property that returns the
    /// same literal on every read, with no culture lookup, so every user sees these texts. Most bar
    /// captions and tooltips are their key names spelt out with spaces; for example,
    /// PlanBarTooltip1 gives "Plan Bar Tooltip1". The only non-text member, AW_Logo_300p, returns a
    /// stream by calling ResourceStream.Open with a file name on every read instead of holding one.
    /// </summary>
    public static class Resources
    {
        /// <summary>
        /// Every read calls ResourceStream.Open again, so code that needs the image more than once
        /// should keep the stream it got rather than read the property twice.
        /// </summary>
        public static Stream AW_Logo_300p => teldavik.ResourceStream.Open("AW_Logo_300p.png");
        /// <summary>
        /// The messages are full sentences ending in a full stop, so callers can show them as they
        /// are.
        /// </summary>
        public static string InteriorWallWarningMessage => "An interior wall is exported as an exterior wall.";
        public static string LinkNotReady => "The viewer link is not ready.";
        public static string MaterialInvalidThermalPropertiesMessage => "A material has invalid thermal properties.";
        public static string NoEnergyAnalysisSurfaces => "The model has no energy analysis surfaces.";
        public static string PauseTooltip => "Pause the simulations";
        public static string PlanBarTitle => "Plan Bar Title";
        public static string PlanBarTooltip1 => "Plan Bar Tooltip1";
        public static string PlanBarTooltip2 => "Plan Bar Tooltip2";
        public static string PlanBarTooltip3 => "Plan Bar Tooltip3";
        public static string PlanBarTooltip4 => "Plan Bar Tooltip4";
        public static string PlanBarTooltip5 => "Plan Bar Tooltip5";
        public static string PlayTooltip => "Run the simulations";
        /// <summary>
        /// Aw_WinForm.get_progress_caption reads this as the caption passed when a progress step
        /// starts.
        /// </summary>
        public static string ProgressStepText => "Processing";
        public static string ProgressTitle => "Progress";
        public static string ReportBarCaption1 => "Report Bar Caption1";
        public static string ReportBarCaption2 => "Report Bar Caption2";
        public static string ReportBarCaption3 => "Report Bar Caption3";
        public static string ReportBarTitle => "Report Bar Title";
        public static string ReportBarTooltip1 => "Report Bar Tooltip1";
        public static string ReportBarTooltip2 => "Report Bar Tooltip2";
        public static string ReportBarTooltip3 => "Report Bar Tooltip3";
        public static string SpaceBarCaption1 => "Space Bar Caption1";
        public static string SpaceBarCaption2 => "Space Bar Caption2";
        public static string SpaceBarCaption3 => "Space Bar Caption3";
        public static string SpaceBarTitle => "Space Bar Title";
        public static string SpaceBarTooltip1 => "Space Bar Tooltip1";
        public static string SpaceBarTooltip2 => "Space Bar Tooltip2";
        public static string SpaceBarTooltip3 => "Space Bar Tooltip3";
        public static string SurfaceDataMismatch => "The surface data of the viewer do not match the model.";
        public static string TimeBarCaption4 => "Time Bar Caption4";
        public static string TimeBarCaption5 => "Time Bar Caption5";
        public static string TimeBarCaption6 => "Time Bar Caption6";
        public static string TimeBarCaption7 => "Time Bar Caption7";
        public static string TimeBarCaption8 => "Time Bar Caption8";
        public static string TimeBarTitle => "Time Bar Title";
        public static string TimeBarTooltip1 => "Time Bar Tooltip1";
        public static string TimeBarTooltip2 => "Time Bar Tooltip2";
        public static string TimeBarTooltip3 => "Time Bar Tooltip3";
        public static string TimeBarTooltip4 => "Time Bar Tooltip4";
        public static string TimeBarTooltip5 => "Time Bar Tooltip5";
        public static string TimeBarTooltip6 => "Time Bar Tooltip6";
        public static string TimeBarTooltip7 => "Time Bar Tooltip7";
        public static string TimeBarTooltip8 => "Time Bar Tooltip8";
        /// <summary>
        /// This unit text is the hour symbol, not a key name spelt out like the captions around it.
        /// </summary>
        public static string TimeBarUnit3 => "h";
        public static string ZoneBarCaption3 => "Zone Bar Caption3";
        public static string ZoneBarCaption4 => "Zone Bar Caption4";
        public static string ZoneBarTitle => "Zone Bar Title";
        public static string ZoneBarTooltip1 => "Zone Bar Tooltip1";
        public static string ZoneBarTooltip2 => "Zone Bar Tooltip2";
        public static string ZoneBarTooltip3 => "Zone Bar Tooltip3";
        public static string ZoneBarTooltip4 => "Zone Bar Tooltip4";
        public static string ZoneLoadBarCaption1 => "Zone Load Bar Caption1";
        public static string ZoneLoadBarCaption2 => "Zone Load Bar Caption2";
        public static string ZoneLoadBarCaption3 => "Zone Load Bar Caption3";
        public static string ZoneLoadBarTitle => "Zone Load Bar Title";
        public static string ZoneLoadBarTooltip1 => "Zone Load Bar Tooltip1";
        public static string ZoneLoadBarTooltip2 => "Zone Load Bar Tooltip2";
        public static string ZoneLoadBarTooltip3 => "Zone Load Bar Tooltip3";
        public static string ZonePlanBarCaption1 => "Zone Plan Bar Caption1";
        public static string ZonePlanBarCaption2 => "Zone Plan Bar Caption2";
        public static string ZonePlanBarTitle => "Zone Plan Bar Title";
        public static string ZonePlanBarTooltip1 => "Zone Plan Bar Tooltip1";
        public static string ZonePlanBarTooltip2 => "Zone Plan Bar Tooltip2";
        /// <summary>
        /// Ten category names in one string, separated by semicolons and in alphabetical order.
        /// Names such as "insulating brick" contain spaces, so splitting must use ';' alone. With
        /// no leading or trailing separator, that split yields exactly ten entries and no empty
        /// ones.
        /// </summary>
        public static string material_category_options => "brick;concrete;insulating brick;insulating concrete;insulating interjoist;insulator;interjoist;light structure;other;wood";
        /// <summary>
        /// Together with material_config_group, material_config_tips and material_config_title,
        /// this is one of the texts that share the material_config prefix.
        /// </summary>
        public static string material_config_button_tip => "Set the thermal values";
        public static string material_config_group => "Materials";
        public static string material_config_tips => "Choose the category of each material.";
        public static string material_config_title => "Material configuration";
    }
}
