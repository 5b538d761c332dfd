/*
 * Runs the luminous autonomy step through the shared transfer object, then loads one overheat.hdr
 * image per room from a temp folder beside the model and links it to the room through a GUID
 * parameter. Setup and the per-room work sit in separate try blocks, so only the second block has
 * a transaction to roll back. All image and parameter changes commit together or not at all.
 */
using Autodesk.Revit.Attributes;
using Autodesk.Revit.DB;
using Autodesk.Revit.DB.Architecture;
using Autodesk.Revit.UI;
using System;
using System.IO;
using System.Linq;

namespace teldavik
{
	[Autodesk.Revit.Attributes.Transaction(Autodesk.Revit.Attributes.TransactionMode.Manual)]
	public class RoomLuminousAutonomy : IExternalCommand
	{
		public Result Execute(ExternalCommandData commandData, ref string message, ElementSet elements)
		{
			Document doc_l1 = default(Document);
			string parentFolder_l1 = default(string);
			string tempPath_l1 = default(string);
			Transaction trans_l1 = default(Transaction);
			Result restit_l1_0 = default(Result);

			try
			{
				CommandBootstrap.Initialize(commandData.Application.ActiveUIDocument);

				// When the service is missing or disconnected, the error is only logged and the
				// command still returns Succeeded, with no transaction opened.
				if (Aw_Application.AW_transfer_class == null || !Aw_Application.AW_transfer_class.IsConnected)
				{
					teldavik.Log.Write(Aw_Application.DisplayServiceNotAvailableError());
					return Result.Succeeded;
				}
				
				doc_l1 = commandData.Application.ActiveUIDocument.Document;

				// With a model path of D:\Proj\House.rvt and a stored title of House, this gives
				// D:\Proj\House, and tempPath becomes D:\Proj\House\tmp.
				parentFolder_l1 = System.IO.Path.Combine(System.IO.Path.GetDirectoryName(Aw_Application._model_path), Aw_Application._model_title);
				if (!Directory.Exists(parentFolder_l1))
				{
					Directory.CreateDirectory(parentFolder_l1);
				}

				tempPath_l1 = parentFolder_l1 + System.IO.Path.DirectorySeparatorChar + "tmp";

				trans_l1 = new Transaction(doc_l1, "Room luminous autonomy");
				trans_l1.Start();
			}
			catch (Exception ex)
			{
				message = ex.ToString();
				restit_l1_0 = Result.Failed;
				teldavik.Log.Write("RoomLuminousAutonomy error: " + ex.Message);
				return restit_l1_0;
			}

			try
			{
				Aw_Application.AW_transfer_class.RoomLuminousAutonomy(tempPath_l1);

				var rooms = new FilteredElementCollector(doc_l1)
							.OfClass(typeof(SpatialElement))
							.OfCategory(BuiltInCategory.OST_Rooms)
							.Cast<Room>()
							.Where(room => room.Area > 0);

				// The filter above skips rooms with zero area, such as unplaced ones; each
				// remaining room reads tmp\<room name>\overheat.hdr.
				foreach (var room in rooms)
				{
					string overheatChar = System.IO.Path.Combine(tempPath_l1, room.Name, "overheat.hdr");

					// Récupérez le FileImageType correspondant au fichier overheat
					var fileImageType = new FilteredElementCollector(doc_l1)
						.OfClass(typeof(ImageType))
						.Cast<ImageType>()
						.FirstOrDefault(x => x.Path == overheatChar);

					// An older ImageType loaded from the same path is deleted first, so a rerun
					// replaces the image instead of adding a duplicate.
					if (fileImageType != null)
					{
						doc_l1.Delete(fileImageType.Id);
					}

					// Créer un nouveau ImageTypeOptions qui pointe vers le fichier overheat

					ImageTypeOptions options = new ImageTypeOptions(overheatChar, false, ImageTypeSource.Import);
					ElementId overheatTypeId = null; // l'Id du nouveau ImageType créé

					// Créer le nouveau ImageType
					overheatTypeId = ImageType.Create(doc_l1, options).Id;

					// write data to room
					Parameter param = room.get_Parameter(Aw_Application._guid_lighting_diagram_room_parameter);
					// A room without the GUID parameter still gets a new ImageType created, but
					// the image is not linked to it.
					if (param != null)
					{
						param.Set(overheatTypeId);
					}
				}

				trans_l1.Commit();
			}
			catch (Exception ex)
			{
				message = ex.ToString();
				trans_l1.RollBack();
				teldavik.Log.Write("RoomLuminousAutonomy export AW_transfer_class.ExportRoomPointGrid error: " + ex.Message);
				restit_l1_0 = Result.Failed;
			}
			return restit_l1_0;
		}
	}
}
