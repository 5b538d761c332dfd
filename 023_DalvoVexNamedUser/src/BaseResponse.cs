/*
 * Maps a JSON reply's "success" flag and "error" object; subclasses add "result".
 */
using Newtonsoft.Json;

namespace DalvoVex.NamedUser
{
	public class BaseResponse
	{
		[JsonProperty("success")]
		public bool Success { get; set; }

		[JsonProperty("error")]
		public ResponseError Error { get; set; }
	}
}
