/*
 * Reply envelope whose "result" is a sign-in payload, null when omitted.
 */
using Newtonsoft.Json;

namespace DalvoVex.NamedUser
{
	public class SessionSignInResponse : BaseResponse
	{
		[JsonProperty("result")]
		public SessionSignInResult Result { get; set; }
	}
}
