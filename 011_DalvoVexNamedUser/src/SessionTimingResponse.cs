/*
 * Session timing reply giving a timeout and a heartbeat interval in seconds. Either value reads as
 * 0 when the service leaves it out.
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

    public class SessionTimingResponse : BaseResponse
    {
        [JsonProperty("result")]
        public SessionTimingResult? Result { get; set; }
    }
}
