// Added: the captions (names) of the shared parameters the add-in creates, one per DataCaption key the code reads.
namespace teldavik
{
    /// <summary>
    /// Holds the shared-parameter captions as compile-time constants. Each value is "AW " followed
    /// by the words of the constant name after DataCaption; for example, DataCaptionAirRenewalRate
    /// gives "AW Air Renewal Rate". Because they are const, an assembly built against this class
    /// keeps the old text until it is rebuilt.
    /// </summary>
    public static class AwCaptions
    {
        /// <summary>
        /// The constants are listed in ordinal order of their names, so DataCaptionU_Wall_U_Door
        /// comes before DataCaptionUnheatedSpace, since '_' (0x5F) precedes 'n' (0x6E).
        /// </summary>
        public const string DataCaptionAirRenewalRate = "AW Air Renewal Rate";
        public const string DataCaptionAnalyticalSurfaceAdjacentRoom = "AW Analytical Surface Adjacent Room";
        public const string DataCaptionAnalyticalSurfaceReferenceLevel = "AW Analytical Surface Reference Level";
        public const string DataCaptionAnalyticalSurfaceRoom = "AW Analytical Surface Room";
        public const string DataCaptionBimTaggerHistory = "AW Bim Tagger History";
        public const string DataCaptionCentralGlazingTransmittance = "AW Central Glazing Transmittance";
        public const string DataCaptionCentralLightTransmission = "AW Central Light Transmission";
        public const string DataCaptionCentralSolarFactor = "AW Central Solar Factor";
        public const string DataCaptionComposition = "AW Composition";
        public const string DataCaptionCompositionCeiling = "AW Composition Ceiling";
        public const string DataCaptionCompositionFloor = "AW Composition Floor";
        public const string DataCaptionCompositionRoof = "AW Composition Roof";
        /// <summary>
        /// The standard number stays joined to its letters in these three captions, as in "AW
        /// En12831 Nominal Thermic Load".
        /// </summary>
        public const string DataCaptionEn12831NominalThermicLoad = "AW En12831 Nominal Thermic Load";
        public const string DataCaptionEn12831TransmissionHeatLossCoefficient = "AW En12831 Transmission Heat Loss Coefficient";
        public const string DataCaptionEn12831WindExpositionFactor = "AW En12831 Wind Exposition Factor";
        public const string DataCaptionExposedOpeningsArea = "AW Exposed Openings Area";
        public const string DataCaptionExposedOpeningsGuid = "AW Exposed Openings Guid";
        public const string DataCaptionFamilies = "AW Families";
        public const string DataCaptionGlazingPanel = "AW Glazing Panel";
        public const string DataCaptionHeightFrameMaterial = "AW Height Frame Material";
        public const string DataCaptionIgnoredCategory = "AW Ignored Category";
        public const string DataCaptionLightNeed = "AW Light Need";
        public const string DataCaptionLightNeedType = "AW Light Need Type";
        public const string DataCaptionLightingDiagramRoom = "AW Lighting Diagram Room";
        public const string DataCaptionLuminousAutonomy = "AW Luminous Autonomy";
        public const string DataCaptionLuminousComfort = "AW Luminous Comfort";
        public const string DataCaptionMeteoInfo = "AW Meteo Info";
        public const string DataCaptionNoControl = "AW No Control";
        public const string DataCaptionOpeningComposition = "AW Opening Composition";
        public const string DataCaptionOpeningGlassPanes = "AW Opening Glass Panes";
        /// <summary>
        /// BIBLIO keeps its upper case in the caption, unlike the other words, giving "AW Parameter
        /// BIBLIO".
        /// </summary>
        public const string DataCaptionParameterBIBLIO = "AW Parameter BIBLIO";
        public const string DataCaptionParameterConfigPath = "AW Parameter Config Path";
        public const string DataCaptionReferenceUid = "AW Reference Uid";
        public const string DataCaptionRegularSurface = "AW Regular Surface";
        /// <summary>
        /// An underscore in the constant name becomes a space, and the word after it keeps its
        /// lower case, giving "AW Shading Coefficient protection".
        /// </summary>
        public const string DataCaptionShadingCoefficient_protection = "AW Shading Coefficient protection";
        public const string DataCaptionShowAutomaticWarnings = "AW Show Automatic Warnings";
        public const string DataCaptionSolarCustumShading = "AW Solar Custum Shading";
        /// <summary>
        /// The same underscore rule applies here and gives "AW Thermal Transmittance uf".
        /// </summary>
        public const string DataCaptionThermalTransmittance_uf = "AW Thermal Transmittance uf";
        public const string DataCaptionTransmissionLightCorrection = "AW Transmission Light Correction";
        /// <summary>
        /// Each underscore becomes a space, so the caption is "AW U Wall U Door".
        /// </summary>
        public const string DataCaptionU_Wall_U_Door = "AW U Wall U Door";
        public const string DataCaptionUnheatedSpace = "AW Unheated Space";
        public const string DataCaptionUnheatedSpaceType = "AW Unheated Space Type";
        public const string DataCaptionZoneType = "AW Zone Type";
    }
}
