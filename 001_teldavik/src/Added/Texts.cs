// Added: the add-in's named text holders that nothing defines. Captions and messages are plain texts named after
// their keys; identifiers sent to the viewer are the key names themselves; the short-string holders _Str, AwLanguage
// and Language hide their texts behind numbers or ids: they answer opaque tokens (_Str) or the id itself.
namespace teldavik
{
    public static class Texts
    {
        public static string LightMapTitle => "Light map";
        public static string LightMapSettings => "Light map settings";
        public static string ResultType => "Result type";
        public static string DaylightFactorName => "Daylight factor";
        public static string DaylightFactorUnit => "%";
        public static string LightLevelName => "Light level";
        public static string LightLevelUnit => "lx";
        public static string SelectionType => "Selection";
        public static string SelectionOnly => "Selection only";
        public static string WholeView => "Whole view";
        public static string HeightOffset => "Height offset";
        public static string OverrideDistance => "Override distance";
        public static string CreateMissingSchemas => "Create missing schemas";
    }

    public static class AppElements
    {
        public static string apErrorGeneric => " An error occurred.";
        public static string anNoElementSelectedInModeler => "No element is selected in the viewer.";
        public static string anRCategoryNotVisible => "The category is not visible in the view.";
        public static string anProjectPositionError => "The project position could not be read.";
        public static string anNoRoomFoundSelectRoomsFirst => "No room found: select rooms first.";
        public static string anCannotCreateRoomAnalysis => "The room analysis cannot be created.";
        public static string anBadNameFormatForIdenfiers => "Bad name format for identifiers: ";
        public static string anBadCoordinatesFormatHeatMapReception => "Bad coordinates format in the heat map received: ";
    }

    public static class Languages
    {
        public static string PVPanelFamiliesLoadFailed => "The PV panel families could not be loaded: ";
    }

    public static class LocalResource
    {
        public static string AnalysisResultForm_htm => "Analysis results";
    }

    /// <summary>Names of the viewer node parameters of a material.</summary>
    public static class awnames
    {
        // The names under which the translator's material nodes hold them (BuildMaterialNode, WriteMaterialCategory).
        public static readonly string material_name = StringLookup.Lookup("", 58842);
        public const string material_category = "Category";
    }

    /// <summary>Keys of the viewer's data tables.</summary>
    public static class TID
    {
        public const string EXTERNAL = "EXTERNAL";
        public const string ZONES = "ZONES";
        public const string UID = "UID";
        public const string ZONE_UID = "ZONE_UID";
        public const string RTEX_KEY = "RTEX_KEY";
        public const string EXCEPTION_NODATA = "No data";
    }

    /// <summary>Ids of the viewer's libraries and screens (LoadAndDisplayLibrary / ShowUI).</summary>
    public static class AWString
    {
        public const string LIB_PLAUSIBILITY = "LIB_PLAUSIBILITY";
        public const string LIB_LIBRARY_BROWSER = "LIB_LIBRARY_BROWSER";
        public const string LIB_RT2012 = "LIB_RT2012";
        public const string LIB_RT_EX_XML = "LIB_RT_EX_XML";
        public const string HOTSPOT_ID_EN12831 = "HOTSPOT_ID_EN12831";
        public const string HOTSPOT_ID_ENERGYPLUS = "HOTSPOT_ID_ENERGYPLUS";
        public const string HOTSPOT_ID_MASK_MANAGER = "HOTSPOT_ID_MASK_MANAGER";
        public const string HOTSPOT_ID_REPORT_MANAGER = "HOTSPOT_ID_REPORT_MANAGER";
        public const string HOTSPOT_ID_RESULT_MANAGER = "HOTSPOT_ID_RESULT_MANAGER";
    }

    /// <summary>Thermal-bridge family constants; names and paths are those of ThermalBridgeData.</summary>
    public static class CONST
    {
        public static string VerticalThermalBridgeName => ThermalBridgeData.VerticalThermalBridgeName;
        public static string HorizontalThermalBridgeName => ThermalBridgeData.HorizontalThermalBridgeName;
        public static string VerticalThermalBridgePath => ThermalBridgeData.VerticalThermalBridgePath;
        public static string HorizontalThermalBridgePath => ThermalBridgeData.HorizontalThermalBridgePath;
        public static string LoadFamilyTransactionName => "Load thermal bridge families";
        public static string FamilyLoadFailedMessage => "The thermal bridge families could not be loaded.";
    }

    /// <summary>Short hidden strings: opaque tokens numbered here.</summary>
    public static class _Str
    {
        public const int Net_f = 101;
        public const int Net2_f = 102;
        public static string Dev() => HiddenToken.Of(103);
        public static string Test() => HiddenToken.Of(104);
        public static string DataCheck() => HiddenToken.Of(105);
        public static string Dvl() => HiddenToken.Of(106);
        public static string Dvline() => HiddenToken.Of(107);
        public static string Ilb() => HiddenToken.Of(108);
        public static string Txt() => HiddenToken.Of(109);
        public static string Net() => HiddenToken.Of(110);
        public static string Net(int n) => HiddenToken.Of(n);
        public static string Net2() => HiddenToken.Of(111);
        public static string Net2(int n) => HiddenToken.Of(n);
        public static void Out(string message) => Log.Write(message);
    }

    /// <summary>Numbered texts: opaque tokens from the number.</summary>
    public static class AwLanguage
    {
        public static string Get(int number) => HiddenToken.Of(number);
    }

    /// <summary>Texts given in English by the caller (no translation table ships with the add-in).</summary>
    public static class Aw_Language
    {
        public static string Lang(string text) => text;
    }

    public static class Language
    {
        public static readonly LanguageTable languageAW = new LanguageTable();

        public sealed class LanguageTable
        {
            public string languageID(string id) => id;
        }
    }

    public static class LanguageManager
    {
        public static readonly LanguagePack GetLang = new LanguagePack();

        public sealed class LanguagePack
        {
            public readonly LanguageStrings Language = new LanguageStrings();
        }

        public sealed class LanguageStrings
        {
            public string strCreateSharedParameter => "Create the shared parameters";
            public string strCreateSharedParameterError => "The shared parameters could not be created.";
            public string strDefinitionSharedParameterError => "A shared parameter definition could not be created: ";
            public string strtitleerror => "Error";
        }
    }
}
