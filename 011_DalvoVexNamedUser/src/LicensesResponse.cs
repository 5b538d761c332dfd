/*
 * Reply listing licenses. The list and each entry may be null, and a missing active flag reads as
 * false.
 */
using Newtonsoft.Json;
using System.Collections.Generic;

namespace DalvoVex.NamedUser
{
    public class LicenseResult
    {
        [JsonProperty("activationKey")]
        public string? ActivationKey { get; set; }

        [JsonProperty("serialNumber")]
        public string? SerialNumber { get; set; }

        [JsonProperty("licenseIsActive")]
        public bool LicenseIsActive { get; set; }

        [JsonProperty("userLicenseIsActive")]
        public bool UserLicenseIsActive { get; set; }
    }

    /// <summary>
    /// Internal, so only code in this assembly can deserialize or read this reply.
    /// </summary>
    internal class LicensesResponse : BaseResponse
    {
        [JsonProperty("result")]
        public List<LicenseResult?>? Result { get; set; }
    }
}
