/*
 * Error object carried in a reply envelope; "data" is an untyped object, so any JSON shape
 * deserializes into it.
 */
using Newtonsoft.Json;

namespace DalvoVex.NamedUser
{
	public class ResponseError
	{
		[JsonProperty("errorType")]
		public string ErrorType { get; set; }

		[JsonProperty("code")]
		public int Code { get; set; }

		[JsonProperty("message")]
		public string Message { get; set; }

		[JsonProperty("data")]
		public object Data { get; set; }
	}
}
