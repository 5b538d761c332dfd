/*
 * Handles an undo click: after the shared command setup runs, it asks the shared transfer object
 * to undo and then sets the undo button icon by whether another undo remains. Errors are written
 * to the message and the log, and the command returns Failed.
 */
using System;
using Autodesk.Revit.UI;
using Autodesk.Revit.Attributes;
using Autodesk.Revit.DB;

namespace teldavik
{
	[Autodesk.Revit.Attributes.Transaction(Autodesk.Revit.Attributes.TransactionMode.Manual)]
	public class AWUndo : IExternalCommand
	{
		public Result Execute(ExternalCommandData commandData, ref string message, ElementSet elements)
		{
			try
			{
                CommandBootstrap.Initialize(commandData.Application.ActiveUIDocument);

				if (Aw_Application.AW_transfer_class == null)
				{
					return Result.Failed;
				}
				Aw_Application.AW_transfer_class.Undo();

				// Icon index 0 is shown while a further undo is possible, and index 1 once none
				// remains.
				if (Aw_Application.AW_transfer_class.CanUndo())
				{
					Aw_Application._btn_aw_undo.SetIconBitmap(Aw_Application._aw_btn_undo_icon[0]);
				}
				else
				{
					Aw_Application._btn_aw_undo.SetIconBitmap(Aw_Application._aw_btn_undo_icon[1]);
				}
			}
			catch (Exception ex)
			{
				message = ex.ToString();
				teldavik.Log.Write("An error occured while clicking on redo: " + ex.Message);
				return Result.Failed;
			}
			return Result.Succeeded;
		}
	}
}
