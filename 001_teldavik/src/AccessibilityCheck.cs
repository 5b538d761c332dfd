/*
 * Availability checks that decide when ribbon commands can be pressed. Every class returns false
 * while the plugin lock flag is set. Most of them then compare the active document's PathName and
 * Title with the model path and title stored on Aw_Application, so those commands work only in
 * that one model. The NotStandard variants also require the premium or pro flag, and the view
 * variants test the type of the active view.
 */
using Autodesk.Revit.UI;
using Autodesk.Revit.DB;

namespace teldavik
{
	/// <summary>
	/// Returns true when the plugin is unlocked and the active document is the stored model,
	/// whatever the edition.
	/// </summary>
	public class AccessibilityCheck : IExternalCommandAvailability
	{
		public bool IsCommandAvailable(UIApplication applicationData, CategorySet selectedCategories)
		{
			UIDocument uidoc = applicationData.ActiveUIDocument;

			if (Aw_Application._plugin_locked)
			{
				return false;
			}

			// A null active document, as when no project is open, falls through to false.
			if (uidoc != null)
			{
				if (uidoc.Document.PathName == Aw_Application._model_path)
				{
					if (uidoc.Document.Title == Aw_Application._model_title)
					{
						return true;
					}
				}
			}
			return false;
		}
	}
	public class NotStandardAccessibilityCheck : IExternalCommandAvailability
	{
		public bool IsCommandAvailable(UIApplication applicationData, CategorySet selectedCategories)
		{
			UIDocument uidoc = applicationData.ActiveUIDocument;

			if (Aw_Application._plugin_locked)
			{
				return false;
			}

			if (uidoc != null)
			{
				if (uidoc.Document.PathName == Aw_Application._model_path)
				{
					if (uidoc.Document.Title == Aw_Application._model_title)
					{
						// Uses the same document match as AccessibilityCheck, but returns true
						// only for the premium or pro editions.
						return (Aw_Application._aw_premium_version || Aw_Application._aw_pro_version);
					}
				}
			}
			return false;
		}
	}
	public class AlwaysAvailable : IExternalCommandAvailability
	{
		public bool IsCommandAvailable(UIApplication applicationData, CategorySet selectedCategories)
		{
			if (Aw_Application._plugin_locked)
			{
				return false;
			}
			return true;
		}
	}

	/// <summary>
	/// Returns true only when the plugin is unlocked and some document is open, whichever model it
	/// is.
	/// </summary>
	public class ApplicationLocked : IExternalCommandAvailability
	{
		public bool IsCommandAvailable(UIApplication applicationData, CategorySet selectedCategories)
		{
			return (!Aw_Application._plugin_locked) && (applicationData.ActiveUIDocument != null);
		}
	}

	public class ViewNotStandardAvailability : IExternalCommandAvailability
	{
		public bool IsCommandAvailable(UIApplication applicationData, CategorySet selectedCategories)
		{
			if (Aw_Application._plugin_locked)
			{
				return false;
			}
			UIDocument uidoc = applicationData.ActiveUIDocument;
			if (uidoc != null)
			{
				// A 3D view is accepted first; otherwise a plan view is required, so sections,
				// sheets and schedules return false.
				View3D view3D = uidoc.ActiveView as View3D;
				ViewPlan viewPlan = uidoc.ActiveView as ViewPlan;
				if (uidoc.Document.PathName == Aw_Application._model_path)
				{
					if (uidoc.Document.Title == Aw_Application._model_title)
					{
						if (!(Aw_Application._aw_premium_version || Aw_Application._aw_pro_version))
						{
							return false;
						}
						else
						{
							if (view3D != null)
							{
								return true;
							}
							else
							{
								return (viewPlan != null);
							}
						}
					}
				}
			}
			return false;
		}
	}

	public class View3DAvailability : IExternalCommandAvailability
	{
		public bool IsCommandAvailable(UIApplication applicationData, CategorySet selectedCategories)
		{
			if (Aw_Application._plugin_locked)
			{
				return false;
			}
			// Unlike the other view checks, this accepts a 3D view in any open document and
			// ignores the edition flags.
			return applicationData.ActiveUIDocument != null && applicationData.ActiveUIDocument.ActiveView is View3D;
		}
	}

	public class View3DNotStandardAvailability : IExternalCommandAvailability
	{
		public bool IsCommandAvailable(UIApplication applicationData, CategorySet selectedCategories)
		{
			if (Aw_Application._plugin_locked)
			{
				return false;
			}

			UIDocument uidoc = applicationData.ActiveUIDocument;
			if (uidoc != null)
			{
				View3D view3D = uidoc.ActiveView as View3D;
				if (uidoc.Document.PathName == Aw_Application._model_path)
				{
					if (uidoc.Document.Title == Aw_Application._model_title)
					{
						if (!(Aw_Application._aw_premium_version || Aw_Application._aw_pro_version))
						{
							return false;
						}
						else
						{
							// Only 3D views qualify, and only for the premium or pro editions in
							// the stored model.
							return view3D != null;
						}
					}
				}
			}
			return false;
		}
	}

	public class View2DAvailability : IExternalCommandAvailability
	{
		public bool IsCommandAvailable(UIApplication applicationData, CategorySet selectedCategories)
		{
			if (Aw_Application._plugin_locked)
			{
				return false;
			}

			UIDocument uidoc = applicationData.ActiveUIDocument;
			if (uidoc != null)
			{
				// Accepts plan views of the stored model, with no edition requirement.
				ViewPlan viewPlan = uidoc.ActiveView as ViewPlan;
				if (uidoc.Document.PathName == Aw_Application._model_path)
				{
					if (uidoc.Document.Title == Aw_Application._model_title)
					{
						return viewPlan != null;
					}
				}
			}
			return false;
		}
	}
}
