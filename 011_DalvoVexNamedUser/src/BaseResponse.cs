/*
 * Shared envelope for service replies: a success flag, plus an error object when one is sent.
 */
using Newtonsoft.Json;

namespace DalvoVex.NamedUser
{
    public class BaseResponse
    {
        [JsonProperty("success")]
        public bool Success { get; set; }

        [JsonProperty("error")]
        public ResponseError? Error { get; set; }
    }
}
