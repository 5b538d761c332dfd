using System;
using Autodesk.Revit.DB;

namespace teldavik
{
    /// <summary>
    /// Updater that reacts to changed 3D views that are not the active view.
    /// When the section box toggle is on, it hands an inactive section box on
    /// or gives an active one a new box, then refreshes the view.
    /// </summary>
    public class SectionBoxUpdater : IUpdater
    {
        /// <summary>
        /// Creates the updater and builds its unique ID from the add-in ID and a fixed GUID.
        /// </summary>
        /// <param name="id">The Revit AddInId that owns this updater.</param>
        public SectionBoxUpdater(AddInId id)
        {
            _addInId = id;
            _updaterId = new UpdaterId(_addInId, new Guid("F8A4B1C2-3D5E-4F6A-9B0C-1D2E3F4A5B6C"));
        }

        /// <summary>
        /// Called by Revit after one or more elements have been modified.
        /// Looks for the first changed 3D view that is not the active view.
        /// If the section-box toggle is on, a view without an active section box
        /// passes its section box on, while a view with one gets a new box.
        /// The view is then refreshed and processing stops.
        /// </summary>
        /// <param name="data">Contains the document and the set of changed elements.</param>
        public void Execute(UpdaterData data)
        {
            Document doc = data.GetDocument();

            if (data.GetModifiedElementIds().Count == 0)
                return;

            foreach (ElementId elementId in data.GetModifiedElementIds())
            {
                View3D currentView = doc.GetElement(elementId) as View3D;
                if (currentView == null)
                    continue;

                if (doc.ActiveView.Id != currentView.Id)
                {
                    if (Aw_Application._section_box_toggle_button.IsChecked)
                    {
                        if (!currentView.IsSectionBoxActive)
                        {
                            BoundingBoxXYZ cur_bounding = currentView.GetSectionBox();
                            if (cur_bounding != null)
                            {
                                SectionBoxUpdateListener.Copypaste.Update(cur_bounding);
                            }
                        }
                        else
                        {
                            BoundingBoxXYZ cur_bounding = currentView.GetSectionBox();
                            if (cur_bounding != null)
                            {
                                currentView.SetSectionBox(cur_bounding);
                            }
                        }
                    }

                    SectionBoxUpdateListener._switcher(currentView);
                    return;
                }
            }
        }

        /// <summary>
        /// Returns a human-readable description shown in Revit's updater registry UI.
        /// </summary>
        public string GetAdditionalInformation()
        {
            return "Updates the view section box when an annotation element changes.";
        }

        /// <summary>
        /// Tells Revit when this updater fires relative to other updaters.
        /// </summary>
        public ChangePriority GetChangePriority()
        {
            return ChangePriority.FreeStandingComponents;
        }

        /// <summary>
        /// Returns the unique ID Revit uses to identify this updater.
        /// </summary>
        public UpdaterId GetUpdaterId()
        {
            return _updaterId;
        }

        /// <summary>
        /// Returns a short display name for the updater shown in the Revit updater registry.
        /// </summary>
        public string GetUpdaterName()
        {
            return "AW_SectionBoxUpdater";
        }

        private static AddInId _addInId;
        private static UpdaterId _updaterId;

        /// <summary>
        /// Returns the unique ID for this updater. Used by the add-in entry point
        /// to register filters that bind the updater to specific elements.
        /// </summary>
        public static UpdaterId GetId()
        {
            return _updaterId;
        }
    }
}
