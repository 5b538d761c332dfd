/*
 * Revit updater that flags coordinate changes: when the first modified element is a
 * ProjectLocation whose site longitude or latitude differs from the values cached on
 * Aw_Application, it sets that class's changed flag. The constructor fills the static fields, so
 * GetId returns null until an instance has been constructed.
 */
using System;
using System.Linq;
using Autodesk.Revit.DB;

namespace teldavik
{
	public class ProjectLocationUpdater : IUpdater
	{
		static AddInId m_appID;
		static UpdaterId m_updaterId;

		public ProjectLocationUpdater(AddInId id)
		{
			m_appID = id;
			m_updaterId = new UpdaterId(m_appID, new Guid("6b59fee6-0b3f-4251-acbe-bdf67cb52357")); //This can be any new guid
		}

		public void Execute(UpdaterData data)
		{
			Document doc = data.GetDocument();
			if (null == doc || doc.IsFamilyDocument) { return; }

			if (data.GetModifiedElementIds().Count > 0)
			{
				// Only the first modified id is inspected; any further ids in the same change are
				// ignored.
				ElementId location_id = data.GetModifiedElementIds().ElementAt(0);

				ProjectLocation project_location = doc.GetElement(location_id) as ProjectLocation;

				//If there is project location changes
				if (project_location != null)
				{
					// Exact floating-point comparison, so any difference sets the flag; this
					// method never clears it.
					if (project_location.GetSiteLocation().Longitude != Aw_Application._project_location_longitude ||
					    project_location.GetSiteLocation().Latitude  != Aw_Application._project_location_latitude)
					{
						//Set up update flag
						Aw_Application._project_location_changed = true;
					}
				}
			}
		}

		public string GetAdditionalInformation() { return "Updates AW When Coordinates in project location are changed"; }

		public ChangePriority GetChangePriority()
		{
			return ChangePriority.InteriorWalls;
		}

		public UpdaterId GetUpdaterId() { return m_updaterId; }

		public string GetUpdaterName() { return "AW Revit Coordinate updater"; }

		public static UpdaterId GetId() { return m_updaterId; }
	}
}
