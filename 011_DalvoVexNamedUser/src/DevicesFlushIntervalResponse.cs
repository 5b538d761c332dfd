/*
 * Reply with an integer "result" that is null, not 0, when the service sends none.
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
