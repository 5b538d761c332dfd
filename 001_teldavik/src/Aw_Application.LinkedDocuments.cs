/*
 * Checks that a Revit document has spatial elements usable for energy analysis, and collects the
 * documents of its Revit links. VerifySpatialElement sets the energy settings' boundary level
 * category to Rooms inside a transaction when none is set, then reads the category back and
 * requires at least one Room or MEP Space larger than 10 internal area units, depending on which
 * category is configured. GetLinkedDocuments walks the instances returned by
 * GetRevitLinkedInstances and keeps only those whose linked document can be obtained.
 */
namespace teldavik;

using Autodesk.Revit.DB.Architecture;
using Autodesk.Revit.DB.Mechanical;
using AWLink.reference;

using Autodesk.Revit.DB;
using Autodesk.Revit.DB.Analysis;
using Autodesk.Revit.UI;
using AWLink;
using System;
using System.Collections.Generic;
using System.Linq;

public partial class Aw_Application : IExternalApplication {
	#region[]
	//--------------------------------------------------------------------------------------

	public static bool VerifySpatialElement(Document document, bool bShowWarningMessage) {
		// Without a translator the check is skipped and reports success.
		if (_translator == null) {
			return true;
		}

		EnergyDataSettings energyDataSetting = EnergyDataSettings.GetFromDocument(document);

		// NOTE;STEP1: 
		Category curentCategory = Category.GetCategory(document, BuiltInCategory.OST_Rooms);

		// NOTE;STEP2: 
		Category curentCategory2 = Category.GetCategory(document, BuiltInCategory.OST_MEPSpaces);

		// NOTE;PERFORM: set the boundary category when none is set
		if (energyDataSetting.GetSpatialElementBoundaryLevelCategory() == ElementId.InvalidElementId) {
			// NOTE: modify EnergySetting
			using (Transaction transaction = new Transaction(document)) {
				// If the transaction does not start, the category stays invalid and the method
				// later returns true, because an invalid id matches neither category.
				if (transaction.Start("") == TransactionStatus.Started) {
					try {
						// NOTE: update settings
						energyDataSetting.SetSpatialElementBoundaryLevelCategory(curentCategory.Id);
						transaction.Commit();
					}
					catch (Exception e) {
						// The error is shown and the change rolled back; execution still continues
						// with the re-read below.
						Dialogs.ShowWarning("", e.ToFullString());
						transaction.RollBack();
					}
				}
			}
		}

		// Read again so that a value committed above is used.
		ElementId boundaryCategoryId = energyDataSetting.GetSpatialElementBoundaryLevelCategory();

		if (boundaryCategoryId == curentCategory.Id) {
			var rooms = new FilteredElementCollector(document)
				.OfClass(typeof(SpatialElement))
				.OfCategory(BuiltInCategory.OST_Rooms)
				.Cast<Room>()
				.Where(room => room.Area > 10.0);

			if (rooms.Count() == 0) {
				if (bShowWarningMessage) {
					Dialogs.ShowWarning("Warning", _translator.Get("Warning_No_Room_and_AreaF10m"));
				}

				return false;
			}

			return true;
		}

		// Any other category, including an invalid id, passes without checking elements.
		if (boundaryCategoryId != curentCategory2.Id) {
			return true;
		}

		var spaces = new FilteredElementCollector(document)
			.OfClass(typeof(SpatialElement))
			.OfCategory(BuiltInCategory.OST_MEPSpaces)
			.Cast<Space>()
			.Where(space => space.Area > 10.0);

		if (spaces.Count() == 0) {
			if (bShowWarningMessage) {
				Dialogs.ShowWarning("Warning", _translator.Get("Warning_No_Space_and_AreaF10m"));
			}

			return false;
		}

		return true;
	}

	public static IEnumerable<Document> GetLinkedDocuments(Document document) {
		var tailLinkInstance = GetRevitLinkedInstances(document);

		// Create the list to store the linked revit documents
		List<Document> list = new();

		// Iterate over linked revit links
		foreach (var tailElement in tailLinkInstance) {
			// Null when the element is not a link instance or its linked document is unavailable;
			// such entries are skipped.
			var tailDocument = (tailElement as RevitLinkInstance)?.GetLinkDocument();

			if (tailDocument is null) {
				continue;

			}

			// Store it to list
			list.Add(tailDocument);
		}

		// Return list
		return list;
	}
	#endregion

	public static FilteredElementCollector GetRevitLinkedInstances(Document document) {
		return new FilteredElementCollector(document)
			.OfClass(typeof(RevitLinkInstance));
	}
}
