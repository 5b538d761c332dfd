/*
 * Reply envelope whose "result" is a timing payload, null when omitted.
 */
using Newtonsoft.Json;

namespace DalvoVex.NamedUser
{
	public class SessionTimingResponse : BaseResponse
	{
		[JsonProperty("result")]
		public SessionTimingResult Result { get; set; }
	}
}
