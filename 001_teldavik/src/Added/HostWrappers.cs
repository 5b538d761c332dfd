// Added: the add-in's thin helpers over the host API that its files call (TeldaVik_* accessors, Utilities.*,
// material/unit helpers, translator progress helpers). Each does the one host call its name says.
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using Autodesk.Revit.ApplicationServices;
using Autodesk.Revit.DB;
using Autodesk.Revit.DB.Analysis;
using Autodesk.Revit.DB.Architecture;
using Application = Autodesk.Revit.ApplicationServices.Application;

namespace teldavik
{
    /// <summary>
    /// Static wrappers, most making one host call each, through which the add-in reads versions,
    /// documents, parameters, site locations, links, family instances and materials, creates
    /// thermal property sets, drives the progress bar and builds viewer attributes. The only shared
    /// state is RevState.WindowsGUISettings.Lot_Dimensions, whose Unit eUnit.GUIUnitsToFtLbPound
    /// converts from, and the fixed name set in aw_utils. Some wrappers map a null element or a
    /// missing value to an empty string, 0 or InvalidElementId; others dereference their argument
    /// and throw on null. Wrappers that change a document need a transaction the caller has
    /// started, such as one from TeldaVik_2025_Application.CreateTransaction.
    /// </summary>
    public static class TeldaVik_Application
    {
        /// <summary>Two-digit version of the host ("2025" → "25").</summary>
        public static string get_version(Application app) => app.VersionNumber.Length > 2 ? app.VersionNumber.Substring(2) : app.VersionNumber;
        /// <summary>
        /// The full version text as the host reports it, for example "2025", which get_version
        /// shortens to "25".
        /// </summary>
        public static string get_primary_version(Application app) => app.VersionNumber;
        /// <summary>
        /// This is the version of the add-in's own assembly, not of the host.
        /// </summary>
        public static string get_teldavik_version(Application app) => typeof(TeldaVik_Application).Assembly.GetName().Version.ToString();
    }

    public static class TeldaVik_2025_Application
    {
        /// <summary>Folder of the thermal-bridge families shipped with the add-in.</summary>
        public static object GetThermalBridgeFolderDirectory() => System.IO.Path.Combine(Aw_Application.AWDataFolder, "ThermalBridges");

        /// <summary>
        /// The transaction comes back unstarted: the caller must Start it before loading a family,
        /// Commit or RollBack it afterwards, and dispose it. The name given here is what the host
        /// shows in its undo list.
        /// </summary>
        public static Transaction CreateTransaction(Document doc) => new Transaction(doc, "Load thermal bridge family");
    }

    public static class TeldaVik_Element
    {
        public static Document get_document(Element e) => e.Document;
    }

    public static class TeldaVik_ProjectInfo
    {
        public static ProjectInfo get_project_info(Document doc) => doc.ProjectInformation;
        public static string get_title(Document doc) => doc.Title;
    }

    public static class TeldaVik_ParameterElement
    {
        /// <summary>
        /// A null element gives null instead of throwing, and an element without a parameter of
        /// that GUID also gives null, so callers test the result, for example with
        /// TeldaVik_Parameter.is_empty.
        /// </summary>
        public static Parameter get_parameter(Element e, Guid guid) => e == null ? null : e.get_Parameter(guid);
    }

    public static class TeldaVik_Parameter
    {
        /// <summary>
        /// This counts as empty when the parameter is missing, has no value, or its text is null or
        /// "". A text parameter holding "A" is not empty.
        /// </summary>
        public static bool is_empty(Parameter p) => p == null || !p.HasValue || string.IsNullOrEmpty(p.AsString());
        /// <summary>
        /// Unlike is_empty, this has no null check, so a missing parameter throws
        /// NullReferenceException.
        /// </summary>
        public static string as_string(Parameter p) => p.AsString();
    }

    public static class TeldaVik_ProjectLocation
    {
        public static ProjectLocation get_current_location(Document doc) => doc.ActiveProjectLocation;
        public static SiteLocation get_active_site_location(ProjectLocation location) => location.GetSiteLocation();
        /// <summary>
        /// Latitude and Longitude come back in radians, as the host stores them, not in degrees.
        /// </summary>
        public static double get_latitude(SiteLocation site) => site.Latitude;
        public static double get_longitude(SiteLocation site) => site.Longitude;
        public static ProjectPosition get_project_position_from_project_location(ProjectLocation location, XYZ point) => location.GetProjectPosition(point);
    }

    public static class TeldaVik_EnergyDataSettings
    {
        public static EnergyDataSettings get_energy_data_setting(Document doc) => EnergyDataSettings.GetFromDocument(doc);
        public static gbXMLBuildingType get_building(EnergyDataSettings settings) => settings.BuildingType;
    }

    public static class TeldaVik_RevitLinkInstance
    {
        /// <summary>
        /// GetLinkDocument returns null while the link is unloaded, so callers check before reading
        /// the linked model.
        /// </summary>
        public static Document get_revit_link_document(RevitLinkInstance link) => link.GetLinkDocument();
        /// <summary>
        /// The total transform includes the link's placement in the host document, so it maps
        /// points from linked-model coordinates into host coordinates. Apply it with
        /// Utilities.Matrix.Transform.
        /// </summary>
        public static Transform get_transform(RevitLinkInstance link) => link.GetTotalTransform();
    }

    public static class TeldaVik_FamilyInstance
    {
        /// <summary>True for a family instance hosted by a molding/sweep (a host that is not a wall, floor, roof or ceiling).</summary>
        public static bool get_molding_hosting(Element e)
        {
            FamilyInstance fi = e as FamilyInstance;
            // A door hosted in a wall gives false, while an instance hosted on any other kind of
            // element gives true. An unhosted instance, or an element that is not a
            // FamilyInstance, gives false.
            return fi != null && fi.Host != null && !(fi.Host is Wall || fi.Host is Floor || fi.Host is RoofBase || fi.Host is Ceiling);
        }

        /// <summary>Id of the curtain-wall host of a mullion (0 when none).</summary>
        public static long get_mullion_host(Element e)
        {
            Mullion mullion = e as Mullion;
            // Id.Value is the host element id as a long. A non-mullion element, which makes the
            // cast give null, or a mullion without a host both give 0.
            return mullion == null || mullion.Host == null ? 0 : mullion.Host.Id.Value;
        }
    }

    public static class TeldaVik_SpatialElement
    {
        public static double get_area(SpatialElement e) => e.Area;
    }

    public static class Utilities
    {
        public static class Matrix
        {
            /// <summary>
            /// OfPoint applies the translation as well as the rotation, so this is the call for
            /// positions, not for directions.
            /// </summary>
            public static XYZ Transform(Transform transform, XYZ point) => transform.OfPoint(point);
        }

        public static class GeometryHelper
        {
            /// <summary>
            /// get_Geometry can return null when the element has no geometry for these options, so
            /// callers check before iterating.
            /// </summary>
            public static GeometryElement getGeometryElementFromElement(Element element, Options options) => element.get_Geometry(options);
        }

        public static class ElementHelper
        {
            public static string GetName(Element element) => element == null ? string.Empty : element.Name;

            public static string GetFamilyName(Element element)
            {
                if (element is FamilyInstance fi) return fi.Symbol.Family.Name;
                if (element is FamilySymbol symbol) return symbol.Family.Name;
                if (element is Autodesk.Revit.DB.Family family) return family.Name;
                Element type = element == null ? null : element.Document.GetElement(element.GetTypeId());
                // The checks run from most to least specific. An instance, a type or a family
                // gives the family name. Any other element falls back to its type element: a
                // FamilySymbol type gives its family name, another type such as a wall type gives
                // that type's name, and no type or a null element gives "".
                return type is FamilySymbol fs ? fs.Family.Name : type == null ? string.Empty : type.Name;
            }
        }

        public static class NameGet
        {
            /// <summary>
            /// A null element throws, while an element without a category, such as some internal
            /// elements, gives "".
            /// </summary>
            public static string GetCategoryName(Element element) => element.Category == null ? string.Empty : element.Category.Name;
        }

        public static class Family
        {
            public static Element GetFamily(Element element)
            {
                if (element is FamilyInstance fi) return fi.Symbol.Family;
                // For anything but a family instance this returns the type element, not a family;
                // a wall, for example, gives its wall type. A null element gives null.
                return element == null ? null : element.Document.GetElement(element.GetTypeId());
            }

            public static Element GetHost(Element element)
            {
                // An unhosted family instance gives null here, the same as any element that is
                // neither an instance nor a panel.
                if (element is FamilyInstance fi) return fi.Host;
                if (element is Panel panel) return panel.Host;
                return null;
            }
        }

        public static class Parameters
        {
            public static ElementId GetValueAsElementId(Parameter parameter) => parameter.AsElementId();

            public static string GetTypeName(Element element)
            {
                // Unlike ElementHelper this has no null guard on the element. An element without a
                // type gives "" because GetElement finds nothing for an invalid id.
                Element type = element.Document.GetElement(element.GetTypeId());
                return type == null ? string.Empty : type.Name;
            }
        }

        public static class MaterialGet
        {
            /// <summary>The material's colour as 0xRRGGBB (0 when black or not set).</summary>
            public static int GetColor(Material material)
            {
                Color c = material.Color;
                // The channels are packed into one int. For example, Red 200, Green 100, Blue 50
                // gives (200<<16)|(100<<8)|50 = 13107200+25600+50 = 13132850 (0xC86432). Pure
                // black also gives 0, so 0 cannot tell black from an unset colour.
                return c == null || !c.IsValid ? 0 : (c.Red << 16) | (c.Green << 8) | c.Blue;
            }
        }
    }

    public static class Unicode
    {
        public static string Get_element_name(Element element) => element.Name;
    }

    public static class Revit_utilities
    {
        /// <summary>
        /// The value is converted from the given unit into the host's internal units. For example,
        /// 1000 in millimetres gives about 3.2808 feet.
        /// </summary>
        public static double Revit_to_Internal_unit(double value, ForgeTypeId unit) => UnitUtils.ConvertToInternalUnits(value, unit);

        public static bool Does_material_exist(Document doc, string name) => Get_material_id(doc, name) != ElementId.InvalidElementId;

        public static ElementId Get_material_id(Document doc, string name)
        {
            // This runs a fresh collector on every call and takes the first material whose name
            // matches exactly, case included. Does_material_exist pays for the same scan again.
            Material m = new FilteredElementCollector(doc).OfClass(typeof(Material)).Cast<Material>().FirstOrDefault(x => x.Name == name);
            return m == null ? ElementId.InvalidElementId : m.Id;
        }

        /// <summary>
        /// The asset exists only in memory until Create_material_thermal_property_set or
        /// Utility_Application.registerThermalPropertySet stores it in a document.
        /// </summary>
        public static ThermalAsset Get_material_thermal_asset(string name, ThermalMaterialType type) => new ThermalAsset(name, type);

        public static void Create_material_thermal_property_set(Document doc, ThermalAsset asset, ref PropertySetElement element)
        {
            // Creating the element changes the document, so a started transaction is required.
            // Whatever element the ref variable held before is replaced.
            element = PropertySetElement.Create(doc, asset);
        }
    }

    public static class Utility_Material
    {
        public static Parameter get_parameter(Material material, Guid guid) => material == null ? null : material.get_Parameter(guid);
        public static bool is_parameter_available(Parameter p) => p != null && p.HasValue;
        /// <summary>
        /// Integer storage is read directly. Any other storage is parsed from its text, so "3"
        /// gives 3, while "abc" or a null text gives 0. A null parameter throws.
        /// </summary>
        public static int get_category_by_int(Parameter p) => p.StorageType == StorageType.Integer ? p.AsInteger() : int.TryParse(p.AsString(), out int v) ? v : 0;
        /// <summary>
        /// Assigning the id changes the document and so needs an open transaction. The id is
        /// expected to be that of a PropertySetElement holding a thermal asset.
        /// </summary>
        public static void set_thermal_asset(Material material, ElementId property_set) => material.ThermalAssetId = property_set;
    }

    public static class Utility_Revit
    {
        public static string get_material_class_name(Material material) => material.MaterialClass;
    }

    public static class Utility_Application
    {
        /// <summary>
        /// This builds the same kind of in-memory asset as
        /// Revit_utilities.Get_material_thermal_asset; registerThermalPropertySet stores it.
        /// </summary>
        public static ThermalAsset getNewThermalAsset(string name, ThermalMaterialType type) => new ThermalAsset(name, type);
        public static PropertySetElement registerThermalPropertySet(Document doc, ThermalAsset asset) => PropertySetElement.Create(doc, asset);
    }

    /// <summary>Display units of the thermal dialog: values are typed in the viewer's SI units.</summary>
    public static class RevState
    {
        public static class WindowsGUISettings
        {
            /// <summary>
            /// This is one instance for the whole process, so setting its Unit changes how every
            /// later GUIUnitsToFtLbPound call reads its input.
            /// </summary>
            public static readonly DisplayUnits Lot_Dimensions = new DisplayUnits();
        }

        public sealed class DisplayUnits
        {
            /// <summary>The unit the values are typed in (null: the host's internal units).</summary>
            public ForgeTypeId Unit = null;
        }
    }

    public static class eUnit
    {
        /// <summary>
        /// A null unit means the value is already in internal units and is returned unchanged.
        /// Otherwise, 0.2 in metres, for example, gives about 0.656 feet.
        /// </summary>
        public static double GUIUnitsToFtLbPound(double value, ForgeTypeId unit) => unit == null ? value : UnitUtils.ConvertToInternalUnits(value, unit);
    }

    public static class DoubleOp
    {
        /// <summary>
        /// Math.Round uses banker's rounding and the invariant culture always writes a dot. With a
        /// precision of 2, 3.14159 gives "3.14" and 0.125 gives "0.12". A precision outside 0 to 15
        /// throws ArgumentOutOfRangeException.
        /// </summary>
        public static string ToStringWithDecimals(double value) => Math.Round(value, AWLink.aw_api.global_precision).ToString(CultureInfo.InvariantCulture);
    }

    public static class Aw_Math
    {
        public static XYZ aw_xyz(double x, double y, double z) => new XYZ(x, y, z);
        /// <summary>
        /// The product is a × b, so a point it transforms passes through b first and then through
        /// a.
        /// </summary>
        public static Transform aw_transform_preconcatenate(Transform a, Transform b) => a.Multiply(b);
    }

    public static class Aw_Minimal
    {
        /// <summary>
        /// A missing key returns false and leaves value at default(V); a null key throws
        /// ArgumentNullException.
        /// </summary>
        public static bool aw_map_value_exists<K, V>(Dictionary<K, V> map, K key, out V value) => map.TryGetValue(key, out value);
    }

    /// <summary>The translator's progress on the add-in's progress bar.</summary>
    public static class Aw_WinForm
    {
        public static string get_progress_caption() => Properties.Resources.ProgressStepText;
        public static void set_progress_maximum_value(aw_global_progress_bar bar, int steps) => bar.set_steps(steps);
        /// <summary>
        /// The caption and the count are passed straight to the bar's start_step.
        /// </summary>
        public static void start_progress(aw_global_progress_bar bar, string caption, int count) => bar.start_step(caption, count);
    }

    public static class Aw_Hash_Data
    {
        public static void progress_up(aw_global_progress_bar bar) => bar.increment_step();
        public static void complete_progress(aw_global_progress_bar bar) => bar.finish_step();
    }

    public static class aw_velement
    {
        /// <summary>
        /// The geometry comes back already placed by the instance's transform, in the coordinates
        /// of the element's document.
        /// </summary>
        public static GeometryElement get_instance_geometryelement(GeometryInstance instance) => instance.GetInstanceGeometry();

        /// <summary>The platform attribute of an element: its unique id and transparency, then the caller's extra text.</summary>
        public static string get_platform(aw_translator translator, Element element, bool transparency, Func<string, string> assign)
        {
            // For UniqueId "X" and transparency true, the result is <att k="platform_id" v="X"
            // /><att k="transparency" v="1" />. If assign is given, its return value replaces this
            // text entirely.
            string att = "<att k=\"platform_id\" v=\"" + element.UniqueId + "\" /><att k=\"transparency\" v=\"" + (transparency ? "1" : "0") + "\" />";
            return assign == null ? att : assign(att);
        }
    }

    public static class aw_utils
    {
        /// <summary>
        /// The lookup uses only the name, and the set compares case-sensitively, so "mesh" gives
        /// true and "Mesh" gives false.
        /// </summary>
        private static readonly HashSet<string> node_parameters = new HashSet<string> { "material", "shader", "mesh", "level", "room" };

        /// <summary>True when the XML child of this name holds the id of another node.</summary>
        public static bool is_node_parameter(string type, string name) => node_parameters.Contains(name);
    }

    public static class AppDomainUtil
    {
        /// <summary>
        /// This is the folder of the add-in's own DLL, not the host's folder.
        /// </summary>
        public static string GetAssemblyDirectory() => System.IO.Path.GetDirectoryName(typeof(AppDomainUtil).Assembly.Location);
    }
}
