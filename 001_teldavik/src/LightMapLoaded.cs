/*
 * Queues light-map requests and applies them in a batch when Revit runs this external event
 * handler. AddLightMapLoadedUpdate appends a record to the shared list under a lock. Execute takes
 * the same lock, passes each queued record to LightMap.AddLightMap and then empties the list.
 * Whatever happens, Execute then clears Aw_Application._plugin_locked and asks
 * AnalysisResultsCreator to update the light maps.
 */
using Autodesk.Revit.DB;
using Autodesk.Revit.DB.Analysis;
using Autodesk.Revit.UI;
using System;
using System.Collections.Generic;
using System.Diagnostics;

namespace teldavik;


public class LightMapLoaded : IExternalEventHandler
{
	public struct LightMapLoadedData
	{
		public Document _doc;

		public Transform _transform;

		public ProjectPosition _position;

		public List<DirectShape> _shapes;

		public List<Face> _faces;

		public bool _daylightFactor;

		public string _ids;

		public AnalysisResultSchema _resultSchema;

		public AnalysisResultUtils _resultUtils;

		public LightMapLoadedData(Document doc, Transform transform, ProjectPosition position, List<DirectShape> shapes, List<Face> faces, bool daylightFactor, string ids, AnalysisResultSchema resultSchema, AnalysisResultUtils resultUtils)
		{
			_doc = doc;
			_transform = transform;
			_position = position;
			_shapes = shapes;
			_faces = faces;
			_daylightFactor = daylightFactor;
			_ids = ids;
			_resultSchema = resultSchema;
			_resultUtils = resultUtils;
		}
	}

	private List<LightMapLoadedData> _data;

	public LightMapLoaded()
	{
		_data = new List<LightMapLoadedData>();
	}

	public void Execute(UIApplication app)
	{
		try
		{
			// When the transfer object is null, nothing is applied and queued records stay for a
			// later run, but the finally block still executes.
			if (Aw_Application.AW_transfer_class == null)
			{
				return;
			}
			_ = app.ActiveUIDocument.Document;
			// The same lock is held by AddLightMapLoadedUpdate, so no record can be added while
			// the queue is being drained.
			lock (_data)
			{
				foreach (LightMapLoadedData current in _data)
				{
					LightMap.AddLightMap(current._doc, current._transform, current._position, current._shapes, current._faces, current._daylightFactor, current._ids, current._resultSchema, current._resultUtils);
				}
				// If AddLightMap throws, the catch skips this Clear, so every queued record stays
				// in the list, including those already applied.
				_data.Clear();
			}
		}
		catch (Exception ex)
		{
			Trace.WriteLine("", ex.Message);
		}
		finally
		{
			// Runs after the early return, after success and after an exception alike.
			Aw_Application._plugin_locked = false;
			AnalysisResultsCreator.UpdateLightMaps(Aw_Application.AW_transfer_class, true);
		}
	}

	public string GetName()
	{
		return "";
	}

	public void AddLightMapLoadedUpdate(Document doc, Transform transform, ProjectPosition position, List<DirectShape> shapes, List<Face> faces, bool daylightFactor, string ids, AnalysisResultSchema resultSchema, AnalysisResultUtils resultUtils)
	{
		lock (_data)
		{
			_data.Add(new LightMapLoadedData(doc, transform, position, shapes, faces, daylightFactor, ids, resultSchema, resultUtils));
		}
	}
}
