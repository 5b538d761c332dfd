/*
 * Deletes the generic model elements that ElementTypeResolver classifies as wall-type models, all
 * within one manual transaction. The shared progress bar shows one stage with a step per collected
 * element. Each deleted element, and each element that is no longer valid, is passed to
 * ElementCleaner. An exception rolls back every deletion, and the finally block closes the
 * progress bar.
 */
using Autodesk.Revit.Attributes;
using Autodesk.Revit.DB;
using Autodesk.Revit.UI;
using System.Collections.Generic;
using System.Linq;
using System;

namespace teldavik
{
    [Transaction(TransactionMode.Manual)]
    public class RemoveWallSet : IExternalCommand
    {
        public Result Execute(ExternalCommandData commandData, ref string message, ElementSet elements)
        {
            Document doc = commandData.Application.ActiveUIDocument.Document;
            Transaction transaction = new Transaction(doc, StringTable.Lookup("", 62161));
            transaction.Start();
            try
            {
                // The bar is recreated when missing or disposed, because it is a shared static
                // that other runs may have closed.
                if (Aw_Application._global_progress_bar == null || Aw_Application._global_progress_bar.IsDisposed)
                {
                    Aw_Application._global_progress_bar = new aw_global_progress_bar();
                }
                Aw_Application._global_progress_bar.set_title(Properties.Resources.ProgressTitle).SetStageCount(1);

                // The collector is only filtered by category, so it is not limited to instances.
                // ElementTypeResolver alone decides which elements are removed.
                List<Element> genericModels = new FilteredElementCollector(doc)
                    .OfCategory(BuiltInCategory.OST_GenericModel)
                    .ToList();
                Aw_Application._global_progress_bar.start_step(Properties.Resources.ProgressStepText, genericModels.Count);
                Aw_Application._global_progress_bar.Show();

                foreach (Element element in genericModels)
                {
                    // The step advances before the null and validity checks, so the bar reaches
                    // its total even when elements are skipped.
                    Aw_Application._global_progress_bar.increment_step();
                    if (element == null)
                    {
                        continue;
                    }
                    // An invalid element can no longer be deleted, so it is only cleaned. A valid
                    // element resolved as Wall is deleted first and then cleaned.
                    if (!element.IsValidObject)
                    {
                        ElementCleaner.Clean(element);
                    }
                    else if (ElementTypeResolver.GetModelType(element) == AWGenericModelType.Wall)
                    {
                        doc.Delete(element.Id);
                        ElementCleaner.Clean(element);
                    }
                }
                Aw_Application._global_progress_bar.finish_step();
                transaction.Commit();
                return Result.Succeeded;
            }
            catch (Exception ex)
            {
                // The rollback restores every element deleted before the failure.
                transaction.RollBack();
                message = ex.Message;
                ErrorReporter.Report(string.Concat(StringTable.Lookup("", 63620), ex.ToString()));
                return Result.Failed;
            }
            finally
            {
                // Closing happens on every exit path, including after a rollback.
                if (Aw_Application._global_progress_bar != null && !Aw_Application._global_progress_bar.IsDisposed)
                {
                    Aw_Application._global_progress_bar.Close();
                }
            }
        }
    }
}
