/*
 * Static helpers for a light map analysis display: the analysis name, a colour gradient, and a
 * result schema, each branching on light level versus daylight factor. The gradient scales its
 * stops by a given offset. For daylight factor that offset is divided by 1000, and the daylight
 * factor schema is built with a multiplier of 1000.
 */
using System;
using System.Collections.Generic;
using Autodesk.Revit.DB;
using Autodesk.Revit.DB.Analysis;


namespace teldavik
{
    public class LightMapData
    {
        public static string GetAnalysisName(bool daylightFactor)
        {
            if (daylightFactor)
            {
                return Texts.DaylightFactorName;
            }
            return Texts.LightLevelName;
        }

        /// <summary>
        /// The gradient runs from white at the minimum to black at the maximum. Between them it
        /// places blue, magenta, red and yellow at 20, 40, 60 and 80 percent of offset, then white
        /// at the offset itself. For example, a light level offset of 500 gives stops at 100, 200,
        /// 300, 400 and 500.
        /// </summary>
        public static void ApplyGradient(bool daylightFactor, AnalysisDisplayColorSettings colorSettings, double offset)
        {
            IList<AnalysisDisplayColorEntry> colors = new List<AnalysisDisplayColorEntry>();
            colorSettings.MaxColor = new Color(0, 0, 0);
            colorSettings.MinColor = new Color(255, 255, 255);
            // A zero offset would put every stop at zero, so a single white entry is used instead.
            if (offset == 0)
            {
                colors.Add(new AnalysisDisplayColorEntry(new Color(255, 255, 255), offset));
                colorSettings.SetIntermediateColors(colors);
                return;
            }

            if (daylightFactor)
            {
                // For example, a daylight factor offset of 5 becomes 0.005, with stops from 0.001
                // up to 0.005.
                offset = offset / 1000;
            }
            colors.Add(new AnalysisDisplayColorEntry(new Color(0, 0, 255), 0.2 * offset));
            colors.Add(new AnalysisDisplayColorEntry(new Color(255, 0, 255), 0.4 * offset));
            colors.Add(new AnalysisDisplayColorEntry(new Color(255, 0, 0), 0.6 * offset));
            colors.Add(new AnalysisDisplayColorEntry(new Color(255, 255, 0), 0.8 * offset));
            colors.Add(new AnalysisDisplayColorEntry(new Color(255, 255, 255), offset));
            colorSettings.SetIntermediateColors(colors);
        }

        /// <summary>
        /// NewSchema fills resultSchema through the ref, and its result is returned as is. The
        /// utils object is passed out so the caller can keep using it. An optional view is handed
        /// on to CreateAnalysisUtils.
        /// </summary>
        public static AnalysisResultSchema GetOrCreateSchema(Document document, bool daylightFactor, out AnalysisResultUtils resultUtils, bool setVisibility, View view = null)
        {
            resultUtils = App_Utils.CreateAnalysisUtils(document, AnalysisResultType.LightMap, daylightFactor, view);
            AnalysisResultSchema resultSchema = null;
            if (daylightFactor)
            {
                resultUtils.NewSchema(Texts.DaylightFactorName, ref resultSchema, new List<String>() { Texts.DaylightFactorUnit }, new List<double>() { 1000 }, "", setVisibility);
            }
            else
            {
                resultUtils.NewSchema(Texts.LightLevelName, ref resultSchema, new List<String>() { Texts.LightLevelUnit }, new List<double>() { 1 }, "", setVisibility);
            }
            return resultSchema;
        }
    }
}
