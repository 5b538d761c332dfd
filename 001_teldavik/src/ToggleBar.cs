/*
 * Boots the application, then asks the external transfer object to toggle its bar. A missing
 * transfer object or any exception returns Failed, and the exception text goes into message.
 */
using System;
using Autodesk.Revit.Attributes;
using Autodesk.Revit.DB;
using Autodesk.Revit.UI;

namespace teldavik
{
    [Transaction(TransactionMode.Manual)]
    public class ToggleBar : IExternalCommand
    {
        Result IExternalCommand.Execute(ExternalCommandData commandData, ref string message, ElementSet elements)
        {
            try
            {
                CommandBootstrap.Is_booted(commandData.Application.ActiveUIDocument);

                if (Aw_Application.AW_transfer_class == null) return Result.Failed;
                // Runs only after booting and the null check, so the transfer object must already
                // exist here.
                Aw_Application.AW_transfer_class.ToggleBar();

            }
            catch (Exception e)
            {
                message = e.ToString();
                { Common_debug.Show("Command Failed Because of : " + e); return Result.Failed; };
            }
            return Result.Succeeded;
        }
    }
}
