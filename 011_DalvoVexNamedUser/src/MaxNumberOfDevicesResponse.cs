/*
 * Reply with an integer "result" that stays null when the service sends none.
 */
using Newtonsoft.Json;

namespace DalvoVex.NamedUser
{
    public class MaxNumberOfDevicesResponse : BaseResponse
    {
        [JsonProperty("result")]
        public int? Result { get; set; }
    }
}
