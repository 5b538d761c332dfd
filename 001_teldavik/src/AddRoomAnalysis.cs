/*
 * Runs a Revit command that colors rooms or spaces with an analysis result shown on a per-element
 * face. Execute collects the target elements, asks the external link for a heat map of their ids,
 * parses it into project-space points and has GeometryUtils build one face per element.
 * ComputeDirectShapes then pairs each element with its face by index and records one sample value
 * per face into maxAndMinData, which DisplayColorLegend and the display style then render. All
 * model changes happen in one manual transaction, and a shared static progress bar is advanced
 * across the steps and disposed in the finally block.
 */
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using System.Text;
using System.Windows.Forms;
using Autodesk.Revit.Attributes;
using Autodesk.Revit.DB;
using Autodesk.Revit.DB.Analysis;
using Autodesk.Revit.UI;
using Autodesk.Revit.UI.Selection;
using AWLink;

namespace teldavik
{
	[Transaction(TransactionMode.Manual)]
	public class AddRoomAnalysis : IExternalCommand
	{
		/// <summary>
		/// Exits Failed or Succeeded before any model change unless the link object exists, the
		/// project checks pass and the form returns a non-empty analysis Guid.
		/// </summary>
		public Result Execute(ExternalCommandData commandData, ref string message, ElementSet elements)
		{
			UIApplication uiapp = commandData.Application;
			AnalysisResultUtils results = null;
			Document document = uiapp.ActiveUIDocument.Document;
			UIDocument uidoc = uiapp.ActiveUIDocument;
			View3D view3D = document.ActiveView as View3D;
			if (Aw_Application.AW_transfer_class == null)
			{
				return Result.Failed;
			}

			// When IsRecupProjet is true or IsPocProjet is false, only the link's message is shown
			// and the command returns Succeeded with no transaction opened.
			if (Aw_Application.AW_transfer_class.IsRecupProjet() ||
				!Aw_Application.AW_transfer_class.IsPocProjet())
			{
				Aw_Application.AW_transfer_class.InfosMessageBox(Aw_Application.AW_transfer_class.GetLL_SVN_Message());
				return Result.Succeeded;
			}

			RoomAnalysisConfigForm roomAnalysisConfigForm = new RoomAnalysisConfigForm();
			roomAnalysisConfigForm.SetSelectionStatus(document.ActiveView.ViewType == ViewType.FloorPlan);
			if (roomAnalysisConfigForm.ShowDialog() == DialogResult.Cancel)
			{
				return Result.Succeeded;
			}
			// An empty Guid means no analysis parameter was chosen, so there is nothing to read
			// from elements later.
			if (roomAnalysisConfigForm.GetSelectedRoomAnalysisAWGuid() == Guid.Empty)
			{
				return Result.Succeeded;
			}

			bool is3DMapping = roomAnalysisConfigForm.get3DMapping();
			Transaction transaction = new Transaction(document, "Room analysis");
			transaction.Start();
			try
			{
				Category genericModelCategory = Category.GetCategory(document, BuiltInCategory.OST_GenericModel);
				List<ElementId> ids = new List<ElementId>();
				List<Element> analyticalRoomFloors = new FilteredElementCollector(document).OfCategory(BuiltInCategory.OST_GenericModel).ToList();
				// The category state is read before being forced visible, because only a
				// previously hidden category prompts the user to hide non-floor generic models.
				bool wasCategoryHidden = !genericModelCategory.get_Visible(document.ActiveView);
				genericModelCategory.set_Visible(document.ActiveView, true);
				if (wasCategoryHidden)
				{
					if (Aw_Application.AW_transfer_class.InfosMessageBox(AppElements.anRCategoryNotVisible, wantToExecute: true))
					{
						// Every generic model that is not a RoomFloor is hidden in the active
						// view, leaving the room floors as the only visible generic models.
						for (int i = analyticalRoomFloors.Count - 1; i >= 0; i--)
						{
							if (analyticalRoomFloors[i].GetGenericModelType() != AWGenericModelType.RoomFloor)
							{
								ids.Add(analyticalRoomFloors[i].Id);
							}
						}
						if (ids.Count > 0)
						{
							document.ActiveView.HideElements(ids);
						}
						ids.Clear();
					}
				}
				// Room floors hidden one by one are unhidden regardless of the user's answer
				// above, so the analysis surfaces can be seen.
				foreach (Element item in analyticalRoomFloors)
				{
					if (item.GetGenericModelType() == AWGenericModelType.RoomFloor && item.IsHidden(document.ActiveView))
					{
						ids.Add(item.Id);
					}
				}
				if (ids.Count > 0)
				{
					document.ActiveView.UnhideElements(ids);
				}
				if (document.ActiveView.DisplayStyle == DisplayStyle.Wireframe)
				{
					document.ActiveView.DisplayStyle = DisplayStyle.HLR;
				}
				// results starts null and is passed by ref here; the later PrepareDisplay,
				// StyleAnalysis and FinishAnalysis calls need it to be set after this call.
				AnalysisResultUtils.UpdateParametersValueInDatabase(document, roomAnalysisConfigForm.GetSelectedRoomGroupName(), roomAnalysisConfigForm.GetSelectedVolume(), ref results, true, null);
				document.Regenerate();

				// Incoming heat map points are rotated about Z by the negative project angle at
				// the origin, so an unrotated project (angle 0) leaves them unchanged.
				ProjectPosition projectPosition = uidoc.Document.ActiveProjectLocation.GetProjectPosition(new XYZ(0.0, 0.0, 0.0));
				if (projectPosition == null)
				{
					throw new Autodesk.Revit.Exceptions.InvalidOperationException(AppElements.anProjectPositionError);
				}
				Transform transformProjectPosition = Transform.CreateRotation(XYZ.BasisZ, -projectPosition.Angle);

				List<SpatialElement> spatialElements = new List<SpatialElement>();

				string roomCategoryName = "";
				Aw_Application.AW_transfer_class.DataRead(Aw_Application.AnalysisString, Aw_Application.CategoryHeader, ref roomCategoryName);
				// The name read from the link decides the mode: if it resolves to a Room, rooms
				// are used in selection and collection, otherwise spaces.
				bool hasCategory = document.GetElementByName(roomCategoryName) is Autodesk.Revit.DB.Architecture.Room;

				if (is3DMapping)
				{
					IList<Reference> selectedRefs = null;
					try
					{
						ISelectionFilter filter;

						if (hasCategory) { filter = new RoomSelectionFilter(document); }
						else { filter = new SpaceSelectionFilter(document); }

						// PickObjects throws OperationCanceledException when the user presses
						// Escape, handled just below.
						selectedRefs = uidoc.Selection.PickObjects(ObjectType.Element, filter);
					}
					catch (Autodesk.Revit.Exceptions.OperationCanceledException)
					{
						// A cancelled pick still commits the visibility and parameter changes made
						// so far and reports Succeeded.
						results.FinishAnalysis();
						transaction.Commit();
						return Result.Succeeded;
					}
					foreach (Reference item2 in selectedRefs)
					{
						spatialElements.Add(document.GetElement(item2.ElementId) as SpatialElement);
					}
				}
				else
				{
					// A 3D view has no plan scope, so every spatial element in the document is
					// collected; other views only yield elements visible in that view.
					List<Element> analyticalRooms = (document.ActiveView is View3D) ?
						new FilteredElementCollector(document).OfClass(typeof(SpatialElement)).ToList() :
						new FilteredElementCollector(document, document.ActiveView.Id).OfClass(typeof(SpatialElement)).ToList();

					if (hasCategory)
					{
						foreach (Element item in analyticalRooms)
						{
							if (item is Autodesk.Revit.DB.Architecture.Room room)
							{
								string typeMarkValue = "";
								string internalMarkHeader = "";

								Aw_Application.AW_transfer_class.DataRead(Aw_Application.AnalysisString, Aw_Application.PremiereHeader, Aw_Application.AWTypeHeader, ref typeMarkValue, Aw_Application.CategoryHeader, room.Name);
								Aw_Application.AW_transfer_class.DataRead(Aw_Application.AnalysisString, Aw_Application.InternalProperty, ref internalMarkHeader, room.Name);
								// For the two nominal thermic load types, elements whose internal
								// property reads exactly "t" are skipped; for other types that
								// property is ignored. Elements typed as Storey are always
								// skipped.
								if ((roomAnalysisConfigForm.GetSelectedRoomAnalysisType() != RoomAnalysisType.NominalThermicLoad && roomAnalysisConfigForm.GetSelectedRoomAnalysisType() != RoomAnalysisType.NominalPlanarThermicLoad) || internalMarkHeader != "t")
								{
									if (typeMarkValue != Aw_Application.AWGenericModelTypeToString(AWGenericModelType.Storey))
									{
										spatialElements.Add(room);
									}
								}
							}
						}
					}
					else
					{
						foreach (Element item in analyticalRooms)
						{
							// Spaces without an associated Room are skipped, since
							// ComputeDirectShape may fall back to the Room's parameter.
							if (item is Autodesk.Revit.DB.Mechanical.Space space && space.Room != null)
							{
								string typeMarkValue = "";
								string planarMarkValue = "";
								Aw_Application.AW_transfer_class.DataRead(Aw_Application.AnalysisString, Aw_Application.PremiereHeader, Aw_Application.AWTypeHeader, ref typeMarkValue, Aw_Application.CategoryHeader, space.Name);
								Aw_Application.AW_transfer_class.DataRead(Aw_Application.AnalysisString, Aw_Application.InternalProperty, ref planarMarkValue, space.Name);
								if ((roomAnalysisConfigForm.GetSelectedRoomAnalysisType() != RoomAnalysisType.NominalThermicLoad && roomAnalysisConfigForm.GetSelectedRoomAnalysisType() != RoomAnalysisType.NominalPlanarThermicLoad) || planarMarkValue != "t")
								{
									if (typeMarkValue != Aw_Application.AWGenericModelTypeToString(AWGenericModelType.Storey))
									{
										spatialElements.Add(space);
									}
								}
							}
						}
					}
				}

				// Nothing matched, so the transaction is rolled back and the earlier visibility
				// changes are undone.
				if (spatialElements.Count() == 0)
				{
					Aw_Application.AW_transfer_class.InfosMessageBox(AppElements.anNoRoomFoundSelectRoomsFirst);
					transaction.RollBack();
					return Result.Failed;
				}

				StringBuilder spatialElementIds = new StringBuilder();
				string tempSpatialElementId = "";
				foreach (SpatialElement spatialElement in spatialElements)
				{
					// tempSpatialElementId is reused across iterations; each id read with a
					// non-zero length is prefixed with an underscore.
					Aw_Application.AW_transfer_class.DataRead(Aw_Application.AnalysisString, Aw_Application.ResultIDHeader, ref tempSpatialElementId, spatialElement.Name);

					if (tempSpatialElementId.Length > 0)
					{
						spatialElementIds.Append("_" + tempSpatialElementId);
					}
				}
				// Strips the leading underscore, e.g. ids 12 and 34 build "_12_34" and become
				// "12_34"; with no ids the builder is empty and the command fails with a rollback.
				if (spatialElementIds.Length > 1)
				{
					spatialElementIds = spatialElementIds.Remove(0, 1);
				}
				else
				{
					Aw_Application.AW_transfer_class.InfosMessageBox(AppElements.anNoElementSelectedInModeler);
					transaction.RollBack();
					return Result.Failed;
				}

				List<DirectShape> directShapes = new List<DirectShape>();
				Dictionary<Reference, RoomAnalysisData> maxAndMinData = new Dictionary<Reference, RoomAnalysisData>();
				// The progress bar is a shared static field, so a disposed instance from an
				// earlier run is replaced before use.
				if (Aw_Application._global_progress_bar == null || Aw_Application._global_progress_bar.IsDisposed)
				{
					Aw_Application._global_progress_bar = new aw_global_progress_bar();
				}
				Aw_Application._global_progress_bar.set_title(roomAnalysisConfigForm.GetSelectedVolume());
				Aw_Application._global_progress_bar.set_steps(3);

				string heatMap = "";
				Aw_Application.AW_transfer_class.RetrieveHeatMap(spatialElementIds.ToString(), UnitUtils.ConvertFromInternalUnits(0.01, UnitTypeId.Meters), ref heatMap);

				List<XYZ> heatMapPoints = new List<XYZ>();
				try
				{
					// Rows are split on ':' and points on ';', each point being three
					// space-separated metre values parsed with the invariant culture, converted to
					// feet and rotated; e.g. "1 2 3" becomes about (3.28, 6.56, 9.84) ft before
					// rotation.
					foreach (string heatMapRow in heatMap.Split(':'))
					{
						foreach (string heatMapPoint in heatMapRow.Split(';'))
						{
							string[] heatMapPointCoordinates = heatMapPoint.Split(' ');
							heatMapPoints.Add(transformProjectPosition.OfPoint(new XYZ(
								UnitUtils.ConvertToInternalUnits(double.Parse(heatMapPointCoordinates[0], NumberStyles.Any, CultureInfo.InvariantCulture), UnitTypeId.Meters),
								UnitUtils.ConvertToInternalUnits(double.Parse(heatMapPointCoordinates[1], NumberStyles.Any, CultureInfo.InvariantCulture), UnitTypeId.Meters),
								UnitUtils.ConvertToInternalUnits(double.Parse(heatMapPointCoordinates[2], NumberStyles.Any, CultureInfo.InvariantCulture), UnitTypeId.Meters)
								)));
						}
						// A null entry marks the end of each row so the consumer can tell rows
						// apart in the flat list.
						heatMapPoints.Add(null);
					}
				}
				catch (FormatException)
				{
					Aw_Application.AW_transfer_class.ErrorMessageBox(String.Concat(AppElements.anBadCoordinatesFormatHeatMapReception, heatMap, AppElements.apErrorGeneric));
					Aw_Application.AW_transfer_class.InfosMessageBox(Aw_Application.AW_transfer_class.GetLL_SVN_Message());
					transaction.RollBack();
					return Result.Failed;
				}
				List<Face> spatialElementFaces = new List<Face>();
				GeometryUtils.CreateModelShapes(document, heatMapPoints, spatialElementFaces, directShapes, spatialElements);
				// spatialElementFaces is filled by CreateModelShapes and must line up with
				// spatialElements by index for this call.
				ComputeDirectShapes(document, spatialElements, spatialElementFaces, maxAndMinData, roomAnalysisConfigForm.GetSelectedRoomAnalysisAWGuid(), roomAnalysisConfigForm.GetSelectedRoomAnalysisType());

				// No face produced a sample value, so there is nothing to color and the
				// transaction is rolled back.
				if (maxAndMinData.Count == 0)
				{
					Aw_Application.AW_transfer_class.InfosMessageBox(AppElements.anNoElementSelectedInModeler);
					transaction.RollBack();
					return Result.Failed;
				}
				Dictionary<string, Color> rgbToArgbs = new Dictionary<string, Color>();
				foreach (RoomAnalysisData item3 in maxAndMinData.Values)
				{
					string internalName = "";
					Aw_Application.AW_transfer_class.DataRead(Aw_Application.AnalysisString, Aw_Application.PremiereHeader, "", ref internalName, Aw_Application.CategoryHeader, item3.Name);
					if (internalName.Length == 0)
					{
						continue;
					}
					byte red = 0;
					byte green = 0;
					byte blue = 0;
					try
					{
						// Reads three four-character fields at offsets 3, 10 and 17 as fractions
						// and scales them to 0 to 255; e.g. "0.50" gives 127.5, truncated to 127.
						red = (byte)(double.Parse(internalName.Substring(3, 4), NumberStyles.Any, CultureInfo.InvariantCulture) * 255.0);
						green = (byte)(double.Parse(internalName.Substring(10, 4), NumberStyles.Any, CultureInfo.InvariantCulture) * 255.0);
						blue = (byte)(double.Parse(internalName.Substring(17, 4), NumberStyles.Any, CultureInfo.InvariantCulture) * 255.0);
					}
					catch (Exception)
					{
						// A name too short or not numeric at those offsets leaves the entry in
						// maxAndMinData under its old name, with no color registered.
						Aw_Application.AW_transfer_class.ErrorMessageBox(String.Concat(AppElements.anBadNameFormatForIdenfiers, internalName, AppElements.apErrorGeneric));
						continue;
					}
					item3.SetName(internalName);
					Color revitColor = new Color(red, green, blue);
					// Elements sharing a name share a color; the first color parsed for a name is
					// kept.
					if (!rgbToArgbs.ContainsKey(internalName))
					{
						rgbToArgbs.Add(internalName, revitColor);
					}
				}

				DisplayColorLegend(maxAndMinData, results, roomAnalysisConfigForm.GetSelectedVolume());
				AnalysisDisplayColorSettings analysisDisplayColorSettings = new AnalysisDisplayColorSettings();
				GeometryUtils.CreateAnalysisDisplayStyle(analysisDisplayColorSettings, roomAnalysisConfigForm.GetSelectedRoomAnalysisType(), rgbToArgbs, maxAndMinData);
				// Styling comes after ApplyAnalysis in DisplayColorLegend and before
				// FinishAnalysis, and the transaction is committed last.
				results.StyleAnalysis(roomAnalysisConfigForm.GetSelectedVolume(), analysisDisplayColorSettings, false, 1.0, false);
				results.FinishAnalysis();
				Aw_Application._global_progress_bar.set_Progressbar_Value(Aw_Application._global_progress_bar.get_Progressbar_Value() + 1);
				Aw_Application._global_progress_bar.Dispose();
				transaction.Commit();
			}
			catch (Exception ex)
			{
				transaction.RollBack();
				message = ex.ToString();
				// The message output parameter gets the full exception text while the user sees
				// the shorter dialog text.
				Aw_Application.AW_transfer_class.ErrorMessageBox(AppElements.anCannotCreateRoomAnalysis + ex.Borne());
				return Result.Failed;
			}
			finally
			{
				if (Aw_Application._global_progress_bar != null && !Aw_Application._global_progress_bar.IsDisposed)
				{
					Aw_Application._global_progress_bar.Dispose();
				}
			}
			return Result.Succeeded;
		}
		/// <summary>
		/// Walks elements from the last index down, advancing the progress bar once per element and
		/// setting it to full scale at the end.
		/// </summary>
		private void ComputeDirectShapes(Document document, List<SpatialElement> spatialElements, List<Face> spatialElementFaces, Dictionary<Reference, RoomAnalysisData> maxAndMinData, Guid SelectedRoomAnalysisAWGuid, RoomAnalysisType SelectedRoomAnalysisType)
		{
			Aw_Application._global_progress_bar.start_step("", spatialElements.Count());
			for (int j = spatialElements.Count() - 1; j >= 0; j--)
			{
				// Faces are matched to elements by index; the loop breaks at the first index that
				// has no face, so both lists must line up.
				if (j >= spatialElementFaces.Count)
				{
					break;
				}

				ComputeDirectShape(document, spatialElements[j], spatialElementFaces[j], maxAndMinData, SelectedRoomAnalysisAWGuid, SelectedRoomAnalysisType);

				Aw_Application._global_progress_bar.set_Progressbar_Value(Aw_Application._global_progress_bar.get_Progressbar_Value() + 1);
			}
			Aw_Application._global_progress_bar.set_Progressbar_Value(Aw_Application._global_progress_bar.get_Progressbar_Scale());
		}
		/// <summary>
		/// Scans the face's UV bounding box on a unit grid and stores a single value and point for
		/// the first grid point inside the face, then returns true; it returns false for a missing
		/// face, no inside point or no readable parameter.
		/// </summary>
		private bool ComputeDirectShape(Document document, SpatialElement spatialElement, Face spatialElementFace, Dictionary<Reference, RoomAnalysisData> maxAndMinData, Guid SelectedRoomAnalysisAWGuid, RoomAnalysisType SelectedRoomAnalysisType)
		{
			if (spatialElementFace == null || spatialElementFace.Reference == null)
			{
				return false;
			}

			BoundingBoxUV boundingBoxXYZ = spatialElementFace.GetBoundingBox();
			UV low = boundingBoxXYZ.Min;
			UV high = boundingBoxXYZ.Max;
			UV difference = high.Subtract(low);
			RoomAnalysisData roomAnalysisData = new RoomAnalysisData(spatialElement.Name);
			// The half-unit margin stops the grid short of the upper edge; e.g. low.U 0 and high.U
			// 3 give maxU 2.5, so j takes 0, 1 and 2.
			double maxU = high.U - 0.5;
			double maxV = high.V - 0.5;
			for (double j = low.U; j < maxU; j++)
			{
				for (double k = low.V; k < maxV; k++)
				{
					UV currentUV = new UV(j, k);
					if (!spatialElementFace.IsInside(currentUV))
					{
						continue;
					}
					Parameter analysisResultParam = spatialElement.get_Parameter(SelectedRoomAnalysisAWGuid);
					// A Space lacking the parameter falls back to its associated Room's parameter
					// of the same Guid.
					if (analysisResultParam == null && spatialElement is Autodesk.Revit.DB.Mechanical.Space spatialElementSimple && spatialElementSimple.Room != null)
					{
						analysisResultParam = spatialElementSimple.Room.get_Parameter(SelectedRoomAnalysisAWGuid);
					}
					if (analysisResultParam == null)
					{
						continue;
					}
					double analysisResult = 0.0;
					switch (analysisResultParam.StorageType)
					{
						case StorageType.Double:
							analysisResult = analysisResultParam.AsDouble();
							if (SelectedRoomAnalysisType == RoomAnalysisType.NominalPlanarThermicLoad)
							{
								// The planar type divides the load by area in internal units; a
								// zero or negative area yields 0 instead of dividing.
								if (spatialElement.Area > 0.0)
								{
									analysisResult /= spatialElement.Area;
								}
								else
								{
									analysisResult = 0.0;
								}
							}
							if (SelectedRoomAnalysisType == RoomAnalysisType.NominalThermicLoad)
							{
								analysisResult = UnitUtils.ConvertFromInternalUnits(analysisResult, UnitTypeId.Watts);
							}
							roomAnalysisData.AddValue(analysisResult);
							break;
						// Integer parameters are added unconverted; other storage types add no
						// value, but the point is still recorded below.
						case StorageType.Integer:
							roomAnalysisData.AddValue(analysisResultParam.AsInteger());
							break;
					}
					roomAnalysisData.Points.Add(currentUV);
					// Dictionary.Add throws on a repeated face Reference, which the outer catch in
					// Execute turns into a rolled-back failure.
					maxAndMinData.Add(spatialElementFace.Reference, roomAnalysisData);
					return true;
				}
			}
			return false;
		}
		/// <summary>
		/// Feeds each recorded face reference with its points and ResultValue to the analysis
		/// display, one progress tick per entry, after PrepareDisplay has been called once.
		/// </summary>
		private void DisplayColorLegend(Dictionary<Reference, RoomAnalysisData> maxAndMinData, AnalysisResultUtils results, string analysisName)
		{
			Aw_Application._global_progress_bar.Refresh();
			Aw_Application._global_progress_bar.start_step(Aw_Application.AnalysisString + analysisName, maxAndMinData.Count);
			results.PrepareDisplay(false);
			foreach (KeyValuePair<Reference, RoomAnalysisData> reference in maxAndMinData)
			{
				results.ApplyAnalysis(reference.Key, reference.Value.Points, reference.Value.ResultValue);
				Aw_Application._global_progress_bar.Refresh();
				Aw_Application._global_progress_bar.set_Progressbar_Value(Aw_Application._global_progress_bar.get_Progressbar_Value() + 1);
			}
			Aw_Application._global_progress_bar.set_Progressbar_Value(Aw_Application._global_progress_bar.get_Progressbar_Scale());
		}
	}
}
