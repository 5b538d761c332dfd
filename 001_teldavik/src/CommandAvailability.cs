/*
 * Decides when the add-in's ribbon commands are enabled and runs queued viewer work on Revit's
 * side. Every availability check returns false while _plugin_locked is set. Most of them also
 * require an active document whose PathName and Title equal the recorded _model_path and
 * _model_title, then return one feature flag set during InitAW. UpdateAWEvent collects name and
 * data pairs through AddEventToUpdate under a lock, and its Execute handles them in arrival order
 * and empties the list.
 */
using System;
using System.Collections.Generic;
using System.Windows;
using Autodesk.Revit.Attributes;
using Autodesk.Revit.UI;
using Autodesk.Revit.UI.Events;
using Autodesk.Revit.DB;
using Autodesk.Revit.ApplicationServices;

using Xceed.Wpf.AvalonDock.Layout.Serialization;
using Xceed.Wpf.AvalonDock.Layout;


namespace teldavik
{           
    /// <summary>
    /// Enabled only when the section box toggle button is checked and the active view is a 3D view;
    /// this check does not compare against the recorded model.
    /// </summary>
    public class View3DSectionBoxAvailability : IExternalCommandAvailability
    {
        public bool IsCommandAvailable(UIApplication applicationData, CategorySet selectedCategories)
        {
            if (Aw_Application._plugin_locked) return false;

            UIDocument uiDoc = applicationData.ActiveUIDocument;

            if (uiDoc != null)
            {
                if (!Aw_Application._section_box_toggle_button.IsChecked) return false;
                if (uiDoc.ActiveView is View3D) return true;
                return false;
            }
            else
                return false;
        }
    }


    /// <summary>
    /// Both path and title must match the recorded model, so another open project disables the
    /// command; after ModelReset both fields are empty and a saved document no longer matches.
    /// </summary>
    public class RE2020AccessibilityCheck : IExternalCommandAvailability
    {
        public bool IsCommandAvailable(UIApplication applicationData, CategorySet selectedCategories)
        {
            if (Aw_Application._plugin_locked) return false;

            UIDocument uiDoc = applicationData.ActiveUIDocument;

            if (uiDoc != null)
            {
                if (uiDoc.Document.PathName == Aw_Application._model_path)
                {
                    if (uiDoc.Document.Title == Aw_Application._model_title)
                    {
                        return Aw_Application._aw_re2020_available;
                    }
                }
            }

            return false;
        }
    }

    /// <summary>
    /// Uses the same model match; the rtex flag is true whenever InitArchICAD returned false during
    /// initialization.
    /// </summary>
    public class RTExAccessibilityCheck : IExternalCommandAvailability
    {
        public bool IsCommandAvailable(UIApplication applicationData, CategorySet selectedCategories)
        {
            if (Aw_Application._plugin_locked) return false;

            UIDocument uiDoc = applicationData.ActiveUIDocument;

            if (uiDoc != null)
            {
                if (uiDoc.Document.PathName == Aw_Application._model_path)
                {
                    if (uiDoc.Document.Title == Aw_Application._model_title)
                    {
                        return Aw_Application._aw_rtex_available;
                    }
                }
            }

            return false;
        }
    }

    /// <summary>
    /// Returns the acv2020 flag, which requires premium without professional.
    /// </summary>
    public class ACV2020AccessibilityCheck : IExternalCommandAvailability
    {
        public bool IsCommandAvailable(UIApplication applicationData, CategorySet selectedCategories)
        {
           if (Aw_Application._plugin_locked) return false;

            UIDocument uiDoc = applicationData.ActiveUIDocument;

            if (uiDoc != null)
            {
                if (uiDoc.Document.PathName == Aw_Application._model_path)
                {
                    if (uiDoc.Document.Title == Aw_Application._model_title)
                    {
                        return Aw_Application._aw_acv2020_available;
                    }
                }
            }

            return false;
        }
    }

    

    /// <summary>
    /// Returns the rt2012 flag for the matching model.
    /// </summary>
    public class RT2012AccessibilityCheck : IExternalCommandAvailability
    {
        public bool IsCommandAvailable(UIApplication applicationData, CategorySet selectedCategories)
        {
            if (Aw_Application._plugin_locked) return false;

            UIDocument uiDoc = applicationData.ActiveUIDocument;

            if (uiDoc != null)
            {
                if (uiDoc.Document.PathName == Aw_Application._model_path)
                {
                    if (uiDoc.Document.Title == Aw_Application._model_title)
                    {
                        return Aw_Application._aw_rt2012_available;
                    }
                }
            }

            return false;
        }
    }

    /// <summary>
    /// Returns the acv flag, which is derived from the rt2012 module in the same way acv2020 is
    /// derived from re2020.
    /// </summary>
    public class ACVAccessibilityCheck : IExternalCommandAvailability
    {
        public bool IsCommandAvailable(UIApplication applicationData, CategorySet selectedCategories)
        {
            if (Aw_Application._plugin_locked) return false;

            UIDocument uiDoc = applicationData.ActiveUIDocument;

            if (uiDoc != null)
            {
                if (uiDoc.Document.PathName == Aw_Application._model_path)
                {
                    if (uiDoc.Document.Title == Aw_Application._model_title)
                    {
                        return Aw_Application._aw_acv_available;
                    }
                }
            }

            return false;
        }
    }

    /// <summary>
    /// Returns the step flag, which requires the step module and premium.
    /// </summary>
    public class STDEnergyPlusAccessibilityCheck : IExternalCommandAvailability
    {
        public bool IsCommandAvailable(UIApplication applicationData, CategorySet selectedCategories)
        {
            if (Aw_Application._plugin_locked) return false;

            UIDocument uiDoc = applicationData.ActiveUIDocument;

            if (uiDoc != null)
            {
                if (uiDoc.Document.PathName == Aw_Application._model_path)
                {
                    if (uiDoc.Document.Title == Aw_Application._model_title)
                    {
                        return Aw_Application._aw_step_available;
                    }
                }
            }
            return false;
        }
    }

    /// <summary>
    /// Returns the stl flag; unlike the premium variant below, it requires no edition or view type.
    /// </summary>
    public class STLAccessibilityCheck : IExternalCommandAvailability
    {
        public bool IsCommandAvailable(UIApplication applicationData, CategorySet selectedCategories)
        {
            if (Aw_Application._plugin_locked) return false;

            UIDocument uiDoc = applicationData.ActiveUIDocument;

            if (uiDoc != null)
            {
                if (uiDoc.Document.PathName == Aw_Application._model_path)
                {
                    if (uiDoc.Document.Title == Aw_Application._model_title)
                    {
                        return Aw_Application._aw_stl_available;
                    }
                }
            }

            return false;
        }
    }

    /// <summary>
    /// Requires the matching model, the stl flag, premium, and an active 3D or plan view; any other
    /// view type, such as a section or sheet, disables it.
    /// </summary>
    public class STLViewPremiumAccessibilityCheck : IExternalCommandAvailability
    {
        public bool IsCommandAvailable(UIApplication applicationData, CategorySet selectedCategories)
        {
            if (Aw_Application._plugin_locked) return false;

            UIDocument uiDoc = applicationData.ActiveUIDocument;

            if (uiDoc != null)
            {
                // The casts yield null for other view types, so the test below acts as a type
                // check.
                View3D view3D = applicationData.ActiveUIDocument.ActiveView as View3D;
                ViewPlan viewPlan = applicationData.ActiveUIDocument.ActiveView as ViewPlan;

                if (uiDoc.Document.PathName == Aw_Application._model_path)
                {
                    if (uiDoc.Document.Title == Aw_Application._model_title)
                    {
                        if (Aw_Application._aw_stl_available)
                        {
                            if (Aw_Application._aw_premium_version)
                            {

                                return (view3D != null || viewPlan != null);

                            }
                        }

                        return false;
                    }
                }
            }

            return false;
        }
    }

    /// <summary>
    /// Returns the en12831 flag, which requires premium.
    /// </summary>
    public class EN12831AccessibilityCheck : IExternalCommandAvailability
    {
        public bool IsCommandAvailable(UIApplication applicationData, CategorySet selectedCategories)
        {
            if (Aw_Application._plugin_locked) return false;

            UIDocument uiDoc = applicationData.ActiveUIDocument;

            if (uiDoc != null)
            {
                if (uiDoc.Document.PathName == Aw_Application._model_path)
                {
                    if (uiDoc.Document.Title == Aw_Application._model_title)
                    {
                        return Aw_Application._aw_en12831_available;
                    }
                }
            }
            return false;
        }

    }

    /// <summary>
    /// Needs no active document: it depends only on the lock and on SaveAWModel having produced a
    /// file.
    /// </summary>
    public class OpenModelAccessibilityCheck : IExternalCommandAvailability
    {
        public bool IsCommandAvailable(UIApplication applicationData, CategorySet selectedCategories)
        {
            if (Aw_Application._plugin_locked || !Aw_Application._open_model_available) return false;

            return true;
        }
    }

    /// <summary>
    /// Execute runs in Revit's external event context, which is why viewer callbacks queue their
    /// work here instead of acting directly.
    /// </summary>
    public class UpdateAWEvent : IExternalEventHandler
    {
        public struct AWEventUpdate
        {
            public string _name;
            public string _data;

            public AWEventUpdate(string name, string data) { _name = name; _data = data; }
        }

        /// <summary>
        /// Pending events; every access locks this list because AddEventToUpdate can be called from
        /// native callbacks while Execute runs.
        /// </summary>
        List<AWEventUpdate> mEvents;

        public UpdateAWEvent()
        {
            mEvents = new List<AWEventUpdate>();
        }

        public string GetName()
        {
            return "UpdateFunction";
        }

        public void Execute(UIApplication app)
        {

            // AddEventToUpdate blocks while this lock is held, so events arriving during
            // processing wait and are handled on a later Execute.
            lock (this.mEvents)
            {
                foreach (AWEventUpdate ev in mEvents)
                {
                    switch (ev._name)
                    {
                        // Clears the recorded model so the model-bound checks disable, restores
                        // the first of the three selection buttons, and drops the link object so
                        // InitAW can create a new one; the button list must have at least three
                        // entries.
                        case "ModelReset":
                            Aw_Application._aw_view_visible = false;
                            Aw_Application._model_path = "";
                            Aw_Application._model_title = "";
                            Aw_Application._btn_aw_selection_list[0].IsChecked = true;
                            Aw_Application._btn_aw_selection_list[1].IsChecked = false;
                            Aw_Application._btn_aw_selection_list[2].IsChecked = false;
                            Aw_Application.AW_transfer_class = null;
                            ViewController.SetVisible(false);
                            ResultsBarController.SetState(false, true);
                            break;
                        case "UpdateSelectList":
                            // Uses the current link object, which is null if a ModelReset came
                            // earlier in the same batch.
                            Aw_Toolbar.UpdateSelectedElements(Aw_Application.AW_transfer_class);
                            break;
                        case "UpdateUploadButtonState":
                            Aw_Application.UpdateContextState4visu();
                            break;
                        case "UpdateDisplayState":
                            Aw_Application.UpdateDisplayState();
                            break;
                        case "VisuStartup":
                            Aw_Application.VisualisationStartup();
                            break;
                        case "SetTemplatePath":
                            // Data is expected as two parts separated by |; with fewer than two,
                            // array[1] throws.
                            string[] array = ev._data.Split('|');
                            Visualisation_core.CoreVisualisation.setTemplatePath(Aw_Application.AW_transfer_class, array[0], array[1]);
                            break;
                        // Unknown names are ignored but are still removed by the Clear below.
                        default:
                            break;
                    }
                }
                // Cleared after the loop, so each queued event is consumed once even when it did
                // nothing.
                mEvents.Clear();
            }

            return;
        }

        public void AddEventToUpdate(string event_name, string event_data)
        {
            lock (this.mEvents)
            {
                mEvents.Add(new AWEventUpdate(event_name, event_data));
            }

            return;
        }
    }
}
