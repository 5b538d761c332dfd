using Autodesk.Revit.DB;
using Autodesk.Revit.DB.Analysis;
using System.Collections.Generic;
using System.Linq;
using System.Xml.Serialization;

namespace teldavik
{   
    /// <summary>
    /// Holds the analysis result data for particular <see cref="Reference"/> instance.
    /// <para>Has conversion methods for selected <see cref="Document"/> from/to data model instances.</para>
    /// </summary>
    public class AnalysisResultUV
    {
        /// <summary>
        /// Related <see cref="Reference"/> instance id in unique format (same as for <see cref="Reference.ConvertToStableRepresentation"/>.
        /// </summary>
        private string _uid;

        private List<UV> _uvs;

        private List<double> _values;

        /// <summary>
        /// Related <see cref="Reference"/> instance id in unique format (same as for <see cref="Reference.ConvertToStableRepresentation"/>.
        /// </summary>
        public string UID => _uid;

        /// <summary>
        /// Sample points UV.
        /// </summary>
        public List<UV> UVs => _uvs;

        /// <summary>
        /// Sample points value.
        /// </summary>
        public List<double> Values => _values;

        /// <summary>
        /// Dont use it!
        /// </summary>
        private AnalysisResultUV(string uid, List<UV> uvs, List<double> values)
        {
            _uid = uid;
            _uvs = uvs;
            _values = values;
        }

        /// <summary>
        /// Create new object instance.
        /// </summary>
        public static AnalysisResultUV Create(string uid, List<UV> uvs, List<double> values)
        {
            if (string.IsNullOrEmpty(uid) || uvs == null || values == null || uvs.Count == 0 || uvs.Count != values.Count)
                return null;
            return new AnalysisResultUV(uid, uvs, values);
        }

        /// <summary>
        /// Try to find <see cref="Reference"/> instance in selected <see cref="Document"/>.
        /// </summary>
        /// <returns>Founded <see cref="Reference"/> instance.</returns>
        public Reference GetReference(Document document)
        {
            if (document == null) 
                return null;
            return Reference.ParseFromStableRepresentation(document, _uid);
        }

        /// <summary>
        /// Convert sample points data from data model instance to <see cref="FieldDomainPointsByUV"/> instance.
        /// </summary>
        public FieldDomainPointsByUV getUVs()
        {
            return new FieldDomainPointsByUV(_uvs);
        }

        /// <summary>
        /// Convert sample points values from data model instance to <see cref="FieldValues"/> instance.
        /// </summary>
        public FieldValues getValues()
        {
            List<ValueAtPoint> values = new List<ValueAtPoint>();
            foreach (double value in _values)
            {
                List<double> doubleList = new List<double>();
                doubleList.Add(value);
                values.Add(new ValueAtPoint(doubleList));
            }
            return new FieldValues(values);
        }
    }
}
