/*
 * Error detail from the service. A missing "code" reads as 0, and "data" keeps whatever JSON shape
 * arrived.
 */
using Newtonsoft.Json;

namespace DalvoVex.NamedUser
{
    public class ResponseError
    {
        [JsonProperty("errorType")]
        public string? ErrorType { get; set; }

        [JsonProperty("code")]
        public int Code { get; set; }

        [JsonProperty("message")]
        public string? Message { get; set; }

        [JsonProperty("data")]
        public object? Data { get; set; }
    }
}
