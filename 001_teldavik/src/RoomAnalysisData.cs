/*
 * Holds per-room analysis data (an identifier, a color string, UV points and numeric values) and
 * offers static helpers that set up Revit analysis display colors and result schemas.
 * ApplyGradient picks threshold colors by analysis type. In the Zone case it also writes each
 * room's zone index into that room's Values, so it changes the RoomAnalysisData objects passed in.
 * GetOrCreateSchema creates an AnalysisResultUtils for the document and starts the analysis with a
 * legend chosen by unit index.
 */
using System.Collections.Generic;
using Autodesk.Revit.DB;
using Autodesk.Revit.DB.Analysis;

namespace teldavik
{
    public partial class RoomAnalysisData
    {
        /// <summary>
        /// Décalage standard pour la direction de rayonnement
        /// </summary>
        public const double Offset = 0.01;

        private string _uid;
        private string _color;
        private List<UV> _uvs;
        private List<double> _values;

        public RoomAnalysisData(string uid)
        {
            _uid = uid;
            // Both lists start empty, so UVs and Values are never null right after construction.
            _uvs = new List<UV>();
            _values = new List<double>();
        }

        public string UID => _uid;

        public string Color
        {
            get { return _color; }
            set { _color = value; }
        }

        /// <summary>
        /// Returns the live list rather than a copy, so callers add points to this object directly.
        /// </summary>
        public List<UV> UVs => _uvs;

        public List<double> Values => _values;

        public void AddValue(double value)
        {
            _values.Add(value);
        }

        /// <summary>
        /// Apply the analysis displaying gradient to the ColorSettings
        /// The distribution is fully custom to stay close to the other analysis tools
        /// </summary>
        /// <param name="colorSettings">AnalysisDisplayColorSettings</param>
        /// <param name="unitType">Displaying unit type</param>
        public static void ApplyGradient(AnalysisDisplayColorSettings colorSettings, RoomAnalysisType unitType, Dictionary<string, Color> colors, Dictionary<Reference, RoomAnalysisData> roomsData)
        {
            IList<AnalysisDisplayColorEntry> entries = new List<AnalysisDisplayColorEntry>();
            // These are defaults; the thermal and default cases replace MaxColor below, so only
            // UnheatedSpace and Zone keep white.
            colorSettings.MinColor = new Color(0, 0, 0);
            colorSettings.MaxColor = new Color(255, 255, 255);
            switch (unitType)
            {
                case RoomAnalysisType.UnheatedSpace:
                    // Two thresholds, red at 0.5 and blue at 1, split the scale into a few flat
                    // bands.
                    entries.Add(new AnalysisDisplayColorEntry(new Color(255, 0, 0), 0.5));
                    entries.Add(new AnalysisDisplayColorEntry(new Color(0, 0, 255), 1));
                    break;
                case RoomAnalysisType.NominalThermicLoad:
                    // Thresholds rise from 200 to 3000 and shade from yellow toward orange;
                    // MaxColor, a deeper red, closes the scale past the 3000 entry.
                    entries.Add(new AnalysisDisplayColorEntry(new Color(255, 255, 64), 200));
                    entries.Add(new AnalysisDisplayColorEntry(new Color(255, 207, 64), 500));
                    entries.Add(new AnalysisDisplayColorEntry(new Color(255, 159, 44), 1000));
                    entries.Add(new AnalysisDisplayColorEntry(new Color(255, 111, 35), 2000));
                    entries.Add(new AnalysisDisplayColorEntry(new Color(255, 63, 25), 3000));
                    colorSettings.MaxColor = new Color(255, 16, 16);
                    break;
                case RoomAnalysisType.NominalPlanarThermicLoad:
                    // Same colors as the thermal load scale, with thresholds of 20 to 100 instead.
                    entries.Add(new AnalysisDisplayColorEntry(new Color(255, 255, 64), 20));
                    entries.Add(new AnalysisDisplayColorEntry(new Color(255, 207, 64), 40));
                    entries.Add(new AnalysisDisplayColorEntry(new Color(255, 159, 44), 60));
                    entries.Add(new AnalysisDisplayColorEntry(new Color(255, 111, 35), 80));
                    entries.Add(new AnalysisDisplayColorEntry(new Color(255, 63, 25), 100));
                    colorSettings.MaxColor = new Color(255, 16, 16);
                    break;
                case RoomAnalysisType.Zone:
                    // With null colors no entries are added, and the scale has no intermediate
                    // colors.
                    if (colors != null)
                    {
                        // Entry i gets threshold i + 0.5; with three colors, indices 0, 1 and 2
                        // map to thresholds 0.5, 1.5 and 2.5, so a room's value i lands just below
                        // its own color's threshold.
                        int i = -1;
                        foreach (var color in colors)
                        {
                            i++;
                            double value = i + 0.5;
                            var roomsUID = roomsData.Values;
                            // Every room is checked against every color, so the cost is colors
                            // times rooms; each room whose UID equals the key gets i, and a room
                            // matching no key gets nothing here.
                            foreach (var roomData in roomsUID)
                            {
                                if (roomData.UID == color.Key)
                                    roomData.Values.Add(i);
                            }
                            entries.Add(new AnalysisDisplayColorEntry(color.Value, value));
                        }
                    }
                    break;
                default:
                    // Thresholds 0.3 to 0.9 run from red through orange and yellow, and the green
                    // MaxColor covers values above 0.9.
                    entries.Add(new AnalysisDisplayColorEntry(new Color(255, 65, 65), 0.3));
                    entries.Add(new AnalysisDisplayColorEntry(new Color(255, 144, 25), 0.5));
                    entries.Add(new AnalysisDisplayColorEntry(new Color(255, 255, 40), 0.7));
                    entries.Add(new AnalysisDisplayColorEntry(new Color(202, 238, 54), 0.9));
                    colorSettings.MaxColor = new Color(118, 204, 20);
                    break;
            }
            colorSettings.SetIntermediateColors(entries);
            // SolidColorRanges draws each range as a flat band instead of a blend.
            colorSettings.ColorSettingsType = AnalysisDisplayStyleColorSettingsType.SolidColorRanges;
        }

        /// <summary>
        /// Obtenir ou créer un schéma d'analyse
        /// </summary>
        public static AnalysisResultSchema GetOrCreateSchema(Document document, int unitType, string analysisType, out AnalysisResultUtils resultUtils, bool setVisibility, View view = null)
        {
            AnalysisResultSchema resultSchema = null;
            // resultUtils is built before the switch so the out parameter is assigned on every
            // path.
            resultUtils = new AnalysisResultUtils(document, AnalysisResultType.RoomAnalysis, unitType, view);
            switch (unitType)
            {
                // Unit indices 0 and 1 share the "Substandard" legend at 100, index 2 uses
                // "Normal" at 1, and any other index uses "Discomfort" at 1.
                case 0:
                case 1:
                    resultUtils.StartAnalysis(analysisType, out resultSchema, new List<string>() { "Substandard" }, new List<double>() { 100 }, "", setVisibility);
                    break;
                case 2:
                    resultUtils.StartAnalysis(analysisType, out resultSchema, new List<string>() { "Normal" }, new List<double>() { 1 }, "", setVisibility);
                    break;
                default:
                    resultUtils.StartAnalysis(analysisType, out resultSchema, new List<string>() { "Discomfort" }, new List<double>() { 1 }, "", setVisibility);
                    break;
            }
            return resultSchema;
        }
    }
}
