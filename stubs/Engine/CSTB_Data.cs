// Stand-in for the calculation engine's data-editor metadata (namespace CSTB_Data): the attributes
// the plug-in data classes carry and the common data base class. The stand-in never reads them.
using System;

namespace CSTB_Data
{
    [AttributeUsage(AttributeTargets.Property | AttributeTargets.Field, AllowMultiple = true)]
    public class CSTB_Data_PropertyAttribute : Attribute
    {
        public string Title { get; set; }
        public string Value { get; set; }
        public string Min { get; set; }
        public string Max { get; set; }
        public string Unit { get; set; }
    }

    [AttributeUsage(AttributeTargets.Field | AttributeTargets.Property, AllowMultiple = true)]
    public class CSTB_Data_EnumAttribute : Attribute
    {
        public CSTB_Data_EnumAttribute(string aTitle) { Title = aTitle; }
        public string Title { get; private set; }
    }

    [AttributeUsage(AttributeTargets.Property | AttributeTargets.Field, AllowMultiple = true)]
    public class CSTB_Data_GroupAttribute : Attribute
    {
        public CSTB_Data_GroupAttribute(string aGroupTitle) { GroupTitle = aGroupTitle; }
        public string GroupTitle { get; private set; }
    }

    [AttributeUsage(AttributeTargets.Property | AttributeTargets.Field, AllowMultiple = true)]
    public class CSTB_Data_MatrixAttribute : Attribute
    {
        public int RowsNumber { get; set; }
        public string RowsHeader { get; set; }
        public bool IsColored { get; set; }
    }

    [AttributeUsage(AttributeTargets.Property | AttributeTargets.Field, AllowMultiple = true)]
    public class CSTB_Data_LinkAttribute : Attribute
    {
        public string Title { get; set; }
        public string Link { get; set; }
    }

    /// <summary>Common base of the data objects: an index and a name.</summary>
    public abstract class Data_Object_Base
    {
        protected int m_Id;
        protected string m_Name;

        [CSTB_Data_Property(Title = "Index")]
        public int Index { get { return m_Id; } set { m_Id = value; } }

        [CSTB_Data_Property(Title = "Nom")]
        public string Name { get { return m_Name; } set { m_Name = value; } }
    }
}

namespace CSTB_Data.CSTB_Data_Ext
{
    /// <summary>Marker: the namespace is imported by the plug-ins.</summary>
    internal static class Marqueur { }
}
