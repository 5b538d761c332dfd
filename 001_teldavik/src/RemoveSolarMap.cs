/*
 * Removes the solar map analysis results from the active document inside one Revit transaction. It
 * commits on success, and on any exception it rolls back, logs the error and returns Failed.
 */
using System;
using Autodesk.Revit.DB;
using Autodesk.Revit.UI;
using Autodesk.Revit.Attributes;

namespace teldavik
{
	[Autodesk.Revit.Attributes.Transaction(Autodesk.Revit.Attributes.TransactionMode.Manual)]
	public class RemoveSolarMap : IExternalCommand
	{
		public Result Execute(ExternalCommandData commandData, ref string message, ElementSet elements)
		{
			Result restit_l1_0 = default(Result);
			Document doc_l1 = commandData.Application.ActiveUIDocument.Document;
			Transaction trans_l1 = new Transaction(doc_l1, "Remove solar map");
			// Start is called outside the try, so an exception from Start propagates to Revit
			// instead of reaching the rollback path.
			trans_l1.Start();
			try
			{
				new AnalysisResultUtils(doc_l1, AnalysisResultType.SolarMap, -1, null).RemoveAnalysis();
				restit_l1_0 = Result.Succeeded;
				trans_l1.Commit();
			}
			catch (Exception ex)
			{
				message = ex.ToString();
				trans_l1.RollBack();
				global::teldavik.Log.Write("An error occured while removing the solar map: " + ex.Message);
				restit_l1_0 = Result.Failed;
			}
			return restit_l1_0;
		}
	}
}
