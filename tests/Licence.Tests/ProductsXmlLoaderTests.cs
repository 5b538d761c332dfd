/*
 * Builds the products loader by reflection from a raw manager pointer. It checks that the loader
 * loads the products exactly once on an STA thread, and that a null pointer passes without
 * throwing.
 */
using System;
using System.Threading;
using Welvidex.Protection.Native;
using Xunit;

namespace Licence.Tests
{
    // Job 8 (014): the loader the native side constructs (internal: reached by reflection; Mono takes the pointer as IntPtr).
    public class ProductsXmlLoaderTests
    {
        private static unsafe void Construct(WelvidexApplicationProductManager* manager)
        {
            // The true flag makes a missing type throw instead of returning null.
            Type loader = Type.GetType("Welvidex.Protection.Native.ProductsXmlLoaderCs, vc", true);
            object boxed = (IntPtr)manager;
            loader.GetConstructors()[0].Invoke(new[] { boxed });
        }

        [Fact]
        public unsafe void LoadsTheProductsOnceOnAnStaThread_AndSkipsANullManager()
        {
            WelvidexApplicationProductManager manager = new WelvidexApplicationProductManager();
            Construct(&manager);
            Assert.Equal(1, manager.productsXmlLoads);
            Assert.Equal(ApartmentState.STA, manager.loaderApartment);

            // There is nothing to assert here: the call must simply not throw on a null manager.
            Construct(null);
        }
    }
}
