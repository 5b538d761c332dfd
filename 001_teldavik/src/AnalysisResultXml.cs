using Autodesk.Revit.DB;
using Autodesk.Revit.DB.Analysis;
using Autodesk.Revit.UI;
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Xml.Serialization;

namespace teldavik
{
    /// <summary>
    /// Holds <see cref="UV"/> data with related analysis value for some <see cref="Reference"/> instance.
    /// </summary>
    [XmlRoot("UV")]
    public class AnalysisResultUVXml
    {
        /// <summary>
        /// <see cref="UV"/> value.
        /// </summary>
        [XmlElement("U")]
        public double U { get; set; }

        /// <summary>
        /// <see cref="UV"/> value.
        /// </summary>
        [XmlElement("V")]
        public double V { get; set; }

        /// <summary>
        /// Related analysis value.
        /// </summary>
        [XmlElement("Value")]
        public double Value { get; set; }

        /// <summary>
        /// Convert <see cref="AnalysisResultUVXml"/> to <see cref="UV"/>.
        /// </summary>
        public UV ToUV()
        {
            return new UV(U, V);
        }

        /// <summary>
        /// Create new object instance.
        /// </summary>
        public static AnalysisResultUVXml Create(UV uv, double value)
        {
            AnalysisResultUVXml childXml = new AnalysisResultUVXml();
            childXml.U = uv.U;
            childXml.V = uv.V;
            childXml.Value = value;
            return childXml;
        }
    }

    /// <summary>
    /// Contains the analysis result data for particular <see cref="Reference"/> instance.
    /// </summary>
    [XmlRoot("Face")]
    public class AnalysisResultFaceXml
    {
        /// <summary>
        /// Related <see cref="Reference"/> instance id in unique format (same as for <see cref="Reference.ConvertToStableRepresentation"/>.
        /// </summary>
        [XmlElement("UID")]
        public string UID { get; set; }

        /// <summary>
        /// The analysis result <see cref="UV"/> data collection.
        /// </summary>
        [XmlArrayItem("UV")]
        public AnalysisResultUVXml[] UVs { get; set; }

        /// <summary>
        /// Convert <see cref="AnalysisResultUV"/> instance to <see cref="AnalysisResultFaceXml"/> instance.
        /// </summary>
        public static AnalysisResultFaceXml Create(AnalysisResultUV uvData)
        {
            if (uvData == null || uvData.UVs.Count != uvData.Values.Count)
                return null;
            List<AnalysisResultUVXml> childList = new List<AnalysisResultUVXml>();
            for (int index = 0; index < uvData.UVs.Count; ++index)
                childList.Add(AnalysisResultUVXml.Create(uvData.UVs.ElementAt(index), uvData.Values.ElementAt(index)));
            AnalysisResultFaceXml analysisResultFaceXml = new AnalysisResultFaceXml();
            analysisResultFaceXml.UID = uvData.UID;
            analysisResultFaceXml.UVs = childList.ToArray();
            return analysisResultFaceXml;
        }
    }

    /// <summary>
    /// Holds a <see cref="AnalysisResultXml"/>  loaded from .xml file.
    /// </summary>
    [XmlRoot("AnalysisResult")]
    public partial class AnalysisResultXml
    {
        /// <summary>
        /// Actual analysis result object version.
        /// </summary>
        public const int ANALYSIS_RESULT_VERSION = 1;

        /// <summary>
        /// Actual analysis result object version.
        /// </summary>
        [XmlElement("Version")]
        public int Version { get; set; }

        /// <summary>
        /// Is analysis result active (displayed).
        /// </summary>
        [XmlElement("IsActive")]
        public bool IsActive { get; set; }

        /// <summary>
        /// The related view name.
        /// </summary>
        [XmlElement("View")]
        public string View { get; set; }

        /// <summary>
        /// The analysis result type (<see cref="LayoutElementType"/> type).
        /// </summary>
        [XmlElement("Type")]
        public int Type { get; set; }

        /// <summary>
        /// The analysis result subtype (<see cref="LayoutElementType"/> type).
        /// </summary>
        [XmlElement("SubType")]
        public int SubType { get; set; }

        /// <summary>
        /// The analysis result name.
        /// </summary>
        [XmlElement("Name")]
        public string Name { get; set; }

        /// <summary>
        /// The analysis result description.
        /// </summary>
        [XmlElement("Description")]
        public string Description { get; set; }

        /// <summary>
        /// The analysis result colors data (<see cref="Color"/> type).
        /// </summary>
        [XmlElement("ColorData")]
        public string ColorData { get; set; }

        /// <summary>
        /// Additional data. Currently not used!
        /// </summary>
        [XmlArray("Content")]
        public object[] Content { get; set; }

        /// <summary>
        /// Analysis results data collection (one for each object instance which is analyzed).
        /// </summary>
        [XmlArrayItem("Face")]
        public AnalysisResultFaceXml[] Faces { get; set; }

        /// <summary>
        /// Create new object instance from separated data parameters.
        /// </summary>
        public static AnalysisResultXml Create(
          bool active,
          string view,
          int type,
          int subType,
          string name,
          string description,
          string colorData,
          object[] content,
          List<AnalysisResultUV> uvs)
        {
            if (string.IsNullOrEmpty(view) || string.IsNullOrEmpty(name) || (description == null || string.IsNullOrEmpty(colorData)) || (content == null || uvs == null || uvs.Count == 0))
                return null;
            List<AnalysisResultFaceXml> childList = new List<AnalysisResultFaceXml>();
            foreach (AnalysisResultUV uv in uvs)
            {
                AnalysisResultFaceXml xml = AnalysisResultFaceXml.Create(uv);
                if (xml == null)
                    return null;
                childList.Add(xml);
            }
            AnalysisResultXml analysisResultXml = new AnalysisResultXml();
            analysisResultXml.Version = 1;
            analysisResultXml.IsActive = active;
            analysisResultXml.View = view;
            analysisResultXml.Type = type;
            analysisResultXml.SubType = subType;
            analysisResultXml.Name = name;
            analysisResultXml.Description = description;
            analysisResultXml.ColorData = colorData;
            analysisResultXml.Content = content;
            analysisResultXml.Faces = childList.ToArray();
            return analysisResultXml;
        }

        /// <summary>
        /// Creates new .xml file from data model instance.
        /// </summary>
        /// <param name="path">File path</param>
        /// <returns> <c>true</c> if file was successfully created</returns>
        public bool Save(string path)
        {
            try
            {
                System.Xml.Serialization.XmlSerializer serializer = new System.Xml.Serialization.XmlSerializer(typeof(AnalysisResultXml));
                FileStream fileStream = new FileStream(path, System.IO.FileMode.Create);
                try { serializer.Serialize(fileStream, this); }
                finally { if (fileStream != null) fileStream.Close(); }
                return true;
            }
            catch (Exception ex)
            {
                TaskDialog.Show("Error", ex.ToString());
                return false;
            }
        }

        /// <summary>
        /// Loads .xml file to class instance.
        /// </summary>
        /// <param name="path">File path</param>
        /// <returns><see cref="AnalysisResultXml"/> instance.</returns>
        public static AnalysisResultXml Load(string path)
        {
            if (string.IsNullOrEmpty(path))
                return null;
            try
            {
                AnalysisResultXml resultXml = null;
                System.Xml.Serialization.XmlSerializer serializer = new System.Xml.Serialization.XmlSerializer(typeof(AnalysisResultXml));
                FileStream fileStream = new FileStream(path, System.IO.FileMode.Open);
                try { resultXml = serializer.Deserialize(fileStream) as AnalysisResultXml; }
                finally { if (fileStream != null) fileStream.Close(); }
                return resultXml != null ? resultXml.Validate() : null;
            }
            catch (Exception ex)
            {
                TaskDialog.Show("Error", ex.ToString());
                return null;
            }
        }

        /// <summary>
        /// Perform .xml data file validation
        /// </summary>
        protected virtual AnalysisResultXml Validate()
        {
            if (Version <= 0 
                || string.IsNullOrEmpty(View) 
                || string.IsNullOrEmpty(Name) 
                || (string.IsNullOrEmpty(ColorData) 
                || Faces.Length == 0))
                return null;
            foreach (AnalysisResultFaceXml face in Faces)
            {
                if (string.IsNullOrEmpty(face.UID) 
                    || face.UVs == null 
                    || face.UVs.Length == 0)
                    return null;
            }
            ColorData = ColorData.Replace(',', '.');
            return !Upgrade() ? null : this;
        }

        /// <summary>
        /// Perform <see cref="AnalysisResultXml"/> version validation.
        /// </summary>
        protected virtual bool Upgrade()
        {
            if (Version > 1)
                return false;
            if (Version == 1)
                return true;
            return false;
        }
    }
}
