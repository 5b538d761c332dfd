/*
 * Tags Revit generic-model elements with two shared parameters, an integer type code and a
 * reference UID string, and reads them back. The helpers classify an element from its type code,
 * test or fetch its reference, and build extruded DirectShape solids. The vertex overload turns a
 * point list into a curve loop and hands it to the loop overload. That overload reuses a generic
 * model with the same type and reference or creates a new one, sets its geometry, then applies
 * transparency and optional solid-fill colour overrides in each non-template view.
 */
using Autodesk.Revit.DB;
using awconnect;
using awdotnet;
using System;
using System.Collections.Generic;
using System.Linq;

namespace teldavik
{

	public class AWGenericModel
	{
		public static AWGenericModelType GetType(Element e)
		{

			Parameter c = e.get_Parameter(Aw_Application._guid_generic_model_type_parameter);
			Parameter g;
			if (c != null && c.HasValue)
			{
				int intValue = c.AsInteger();
				String strValue = intValue.ToString();
				AWGenericModelType type = AWGenericModelType.Unknown;

				// TryParse accepts any integer string, so IsDefined is what rejects codes with no
				// named member; those fall through to Unknown.
				if (Enum.TryParse(strValue, out type) && Enum.IsDefined(typeof(AWGenericModelType), type))
				{
					return type;
				}
			}
			else
			{
				// RoomFloor is inferred only when the type parameter is missing or empty but a
				// reference is set; a present but undefined code gives Unknown instead.
				g = e.get_Parameter(Aw_Application._guid_generic_model_reference_uid_parameter);
				if (g != null && g.HasValue)
				{
					return AWGenericModelType.RoomFloor;
				}
			}
			return AWGenericModelType.Unknown;
		}

		public static bool HasAWGenericModelReference(Element e, string uid)
		{
			Parameter parameter = e.get_Parameter(Aw_Application._guid_generic_model_reference_uid_parameter);
			if (parameter != null && parameter.HasValue)
			{
				// This is a substring test, so a uid found inside a longer stored reference also
				// counts as a match.
				return parameter.AsString().Contains(uid);
			}
			return false;
		}

		public static String GetGenericModelReference(Element e)
		{
			Parameter parameter = e.get_Parameter(Aw_Application._guid_generic_model_reference_uid_parameter);
			if (parameter == null || !parameter.HasValue)
			{
				// An unset reference is reported as an empty string rather than null.
				return "";
			}
			return parameter.AsString();
		}

		/*
		 * Create a DirectShape for Area Visualisation
		 * vertices is location in 3D space like (0 0 0) (0 3 0) (3 3 0) (3 0 0)
		 * normal is the normal of surface like (0 0 1) for horizontal area
		 */
		public static DirectShape Create(Document doc, AWGenericModelType type, string referenceUniqueId, List<XYZ> vertexies, XYZ normal, int transparency = 0, Color shapeColor = null)
        {
			// Revit rejects lines shorter than this tolerance, so short segments are lengthened to
			// it below.
			double _concertingCatter = doc.Application.ShortCurveTolerance;
			List<Curve> _curves = new List<Curve>();
			// Starting at 1 pairs each point with its predecessor, so vertex 0 itself is never
			// null-checked.
			for (int i = 1; i < vertexies.Count; i++)
            {
				if (vertexies[i]== null)
                {
					ATLogger.Error("Vertexies[i] could not be null");
					return null;
				}
				
				double _dist = vertexies[i - 1].DistanceTo(vertexies[i]);
				// Coincident points are skipped so that no zero-length line is created.
				if (_dist == 0)
					continue;
				if (_dist < _concertingCatter)
				{
					int ivalue = i;

					// This aliases the caller's list, so the moved point is written back into it
					// and also becomes the start of the next segment; a segment of length 0.5t
					// grows to 1.5t along its own direction.
					List<XYZ> _vertexies = vertexies;

					XYZ p1 = vertexies[i];
					XYZ p0 = vertexies[i-1];
					var v = (p1- p0).Normalize();
					_vertexies[ivalue] = _vertexies[ivalue].Add(v.Multiply(_concertingCatter));
				}

				_curves.Add(Line.CreateBound(vertexies[i - 1], vertexies[i]));
			}
			// Despite the name, this only checks that at least one segment was built.
			bool closed = _curves.Count > 0;
			if (!closed)
			{
				ATLogger.Error("closed == false");
				return null;
			}
			// The closing edge is added only when the last point is not already within tolerance
			// of the first.
			if (vertexies[vertexies.Count - 1].DistanceTo(vertexies[0]) >= _concertingCatter)
				_curves.Add(Line.CreateBound(vertexies[vertexies.Count - 1], vertexies[0]));
			return Create(doc, type, referenceUniqueId, CurveLoop.Create(_curves), normal, transparency, shapeColor);
		}

		/*
		 * Create a DirectShape for Area Visualisation
		 * normal is the normal of surface like (0 0 1) for horizontal area
		 */
		public static DirectShape Create(Document doc, AWGenericModelType type, string referenceUniqueId, CurveLoop loop, XYZ normal, int transparency = 0, Color shapeColor = null)
		{
            if (loop == null)
            {
				ATLogger.Error("loop could not be null");
				return null;
			}

			// Matching on type plus contained reference lets repeated calls replace an existing
			// shape's geometry instead of adding duplicates.
			Element element = new FilteredElementCollector(doc).OfCategory(BuiltInCategory.OST_GenericModel).Where(delegate (Element a) {
				if (a.GetAWGenericModelType() != type)
				{
					return false;
				}
				Parameter parameter2 = a.get_Parameter(Aw_Application._guid_generic_model_reference_uid_parameter);
				return parameter2 != null && parameter2.AsString().Contains(referenceUniqueId);
			}).FirstOrDefault();
			DirectShape data;
			if (element == null)
			{
				data = DirectShape.CreateElement(doc, new ElementId(BuiltInCategory.OST_GenericModel));
				Parameter parameter = data.get_Parameter(Aw_Application._guid_generic_model_type_parameter);
				// If the shared parameter is not bound, the shape stays untagged and later
				// searches will not find it.
				parameter?.Set((int)type);
				parameter = data.get_Parameter(Aw_Application._guid_generic_model_reference_uid_parameter);
				parameter?.Set(referenceUniqueId);
			}
			else
			{
				data = element as DirectShape;
			}
			try
			{
				List<CurveLoop> curveLoop = new List<CurveLoop>();
				curveLoop.Add(loop);
				// The loop is extruded along the normal by only the short-curve tolerance, giving
				// a very thin solid.
				Solid shape = GeometryCreationUtilities.CreateExtrusionGeometry(curveLoop, normal, doc.Application.ShortCurveTolerance);
				data.SetShape(new GeometryObject[] { shape });
			}
			catch (Exception ex)
			{
				ATLogger.Error("Cannot Create DirectShape: Area \n" + ex.Message);
				return null;
			}
			ElementId elementId = ElementId.InvalidElementId;
			// The first solid-fill pattern is used; if none exists the id stays InvalidElementId.
			foreach (Element element2 in new FilteredElementCollector(doc).OfClass(typeof(FillPatternElement)).ToList())
			{
				FillPatternElement patternElement = element2 as FillPatternElement;
				FillPattern pattern = patternElement.GetFillPattern();
				if (pattern != null && pattern.IsSolidFill)
				{
					elementId = patternElement.Id;
					break;
				}
			}
			// Overrides are set per view, so only views that exist at this moment receive them.
			foreach (View current in new FilteredElementCollector(doc).OfCategory(BuiltInCategory.OST_Views).Cast<View>().ToList())
			{
				if (current != null && !current.IsTemplate)
				{
					OverrideGraphicSettings overrideGraphicSettings = new OverrideGraphicSettings();
					overrideGraphicSettings.SetSurfaceTransparency(transparency);
					if (shapeColor != null)
					{
						// Without a colour, only the transparency is overridden.
						overrideGraphicSettings.SetSurfaceForegroundPatternVisible(true);
						overrideGraphicSettings.SetSurfaceForegroundPatternId(elementId);
						overrideGraphicSettings.SetSurfaceForegroundPatternColor(shapeColor);
					}
					current.SetElementOverrides(data.Id, overrideGraphicSettings);
				}
			}
			return data;
		}
	}

}
