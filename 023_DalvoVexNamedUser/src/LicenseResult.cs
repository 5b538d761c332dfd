/*
 * One license entry in a JSON list: activation key and serial number strings plus two separate
 * active flags, each false when omitted.
 */
using Newtonsoft.Json;

namespace DalvoVex.NamedUser
{
	public class LicenseResult
	{
		[JsonProperty("activationKey")]
		public string ActivationKey { get; set; }

		[JsonProperty("serialNumber")]
		public string SerialNumber { get; set; }

		[JsonProperty("licenseIsActive")]
		public bool LicenseIsActive { get; set; }

		[JsonProperty("userLicenseIsActive")]
		public bool UserLicenseIsActive { get; set; }
	}
}
