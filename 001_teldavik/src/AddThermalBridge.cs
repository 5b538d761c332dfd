/*
 * Replaces the placed thermal bridge family instances with new ones built from thermal bridge data
 * held by the shared transfer object, then reports the new instance ids back to it. Execute checks
 * the transfer object's state and loads both family symbols through ThermalBridgeUtility. Inside
 * one transaction it reads a semicolon-separated guid list, deletes the existing instances of both
 * symbols and calls ApplyThermalBridge. ApplyThermalBridge fills two StringBuilders with ",
 * "-prefixed ids, which Execute trims and passes to SetThermalBridgeUids before committing. A
 * shared global progress bar is created if needed, advanced by both methods and closed in the
 * finally block.
 */
using Autodesk.Revit.Attributes;
using Autodesk.Revit.DB;
using Autodesk.Revit.DB.Structure;
using Autodesk.Revit.UI;
using System;
using System.Windows.Forms;
using System.Collections.Generic;
using System.Linq;
using System.Text;

namespace teldavik;

[Transaction(TransactionMode.Manual)]
public class AddThermalBridge : IExternalCommand
{
    public Result Execute(ExternalCommandData commandData, ref string message, ElementSet elements)
    {
        string guids = "";
        UIApplication uiapp = commandData.Application;
        Autodesk.Revit.ApplicationServices.Application app = uiapp.Application;
        Document doc = uiapp.ActiveUIDocument.Document;
        UIDocument uidoc = uiapp.ActiveUIDocument;
        // With no transfer object there is nothing to read, so the command fails without a
        // message.
        if (Aw_Application.AW_transfer_class == null)
        {
            return Result.Failed;
        }
        // Work goes on only when the transfer is Complete and not Translated; otherwise the user
        // is told and Succeeded is returned, so Revit reports no error.
        if (!Aw_Application.AW_transfer_class.Complete || Aw_Application.AW_transfer_class.Translated)
        {
            MessageBox.Show("Model not sent to DTU thermal Revit model functions not available.");
            return Result.Succeeded;
        }
        FamilySymbol verticalThermalBridge = null;
        FamilySymbol horizontalThermalBridge = null;
        // Both symbols are filled through ref, and a failed load returns before any transaction is
        // opened.
        if (ThermalBridgeUtility.LoadThermalBridges(doc, ref verticalThermalBridge, ref horizontalThermalBridge, false) != Result.Succeeded)
        {
            return Result.Failed;
        }
        Transaction tr = new Transaction(doc, "Add thermal bridge");
        tr.Start();

        try
        {
            // Symbols must be active before NewFamilyInstance can place them, and Regenerate
            // applies the activation inside this transaction.
            if (!verticalThermalBridge.IsActive || !horizontalThermalBridge.IsActive)
            {
                verticalThermalBridge.Activate();
                horizontalThermalBridge.Activate();
                doc.Regenerate();
            }
            var siteLocation = uiapp.ActiveUIDocument.Document.ActiveProjectLocation.GetProjectPosition(new XYZ(0d, 0d, 0d));
            if (siteLocation == null)
            {
                throw new ArgumentException("Site location information not found!");
            }

            // The rotation about Z by minus the site angle is handed to ReadThermalBridges along
            // with the raw guid entries.
            Transform trfm = Transform.CreateRotation(XYZ.BasisZ, -siteLocation.Angle);

            if (Aw_Application._global_progress_bar == null || Aw_Application._global_progress_bar.IsDisposed)
            {
                Aw_Application._global_progress_bar = new aw_global_progress_bar();
            }

            Aw_Application._global_progress_bar.AddStage("Reading thermal bridge data").SetSteps(2);

            Aw_Application._global_progress_bar.Reset();
            // Marquee style is used because GetThermalBridgeGuids reports no progress of its own.
            Aw_Application._global_progress_bar.start_step("Reading thermal bridge data", 1);
            Aw_Application._global_progress_bar.SetStyle(ProgressBarStyle.Marquee);
            Aw_Application.AW_transfer_class.GetThermalBridgeGuids(ref guids);
            Aw_Application._global_progress_bar.SetStyle(ProgressBarStyle.Blocks);
            Aw_Application._global_progress_bar.finish_step();

            // Nothing has been deleted yet at this point, so committing keeps only the symbol
            // activation.
            if (guids.Length == 0)
            {
                MessageBox.Show("Failed to find thermal bridges definition in the AW model!");
                tr.Commit();
                return Result.Succeeded;
            }

            List<ThermalBridgeData> thermalBridges;
            thermalBridges = new List<ThermalBridgeData>();
            // StringSplitOptions.None keeps empty entries, so "a;;b" yields three items, one of
            // them "". A false result rolls back the activation as well.
            if (!ThermalBridgeUtility.ReadThermalBridges(doc, trfm, guids.Split(new[] { ';' }, StringSplitOptions.None), out thermalBridges))
            {
                MessageBox.Show("Model not sent to DTU thermal Revit model functions not available.");
                tr.RollBack();
                return Result.Failed;
            }

            // All existing instances of both symbols are deleted before new ones are placed, so
            // running the command again does not duplicate them. Elements that are no longer valid
            // are only disposed.
            List<Element> elementList = new FilteredElementCollector(doc).WherePasses(new FamilyInstanceFilter(doc, horizontalThermalBridge.Id)).ToList();
            elementList.AddRange(new FilteredElementCollector(doc).WherePasses(new FamilyInstanceFilter(doc, verticalThermalBridge.Id)).ToList());
            foreach (Element element in elementList)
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

            StringBuilder ids = new StringBuilder();
            StringBuilder uids = new StringBuilder();
            // The failure preprocessor must be set before instances are created so that failures
            // raised when this transaction commits go to WarningSwallower.
            FailureHandlingOptions failureOptions = tr.GetFailureHandlingOptions();
            failureOptions.SetFailuresPreprocessor(new WarningSwallower());
            tr.SetFailureHandlingOptions(failureOptions);
            ApplyThermalBridge(doc, verticalThermalBridge, horizontalThermalBridge, thermalBridges, ids, uids);
            // Removes the first character, which is the comma of the leading ", " separator
            // written by ApplyThermalBridge.
            if (ids.Length > 0)
            {
                ids = ids.Remove(0, 1);
            }

            if (uids.Length > 0)
            {
                uids = uids.Remove(0, 1);
            }

            // The two lists line up by position: the n-th data id pairs with the n-th instance
            // unique id.
            Aw_Application.AW_transfer_class.SetThermalBridgeUids(ids.ToString(), uids.ToString());

            Aw_Application._global_progress_bar.finish_step();
            Aw_Application._global_progress_bar.Hide();
            tr.Commit();
            Aw_Application._global_progress_bar.ResetStages();
            Aw_Application._global_progress_bar.ResetStyle();
        }
        catch (Exception ex)
        {
            // Rolling back undoes both the deletions and any instances already created; message
            // receives the full exception text for Revit.
            tr.RollBack();
            message = ex.ToString();
            HtmlHelper.ShowError("Operation failed！<br> " + StandardUtility.GetExceptionMessage(ex));
            return Result.Failed;
        }
        finally
        {
            // Runs on every path, including the early returns inside try, so the progress bar is
            // never left open.
            if (Aw_Application._global_progress_bar != null && !Aw_Application._global_progress_bar.IsDisposed)
            {
                Aw_Application._global_progress_bar.Close();
            }
        }

        return Result.Succeeded;
    }

    /// <summary>
    /// For each data item, places Subdivisions+1 instances on the nearest level, working from index
    /// Subdivisions down to 0. It then appends the item's Id and the unique id of the last instance
    /// created, the one at index 0.
    /// </summary>
    public static void ApplyThermalBridge(Document doc, FamilySymbol verticalThermalBridge, FamilySymbol horizontalThermalBridge, List<ThermalBridgeData> thermalBridges, StringBuilder ids, StringBuilder uids)
    {
        if (Aw_Application._global_progress_bar != null && !Aw_Application._global_progress_bar.IsDisposed)
        {
            Aw_Application._global_progress_bar.Reset();
            Aw_Application._global_progress_bar.start_step("Creating thermal bridges", thermalBridges.Count);
        }

        // Levels are collected once and reused for every bridge.
        List<Level> levels = new List<Level>();
        foreach (Element element in new FilteredElementCollector(doc).OfClass(typeof(Level)).ToElements())
        {
            Level level = element as Level;
            if (level != null)
            {
                levels.Add(level);
            }
        }

        foreach (ThermalBridgeData thermalBridge in thermalBridges)
        {
            double thermalBridgeLevel = thermalBridge.Start.Z;
            Level nearestBrige = null;
            // Picks the level whose elevation is closest to Start.Z, and a tie keeps the earlier
            // level. For example, with levels at 0 and 3 and Z of 1.4, the differences are 1.4 and
            // 1.6, so level 0 is chosen. With no levels, nearestBrige stays null, and reading its
            // Elevation throws into Execute's catch.
            foreach (Level level in levels)
            {
                if (nearestBrige == null)
                {
                    nearestBrige = level;
                }
                else if (Math.Abs(level.Elevation - thermalBridgeLevel) < Math.Abs(nearestBrige.Elevation - thermalBridgeLevel))
                {
                    nearestBrige = level;
                }
            }

            string guidString = "";
            // This has the opposite sign to the offset set below. For example, level 3.0 and Z 3.2
            // give elevation -0.2 but an offset of 0.2.
            double elevation = nearestBrige.Elevation - thermalBridgeLevel;
            int startIndex = thermalBridge.Subdivisions;

            // Runs Subdivisions+1 times; for example, Subdivisions 2 gives indices 2, 1, 0.
            for (; startIndex >= 0; startIndex--)
            {
                FamilyInstance newThermalBridge;
                // Vertical bridges are placed at the point GetEnd, and horizontal ones along the
                // line from GetStart to GetEnd.
                if (thermalBridge.IsVertical)
                {
                    newThermalBridge = doc.Create.NewFamilyInstance(thermalBridge.GetEnd(startIndex), verticalThermalBridge, nearestBrige, StructuralType.NonStructural);
                }
                else
                {
                    newThermalBridge = doc.Create.NewFamilyInstance(Line.CreateBound(thermalBridge.GetStart(startIndex), thermalBridge.GetEnd(startIndex)), horizontalThermalBridge, nearestBrige, StructuralType.NonStructural);
                }

                if (newThermalBridge != null)
                {
                    // When this built-in parameter is missing, an error is shown for that
                    // instance, but placement continues.
                    Parameter offsetParam = newThermalBridge.get_Parameter((BuiltInParameter)(-1001364));
                    if (offsetParam != null)
                    {
                        offsetParam.Set(thermalBridgeLevel - nearestBrige.Elevation);
                    }
                    else
                    {
                        HtmlHelper.ShowError("No permission to change bridge heights!");
                    }

                    // guidString is "" for the first instance and afterwards holds the unique id
                    // of the instance created at the previous, higher index.
                    if (guidString.Length > 0)
                    {
                        ThermalBridgeUtility.ChangeSlabElevation(guidString, newThermalBridge, thermalBridge, startIndex, elevation);
                    }
                    else
                    {
                        ThermalBridgeUtility.ChangeSlabElevation("", newThermalBridge, thermalBridge, startIndex, elevation);
                    }

                    guidString = newThermalBridge.UniqueId;
                }
            }

            // Only data items with at least one created instance are reported.
            if (guidString.Length > 0)
            {
                ids.Append(", ").Append(thermalBridge.Id);
                uids.Append(", ").Append(guidString);
            }

            // One increment per data item matches the step count passed to start_step.
            if (Aw_Application._global_progress_bar != null && !Aw_Application._global_progress_bar.IsDisposed)
            {
                Aw_Application._global_progress_bar.increment_step();
            }
        }

        if (Aw_Application._global_progress_bar != null && !Aw_Application._global_progress_bar.IsDisposed)
        {
            Aw_Application._global_progress_bar.finish_step();
        }
    }
}
