// Stands in for the CAD host's add-in API: categories, shared parameter files, parameter bindings, type ids and units.
using System;
using System.Collections;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Text;

namespace Autodesk.Revit.DB
{
    public enum CategoryType { Invalid, Model, Annotation, Internal, AnalyticalModel }

    public class Category : APIObject
    {
        internal Category(Document document, BuiltInCategory bic)
        {
            BuiltInCategory = bic;
            Id = new ElementId(bic);
            // The name is the enum member's name without its prefix, so OST_MechanicalEquipment
            // becomes MechanicalEquipment; the host gives the category's localized display name,
            // which can differ and can contain spaces.
            var n = bic.ToString();
            Name = n.StartsWith("OST_") ? n.Substring(4) : n;
            switch (bic)
            {
                case BuiltInCategory.OST_AnalyticSpaces:
                case BuiltInCategory.OST_AnalyticSurfaces:
                    CategoryType = CategoryType.AnalyticalModel; break;
                case BuiltInCategory.OST_Views:
                    CategoryType = CategoryType.Annotation; break;
                case BuiltInCategory.OST_Materials:
                case BuiltInCategory.OST_ProjectInformation:
                    CategoryType = CategoryType.Internal; break;
                default:
                    CategoryType = CategoryType.Model; break;
            }
        }

        public ElementId Id { get; }
        public string Name { get; }
        public BuiltInCategory BuiltInCategory { get; }
        public CategoryType CategoryType { get; }
        public Material Material { get; }

        public bool get_AllowsVisibilityControl(View view) => CategoryType == CategoryType.Model || CategoryType == CategoryType.AnalyticalModel || CategoryType == CategoryType.Annotation;
        public bool get_Visible(View view) => view == null || !view.HiddenCategories.Contains(Id.Value);
        public void set_Visible(View view, bool visible)
        {
            if (view == null) return;
            if (visible) view.HiddenCategories.Remove(Id.Value); else view.HiddenCategories.Add(Id.Value);
        }

        public static Category GetCategory(Document document, BuiltInCategory categoryId) => document.Settings.Categories.get_Item(categoryId);
        public static Category GetCategory(Document document, ElementId categoryId) => document.Settings.Categories.FirstOrDefault(c => c.Id == categoryId);

        public override bool Equals(object obj) => obj is Category c && c.Id == Id;
        public override int GetHashCode() => Id.GetHashCode();
    }

    public class Categories : APIObject, IEnumerable<Category>
    {
        private readonly Dictionary<BuiltInCategory, Category> _items = new Dictionary<BuiltInCategory, Category>();
        internal Categories(Document document)
        {
            foreach (BuiltInCategory bic in Enum.GetValues(typeof(BuiltInCategory)))
                if (bic != BuiltInCategory.INVALID && !_items.ContainsKey(bic)) _items[bic] = new Category(document, bic);
        }
        public Category get_Item(BuiltInCategory categoryId) => _items.TryGetValue(categoryId, out var c) ? c : null;
        public Category get_Item(string name) => _items.Values.FirstOrDefault(c => c.Name == name);
        public IEnumerator<Category> GetEnumerator() => _items.Values.GetEnumerator();
        IEnumerator IEnumerable.GetEnumerator() => GetEnumerator();
    }

    public class CategorySet : APIObject, IEnumerable
    {
        private readonly List<Category> _items = new List<Category>();
        public bool Insert(Category category)
        {
            if (category == null || Contains(category)) return false;
            _items.Add(category);
            return true;
        }
        public bool Contains(Category category) => category != null && _items.Any(c => c.Id == category.Id);
        public IEnumerator GetEnumerator() => _items.GetEnumerator();
    }

    // ---- bindings ----

    public abstract class Binding : APIObject { }

    public class ElementBinding : Binding
    {
        internal ElementBinding(CategorySet categories) { Categories = categories ?? new CategorySet(); }
        public CategorySet Categories { get; set; }
    }

    public class InstanceBinding : ElementBinding
    {
        public InstanceBinding(CategorySet categorySet) : base(categorySet) { }
    }

    public class TypeBinding : ElementBinding
    {
        public TypeBinding(CategorySet categorySet) : base(categorySet) { }
    }

    public class BindingMap : APIObject
    {
        private readonly Document _document;
        internal readonly Dictionary<Definition, Binding> Entries = new Dictionary<Definition, Binding>();
        internal BindingMap(Document document) { _document = document; }

        private Definition Key(Definition key)
        {
            if (key is ExternalDefinition e)
                return Entries.Keys.FirstOrDefault(k => k is ExternalDefinition x && x.GUID == e.GUID);
            return Entries.Keys.FirstOrDefault(k => k == key || k.Name == key.Name);
        }

        public bool Contains(Definition key) => key != null && Key(key) != null;

        /// <summary>
        /// This stub ignores groupTypeId, whereas the host puts the bound parameter under that
        /// group.
        /// </summary>
        public bool Insert(Definition key, Binding item, ForgeTypeId groupTypeId)
        {
            if (key == null || item == null) throw new Autodesk.Revit.Exceptions.ArgumentNullException(key == null ? "key" : "item");
            if (Contains(key)) return false;
            Entries[key] = item;
            if (key is ExternalDefinition ext && SharedParameterElement.Lookup(_document, ext.GUID) == null)
                _document.AddElement(new SharedParameterElement { Name = ext.Name, Definition = ext });
            else if (!(key is ExternalDefinition) && !_document.AllElements.OfType<ParameterElement>().Any(p => p.Name == key.Name))
                _document.AddElement(new ParameterElement { Name = key.Name });
            return true;
        }


        public bool Remove(Definition key)
        {
            var k = key == null ? null : Key(key);
            if (k == null) return false;
            Entries.Remove(k);
            foreach (var e in _document.AllElements)
                e.OwnParameters.RemoveAll(p => p.Definition == k || (k is ExternalDefinition x && p.IsShared && p.GUID == x.GUID));
            return true;
        }

        internal ElementId IdOf(Definition def)
        {
            if (def is ExternalDefinition e) return SharedParameterElement.Lookup(_document, e.GUID)?.Id ?? ElementId.InvalidElementId;
            return _document.AllElements.OfType<ParameterElement>().FirstOrDefault(p => p.Name == def.Name)?.Id ?? ElementId.InvalidElementId;
        }
    }

    // ---- shared parameter files (plain tab-separated text of the stand-in's own) ----

    public class ExternalDefinitionCreationOptions
    {
        public ExternalDefinitionCreationOptions(string name, ForgeTypeId dataType)
        {
            Name = name;
            Type = dataType;
        }
        public string Name { get; set; }
        public ForgeTypeId Type { get; set; }
        public Guid GUID { get; set; } = Guid.Empty;
        public bool Visible { get; set; } = true;
        public bool UserModifiable { get; set; } = true;
        public string Description { get; set; } = string.Empty;
    }

    public class DefinitionFile : APIObject
    {
        internal DefinitionFile(string filename) { Filename = filename; Groups = new DefinitionGroups(this); }
        public string Filename { get; }
        public DefinitionGroups Groups { get; }

        internal static DefinitionFile Open(string filename)
        {
            if (string.IsNullOrEmpty(filename) || !File.Exists(filename)) return null;
            var file = new DefinitionFile(filename);
            var groups = new Dictionary<string, DefinitionGroup>();
            foreach (var raw in File.ReadAllLines(filename, Encoding.UTF8))
            {
                if (raw.Length == 0 || raw[0] == '#') continue;
                // Only this stub's own GROUP and PARAM rows are read. Any other row throws,
                // including the header and asterisk-led META, GROUP and PARAM rows of a shared
                // parameter file written by the host, so such a file does not load here.
                var f = raw.Split('\t');
                if (f[0] == "GROUP" && f.Length >= 3)
                    groups[f[1]] = file.Groups.Add(f[2]);
                else if (f[0] == "PARAM" && f.Length >= 7 && groups.TryGetValue(f[4], out var g))
                {
                    var o = new ExternalDefinitionCreationOptions(f[2], new ForgeTypeId(f[3]))
                    {
                        GUID = new Guid(f[1]),
                        Visible = f[5] == "1",
                        UserModifiable = f[6] == "1",
                        Description = f.Length > 7 ? f[7] : string.Empty
                    };
                    g.Definitions.Add(o);
                }
                else
                    throw new Autodesk.Revit.Exceptions.InvalidOperationException("The shared parameter file is not well formed.");
            }
            return file;
        }

        internal void Save()
        {
            var sb = new StringBuilder();
            sb.Append("# shared parameters\n");
            var groups = Groups.ToList();
            for (int i = 0; i < groups.Count; i++) sb.Append("GROUP\t").Append(i + 1).Append('\t').Append(groups[i].Name).Append('\n');
            for (int i = 0; i < groups.Count; i++)
                foreach (ExternalDefinition d in groups[i].Definitions)
                    sb.Append("PARAM\t").Append(d.GUID.ToString()).Append('\t').Append(d.Name).Append('\t').Append(d.GetDataType().TypeId)
                      .Append('\t').Append(i + 1).Append('\t').Append(d.Visible ? "1" : "0").Append('\t').Append(d.UserModifiable ? "1" : "0")
                      .Append('\t').Append(d.Description).Append('\n');
            File.WriteAllText(Filename, sb.ToString(), Encoding.UTF8);
        }
    }

    public class DefinitionGroups : APIObject, IEnumerable<DefinitionGroup>
    {
        private readonly DefinitionFile _file;
        private readonly List<DefinitionGroup> _items = new List<DefinitionGroup>();
        internal DefinitionGroups(DefinitionFile file) { _file = file; }
        public DefinitionGroup get_Item(string name) => _items.FirstOrDefault(g => g.Name == name);

        public DefinitionGroup Create(string name)
        {
            if (get_Item(name) != null) throw new Autodesk.Revit.Exceptions.ArgumentException("A group of that name already exists.");
            var g = Add(name);
            _file.Save();
            return g;
        }

        internal DefinitionGroup Add(string name)
        {
            var g = new DefinitionGroup(_file, name);
            _items.Add(g);
            return g;
        }

        public IEnumerator<DefinitionGroup> GetEnumerator() => _items.GetEnumerator();
        IEnumerator IEnumerable.GetEnumerator() => GetEnumerator();
    }

    public class DefinitionGroup : APIObject
    {
        internal DefinitionGroup(DefinitionFile file, string name) { Name = name; Definitions = new Definitions(file, this); }
        public string Name { get; }
        public Definitions Definitions { get; }
    }

    public class Definitions : APIObject, IEnumerable<Definition>
    {
        private readonly DefinitionFile _file;
        private readonly DefinitionGroup _group;
        private readonly List<Definition> _items = new List<Definition>();
        internal Definitions(DefinitionFile file, DefinitionGroup group) { _file = file; _group = group; }
        public Definition get_Item(string name) => _items.FirstOrDefault(d => d.Name == name);

        public Definition Create(ExternalDefinitionCreationOptions option)
        {
            if (option == null) throw new Autodesk.Revit.Exceptions.ArgumentNullException(nameof(option));
            if (string.IsNullOrEmpty(option.Name) || get_Item(option.Name) != null)
                throw new Autodesk.Revit.Exceptions.ArgumentException("The name of the definition is empty or already used in this group.");
            var d = Add(option);
            _file.Save();
            return d;
        }

        internal Definition Add(ExternalDefinitionCreationOptions option)
        {
            var d = new ExternalDefinition(option, _group);
            _items.Add(d);
            return d;
        }

        public IEnumerator<Definition> GetEnumerator() => _items.GetEnumerator();
        IEnumerator IEnumerable.GetEnumerator() => GetEnumerator();
    }

    // ---- type ids and units ----

    public class ForgeTypeId : IEquatable<ForgeTypeId>
    {
        public ForgeTypeId() { TypeId = string.Empty; }
        public ForgeTypeId(string typeId) { TypeId = typeId ?? string.Empty; }
        public string TypeId { get; }
        public bool Empty() => TypeId.Length == 0;
        public bool Equals(ForgeTypeId other) => !(other is null) && other.TypeId == TypeId;
        public override bool Equals(object obj) => Equals(obj as ForgeTypeId);
        public override int GetHashCode() => TypeId.GetHashCode();
        public override string ToString() => TypeId;
        public static bool operator ==(ForgeTypeId a, ForgeTypeId b) => a is null ? b is null : a.Equals(b);
        public static bool operator !=(ForgeTypeId a, ForgeTypeId b) => !(a == b);
    }

    /// <summary>
    /// Only two groups are defined here, and all ids in this and the spec and unit classes below
    /// are short strings of this stub; the host's identifiers are longer schema strings, so a
    /// TypeId stored from here does not equal the host's.
    /// </summary>
    public static class GroupTypeId
    {
        public static ForgeTypeId General { get; } = new ForgeTypeId("group:general");
        public static ForgeTypeId Data { get; } = new ForgeTypeId("group:data");
    }

    public static class SpecTypeId
    {
        public static ForgeTypeId Number { get; } = new ForgeTypeId("spec:number");
        public static ForgeTypeId Length { get; } = new ForgeTypeId("spec:length");
        public static ForgeTypeId Area { get; } = new ForgeTypeId("spec:area");
        public static ForgeTypeId Volume { get; } = new ForgeTypeId("spec:volume");
        public static ForgeTypeId Angle { get; } = new ForgeTypeId("spec:angle");

        public static class String
        {
            public static ForgeTypeId Text { get; } = new ForgeTypeId("spec:text");
            public static ForgeTypeId MultilineText { get; } = new ForgeTypeId("spec:multilinetext");
            public static ForgeTypeId Url { get; } = new ForgeTypeId("spec:url");
        }

        public static class Boolean
        {
            public static ForgeTypeId YesNo { get; } = new ForgeTypeId("spec:yesno");
        }

        public static class Int
        {
            public static ForgeTypeId Integer { get; } = new ForgeTypeId("spec:integer");
        }

        public static class Reference
        {
            public static ForgeTypeId Material { get; } = new ForgeTypeId("spec:material");
            public static ForgeTypeId Image { get; } = new ForgeTypeId("spec:image");
        }

        internal static StorageType StorageOf(ForgeTypeId spec)
        {
            if (spec == null || spec.Empty()) return StorageType.None;
            if (spec == String.Text || spec == String.MultilineText || spec == String.Url) return StorageType.String;
            if (spec == Boolean.YesNo || spec == Int.Integer) return StorageType.Integer;
            if (spec == Reference.Material || spec == Reference.Image) return StorageType.ElementId;
            return StorageType.Double;
        }
    }

    public static class UnitTypeId
    {
        public static ForgeTypeId General { get; } = new ForgeTypeId("unit:general");
        public static ForgeTypeId Feet { get; } = new ForgeTypeId("unit:feet");
        public static ForgeTypeId Meters { get; } = new ForgeTypeId("unit:meters");
        public static ForgeTypeId Centimeters { get; } = new ForgeTypeId("unit:centimeters");
        public static ForgeTypeId Millimeters { get; } = new ForgeTypeId("unit:millimeters");
        public static ForgeTypeId SquareMeters { get; } = new ForgeTypeId("unit:squaremeters");
        public static ForgeTypeId CubicMeters { get; } = new ForgeTypeId("unit:cubicmeters");
        public static ForgeTypeId Degrees { get; } = new ForgeTypeId("unit:degrees");
        public static ForgeTypeId Radians { get; } = new ForgeTypeId("unit:radians");
        public static ForgeTypeId Watts { get; } = new ForgeTypeId("unit:watts");
        public static ForgeTypeId WattsPerMeterKelvin { get; } = new ForgeTypeId("unit:wattspermeterkelvin");
        public static ForgeTypeId WattsPerSquareMeterKelvin { get; } = new ForgeTypeId("unit:wattspersquaremeterkelvin");
        public static ForgeTypeId KilogramsPerCubicMeter { get; } = new ForgeTypeId("unit:kilogramspercubicmeter");
        public static ForgeTypeId JoulesPerKilogramDegreeCelsius { get; } = new ForgeTypeId("unit:joulesperkilogramdegreecelsius");
        public static ForgeTypeId Celsius { get; } = new ForgeTypeId("unit:celsius");
        public static ForgeTypeId Kelvin { get; } = new ForgeTypeId("unit:kelvin");
    }

    /// <summary>Internal units are feet-based (length ft, mass kg, time s, temperature K, angle rad).</summary>
    public static class UnitUtils
    {
        private const double Ft = 0.3048;

        // internal = value * factor + offset
        private static readonly Dictionary<string, (double factor, double offset)> Units = new Dictionary<string, (double, double)>
        {
            { UnitTypeId.General.TypeId, (1.0, 0.0) },
            { UnitTypeId.Feet.TypeId, (1.0, 0.0) },
            { UnitTypeId.Meters.TypeId, (1.0 / Ft, 0.0) },
            { UnitTypeId.Centimeters.TypeId, (0.01 / Ft, 0.0) },
            { UnitTypeId.Millimeters.TypeId, (0.001 / Ft, 0.0) },
            { UnitTypeId.SquareMeters.TypeId, (1.0 / (Ft * Ft), 0.0) },
            { UnitTypeId.CubicMeters.TypeId, (1.0 / (Ft * Ft * Ft), 0.0) },
            { UnitTypeId.Degrees.TypeId, (Math.PI / 180.0, 0.0) },
            { UnitTypeId.Radians.TypeId, (1.0, 0.0) },
            { UnitTypeId.Watts.TypeId, (1.0 / (Ft * Ft), 0.0) },                        // kg·m²/s³
            { UnitTypeId.WattsPerMeterKelvin.TypeId, (1.0 / Ft, 0.0) },                 // kg·m/(s³·K)
            { UnitTypeId.WattsPerSquareMeterKelvin.TypeId, (1.0, 0.0) },                // kg/(s³·K)
            { UnitTypeId.KilogramsPerCubicMeter.TypeId, (Ft * Ft * Ft, 0.0) },          // kg/m³
            { UnitTypeId.JoulesPerKilogramDegreeCelsius.TypeId, (1.0 / (Ft * Ft), 0.0) },// m²/(s²·K)
            { UnitTypeId.Celsius.TypeId, (1.0, 273.15) },
            { UnitTypeId.Kelvin.TypeId, (1.0, 0.0) },
        };

        private static (double factor, double offset) Of(ForgeTypeId unitTypeId)
        {
            if (unitTypeId == null) throw new Autodesk.Revit.Exceptions.ArgumentNullException(nameof(unitTypeId));
            // Only the units in the table above convert; any other unit id throws here, though the
            // host converts every unit it defines.
            if (!Units.TryGetValue(unitTypeId.TypeId, out var u))
                throw new Autodesk.Revit.Exceptions.ArgumentException("The identifier is not a unit identifier.");
            return u;
        }


        public static double ConvertToInternalUnits(double value, ForgeTypeId unitTypeId)
        {
            var u = Of(unitTypeId);
            return value * u.factor + u.offset;
        }

        public static double ConvertFromInternalUnits(double value, ForgeTypeId unitTypeId)
        {
            var u = Of(unitTypeId);
            return (value - u.offset) / u.factor;
        }


        internal static ForgeTypeId DisplayUnitFor(ForgeTypeId spec)
        {
            if (spec == SpecTypeId.Length) return UnitTypeId.Meters;
            if (spec == SpecTypeId.Area) return UnitTypeId.SquareMeters;
            if (spec == SpecTypeId.Volume) return UnitTypeId.CubicMeters;
            if (spec == SpecTypeId.Angle) return UnitTypeId.Degrees;
            return null;
        }
    }
}
