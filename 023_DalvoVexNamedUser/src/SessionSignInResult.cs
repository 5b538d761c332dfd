/*
 * Sign-in payload holding a single flag, false when the JSON omits it.
 */
using Newtonsoft.Json;

namespace DalvoVex.NamedUser
{
	public class SessionSignInResult
	{
		[JsonProperty("removeOldProcessesIsRequired")]
		public bool RemoveOldProcessesIsRequired { get; set; }
	}
}
