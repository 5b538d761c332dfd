/*
 * Toggles the status bar through a shared helper without booting or a transaction.
 */
using System;
using Autodesk.Revit.Attributes;
using Autodesk.Revit.DB;
using Autodesk.Revit.UI;

namespace teldavik
{
    [Transaction(TransactionMode.Manual)]
    public class ToggleStatusBar : IExternalCommand
    {
        Result IExternalCommand.Execute(ExternalCommandData commandData, ref string message, ElementSet elements)
        {
            try
            {
                Common.Revit.Toggle_status_bar();
                return Result.Succeeded;
            }
            catch (Exception)
            {
                // Any exception is swallowed and reported only as Failed, with no message set.
                return Result.Failed;
            }
        }
    }
}
