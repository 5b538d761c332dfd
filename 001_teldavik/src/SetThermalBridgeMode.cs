using System;
using System.Linq;
using Autodesk.Revit.Attributes;
using Autodesk.Revit.DB;
using Autodesk.Revit.UI;
using AW2014.Helper;

namespace teldavik
{
    [Transaction(TransactionMode.Manual)]
    public class SetThermalBridgeMode : IExternalCommand
    {
        /// <summary>
        /// Executes the specified command data.
        /// </summary>
        /// <param name="commandData">The external command data.</param>
        /// <param name="message">The message to display when the command fails.</param>
        /// <param name="elements">The set of elements to operate on.</param>
        /// <returns>The result of the command execution.</returns>
        public Result Execute(ExternalCommandData commandData, ref string message, Autodesk.Revit.DB.ElementSet elements)
        {
            try
            {
                Utility.Init(commandData.Application.ActiveUIDocument);
               
                if(Aw_Application.AW_transfer_class == null)
                    return Result.Failed;

                Aw_Application.AW_transfer_class.SetSelectionMode(5);

                Aw_Application._btn_aw_selection_list[0].Checked = false;
                Aw_Application._btn_aw_selection_list[1].Checked = false;
                Aw_Application._btn_aw_selection_list[2].Checked = false;
                Aw_Application._btn_aw_selection_list[3].Checked = true;
            }
            catch (Exception ex)
            {
                message = ex.Message;
                ErrorReporter.Report(ErrorMessageBuilder.Build(StringTable.Lookup("", 62808), ExceptionDescriber.Describe(ex)));
                return Result.Failed;
            }
            return Result.Succeeded;
        }
    }
}
