/*
 * Places photovoltaic panel family instances on building faces in the active Revit document.
 * Execute returns early in demo or non-professional mode. Otherwise it reads the panel family
 * names and builds the list of PVPanelData through AW_panel_datalari. It loads the matching family
 * symbols, deletes the elements named in each panel's DeletedElements in one transaction, and
 * makes sure a non-template 3D view exists. A second transaction then calls ApplyPVPanel for every
 * panel, which hosts an instance on the nearest face found by ray casting. The panel indices and
 * new UniqueIds collected along the way are handed to SetPanelUids, and the static progress form
 * is shared with other code through Aw_Application.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using System.Windows.Forms;
using TeldaVik;
using Autodesk.Revit.Attributes;
using Autodesk.Revit.DB;
using Autodesk.Revit.UI;
using Autodesk.Revit.UI.Selection;

namespace teldavik
{
    /// <summary>
    /// Manual mode is needed because Execute opens and commits its own Transaction objects below.
    /// </summary>
    [TransactionAttribute(TransactionMode.Manual)]
    public class AddPVPanels : IExternalCommand
    {
        /// <summary>
        /// Returns Failed when the shared transfer object is missing, panel data or families cannot
        /// be obtained, deletion or creation throws, or creation ends rolled back; the licence and
        /// missing-family cases return Succeeded after a message, without touching the document.
        /// </summary>
        public Result Execute(ExternalCommandData commandData, ref string message, ElementSet elements)
        {
            Document document = commandData.Application.ActiveUIDocument.Document;
            UIDocument uidoc = commandData.Application.ActiveUIDocument;

            // AW_transfer_class supplies the family names and receives the panel ids at the end,
            // so nothing can proceed without it.
            if (Aw_Application.AW_transfer_class == null)
            {
                return Result.Failed;
            }

            if (Aw_Application.AW_transfer_class.IsDemo() || !Aw_Application.AW_transfer_class.IsProfessionalVersion())
            {
                AW_Functions.InformUser("Bu özellik, Profesyonel lisans aboneliğiniz için kullanılabilir.\nLütfen OBNORIX Teknik Destek ile irtibata geçiniz.");
                return Result.Succeeded;
            }

            string pvpanelFamilyNames = "";
            // Filled by ref as one string that is split on ';' below; StringSplitOptions.None
            // keeps empty segments, so "A;;B" yields an empty name between A and B.
            Aw_Application.AW_transfer_class.AW_get_pv_panel_family(ref pvpanelFamilyNames);

            if (pvpanelFamilyNames.Length == 0)
            {
                AW_Functions.InformUser("GES panelleri oluşturmadan önce, Revit sisteminde gerekli aile özelliklerini yüklemelisiniz.");
                return Result.Succeeded;
            }

            // The project position at the internal origin; its Angle is the rotation between
            // project north and true north.
            ProjectPosition origin = commandData.Application.ActiveUIDocument.Document.ActiveProjectLocation.GetProjectPosition(new XYZ(0, 0, 0));

            if (origin == null)
            {
                throw new Exception("Hata");
            }

            // A rotation about Z by the negated angle, e.g. Angle 30° gives a −30° turn, passed
            // with the family names to AW_panel_datalari.
            Transform tf = Transform.CreateRotation(XYZ.BasisZ, -origin.Angle);

            // The form is reused across runs but recreated when absent or disposed, because the
            // finally block below disposes it every time.
            if (Aw_Application._global_progress_bar == null || Aw_Application._global_progress_bar.IsDisposed)
            {
                Aw_Application._global_progress_bar = new aw_global_progress_bar();
            }
            // Two steps in total: preparing panel data, then creating panels.
            Aw_Application._global_progress_bar.set_title("GES Panelleri").SetMaximum(2);
            Aw_Application._global_progress_bar.Show();
            Aw_Application._global_progress_bar.start_step("GES panel verileri hazırlanıyor...", 1);
            Aw_Application._global_progress_bar.Style = ProgressBarStyle.Marquee;
            Aw_Application._global_progress_bar.Style = ProgressBarStyle.Blocks;
            Aw_Application._global_progress_bar.Update();

            List<PVPanelData> PVPanels = new List<PVPanelData>();

            if (!AW_Functions.AW_panel_datalari(document, tf, pvpanelFamilyNames.Split(new[] { ';' }, StringSplitOptions.None), ref PVPanels))
            {
                AW_Functions.InformUser("Bu özellik, Profesyonel lisans aboneliğiniz için kullanılabilir.\nLütfen OBNORIX Teknik Destek ile irtibata geçiniz.");
                return Result.Failed;
            }

            List<FamilySymbol> fsymbol = null;
            // Filled by ref; symbols are later matched to panels by comparing Name with PanelType.
            if (AW_Functions.GetFamilies(document, ref fsymbol, false, PVPanels) != Result.Succeeded)
            {
                return Result.Failed;
            }

            // Deletion runs in its own committed transaction before any creation, so a failure
            // here aborts the command with nothing created.
            Transaction transGHOSTFILE = new Transaction(document);
            try
            {
                transGHOSTFILE.Start("GES Panelleri Upload: GHOSTFILE");
                foreach (PVPanelData panelData2 in PVPanels)
                {
                    // GetElement with a string looks up by UniqueId; an empty id means nothing to
                    // delete, and an id that no longer resolves gives null and is skipped.
                    if (panelData2.DeletedElements == "")
                    {
                        continue;
                    }
                    Element pElem2 = document.GetElement(panelData2.DeletedElements);
                    if (pElem2 != null)
                    {
                        document.Delete(pElem2.Id);
                    }
                }
                transGHOSTFILE.Commit();
            }
            catch (Exception E)
            {
                // Rolling back restores every element deleted in this loop together.
                transGHOSTFILE.RollBack();
                message = E.ToString();
                MessageBox.Show("GES panellerinin silinmesi esnasında beklenmedik bir hata oluştu! GES silme işlemleri iptal edildi.\n\nHata Açıklaması:\n" + E.Message);
                return Result.Failed;
            }

            // View 3D
            View3D view3d = uidoc.ActiveView as View3D;
            if (view3d == null)
            {
                FilteredElementCollector collector = new FilteredElementCollector(document).OfClass(typeof(View3D));
                foreach (View3D v3 in collector)
                {
                    if (!v3.IsTemplate)
                    {
                        view3d = v3;
                        break;
                    }
                }
                if (view3d == null)
                {
                    // If no 3D view family type exists this is null and the Id access throws; the
                    // catch reports it, rolls back and view3d stays null.
                    ViewFamilyType viewFamilyType = new FilteredElementCollector(document).OfClass(typeof(ViewFamilyType)).Cast<ViewFamilyType>().FirstOrDefault((ViewFamilyType q) => ViewFamily.ThreeDimensional == q.ViewFamily);
                    Transaction transaction = new Transaction(document, "3d view create");
                    try
                    {
                        transaction.Start();
                        view3d = View3D.CreateIsometric(document, viewFamilyType.Id);
                        view3d.Name = "GES Info";
                        transaction.Commit();
                    }
                    catch (Exception E)
                    {
                        MessageBox.Show("GES 3D perspektif görünüşünün oluşturması esnasında beklenmedik bir hata oluştu! 3d görünüş oluşturma işlemi iptal edildi.\n\nHata Açıklaması:\n" + E.Message);
                        AW_Functions.AW_log_write("Default 3D Prespective View ERROR: ", E.Message);
                        transaction.RollBack();
                    }
                }
                // The active view is only switched when a 3D view was found or created.
                if (view3d != null)
                {
                    uidoc.ActiveView = view3d;
                }
            }

            // All placements share one transaction so they commit or roll back as a unit.
            Transaction trans = new Transaction(document, "GES Panelleri Upload");
            trans.Start();
            FailureHandlingOptions failOpt = trans.GetFailureHandlingOptions();
            // The preprocessor sees the failures Revit posts for this transaction; its errorCount
            // is reported after commit.
            FailurePreprocessor failHandler = new FailurePreprocessor();
            failOpt.SetFailuresPreprocessor(failHandler);
            trans.SetFailureHandlingOptions(failOpt);
            try
            {
                // ids collects panel Index values and uids the matching UniqueIds, each entry
                // prefixed with ';', so the two lists stay aligned position by position.
                StringBuilder ids = new StringBuilder();
                StringBuilder uids = new StringBuilder();
                if (Aw_Application._global_progress_bar != null)
                {
                    if (!Aw_Application._global_progress_bar.IsDisposed)
                    {
                        Aw_Application._global_progress_bar.Show();
                        Aw_Application._global_progress_bar.start_step("GES panelleri oluşturuluyor...", PVPanels.Count);
                    }
                }
                for (int g = 0; g < PVPanels.Count; g++)
                {
                    // The first symbol whose Name equals PanelType is used; a panel with no
                    // matching symbol is skipped but still advances the progress bar.
                    for (int zz = 0; zz < fsymbol.Count; zz++)
                    {
                        if (fsymbol[zz].Name == PVPanels[g].PanelType)
                        {
                            ApplyPVPanel(view3d, document, fsymbol[zz], PVPanels[g], ids, uids);
                            break;
                        }
                    }
                    if (Aw_Application._global_progress_bar != null)
                    {
                        if (!Aw_Application._global_progress_bar.IsDisposed)
                        {
                            Aw_Application._global_progress_bar.increment_step();
                        }
                    }
                }
                if (Aw_Application._global_progress_bar != null)
                {
                    if (!Aw_Application._global_progress_bar.IsDisposed)
                    {
                        Aw_Application._global_progress_bar.Update();
                    }
                }
                // Drops the leading separator, e.g. ";3;7" becomes "3;7".
                if (ids.Length > 0)
                {
                    ids = ids.Remove(0, 1);
                }
                if (uids.Length > 0)
                {
                    uids = uids.Remove(0, 1);
                }
                Aw_Application.AW_transfer_class.SetPanelUids(ids.ToString(), uids.ToString());
                Aw_Application._global_progress_bar.finish_step();
                Aw_Application._global_progress_bar.Close();
                trans.Commit();
                Aw_Application._global_progress_bar.Hide();
                Aw_Application._global_progress_bar.ResetProgress();
            }
            catch (Exception E)
            {
                trans.RollBack();
                message = E.ToString();
                MessageBox.Show("GES panellerinin oluşturmaları esnasında beklenmedik bir hata oluştu! GES oluşturma işlemleri iptal edildi.\n\nHata Açıklaması:\n" + E.Message);
                return Result.Failed;
            }
            finally
            {
                // Disposing here on every path is why the form is recreated at the start of the
                // next run.
                if (Aw_Application._global_progress_bar != null)
                {
                    if (!Aw_Application._global_progress_bar.IsDisposed)
                    {
                        Aw_Application._global_progress_bar.Dispose();
                    }
                }
            }

            // Commit can end rolled back when failure handling rejects the changes, so the status
            // is checked rather than assumed.
            if (trans.GetStatus() == TransactionStatus.RolledBack)
            {
                AW_Functions.InformUser("GES oluşturma işlemi iptal edildi.");
                return Result.Failed;
            }

            if (trans.GetStatus() == TransactionStatus.Committed)
            {
                // A committed transaction with counted errors still returns Succeeded, but the
                // message shows the error count.
                if (failHandler.errorCount > 0)
                {
                    AW_Functions.InformUser(string.Format("GES oluşturma işlemi tamamıyla durduruldu.\nGES İşlemi Adımlarını Tekrar İnceleyiniz: {0}", failHandler.errorCount));
                }
                else
                {
                    AW_Functions.InformUser("GES oluşturma işlemi tamamlandı.");
                }
                return Result.Succeeded;
            }

            return Result.Succeeded;
        }

        /// <summary>
        /// Casts a ray from a point offset along the panel normal back toward the surface, hitting
        /// only ceilings, walls and roofs in view3d. It hosts a face-based instance at Start on the
        /// nearest face, then sets the level and elevation, applies the rotation and records the
        /// ids. It returns silently without creating anything when there is no hit, no element, no
        /// level or no instance.
        /// </summary>
        public static void ApplyPVPanel(View3D view3d, Document doc, FamilySymbol pvPanel, PVPanelData panel, StringBuilder ids, StringBuilder uids)
        {
            XYZ direction = panel.Normal.Negate();
            // E.g. Start (0,0,10), Normal (0,0,1), Offset 2 gives center (0,0,12) with direction
            // (0,0,−1), so the ray starts 2 units above the point and points down onto it.
            XYZ center = panel.Start + panel.Normal * panel.Offset;

            List<Type> targetElementTypes = new List<Type>();
            targetElementTypes.Add(typeof(Ceiling));
            targetElementTypes.Add(typeof(Wall));
            targetElementTypes.Add(typeof(RoofBase));
            ElementMulticlassFilter elementClassFilter = new ElementMulticlassFilter(targetElementTypes);
            ReferenceIntersector referenceIntersector = new ReferenceIntersector(elementClassFilter, FindReferenceTarget.Face, view3d);
            // FindNearest returns the closest face hit along the direction, or null when the ray
            // meets none of the filtered element types.
            ReferenceWithContext referenceWithContext = referenceIntersector.FindNearest(center, direction);
            if (referenceWithContext == null)
            {
                return;
            }
            Reference reference = referenceWithContext.GetReference();
            if (reference == null)
            {
                return;
            }
            Element element = doc.GetElement(reference.ElementId);
            if (element == null)
            {
                return;
            }
            // Hosts without a level are skipped because the elevation below is measured from the
            // level.
            Level level = doc.GetElement(element.LevelId) as Level;
            if (level == null)
            {
                return;
            }
            string id = "";
            // An inactive symbol must be activated and the document regenerated before an instance
            // of it can be created.
            if (!pvPanel.IsActive)
            {
                pvPanel.Activate();
                doc.Regenerate();
            }
            FamilyInstance panel2;
            // The reference direction must lie in the host face: X is used when the normal has any
            // Z component, and Z for vertical faces such as walls, whose normal has Z exactly 0.
            if (panel.Normal.Z != 0.0)
            {
                panel2 = doc.Create.NewFamilyInstance(reference, panel.Start, new XYZ(1.0, 0.0, 0.0), pvPanel);
            }
            else
            {
                panel2 = doc.Create.NewFamilyInstance(reference, panel.Start, new XYZ(0.0, 0.0, 1.0), pvPanel);
            }
            if (panel2 == null)
            {
                return;
            }
            Parameter parameter = panel2.get_Parameter(BuiltInParameter.INSTANCE_REFERENCE_LEVEL_PARAM);
            if (parameter != null)
            {
                parameter.Set(element.LevelId);
            }
            // Rotation is in radians about the unbound line through Start along Normal; zero skips
            // the call.
            if (panel.Rotation != 0.0)
            {
                Line curve = Line.CreateUnbound(panel.Start, panel.Normal);
                ElementTransformUtils.RotateElement(doc, panel2.Id, curve, panel.Rotation);
            }
            Parameter parameter2 = panel2.get_Parameter(BuiltInParameter.INSTANCE_ELEVATION_PARAM);
            if (parameter2 != null)
            {
                // Elevation is relative to the host's level, e.g. Start.Z 15 on a level at 10
                // gives 5.
                parameter2.Set(panel.Start.Z - level.Elevation);
            }
            else
            {
                MessageBox.Show("Seçilen objelerden GES parametresi atanamadı.");
            }
            if (id.Length > 0)
            {
                PVPanelData.SetElementId(id, panel2, panel);
            }
            else
            {
                PVPanelData.SetElementId("", panel2, panel);
            }
            // Only a non-empty UniqueId is recorded, paired with the panel's Index in the shared
            // builders.
            id = panel2.UniqueId;
            if (id.Length > 0)
            {
                ids.Append(";").Append(panel.Index);
                uids.Append(";").Append(id);
            }
        }
    }
}
