/*
 * Maps the language in StartPage.m_IdLanguage to a social-media or blog address, with one static
 * method per site. The language is read on every call, so a change takes effect the next time a
 * SampleButtons link property is read. Any language without its own case falls to the default,
 * which in each of the four methods equals the en_US address.
 */
using System;

namespace PrivoLor
{
	/// <summary>
	/// Holds no state; all four methods are lookups on the shared static language.
	/// </summary>
	class SocialMediaLinks
	{
		public static String GetFacebookLink()
		{
			// StartPage sets this field in its constructor and in the LanguageID setter; before
			// either runs it holds default(eLanguageEX).
			switch (StartPage.m_IdLanguage)
			{
				case eLanguageEX.en_US:
					return "https://www.facebook.example/vendor-group/";
				case eLanguageEX.en_UK:
					return "https://www.facebook.example/vendor-uk/";
				case eLanguageEX.en_CA:
					return "https://www.facebook.example/vendor-canada/";
				case eLanguageEX.fr_FR:
					return "https://www.facebook.example/vendor-france";
				// fr_CA shares en_CA's page here, as it does in the Twitter and LinkedIn lookups.
				case eLanguageEX.fr_CA:
					return "https://www.facebook.example/vendor-canada/";
				case eLanguageEX.cs_CZ:
					return "https://www.facebook.example/vendor-czech/";
				case eLanguageEX.de_DE:
					return "https://www.facebook.example/vendor-germany/";
				case eLanguageEX.es_ES:
					return "https://www.facebook.example/vendor-spain/";
				case eLanguageEX.it_IT:
					return "https://www.facebook.example/vendor-italy/";
				case eLanguageEX.pl_PL:
					return "https://www.facebook.example/vendor-pl/";
				// ru_RU has its own case only in this method; the other three lookups send it to
				// their defaults.
				case eLanguageEX.ru_RU:
					return "https://www.facebook.example/groups/partner-russia/";
				case eLanguageEX.ro_RO:
					return "https://www.facebook.example/vendor-romania/";
				case eLanguageEX.sk_SK:
					return "https://www.facebook.example/partner-slovakia/";
				// Reached by every language not listed above, and returns the same address as
				// en_US.
				default:
					return "https://www.facebook.example/vendor-group/";
			}
		}
		public static String GetTwitterLink()
		{
			// Same language set as the Facebook lookup, except ru_RU, which falls to the default.
			switch (StartPage.m_IdLanguage)
			{
				case eLanguageEX.en_US:
					return "https://twitter.example/vendor_group/";
				case eLanguageEX.en_UK:
					return "https://twitter.example/vendorUk";
				case eLanguageEX.en_CA:
					return "https://twitter.example/VendorCanada";
				case eLanguageEX.fr_FR:
					return "https://twitter.example/vendor_france";
				case eLanguageEX.fr_CA:
					return "https://twitter.example/VendorCanada";
				case eLanguageEX.cs_CZ:
					return "https://twitter.example/VendorCzech";
				case eLanguageEX.de_DE:
					return "https://twitter.example/VendorDE";
				case eLanguageEX.es_ES:
					return "https://twitter.example/VendorSpain";
				case eLanguageEX.it_IT:
					return "https://twitter.example/vendor_italy";
				case eLanguageEX.pl_PL:
					return "https://twitter.example/vendor_polska";
				case eLanguageEX.ro_RO:
					return "http://twitter.example/#!/vendor_romania";
				case eLanguageEX.sk_SK:
					return "https://twitter.example/PARTNER_SLOVAKIA";
				default:
					return "https://twitter.example/vendor_group/";
			}
		}
		public static String GetLinkedinLink()
		{
			// Each listed language maps to its own page, except fr_CA, which reuses en_CA's.
			switch (StartPage.m_IdLanguage)
			{
				case eLanguageEX.en_US:
					return "https://www.linkedin.example/company/vendor/";
				case eLanguageEX.en_UK:
					return "https://www.linkedin.example/company/vendor-group/";
				case eLanguageEX.en_CA:
					return "https://www.linkedin.example/company/vendorcanada/";
				case eLanguageEX.fr_FR:
					return "https://www.linkedin.example/company/vendor-france/";
				case eLanguageEX.fr_CA:
					return "https://www.linkedin.example/company/vendorcanada/";
				case eLanguageEX.cs_CZ:
					return "https://www.linkedin.example/company/vendor-czech/";
				case eLanguageEX.de_DE:
					return "https://www.linkedin.example/showcase/vendor-germany/";
				case eLanguageEX.es_ES:
					return "https://es.linkedin.example/company/vendor-spain";
				case eLanguageEX.it_IT:
					return "https://www.linkedin.example/company/vendor-italy/";
				case eLanguageEX.pl_PL:
					return "https://www.linkedin.example/company/vendor-polska/";
				case eLanguageEX.ro_RO:
					return "https://www.linkedin.example/company/vendor-romania/";
				case eLanguageEX.sk_SK:
					return "https://www.linkedin.example/company/partner-slovakia";
				default:
					return "https://www.linkedin.example/company/vendor/";
			}
		}
		public static String GetBlogLink()
		{
			// es_ES has no case here, so it gets the default blog, although it has its own case in
			// the other three lookups.
			switch (StartPage.m_IdLanguage)
			{
				case eLanguageEX.en_US:
					return "https://design-blog.example/";
				case eLanguageEX.en_UK:
					return "https://uk.vendor.example/blog";
				case eLanguageEX.en_CA:
					return "https://ca.vendor.example/en-ca/blog";
				case eLanguageEX.fr_FR:
					return "https://fr.vendor.example/blog";
				case eLanguageEX.fr_CA:
					return "https://ca.vendor.example/fr-ca/blog";
				case eLanguageEX.cs_CZ:
					return "https://cz.vendor.example/blog";
				case eLanguageEX.de_DE:
					return "https://de.vendor.example/blog";
				case eLanguageEX.it_IT:
					return "https://it.vendor.example/blog";
				case eLanguageEX.pl_PL:
					return "https://pl.vendor.example/blog";
				case eLanguageEX.ro_RO:
					return "http://ro-design-blog.example/";
				// sk_SK returns the same blog as cs_CZ.
				case eLanguageEX.sk_SK:
					return "https://cz.vendor.example/blog";
				default:
					return "https://design-blog.example/";
			}
		}
	}
}
