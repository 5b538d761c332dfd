/*
 * Sign-in reply whose result holds one flag; a missing flag reads as false and a missing result as
 * null.
 */
using Newtonsoft.Json;

namespace DalvoVex.NamedUser
{
    public class SessionSignInResult
    {
        [JsonProperty("removeOldProcessesIsRequired")]
        public bool RemoveOldProcessesIsRequired { get; set; }
    }

    public class SessionSignInResponse : BaseResponse
    {
        [JsonProperty("result")]
        public SessionSignInResult? Result { get; set; }
    }
}
