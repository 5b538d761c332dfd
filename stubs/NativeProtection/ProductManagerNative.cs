// Stand-in for the native protection module: the native application product manager and the native
// ProductManagerNative.LoadProductsXml that fills it from the products XML. The module cannot be had;
// the manager here only keeps the state a load leaves on it (how often it was loaded, and the
// apartment of the thread that loaded it), which is all the managed loader hands on.
using System.Threading;

namespace Welvidex.Protection.Native
{
    public struct WelvidexApplicationProductManager
    {
        public int productsXmlLoads;
        public ApartmentState loaderApartment;
    }

    public static class ProductManagerNative
    {
        public static unsafe void LoadProductsXml(WelvidexApplicationProductManager* pProductsManager)
        {
            pProductsManager->productsXmlLoads++;
            pProductsManager->loaderApartment = Thread.CurrentThread.GetApartmentState();
        }
    }
}
