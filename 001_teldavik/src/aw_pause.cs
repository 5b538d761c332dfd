/*
 * Pauses the running simulations through the shared transfer object, then sets the paused icon
 * pair (play icon 1, pause icon 0) on the buttons, both directly and through UpdatePlayPauseIcons.
 */
using System;
using Autodesk.Revit.UI;
using Autodesk.Revit.DB;
using Autodesk.Revit.Attributes;

namespace teldavik
{
	[Autodesk.Revit.Attributes.Transaction(Autodesk.Revit.Attributes.TransactionMode.Manual)]
	public class aw_pause : IExternalCommand
	{
		public Result Execute(ExternalCommandData commandData, ref string message, ElementSet elements)
		{
			Result restit_l1 = default(Result);

			try
			{
                CommandBootstrap.Initialize(commandData.Application.ActiveUIDocument);

				if (Aw_Application.AW_transfer_class == null)
				{
					return Result.Failed;
				}
				// The icons are set only after PauseSimulations returns, so an exception leaves
				// them unchanged and the command returns Failed.
				Aw_Application.AW_transfer_class.PauseSimulations();

				Aw_Application._btn_aw_play.SetIconBitmap(Aw_Application._aw_btn_play_icon[1]);
				Aw_Application._btn_aw_pause.SetIconBitmap(Aw_Application._aw_btn_pause_icon[0]);
				Aw_Application.UpdatePlayPauseIcons(Aw_Application._aw_btn_play_icon[1], Aw_Application._aw_btn_pause_icon[0]);
			}
			catch (Exception ex)
			{
				message = ex.ToString();
				restit_l1 = Result.Failed;
				teldavik.Log.Write("An error occured while clicking on pause: " + ex.Message);
			}
			// Without an exception, restit_l1 keeps its default value.
			return restit_l1;
		}
	}
}
