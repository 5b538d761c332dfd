/*
 * Turns the active document's energy analysis surfaces into wall-type generic models. The command
 * first checks a shared transfer link and the project position, then opens one manual transaction.
 * For each surface it keeps a closed point loop, the unique id, the normal and a color chosen by
 * gbXML surface type, storing them in parallel lists. It then creates one model per loop while
 * advancing the shared progress bar. Any exception rolls back the whole transaction, and the
 * finally block always closes the progress bar.
 */
using Autodesk.Revit.Attributes;
using Autodesk.Revit.DB;
using Autodesk.Revit.DB.Analysis;
using Autodesk.Revit.Exceptions;
using Autodesk.Revit.UI;
using System.Collections.Generic;
using System.Linq;
using System;

namespace teldavik
{
    [Transaction(TransactionMode.Manual)]
    public class AddWallSet : IExternalCommand
    {
        public Result Execute(ExternalCommandData commandData, ref string message, ElementSet elements)
        {
            Document doc = commandData.Application.ActiveUIDocument.Document;
            // A missing transfer object fails the command outright. A busy or disconnected one
            // only notifies the user and returns Succeeded, so nothing is changed and no error is
            // reported.
            if (Aw_Application.AW_transfer_class == null)
            {
                return Result.Failed;
            }
            if (Aw_Application.AW_transfer_class.IsBusy || !Aw_Application.AW_transfer_class.IsConnected)
            {
                Notifier.Show(Properties.Resources.LinkNotReady);
                return Result.Succeeded;
            }

            // The position at the origin is used only as a check. A null result throws before the
            // transaction starts, so the catch below never sees it.
            ProjectPosition position = doc.ActiveProjectLocation.GetProjectPosition(new XYZ(0, 0, 0));
            if (position == null)
            {
                throw ExceptionFactory.Create(StringTable.Lookup("", 60049));
            }

            Transaction transaction = new Transaction(doc, StringTable.Lookup("", 60583));
            transaction.Start();
            try
            {
                // The progress bar is a static shared with other commands. It is recreated when
                // missing or disposed, so the calls below never target a disposed object.
                if (Aw_Application._global_progress_bar == null || Aw_Application._global_progress_bar.IsDisposed)
                {
                    Aw_Application._global_progress_bar = new aw_global_progress_bar();
                }
                Aw_Application._global_progress_bar.set_title(Properties.Resources.ProgressTitle).SetStageCount(3);

                IList<Element> surfaces = new FilteredElementCollector(doc)
                    .WherePasses(new ElementClassFilter(typeof(EnergyAnalysisSurface)))
                    .ToElements();
                // With no surfaces there is nothing to build, so the still-empty transaction is
                // rolled back.
                if (surfaces.Count == 0)
                {
                    Notifier.Show(Properties.Resources.NoEnergyAnalysisSurfaces);
                    transaction.RollBack();
                    return Result.Failed;
                }

                // These are parallel lists: index i in loops, surfaceIds, normals and colors
                // describes the same surface, and the creation loop reads them all by that one
                // index.
                List<IList<XYZ>> loops = new List<IList<XYZ>>();
                IList<XYZ> points = new List<XYZ>();
                List<string> surfaceIds = new List<string>();
                List<Color> colors = new List<Color>();
                List<XYZ> normals = new List<XYZ>();
                string parameterValue = "";
                Color roofColor = new Color(38, 15, 153);
                Color exteriorWallColor = new Color(133, 178, 44);
                Color interiorWallColor = new Color(195, 229, 126);
                Color airColor = new Color(191, 178, 255);
                Color floorColor = new Color(101, 81, 204);
                Color undergroundCeilingColor = new Color(190, 210, 210);
                Color defaultColor = new Color(255, 0, 0);

                foreach (Element element in surfaces)
                {
                    EnergyAnalysisSurface surface = element as EnergyAnalysisSurface;
                    Polyloop polyloop = surface.GetPolyloop();
                    // The reader fills parameterValue through ref for this element's unique id. An
                    // empty value skips the surface before anything is added to the lists.
                    ParameterReader.Read(Aw_Application.AW_transfer_class, StringTable.Lookup("", 62307), StringTable.Lookup("", 61506), ref parameterValue, element.UniqueId);
                    if (parameterValue.Length == 0)
                    {
                        continue;
                    }

                    points = polyloop.GetPoints();
                    // Fewer than three points cannot enclose an area. Skipping here, before any
                    // Add, keeps the parallel lists aligned.
                    if (points.Count < 3)
                    {
                        continue;
                    }
                    // Repeating the first point closes the loop. A four-point rectangle becomes
                    // five points whose last point equals the first.
                    points.Add(points[0]);
                    loops.Add(points);
                    surfaceIds.Add(element.UniqueId);
                    normals.Add(surface.Normal);
                    // Each matched case adds its color and continues with the next surface. Only a
                    // surface type with no case reaches the default color below.
                    switch (surface.SurfaceType)
                    {
                        case gbXMLSurfaceType.Roof:
                            colors.Add(roofColor);
                            continue;
                        case gbXMLSurfaceType.Air:
                        case gbXMLSurfaceType.RaisedFloor:
                            colors.Add(airColor);
                            continue;
                        case gbXMLSurfaceType.InteriorFloor:
                        case gbXMLSurfaceType.Ceiling:
                        case gbXMLSurfaceType.SlabOnGrade:
                            colors.Add(floorColor);
                            continue;
                        case gbXMLSurfaceType.InteriorWall:
                            colors.Add(interiorWallColor);
                            continue;
                        case gbXMLSurfaceType.ExteriorWall:
                            colors.Add(exteriorWallColor);
                            continue;
                        case gbXMLSurfaceType.UndergroundCeiling:
                            colors.Add(undergroundCeilingColor);
                            continue;
                    }
                    colors.Add(defaultColor);
                }

                // The lists are checked before they are indexed together. A mismatch rolls
                // everything back rather than pairing a loop with another surface's id or normal.
                if (loops.Count != surfaceIds.Count || surfaceIds.Count != normals.Count)
                {
                    Notifier.Show(Properties.Resources.SurfaceDataMismatch);
                    transaction.RollBack();
                    return Result.Failed;
                }

                // Starting at -1 and incrementing at the top of each pass makes the first loop
                // read element 0 of every parallel list.
                int index = -1;
                Aw_Application._global_progress_bar.start_step(Properties.Resources.ProgressStepText, loops.Count);
                Aw_Application._global_progress_bar.Show();
                foreach (List<XYZ> loop in loops)
                {
                    index++;
                    AWGenericModel.Create(doc, AWGenericModelType.Wall, surfaceIds[index], loop, normals[index], 50, colors[index]);
                    Aw_Application._global_progress_bar.increment_step();
                }
                Aw_Application._global_progress_bar.finish_step();
                transaction.Commit();
                return Result.Succeeded;
            }
            catch (Exception ex)
            {
                // Rolling back here removes every model created so far, so a failure mid-loop
                // leaves no partial set. Revit gets the short message and ErrorReporter gets the
                // full exception text.
                transaction.RollBack();
                message = ex.Message;
                ErrorReporter.Report(string.Concat(StringTable.Lookup("", 62794), ex.ToString()));
                return Result.Failed;
            }
            finally
            {
                // This runs on every exit path, including the early rollbacks, and closes the
                // shared progress bar if it is still alive.
                if (Aw_Application._global_progress_bar != null && !Aw_Application._global_progress_bar.IsDisposed)
                {
                    Aw_Application._global_progress_bar.Close();
                }
            }
        }
    }
}
