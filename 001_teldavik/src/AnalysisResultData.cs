using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Text;
using System.Windows.Forms;
using Autodesk.Revit.DB;
using Autodesk.Revit.DB.Analysis;
using AWLink;
using static teldavik.GenericOperation;
using View = Autodesk.Revit.DB.View;

namespace teldavik
{
    /// <summary>
    /// Contain information about the analysis results (lightMap, solarMap, etc.) and provides users with IO methods to modify the results
    /// Using dictionary to cache loaded results to enable faster operations on loaded results when dealing with a document that contains large number of results
    /// </summary>
    public partial class AnalysisResultData
    {
        //Name of the view (or scope box) on which the results displayed
        string m_view;

        //Type of the analysis results stored
        AnalysisResultType m_type;

        //Subtype of the analysis results stored (e.g. solarmap has many subtypes such as Declination, SolarPower, IlluminationAmount, etc.)
        int m_subType;

        //AnalysisDisplayStyle name
        string m_analysisType;

        //Description
        string m_description;

        //Serialized Color Settings of the AnalysisDisplayStyle
        string m_colorSettings;

        //UVs of the referenced faces / cells and their corresponding values
        List<AnalysisResultUV> m_uvValues;

        //This list contains the unique id of the Primitives (3d elements) displayable by this view (contains only the "curtain walls, floors, ceilings, and most roofs, or mass surfaces" that are referenced by this result)
        List<int> m_primitives;

        //Extra data on the result (i.e. references to wall/face/face_index for smap, calendar data, bitmap name, etc.)
        List<object> m_contents;

        //Name of the group to store the analysis result data
        const string m_settingName = "Analysis Results";

        //Prefix of the parameter name that stores the data of the analysis result
        const string m_paramName_prefix = "AnalysisResult_";

        //Key of the m_resultData cache
        private static string m_lastAccessed_document;

        //cache of the method GetResult()
        private static AnalysisResultData m_latestAccessedResult = null;

        //cache for analysis results of a document [USE DOCUMENT NAME AS THE KEY, NOT THE DOCUMENT HANDLE SO THAT THE DOCUMENT CAN BE CLOSED AND REOPENED TO REFRESH THE CACHE]
        private static Dictionary<string, List<AnalysisResultData>> m_resultData = new Dictionary<string, List<AnalysisResultData>>();

        #region Properties

        public static List<AnalysisResultData> GetResults(Document document)
        {
            string docUID = GetDocumentUID(document);
            List<AnalysisResultData> results = null;
            if (docUID != null && m_resultData.TryGetValue(docUID, out results))
                return results;
            else
                return new List<AnalysisResultData>();
        }

        /// <summary>
        /// Private ctor
        /// </summary>
        /// <param name="view">name of the view (or scope box) on which the result displayed</param>
        /// <param name="type">type of the result</param>
        /// <param name="subType">subtype of the result (e.g. solarmap has many subtypes such as Declination, SolarPower, IlluminationAmount, etc.)</param>
        /// <param name="analysisType">selected analysis type of the result</param>
        /// <param name="description">Description of the result</param>
        /// <param name="uvs">All the uvs of the coloring surface. Each component list list contains the list of the uvs 
        ///                   of the surface. The index of the component lists will be used to associate the surface with a value.</param>
        private AnalysisResultData(string view, AnalysisResultType type, int subType, string analysisType, string description
            , string colorSettings, List<AnalysisResultUV> uvs)
        {
            m_view = view;
            m_type = type;
            m_subType = subType;
            m_analysisType = analysisType;
            m_description = description;
            m_colorSettings = colorSettings;
            m_uvValues = uvs;
            m_primitives = new List<int>();
            m_contents = new List<object>();
        }

        /// <summary>
        /// Create a new instance of AnalysisResultData that stores the results per 'view'.
        /// </summary>
        /// <param name="view">name of the view (or scope box) on which the result displayed</param>
        /// <param name="type">type of the result</param>
        /// <param name="subType">subtype of the result (e.g. solarmap has many subtypes such as Declination, SolarPower, IlluminationAmount, etc.)</param>
        /// <param name="analysisType">selected analysis type of the result</param>
        /// <param name="description">Description of the result</param>
        public static AnalysisResultData Create(string view, AnalysisResultType type,
            int subType, string analysisType, string description)
        {
            if (string.IsNullOrWhiteSpace(view) || type == AnalysisResultType.Unknown || string.IsNullOrWhiteSpace(analysisType) || description == null)
                return null;

            return new AnalysisResultData(view, type, subType, analysisType, description, string.Empty, new List<AnalysisResultUV>());
        }

        /// <summary>
        /// Create a new instance of AnalysisResultData that stores the results of a per 'view'.
        /// </summary>
        /// <param name="view">name of the view (or scope box) on which the result displayed</param>
        /// <param name="type">type of the result</param>
        /// <param name="subType">subtype of the result (e.g. solarmap has many subtypes such as Declination, SolarPower, IlluminationAmount, etc.)</param>
        /// <param name="analysisType">selected analysis type of the result</param>
        /// <param name="description">Description of the result</param>
        /// <param name="uvs">All the uvs of the coloring surface. Each component list list contains the list of the uvs 
        ///                   of the surface. The index of the component lists will be used to associate the surface with a value.</param>
        public static AnalysisResultData Create(string view, AnalysisResultType type,
            int subType, string analysisType, string description, List<AnalysisResultUV> uvs)
        {
            if (string.IsNullOrWhiteSpace(view) || type == AnalysisResultType.Unknown || string.IsNullOrWhiteSpace(analysisType)
                || description == null || uvs.Count == 0)
                return null;

            return new AnalysisResultData(view, type, subType, analysisType, description, string.Empty, uvs);
        }

        /// <summary>
        /// Name of the view (or scope box) on which the results displayed
        /// </summary>
        public string View
        {
            get { return m_view; }
        }

        /// <summary>
        /// Type of the analysis results stored
        /// </summary>
        public AnalysisResultType Type
        {
            get { return m_type; }
        }

        /// <summary>
        /// Subtype of the analysis results stored (e.g. solarmap has many subtypes such as Declination, SolarPower, IlluminationAmount, etc.)
        /// </summary>
        public int SubType
        {
            get { return m_subType; }
        }

        /// <summary>
        /// AnalysisDisplayStyle name
        /// </summary>
        public string AnalysisType
        {
            get { return m_analysisType; }
        }

        /// <summary>
        /// Unique id of the Primitives (3d curtain walls, floors, ceilings, and roofs)
        /// </summary>
        public List<int> Primitives
        {
            get { return m_primitives; }
        }

        #endregion

        #region Public Method

        /// <summary>
        /// Add color data to the specified AnalysisResultData
        /// </summary>
        /// <param name="uid"></param>
        /// <param name="uvs"></param>
        /// <param name="values"></param>
        /// <returns></returns>
        public void AddData(string uid, List<UV> uvs, List<double> values)
        {
            var uv = AnalysisResultUV.Create(uid, uvs, values);
            if (uv != null)
                m_uvValues.Add(uv);
        }

        /// <summary>
        /// Add extra data to the instance of AnalysisResultData
        /// </summary>
        /// <param name="result"></param>
        /// <param name="content"></param>
        public static void AddContent(AnalysisResultData result, object content)
        {
            if (result != null && content != null)
                result.m_contents.Add(content);
        }

        /// <summary>
        /// Create a UID for the document from its path name and its title.
        /// </summary>
        /// <param name="document"></param>
        /// <returns></returns>
        public static string GetDocumentUID(Document document)
        {
            if (document != null)
                return document.PathName + "\"==\"" + document.Title;
            return null;
        }

        /// <summary>
        /// Check if this analysis result data is equal to the analysis results stored in the Autodesk.Revit.UI.UIDocument.ActiveView
        /// </summary>
        /// <returns></returns>
        public bool IsActive()
        {
            if (Aw_Application._current_document == null)
                return false;

            return (Aw_Application._current_document.GetElement(m_view) as View)?.IsAnalysisDisplayStyleActive(m_analysisType) ?? false;
        }

        /// <summary>
        /// Update the color in the AnalysisDisplay with colors recalculated using this AnalysisResultData
        /// Must be called after the transaction is committed
        /// </summary>
        public void RefreshColors(Document document)
        {
            var ads = uHelper.GetDisplayStyle(document, m_analysisType);
            if (ads != null)
                SetColors(this, ads.GetColorSettings());
        }

        #endregion

        #region Private Methods

        /// <summary>
        /// Convert xml data to an instance of AnalysisResultData
        /// </summary>
        /// <param name="document"></param>
        /// <param name="xml"></param>
        /// <returns></returns>
        private static AnalysisResultData FromXml(Document document, AnalysisResultXml xml)
        {
            if (document == null || xml == null)
                return null;

            var view = xml.View;
            if (view.Length == 0)
                return null;

            View v = document.GetElement(view) as View;
            if (v == null)
                return null;

            int typeValue = xml.Type;
            int subType = xml.SubType;
            string analysisType = xml.Name;
            string description = xml.Description;
            string colorSettings = xml.ColorData;

            var type = AnalysisResultType.Unknown;
            type = ConvertTypeToNewVersion(type, typeValue);

            List<object> extraData = new List<object>();

            AnalysisResultUtils resultUtils = null;

            switch (type)
            {
                case AnalysisResultType.SolarMap:
                    if (xml.Content.Length < 1)
                        return null;

                    int faceid;
                    if (!int.TryParse(xml.Content[0].ToString(), out faceid))
                        return null;

                    extraData.Add(faceid);
                    uSolarMap.SetupSolarMapData(document, subType, analysisType, description, faceid, ref resultUtils, false, v);
                    break;
                case AnalysisResultType.LightMap:
                    if (xml.Content.Length < 1)
                        return null;

                    string lightMap = xml.Content[0].ToString();
                    extraData.Add(lightMap);
                    uSolarMap.SetupLightMapData(document, lightMap == StringLookup.Lookup("", 57741), ref resultUtils, false, v);
                    break;
                case AnalysisResultType.RoomAnalysis:
                    uSolarMap.SetupAreaAnalysisData(document, subType, analysisType, ref resultUtils, false, v);
                    break;
                default:
                    return null;
            }

            document.Regenerate();

            //Group the UVs by UIDs
            List<AnalysisResultUV> uvList = new List<AnalysisResultUV>();

            foreach (AnalysisResultFaceXml faceXml in xml.Faces)
            {
                string UID = faceXml.UID;
                List<UV> uvs = new List<UV>();
                List<double> values = new List<double>();

                foreach (AnalysisResultUVXml uvXml in faceXml.UVs)
                {
                    uvs.Add(uvXml.ToUV());
                    values.Add(uvXml.Value);
                }

                //The whole result is invalid if a face has no id or the length of uvs and values are not the same
                if (string.IsNullOrWhiteSpace(UID) || uvs.Count != values.Count)
                    return null;

                var uv = AnalysisResultUV.Create(UID, uvs, values);
                if (uv == null)
                    return null;

                uvList.Add(uv);
            }

            var resultData = new AnalysisResultData(view, type, subType, analysisType, description, colorSettings, uvList);

            foreach (var x in extraData)
                AddContent(resultData, x);

            //Build the primitives and the coloring of the result
            try
            {
                resultData.SetupAnalysisResultUtil(resultUtils, xml.ReferenceDeleted);
            }
            catch (Exception e)
            {
                MessageBox.Show("Fail to read primitives. " + uHelper.GetExceptionDetails(e));
            }

            CleanUpAnalysisResultUtil(resultUtils);
            return resultData;
        }

        /// <summary>
        /// Convert a string saved in Revit's storage back to AnalysisDisplayColorSettings
        /// </summary>
        /// <param name="savedString"></param>
        /// <returns></returns>
        private static AnalysisDisplayColorSettings FromString(string savedString)
        {
            //string = GradientFlag MinColor MaxColor ColorEntries
            //ColorEntries = (Color Value) (Color Value) (Color Value) ... 
            //Color = ColorRed ColorGreen ColorBlue
            string[] colorData = savedString.Split(' ');
            if (colorData.Length < 7)
                return null;

            List<AnalysisDisplayColorEntry> coloredValues;
            AnalysisDisplayColorSettings colorSettings = new AnalysisDisplayColorSettings();
            int index;
            byte temp, temp2, temp3;
            double tmp;
            bool isGradient;

            coloredValues = new List<AnalysisDisplayColorEntry>();

            isGradient = (colorData[0] == "T");
            if (byte.TryParse(colorData[1], NumberStyles.Any, CultureInfo.InvariantCulture, out temp) &&
                byte.TryParse(colorData[2], NumberStyles.Any, CultureInfo.InvariantCulture, out temp2) &&
                byte.TryParse(colorData[3], NumberStyles.Any, CultureInfo.InvariantCulture, out temp3))
                colorSettings.MinColor = new Color(temp, temp2, temp3);
            else
                return null;

            if (byte.TryParse(colorData[4], NumberStyles.Any, CultureInfo.InvariantCulture, out temp) &&
                byte.TryParse(colorData[5], NumberStyles.Any, CultureInfo.InvariantCulture, out temp2) &&
                byte.TryParse(colorData[6], NumberStyles.Any, CultureInfo.InvariantCulture, out temp3))
                colorSettings.MaxColor = new Color(temp, temp2, temp3);
            else
                return null;

            index = 7;

            while (index + 3 < colorData.Length)
            {
                if (byte.TryParse(colorData[index], NumberStyles.Any, CultureInfo.InvariantCulture, out temp) &&
                    byte.TryParse(colorData[index + 1], NumberStyles.Any, CultureInfo.InvariantCulture, out temp2) &&
                    byte.TryParse(colorData[index + 2], NumberStyles.Any, CultureInfo.InvariantCulture, out temp3) &&
                    double.TryParse(colorData[index + 3], NumberStyles.Any, CultureInfo.InvariantCulture, out tmp))
                    coloredValues.Add(new AnalysisDisplayColorEntry(new Color(temp, temp2, temp3), tmp));
                else
                    return null;

                index += 4;
            }

            colorSettings.SetIntermediateColors(coloredValues);
            colorSettings.ColorSettingsType = isGradient ? AnalysisDisplayStyleColorSettingsType.GradientColor : AnalysisDisplayStyleColorSettingsType.SolidColorRanges;
            return colorSettings;
        }

        #endregion

        /// <summary>
        /// Convert this instance to xml so that it can be serialized.
        /// </summary>
        /// <returns></returns>
        public AnalysisResultXml ToXml()
        {
            return AnalysisResultToXml(GetSelfAssemblyVersion(this), m_view, (int)m_type, m_subType,
                m_analysisType, m_description, m_colorSettings, TypeOfContentsToXml(m_contents), m_uvValues);
        }

        /// <summary>
        /// Save the instance(s) of AnalysisResultData stored in the static cache(m_resultData[document uid]) of the specified document.
        /// </summary>
        /// <param name="document"></param>
        /// <param name="pathName">Path of the file beside which the analysis results data is saved</param>
        public static void SaveResults(Document document, string pathName)
        {
            if (pathName.Length == 0)
                return;

            string originalPath = pathName;

            //true if the results are saved beside the document itself
            bool savingBesideDocument = (document.PathName == pathName);

            if (savingBesideDocument)
                pathName = Path.Combine(Path.GetDirectoryName(pathName), uHelper.GetResultPath(document));
            else
                pathName = Path.Combine(Path.GetDirectoryName(pathName), Path.GetFileNameWithoutExtension(pathName));

            if (pathName.Length == 0)
                return;

            string docUID = GetDocumentUID(document);
            List<AnalysisResultData> results = null;
            if (!m_resultData.TryGetValue(docUID, out results))
                return;

            if (results.Count == 0)
                return;

            if (!savingBesideDocument)
            {
                //Store the cached results under the key of the new location
                string newDocUID = originalPath + "\"==\"" + Path.GetFileNameWithoutExtension(originalPath);
                m_resultData.Remove(docUID);
                m_resultData.Add(newDocUID, results);
            }

            if (!savingBesideDocument)
                Directory.CreateDirectory(pathName);

            //check if directory exists
            if (!Directory.Exists(pathName))
                return;

            pathName = Path.Combine(pathName, "Files");

            //check if directory exists
            if (!Directory.Exists(pathName))
                Directory.CreateDirectory(pathName);

            foreach (var result in results)
            {
                //Stored with the file name structure : "<Prefix><Type>_<SubType>_<View><Extension>"
                var pathFile = Path.Combine(pathName,
                                            "AnalysisResult_"
                                            + ((int)result.m_type).ToString() + "_"
                                            + result.m_subType.ToString() + "_"
                                            + result.m_view
                                            + ".json");

                //Remove existing file before writing a new file to the directory
                if (File.Exists(pathFile))
                    File.Delete(pathFile);

                result.RefreshColors(document);

                //Write the data of result to the file
                var xml = result.ToXml();

                if (xml != null)
                    xml.Save(pathFile);
            }
        }

        /// <summary>
        /// Load the data from directory to the cache instances of AnalysisResultData(of specified document).
        /// The cache (m_resultData) is replaced unless 'reload' is True.
        /// </summary>
        /// <param name="document"></param>
        /// <param name="dirName"></param>
        /// <param name="reload">True to keep the cache of the document and reload the selected results into it; Otherwise, the cache is replaced with the data imported from directory</param>
        public static void LoadResults(Document document, string dirName, bool reload = false)
        {
            List<AnalysisResultData> results = null;
            string resultName = null;
            string subTypeName = null;
            AnalysisResultType type = AnalysisResultType.Unknown;
            int typeValue = 0;
            int subType = 0;
            string[] nameParts;
            List<string> files;
            AnalysisResultForm resultForm;

            try
            {
                //Use the document uid as the key
                var docUID = GetDocumentUID(document);

                results = new List<AnalysisResultData>();

                if (!reload)
                {
                    m_resultData.Remove(docUID);
                    m_resultData.Add(docUID, results);
                    m_latestAccessedResult = null;
                }
                else if (!m_resultData.TryGetValue(docUID, out results))
                {
                    results = new List<AnalysisResultData>();
                    m_resultData.Add(docUID, results);
                }

                dirName = Path.Combine(dirName, "Files");

                //open the directory
                if (document == null || !Directory.Exists(dirName))
                {
                    if (reload)
                        new AnalysisResultForm().ShowDialog();

                    return;
                }

                files = Directory.GetFiles(dirName, StringLookup.Lookup("", 58432)).ToList();
                resultForm = new AnalysisResultForm();

                for (int i = files.Count - 1; i >= 0; i--)
                {
                    //read type, subtype and view from the file name
                    string fileName = files[i].Substring(files[i].LastIndexOf(StringLookup.Lookup("", 63140)));
                    fileName = fileName.Substring(0, fileName.Length - 5);
                    nameParts = fileName.Split('_');

                    if (nameParts.Length != 4 || !int.TryParse(nameParts[1], out typeValue) || !int.TryParse(nameParts[2], out subType))
                    {
                        files.RemoveAt(i);
                        continue;
                    }

                    type = ConvertTypeToNewVersion(type, typeValue);

                    switch (type)
                    {
                        case AnalysisResultType.SolarMap:
                            resultName = StringTable.SolarMap;
                            string[] subTypeNames = StringTable.SolarMapSubTypes.Split(';');
                            if (subType >= 0 && subType < subTypeNames.Length)
                                subTypeName = subTypeNames[subType];
                            break;
                        case AnalysisResultType.LightMap:
                            resultName = StringTable.LightMap;
                            if (subType == 0)
                                subTypeName = StringTable.LightMapSubType0;
                            else
                                subTypeName = StringTable.LightMapSubType1;
                            break;
                        case AnalysisResultType.RoomAnalysis:
                            resultName = StringTable.RoomAnalysis;
                            switch (subType)
                            {
                                case 0:
                                    subTypeName = StringTable.RoomAnalysisSubType0;
                                    break;
                                case 1:
                                    subTypeName = StringTable.RoomAnalysisSubType1;
                                    break;
                                case 2:
                                    subTypeName = StringTable.RoomAnalysisSubType2;
                                    break;
                                case 3:
                                    subTypeName = StringTable.RoomAnalysisSubType3;
                                    break;
                            }
                            break;
                    }

                    if (string.IsNullOrWhiteSpace(resultName) || string.IsNullOrWhiteSpace(subTypeName))
                    {
                        files.RemoveAt(i);
                        continue;
                    }

                    //Skip the file if the view cannot be accessed with the id stored in the file name
                    Element owner = document.GetElement(nameParts[3]);
                    if (owner == null)
                    {
                        files.RemoveAt(i);
                        continue;
                    }

                    resultForm.AddImportData(files[i], resultName, subTypeName, owner.Name, owner.UniqueId, type, subType, !reload || results.Count == 0);
                }

                //Let the user pick the results to load
                if (resultForm.ShowDialog(reload, results) != DialogResult.OK)
                    return;

                if (reload)
                {
                    RemoveResults(document);
                    results.Clear();
                }

                files = resultForm.GetResultPaths();

                if (Aw_Application._global_progress_bar == null || Aw_Application._global_progress_bar.IsDisposed)
                {
                    Aw_Application._global_progress_bar = new aw_global_progress_bar();
                }
                Aw_Application._global_progress_bar.set_title(StringTable.LoadingResults).SetMaximumLength(files.Count);

                foreach (string file in files)
                {
                    Aw_Application._global_progress_bar.Show();

                    AnalysisResultData resultData = FromXml(document, AnalysisResultXml.Load(file));

                    Aw_Application._global_progress_bar.increment_step();

                    if (resultData != null)
                        results.Add(resultData);
                }
            }
            catch (Exception e)
            {
                MessageBox.Show("Error while setting up imported analysis results. " + uHelper.GetExceptionDetails(e));
            }
            finally
            {
                if (Aw_Application._global_progress_bar != null)
                {
                    if (!Aw_Application._global_progress_bar.IsDisposed)
                    {
                        Aw_Application._global_progress_bar.Close();
                    }
                }
            }
        }

        /// <summary>
        /// Delete analysis result files of the document and refreshes the cache manager.
        /// </summary>
        /// <param name="document"></param>
        public static void DeleteResults(Document document)
        {
            if (document == null)
                return;

            RemoveResults(document);
            CleanResultsData(document);

            //find the path of the result directory
            string pathName = Path.Combine(Path.GetDirectoryName(document.PathName), uHelper.GetResultPath(document));
            pathName = Path.Combine(pathName, StringLookup.Lookup("", 60361));

            if (!Directory.Exists(pathName))
                return;

            Directory.Delete(pathName, true);
        }

        /// <summary>
        /// Clear the cached analysis results of the document and refreshes the cache manager.
        /// </summary>
        /// <param name="document"></param>
        public static void CleanResultsData(Document document)
        {
            m_resultData.Remove(GetDocumentUID(document));
            m_latestAccessedResult = null;
            m_lastAccessed_document = null;
        }

        private void SetupAnalysisResultUtil(AnalysisResultUtils resultUtils, bool referenceDeleted)
        {
            if (resultUtils == null || uHelper.GetResultType(resultUtils) != m_type)
                return;

            if (Aw_Application._global_progress_bar != null)
                if (!Aw_Application._global_progress_bar.IsDisposed)
                    Aw_Application._global_progress_bar.start_step(m_analysisType, m_uvValues.Count);

            foreach (var uv in m_uvValues)
            {
                int id = uHelper.AddElementInModel(resultUtils, uv);

                if (id != -1)
                    m_primitives.Add(id);

                //UI status update
                if (Aw_Application._global_progress_bar != null)
                    if (!Aw_Application._global_progress_bar.IsDisposed)
                        Aw_Application._global_progress_bar.Update();
            }

            //Set up the coloring
            AnalysisDisplayColorSettings colorSettings = FromString(this.m_colorSettings);
            if (colorSettings != null)
                uHelper.SetColors(resultUtils, m_analysisType, colorSettings, m_description.Length > 0, 1.0, true);

            uHelper.FinalizeResultUtils(resultUtils, m_analysisType, referenceDeleted);
        }

        /// <summary>
        /// Change the colors of the specified AnalysisResultData.
        /// </summary>
        /// <param name="resultData"></param>
        /// <param name="colors"></param>
        public static void SetColors(AnalysisResultData resultData, AnalysisDisplayColorSettings colors)
        {
            if (resultData == null || colors == null)
                return;

            StringBuilder sb = new StringBuilder(colors.ColorSettingsType == AnalysisDisplayStyleColorSettingsType.GradientColor ? "T" : "F");

            string[] rangeColors = new string[11];
            rangeColors[0] = colors.MinColor.Red.ToString();
            rangeColors[1] = " ";
            rangeColors[2] = colors.MinColor.Green.ToString();
            rangeColors[3] = " ";
            rangeColors[4] = colors.MinColor.Blue.ToString();
            rangeColors[5] = " ";

            rangeColors[6] = colors.MaxColor.Red.ToString();
            rangeColors[7] = " ";
            rangeColors[8] = colors.MaxColor.Green.ToString();
            rangeColors[9] = " ";
            rangeColors[10] = colors.MaxColor.Blue.ToString();

            sb.Append(" " + string.Concat(rangeColors));

            foreach (AnalysisDisplayColorEntry entry in colors.GetIntermediateColors())
            {
                sb.Append(" " + entry.Color.Red.ToString());
                sb.Append(" " + entry.Color.Green.ToString());
                sb.Append(" " + entry.Color.Blue.ToString());
                sb.Append(" " + entry.Value.ToString(CultureInfo.InvariantCulture));
            }

            resultData.m_colorSettings = sb.ToString();
        }

        /// <summary>
        /// Add an instance of AnalysisResultData and its UVs and values to the m_resultData cached dictionary.
        /// </summary>
        /// <returns></returns>
        public static AnalysisResultData AddResult(Document document, AnalysisResultType type,
            string viewUID, string referenceUID, int subType, string analysisType, string description, List<UV> uvs, List<double> values)
        {
            //cache document uid
            string docUID = GetDocumentUID(document);
            if (docUID == null)
                return null;

            //validate the input list
            uvs = uvs ?? new List<UV>();
            values = values ?? new List<double>();

            //fetch the result register that contains the saved info of type analysis result of the document
            List<AnalysisResultData> resultList;
            if (!m_resultData.TryGetValue(docUID, out resultList))
            {
                resultList = new List<AnalysisResultData>();
                m_resultData.Add(docUID, resultList);
            }

            var result = m_latestAccessedResult;

            //the latest cached instance is not the wanted one -> look into the register for the wanted instance
            if (m_latestAccessedResult == null || m_lastAccessed_document != docUID ||
                m_latestAccessedResult.m_type != type || m_latestAccessedResult.m_view != viewUID ||
                m_latestAccessedResult.m_subType != subType)
            {
                result = resultList.Where(e => (e.m_type == type && e.m_view == viewUID && e.m_subType == subType))
                    .FirstOrDefault();
            }

            //create a new instance, add it to the document register and return it if no instance found in the result register
            if (result == null)
            {
                result = Create(viewUID, type, subType, analysisType, description, new List<AnalysisResultUV>
                {
                    AnalysisResultUV.Create(referenceUID, uvs, values)
                });
                resultList.Add(result);
            }
            else
            {
                result.AddData(referenceUID, uvs, values);
            }

            //Cache the instance in which the user is currently working so that the operation can be faster when multiple operation is required for one result
            if (m_latestAccessedResult == null)
            {
                m_lastAccessed_document = docUID;
                m_latestAccessedResult = result;
            }

            return result;
        }

        /// <summary>
        /// Retrieve the instance of AnalysisResultData stored in the m_resultData[document uid] whose type, subtype and view are equal to the parameters.
        /// </summary>
        /// <param name="document"></param>
        /// <param name="type"></param>
        /// <param name="subType"></param>
        /// <param name="viewUID"></param>
        /// <returns></returns>
        public static AnalysisResultData GetResult(Document document, AnalysisResultType type, int subType, string viewUID)
        {
            //cache the uid of the document
            string docUID = GetDocumentUID(document);

            //validate the input string
            if (docUID == null || type == AnalysisResultType.Unknown || string.IsNullOrWhiteSpace(viewUID))
                return null;

            //fetch the result register that contains the saved info of type analysis result of the document
            List<AnalysisResultData> resultList;
            if (!m_resultData.TryGetValue(docUID, out resultList))
            {
                resultList = new List<AnalysisResultData>();
                m_resultData.Add(docUID, resultList);
            }

            //retrieve the result instances that has same attribute with parameters for return
            return resultList.Where(e => (e.m_type == type && e.m_subType == subType && e.m_view == viewUID)).FirstOrDefault();
        }

        /// <summary>
        /// Count the instance(s) of AnalysisResultData stored in the m_resultData[document uid] whose view is equal to the parameter 'viewUID'.
        /// </summary>
        /// <param name="document"></param>
        /// <param name="viewUID"></param>
        /// <returns></returns>
        public static int CountResults(Document document, string viewUID)
        {
            //cache the uid of the document
            string docUID = GetDocumentUID(document);

            //validate the input string
            if (docUID == null || string.IsNullOrWhiteSpace(viewUID))
                return 0;

            //fetch the result register that contains the saved info of type analysis result of the document
            List<AnalysisResultData> resultList;
            if (!m_resultData.TryGetValue(docUID, out resultList))
            {
                resultList = new List<AnalysisResultData>();
                m_resultData.Add(docUID, resultList);
            }

            //return found result instances
            return resultList.Where(e => e.m_view == viewUID).Count();
        }

        /// <summary>
        /// Count the instance(s) of AnalysisResultData stored in the m_resultData[document uid] whose type is equal to the parameter 'resultType' and that hold data.
        /// </summary>
        /// <param name="document"></param>
        /// <param name="resultType"></param>
        /// <returns></returns>
        public static int CountResults(Document document, AnalysisResultType resultType)
        {
            //cache the uid of the document
            string docUID = GetDocumentUID(document);

            //validate the input string
            if (docUID == null)
                return 0;

            //fetch the result register that contains the saved info of type analysis result of the document
            List<AnalysisResultData> resultList;
            if (!m_resultData.TryGetValue(docUID, out resultList))
            {
                resultList = new List<AnalysisResultData>();
                m_resultData.Add(docUID, resultList);
            }

            //return number of result instances found on specific constraint
            return resultList.Where(e => (e.m_type == resultType && e.m_uvValues.Count > 0)).Count();
        }

        /// <summary>
        /// Clear the instance(s) of AnalysisResultData stored in the m_resultData[document uid] that belong to 'resultUtils'.
        /// </summary>
        /// <param name="resultUtils"></param>
        /// <param name="deleteResultType">True to clear every result instance of the type of 'resultUtils'; Otherwise, only the instances of its subtype and view are cleared.</param>
        public static void ResetResult(AnalysisResultUtils resultUtils, bool deleteResultType = false)
        {
            //cache the uid of the document
            string docUID = GetDocumentUID(uHelper.GetAnalysisResultUtilsDocument(resultUtils));

            //validate the input string
            if (docUID == null || uHelper.GetResultType(resultUtils) == AnalysisResultType.Unknown)
                return;

            //fetch the result register that contains the saved info of type analysis result of the document
            List<AnalysisResultData> resultList;
            if (!m_resultData.TryGetValue(docUID, out resultList))
                return;

            var viewUID = uHelper.GetViewUID(uHelper.GetAnalysisResultUtilsView(resultUtils));

            //select the result instances to be cleared
            if (deleteResultType)
            {
                resultList = resultList.Where(e => e.m_type == uHelper.GetResultType(resultUtils)).ToList();
            }
            else
            {
                resultList = resultList.Where(e => (e.m_type == uHelper.GetResultType(resultUtils) && e.m_subType == uHelper.GetTypeId(resultUtils)
                    && e.m_view == viewUID)).ToList();
            }

            //reset the data of the result instances found
            foreach (var result in resultList)
            {
                uHelper.ClearAnalysisResults(resultUtils, result.AnalysisType, deleteResultType ? result.View : "");
                result.m_contents.Clear();
                result.m_uvValues.Clear();
            }
        }

        /// <summary>
        /// Clear the result instances of the document shown on its 3D views and plan views.
        /// </summary>
        /// <param name="document"></param>
        public static void RemoveResults(Document document)
        {
            if (document == null)
                return;

            m_latestAccessedResult = null;

            var collector = new FilteredElementCollector(document).OfClass(typeof(View));
            var viewList = new List<View>();
            foreach (var e in collector)
            {
                var view = e as View;

                //skip view templates
                if (view.IsTemplate)
                    continue;

                //only 3D views and plan views can display analysis results
                if (!(view is View3D) && !(view is ViewPlan))
                    continue;

                viewList.Add(view);
            }

            //reset the analysis result instances of each view
            foreach (var view in viewList)
            {
                ResetResult(uHelper.GetAnalysisResultUtils(document, AnalysisResultType.SolarMap, -1, view));
                ResetResult(uHelper.GetAnalysisResultUtils(document, AnalysisResultType.LightMap, -1, view));
                ResetResult(uHelper.GetAnalysisResultUtils(document, AnalysisResultType.RoomAnalysis, -1, view));
            }
        }
    }
}
