/*
 * Turns bracketed, comma-separated text into Revit analysis display colour settings, picks a
 * numeric precision step from a level and a length, and starts a solar-map analysis result schema.
 * The three static methods share no state and need no call order, so each can be used on its own.
 */
using Autodesk.Revit.DB;
using Autodesk.Revit.DB.Analysis;
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;

namespace teldavik
{
    public class SolarMapData
    {
        public static void ApplyGradient(string gradientRange, string gradientColors, double multiplier, AnalysisDisplayColorSettings colorSettings)
        {
            // gradientRange = "10,100.5
            string[] ranges = gradientRange.Remove(gradientRange.Length - 1).Remove(0, 1).Replace(StringLookup.Lookup("", 59071), "").Split(',');
            if (ranges.Length != 2) { return; }
            if (!double.TryParse(ranges[0], NumberStyles.Any, CultureInfo.InvariantCulture, out double minValue)) { return; }
            if (!double.TryParse(ranges[1], NumberStyles.Any, CultureInfo.InvariantCulture, out double maxValue)) { return; }

            Color minColor = null, maxColor = null;
            double minValueFinal = 0, maxValueFinal = 0;
            // Both strings lose their first and last characters, drop the looked-up substring and
            // split on commas; the colour list is read as groups of value, red, green, blue.
            string[] rgbStrings = gradientColors.Remove(gradientColors.Length - 1).Remove(0, 1).Replace(StringLookup.Lookup("", 59071), "").Split(',');
            int rgbIndex = 0;
            List<Color> colors = new List<Color>();
            List<double> valuesList = new List<double>();
            while (rgbIndex < rgbStrings.Length)
            {
                // Requires a whole group of four tokens, so a trailing partial group aborts the
                // method.
                if (rgbIndex + 3 >= rgbStrings.Length) { return; }
                if (!double.TryParse(rgbStrings[rgbIndex], NumberStyles.Any, CultureInfo.InvariantCulture, out double middleValue)) { return; }
                if (!byte.TryParse(rgbStrings[rgbIndex + 1], NumberStyles.Any, CultureInfo.InvariantCulture, out byte r)) { return; }
                if (!byte.TryParse(rgbStrings[rgbIndex + 2], NumberStyles.Any, CultureInfo.InvariantCulture, out byte g)) { return; }
                if (!byte.TryParse(rgbStrings[rgbIndex + 3], NumberStyles.Any, CultureInfo.InvariantCulture, out byte b)) { return; }
                // The first group gives the minimum colour, the group with no full group after it
                // gives the maximum, and any groups in between become intermediate entries.
                if (rgbIndex == 0)
                {
                    minColor = new Color(r, g, b);
                    minValueFinal = middleValue;
                }
                else if (rgbIndex + 4 >= rgbStrings.Length)
                {
                    maxColor = new Color(r, g, b);
                    maxValueFinal = middleValue;
                }
                else
                {
                    colors.Add(new Color(r, g, b));
                    valuesList.Add(middleValue);
                }
                rgbIndex += 4;
            }
            var rangeValue = maxValueFinal - minValueFinal;
            var multiRange = maxValue - minValue;
            var values = new List<AnalysisDisplayColorEntry>();
            colorSettings.MinColor = minColor;
            for (int i = 0; i < colors.Count; i++)
            {
                // Maps each stop from the colour list's own span onto the numeric range, then
                // scales it. For example, stops from 0 to 1, range 10 to 100, stop 0.5 and
                // multiplier 2 give (10 + 0.5 / 1 * 90) * 2 = 110.
                values.Add(new AnalysisDisplayColorEntry(colors[i], (minValue + (valuesList[i] - minValueFinal) / rangeValue * multiRange) * multiplier));
            }
            colorSettings.MaxColor = maxColor;
            colorSettings.SetIntermediateColors(values);
        }
        public static double GetPrecision(int level, double length, bool isMass = false)
        {
            // A mass, or a length of 100 or more, takes each level's largest step; a length below
            // 2 takes 0.2 at every level. For example, level 2 with length 45 returns 1.5.
            if (level == 3)
            {
                return isMass || length >= 100 ? 2.5 : length >= 80 ? 2 : length >= 60 ? 1.5 : length >= 40 ? 1.25 : length >= 20 ? 1 : length >= 10 ? 0.75 : length >= 2 ? 0.5 : 0.2;
            }
            else if (level == 2)
            {
                return isMass || length >= 100 ? 3 : length >= 80 ? 2.5 : length >= 60 ? 2 : length >= 40 ? 1.5 : length >= 20 ? 1.25 : length >= 10 ? 1 : length >= 2 ? 0.75 : 0.2;
            }
            else if (level == 1)
            {
                // Level 1 has no separate step at 10, so a length of 15 returns 1.
                return isMass || length >= 100 ? 3 : length >= 80 ? 2.5 : length >= 60 ? 2 : length >= 40 ? 1.5 : length >= 20 ? 1.25 : length >= 2 ? 1 : 0.2;
            }
            else
            {
                // Any other level, including zero or a negative one, uses this coarsest table.
                return isMass || length >= 100 ? 3.5 : length >= 80 ? 3 : length >= 60 ? 2.5 : length >= 40 ? 2 : length >= 20 ? 1.5 : length >= 10 ? 1.25 : length >= 2 ? 1 : 0.2;
            }
        }

        public static AnalysisResultSchema GetOrCreateSchema(Document document, int calculationType, string analysisType, string description, int duration, out AnalysisResultUtils resultUtils, bool setVisibility, View view = null)
        {
            AnalysisResultSchema schema = null;
            // The utils object is passed back through the out parameter, so the caller keeps
            // working with the same analysis that was started here.
            resultUtils = new AnalysisResultUtils(document, AnalysisResultType.SolarMap, calculationType, view);
            switch (calculationType)
            {
                case 2:
                    resultUtils.StartAnalysis(analysisType, out schema, new List<string> { "" }, new List<double> { 100 }, description, setVisibility);
                    break;
                case 1:
                    resultUtils.StartAnalysis(analysisType, out schema, new List<string> { "" }, new List<double> { 1 }, description, setVisibility);
                    break;
                default:
                    // Other calculation types register two entries, with the second scale set to
                    // duration / 1000.0. For example, a duration of 90000 gives 90.
                    resultUtils.StartAnalysis(analysisType, out schema, new List<string> { "", "" }, new List<double> { 1, duration / 1000.0 }, description, setVisibility);
                    break;
            }
            return schema;
        }
    }
}
