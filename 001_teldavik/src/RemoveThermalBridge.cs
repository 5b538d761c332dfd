/*
 * Deletes every instance of the vertical and horizontal thermal bridge family symbols. Each family
 * is found by exact name, or loaded from its path in its own committed transaction when absent;
 * otherwise the first symbol of the family is used. A symbol that cannot be obtained stops the
 * command with a message. The symbols are then activated, and the instances are deleted in a
 * single transaction that is rolled back on any exception.
 */
using Autodesk.Revit.Attributes;
using Autodesk.Revit.DB;
using Autodesk.Revit.UI;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows.Forms;

namespace teldavik;

[Transaction(TransactionMode.Manual)]
public class RemoveThermalBridge : IExternalCommand
{
    public Result Execute(ExternalCommandData commandData, ref string message, ElementSet elements)
    {
        Result result = Result.Succeeded;
        UIApplication uiapp = commandData.Application;
        Document doc = uiapp.ActiveUIDocument.Document;

        // Takes the first family whose name equals the constant exactly.
        Family verticalFamily = new FilteredElementCollector(doc).OfClass(typeof(Family)).OfType<Family>().FirstOrDefault(a => a.Name == CONST.VerticalThermalBridgeName);
        Family horizontalFamily = new FilteredElementCollector(doc).OfClass(typeof(Family)).OfType<Family>().FirstOrDefault(a => a.Name == CONST.HorizontalThermalBridgeName);

        FamilySymbol horizontalThermalBridge = null;
        FamilySymbol verticalThermalBridge = null;

        // The load is committed at once, so a loaded family stays in the model even if the
        // deletion below is rolled back.
        if (verticalFamily == null) // if thermal bridge family does not exist then load one
        {
            using (Transaction trl = new Transaction(doc))
            {
                trl.Start(CONST.LoadFamilyTransactionName);
                doc.LoadFamilySymbol(CONST.VerticalThermalBridgePath, CONST.VerticalThermalBridgeName, out verticalThermalBridge);
                trl.Commit();
            }
        }
        else
        {
            // Only the first symbol id is taken, and the filter below matches instances of that
            // one symbol.
            foreach (ElementId id in verticalFamily.GetFamilySymbolIds())
            {
                verticalThermalBridge = doc.GetElement(id) as FamilySymbol;
                break;
            }
        }

        if (horizontalFamily == null)
        {
            using (Transaction trl = new Transaction(doc))
            {
                trl.Start(CONST.LoadFamilyTransactionName);
                doc.LoadFamilySymbol(CONST.HorizontalThermalBridgePath, CONST.HorizontalThermalBridgeName, out horizontalThermalBridge);
                trl.Commit();
            }
        }
        else
        {
            foreach (ElementId id in horizontalFamily.GetFamilySymbolIds())
            {
                horizontalThermalBridge = doc.GetElement(id) as FamilySymbol;
                break;
            }
        }

        // A symbol is null when LoadFamilySymbol failed or the first id was not a FamilySymbol.
        // This is checked before the deletion transaction opens.
        if (verticalThermalBridge == null)
        {
            MessageBox.Show(CONST.FamilyLoadFailedMessage + CONST.VerticalThermalBridgeName + "!");
            return Result.Failed;
        }

        if (horizontalThermalBridge == null)
        {
            MessageBox.Show(CONST.FamilyLoadFailedMessage + CONST.HorizontalThermalBridgeName + "!");
            return Result.Failed;
        }

        Transaction tr = new Transaction(doc, "Remove thermal bridge");
        tr.Start();
        try
        {
            // Activation and Regenerate happen inside the deletion transaction, so a rollback also
            // undoes them.
            if (!horizontalThermalBridge.IsActive || !verticalThermalBridge.IsActive)
            {
                horizontalThermalBridge.Activate();
                verticalThermalBridge.Activate();
                doc.Regenerate();
            }

            // Instances of both symbols are gathered before any are deleted. Elements that are no
            // longer valid are only disposed.
            List<Element> elements1 = new FilteredElementCollector(doc).WherePasses(new FamilyInstanceFilter(doc, verticalThermalBridge.Id)).ToList();
            elements1.AddRange(new FilteredElementCollector(doc).WherePasses(new FamilyInstanceFilter(doc, horizontalThermalBridge.Id)).ToList());
            foreach (Element element in elements1)
            {
                if (element != null)
                {
                    if (element.IsValidObject)
                    {
                        doc.Delete(element.Id);
                        element.Dispose();
                    }
                    else
                    {
                        element.Dispose();
                    }
                }
            }

            tr.Commit();
            result = Result.Succeeded;
        }
        catch (Exception ex)
        {
            // The rollback restores every deleted instance, and message receives the full
            // exception text for Revit.
            tr.RollBack();
            message = ex.ToString();
            HtmlHelper.ShowError("Operation failed: " + StandardUtility.GetExceptionMessage(ex));
            result = Result.Failed;
            return result;
        }

        return result;
    }
}
