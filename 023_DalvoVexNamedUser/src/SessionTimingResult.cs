/*
 * Timing payload: session timeout and heartbeat interval in whole seconds, each zero when omitted.
 */
using Newtonsoft.Json;

namespace DalvoVex.NamedUser
{
	public class SessionTimingResult
	{
		[JsonProperty("sessionTimeoutInSeconds")]
		public int SessionTimeoutInSeconds { get; set; }

		[JsonProperty("heartbeatIntervalInSeconds")]
		public int HeartbeatIntervalInSeconds { get; set; }
	}
}
