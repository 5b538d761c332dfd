/*
 * Reply envelope with a nullable boolean "result", left null when absent or null.
 */
using Newtonsoft.Json;

namespace DalvoVex.NamedUser
{
	public class CheckSessionResponse : BaseResponse
	{
		[JsonProperty("result")]
		public bool? Result { get; set; }
	}
}
