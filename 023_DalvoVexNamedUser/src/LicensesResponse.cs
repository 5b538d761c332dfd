/*
 * Internal reply envelope whose "result" is a list of license entries, null when omitted.
 */
using System.Collections.Generic;

using Newtonsoft.Json;

namespace DalvoVex.NamedUser
{
	internal class LicensesResponse : BaseResponse
	{
		[JsonProperty("result")]
		public List<LicenseResult> Result { get; set; }
	}
}
