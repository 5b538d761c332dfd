using System;
using Autodesk.Revit.DB;
using Autodesk.Revit.DB.Architecture;

namespace teldavik
{
    /// <summary>
    /// IUpdater that fires after room elements are edited.
    /// Forwards the affected room's name and ID to AW_transfer_class so the
    /// companion viewer application stays in sync with Revit metadata changes.
    /// </summary>
    public class RoomUpdater : IUpdater
    {
        private static AddInId _addInId;
        private static UpdaterId _updaterId;

        /// <summary>
        /// Constructs the updater and builds a stable UpdaterId derived from
        /// the add-in ID and a fixed GUID, so the ID is identical across sessions.
        /// </summary>
        /// <param name="id">The AddInId issued by Revit for this add-in.</param>
        public RoomUpdater(AddInId id)
        {
            _addInId = id;
            _updaterId = new UpdaterId(_addInId, new Guid("A2B3C4D5-E6F7-8901-2345-6789ABCDEF01"));
        }

        /// <summary>
        /// Called by Revit after one or more elements have been modified.
        /// Only runs when AW_transfer_class is initialised (i.e. the viewer
        /// application is connected). For each modified Room element,
        /// sends a single-field data push with the room name and ID.
        /// </summary>
        /// <param name="data">Revit updater context; contains the changed element IDs.</param>
        public void Execute(UpdaterData data)
        {
            Document doc = data.GetDocument();

            if (!doc.IsValidObject || Aw_Application.AW_transfer_class == null)
                return;

            if (data.GetModifiedElementIds().Count > 0)
            {
                foreach (ElementId elementId in data.GetModifiedElementIds())
                {
                    Room room = doc.GetElement(elementId) as Room;
                    if (room != null)
                    {
                        string roomName = room.Name;
                        Aw_Application.AW_transfer_class.Transfer_Single_Info(
                            "update_data", "update_room_name", roomName, room.Id);
                    }
                }
            }
        }

        /// <summary>
        /// Returns a human-readable description shown in Revit's updater registry UI.
        /// </summary>
        public string GetAdditionalInformation()
        {
            return "Transfers room and area name to viewer application";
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
            return "AW_RoomUpdater";
        }

        /// <summary>
        /// Returns the unique ID for this updater. Used by the add-in entry point
        /// to register filters that bind the updater to room categories.
        /// </summary>
        public static UpdaterId GetId()
        {
            return _updaterId;
        }
    }
}
