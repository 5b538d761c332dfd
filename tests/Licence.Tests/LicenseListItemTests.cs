/*
 * Checks how a licence list row built from each back-end's data record names the product, reports
 * its licence type and back-end flag, and decides expiry from a date string. Rows are built around
 * one shared translator. The static display-name helper and the settable ExpirationDate are then
 * probed directly.
 */
using LicenseUtility;
using LicenseUtility.GUI;
using Welvidex.Protection.Managed;
using Xunit;

namespace Licence.Tests
{
    // Job 4 (007 licence manager): how a licence row shows its product, type and expiry.
    public class LicenseListItemTests
    {
        /// <summary>
        /// Passed to every row constructor, so all rows in both tests share this one instance.
        /// </summary>
        private readonly FallbackTranslator translator = new FallbackTranslator();

        [Fact]
        public void RowNamesTheProductPerBackEnd()
        {
            // The expected name is productVersionName plus a DTS suffix, so the productName and
            // releaseVersion given here must not appear in it.
            LicenseListItem cryptlex = new LicenseListItem(translator, new CryptlexLicenseDataCs { productId = "P1", productVersionName = "Suite", productName = "ignored", releaseVersion = "0", licenseMode = LicenseModeCs.commercial });
            Assert.Equal("Suite DTS", cryptlex.ProductName);
            Assert.Equal("P1", cryptlex.ProductId);
            Assert.Equal("Commercial", cryptlex.LicenseType);
            Assert.True(cryptlex.IsCryptlex);

            LicenseListItem nalpeiron = new LicenseListItem(translator, new NalpeironLicenseDataCs { productName = "Tool", releaseVersion = "2024" });
            Assert.Equal("Tool", nalpeiron.ProductName);
            // This record sets no licence mode, and the row shows a dash as its type.
            Assert.Equal("-", nalpeiron.LicenseType);
            Assert.True(nalpeiron.IsNalpeiron);

            // An inactive named-user licence with no version name falls back to the bare product name.
            Assert.Equal("Named", LicenseListItem.GetProductDisplayName(new NamedUserLicenseDataCs { productName = "Named", releaseVersion = "" }));
            // An active named-user record yields a single space instead of the product name, so
            // being active, not the release version, decides this case.
            Assert.Equal(" ", LicenseListItem.GetProductDisplayName(new NamedUserLicenseDataCs { productName = "Named", active = true }));
        }

        [Fact]
        public void OnlyAPastParsableDateIsExpired()
        {
            // A plain LicenseDataCs counts as Flex, and its name joins product and release with a
            // space: Flex and 1 give Flex 1.
            LicenseListItem item = new LicenseListItem(translator, new LicenseDataCs { productName = "Flex", releaseVersion = "1" });
            Assert.Equal("Flex 1", item.ProductName);
            Assert.True(item.IsFlex);
            Assert.False(item.IsExpired);
            // A parseable past date makes IsExpired true, and text that is not a date, such as
            // Lifetime, turns it back to false without throwing.
            item.ExpirationDate = "2001-02-03";
            Assert.True(item.IsExpired);
            item.ExpirationDate = "Lifetime";
            Assert.False(item.IsExpired);
        }
    }
}
