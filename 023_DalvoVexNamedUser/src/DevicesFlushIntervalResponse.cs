/*
 * Reply envelope with a nullable integer "result", left null when the JSON omits it.
 */
using Newtonsoft.Json;

namespace DalvoVex.NamedUser
{
	public class DevicesFlushIntervalResponse : BaseResponse
	{
		[JsonProperty("result")]
		public int? Result { get; set; }
	}
}
