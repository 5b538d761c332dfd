/*
 * Parses tilde-separated panel records into PVPanelData objects and makes sure a family type
 * exists for each panel. Create splits each string and hands rows of exactly 14 fields to
 * ValueFromStringsArray. That method converts metre values to Revit internal units and maps them
 * through the given transform. GetPVPanelFamilySymbols reuses a type named after each panel's
 * SymbolName. Otherwise it loads the family from PVPanelPath, or takes the family's first type,
 * and duplicates it with nominal dimensions. ApplyParameters writes the uid and Id onto a placed
 * instance.
 */
using Autodesk.Revit.DB;
using Autodesk.Revit.UI;
using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Linq;

namespace teldavik;

public partial class PVPanelData
{
	private const int PV_PANEL_DATA_LENGTH = 14;

	private const char SEPARATOR_CHAR = '~';

	private static string _cachedPVPanelFolder = "";

	private const string FAMILY_FILE_EXTENSION = ".rfa";

	private static string _pvPanelPath = null;

	private const string PV_PANEL_NAME = "80 x 120 x 6 cm";

	private const string PV_PANEL_SYMBOL_NAME = "Panneau solaire";

	private Document _doc;

	private string _id;

	private string _uid;

	private string _symbolName;

	private string _name;

	private XYZ _base;

	private XYZ _size;

	private XYZ _normal;

	private double _distance;

	private double _rotation;

	private static Dictionary<Document, List<Material>> _materials = new Dictionary<Document, List<Material>>();

	public static string PVPanelFolder
	{
		get
		{
			// The cache only fills when AWDataFolder is non-null; until then an empty string is
			// returned and the folder is rebuilt on the next read.
			if (_cachedPVPanelFolder.Length == 0)
			{
				object folder = Aw_Application.AWDataFolder;
				if (folder != null)
				{
					_cachedPVPanelFolder = Path.Combine(folder.ToString(), Aw_Application._current_document.Application.VersionNumber);
				}
			}
			return _cachedPVPanelFolder;
		}
	}

	public static string PVPanelPath
	{
		get
		{
			// Built once on the first read from whatever PVPanelFolder returns at that moment, and
			// never recomputed afterwards.
			if (_pvPanelPath == null)
			{
				_pvPanelPath = Path.Combine(PVPanelFolder, PVPanelName) + FAMILY_FILE_EXTENSION;
			}
			return _pvPanelPath;
		}
	}

	public static string PVPanelSymbolName => "Panneau solaire";

	public static string PVPanelName => "80 x 120 x 6 cm";

	public string Id => _id;

	public string Uid => _uid;

	public string SymbolName => _symbolName;

	public string Name => _name;

	public XYZ Base => _base;

	public XYZ Size => _size;

	public XYZ Normal => _normal;

	public double Distance => _distance;

	public double Rotation => _rotation;

	private PVPanelData(Document doc, string name, string symbolName, XYZ baseXYZ, XYZ sizeXYZ, XYZ normalXYZ, double rotation, double distance, string id, string uid)
	{
		_doc = doc;
		_name = name;
		_symbolName = symbolName;
		_base = baseXYZ;
		_size = sizeXYZ;
		_normal = normalXYZ;
		_rotation = rotation;
		_distance = distance;
		_id = id;
		_uid = uid;
	}

	/// <summary>
	/// Returns false only for a null document or transform; otherwise it returns true even when no
	/// row parsed and panels is empty.
	/// </summary>
	public static bool Create(Document document, Transform transform, string[] data, out List<PVPanelData> panels)
	{
		panels = new List<PVPanelData>();
		if (document == null || transform == null)
		{
			return false;
		}
		// Passed by ref and replaced with a new object on each successful parse, so every added
		// entry is a distinct instance.
		PVPanelData pVPanelData = null;
		for (int i = 0; i < data.Length; i++)
		{
			string[] array = data[i].Split(SEPARATOR_CHAR);
			if (array.Length != PV_PANEL_DATA_LENGTH)
			{
				continue;
			}
			if (ValueFromStringsArray(transform, document, array, ref pVPanelData))
			{
				panels.Add(pVPanelData);
			}
		}
		return true;
	}

	/// <summary>
	/// Field order is name, base XYZ, size XYZ, normal XYZ, rotation, distance, id, uid; a
	/// FormatException makes the row count as unparsed.
	/// </summary>
	private static bool ValueFromStringsArray(Transform tr, Document doc, string[] strings, ref PVPanelData data)
	{
		int index = 0;
		try
		{
			string name = strings[index++];
			double baseX = UnitUtils.ConvertToInternalUnits(double.Parse(strings[index++], NumberStyles.Any, CultureInfo.InvariantCulture), UnitTypeId.Meters);
			double baseY = UnitUtils.ConvertToInternalUnits(double.Parse(strings[index++], NumberStyles.Any, CultureInfo.InvariantCulture), UnitTypeId.Meters);
			double baseZ = UnitUtils.ConvertToInternalUnits(double.Parse(strings[index++], NumberStyles.Any, CultureInfo.InvariantCulture), UnitTypeId.Meters);
			double sizeX = double.Parse(strings[index++], NumberStyles.Any, CultureInfo.InvariantCulture);
			double sizeY = double.Parse(strings[index++], NumberStyles.Any, CultureInfo.InvariantCulture);
			double sizeZ = double.Parse(strings[index++], NumberStyles.Any, CultureInfo.InvariantCulture);
			double normalX = double.Parse(strings[index++], NumberStyles.Any, CultureInfo.InvariantCulture);
			double normalY = double.Parse(strings[index++], NumberStyles.Any, CultureInfo.InvariantCulture);
			double normalZ = double.Parse(strings[index++], NumberStyles.Any, CultureInfo.InvariantCulture);
			double rotation = double.Parse(strings[index++], NumberStyles.Any, CultureInfo.InvariantCulture);
			double distance = double.Parse(strings[index++], NumberStyles.Any, CultureInfo.InvariantCulture);
			string id = strings[index++];
			string uid = strings[index++];
			// Built from the metre values before conversion, truncating each to whole centimetres
			// with no separator; size 1.0 by 2.0 with distance 0.5 gives "10020050".
			string symbolName = $"{(int)(sizeX * 100.0)}{(int)(sizeY * 100.0)}{(int)(distance * 100.0)}";
			sizeX = UnitUtils.ConvertToInternalUnits(sizeX, UnitTypeId.Meters);
			sizeY = UnitUtils.ConvertToInternalUnits(sizeY, UnitTypeId.Meters);
			sizeZ = UnitUtils.ConvertToInternalUnits(sizeZ, UnitTypeId.Meters);
			distance = UnitUtils.ConvertToInternalUnits(distance, UnitTypeId.Meters);
			// Base goes through OfPoint, so it is rotated and translated; size and normal go
			// through OfVector, so they are only rotated. Rotation is kept as parsed.
			data = new PVPanelData(doc, name, symbolName, tr.OfPoint(new XYZ(baseX, baseY, baseZ)), tr.OfVector(new XYZ(sizeX, sizeY, sizeZ)), tr.OfVector(new XYZ(normalX, normalY, normalZ)), rotation, distance, id, uid);
			return true;
		}
		catch (FormatException)
		{
			return false;
		}
	}

	public static void ApplyParameters(string uid, FamilyInstance instance, PVPanelData panel)
	{
		if (instance == null || panel == null)
		{
			return;
		}
		ParameterSet parameters = instance.Parameters;
		// The reference uid parameter is written only when uid is non-empty and the instance has
		// that parameter.
		if (uid.Length > 0)
		{
			Parameter val = instance.get_Parameter(Aw_Application._guid_generic_model_reference_uid_parameter);
			if (val != null)
			{
				val.Set(uid);
			}
		}
		// Every parameter whose definition name is exactly "awb_45" receives the panel Id.
		foreach (Parameter val2 in parameters)
		{
			if (string.Equals(val2.Definition.Name, "awb_45"))
			{
				val2.Set(panel.Id);
			}
		}
	}

	public static Result GetPVPanelFamilySymbols(Document doc, out List<FamilySymbol> pvPanels, bool inTransaction, List<PVPanelData> pvPanelsData)
	{
		FilteredElementCollector val = new FilteredElementCollector(doc).OfClass(typeof(Family));
		// Looked up once by PVPanelName and then reused across iterations; after a successful load
		// it is set from the loaded type.
		Family family = val.FirstOrDefault((Element e) => e.Name == PVPanelName) as Family;
		FamilySymbol result = null;
		pvPanels = new List<FamilySymbol>();
		foreach (PVPanelData panelData in pvPanelsData)
		{
			// An existing type with this SymbolName is reused and added only once, even when
			// several panels share it.
			FamilySymbol fs = new FilteredElementCollector(doc).OfClass(typeof(FamilySymbol)).FirstOrDefault((Element e) => e.Name == panelData.SymbolName) as FamilySymbol;
			if (fs != null)
			{
				if (!pvPanels.Contains(fs))
				{
					pvPanels.Add(fs);
				}
				continue;
			}
			if (family == null)
			{
				// When inTransaction is true the caller already has an open transaction; otherwise
				// a local one wraps the load.
				if (inTransaction)
				{
					doc.LoadFamilySymbol(PVPanelPath, PVPanelSymbolName, out result);
				}
				else
				{
					using Transaction transaction = new Transaction(doc);
					transaction.Start("LoadFamily");
					doc.LoadFamilySymbol(PVPanelPath, PVPanelSymbolName, out result);
					transaction.Commit();
				}
				family = result?.Family;
			}
			else
			{
				// The family's first type serves as the template for duplication.
				foreach (ElementId current in family.GetFamilySymbolIds())
				{
					result = doc.GetElement(current) as FamilySymbol;
					break;
				}
			}
			if (result == null)
			{
				continue;
			}
			FamilySymbol duplicate;
			// With inTransaction true the transaction is null, so Start and Commit are skipped
			// through the null-conditional calls.
			using (Transaction transaction2 = inTransaction ? null : new Transaction(doc))
			{
				transaction2?.Start("UpdateDimension");
				duplicate = result.Duplicate(panelData.SymbolName) as FamilySymbol;
				Parameter nominateWidthParam = duplicate.LookupParameter("AWP Nominal Width (m)");
				Parameter nominateHeightParam = duplicate.LookupParameter("AWP Nominal Height (m)");
				Parameter nominateDepthParam = duplicate.LookupParameter("AWP Nominal Profondeur (m)");
				if (nominateWidthParam != null)
				{
					// Width comes from Size.Y and height from Size.X; both were already converted
					// to internal units in ValueFromStringsArray.
					nominateWidthParam.Set(panelData.Size.Y);
				}
				if (nominateHeightParam != null)
				{
					nominateHeightParam.Set(panelData.Size.X);
				}
				if (nominateDepthParam != null)
				{
					nominateDepthParam.Set(panelData.Distance);
				}
				transaction2?.Commit();
			}
			pvPanels.Add(duplicate);
		}
		// Failure is reported only when no type was found or created for any panel; the message
		// joins localized text, the family name and the folder.
		if (pvPanels.Count == 0)
		{
			System.Windows.Forms.MessageBox.Show(string.Concat(Languages.PVPanelFamiliesLoadFailed, PVPanelName, PVPanelFolder));
			return Result.Failed;
		}
		return Result.Succeeded;
	}
}
