/*
 * Loads the product XML through native code on a separate single-threaded-apartment thread, and
 * blocks the caller until loading ends. The constructor stores the native manager pointer, which
 * the worker then reads; a null pointer skips the load.
 */
using System;
using System.Linq;
using vc.cppcli;
using System.Threading;
using System.Windows;
using System.Windows.Markup;

namespace Welvidex.Protection.Native
{
          internal class ProductsXmlLoaderCs
    {
        private unsafe WelvidexApplicationProductManager* m_pProductsManager;

        public unsafe ProductsXmlLoaderCs(WelvidexApplicationProductManager* pProductsManager)
        {
            this.m_pProductsManager = pProductsManager;
            Thread thread = new Thread(new ThreadStart(this.LoadXML));
            // The apartment state has to be set before Start, or SetApartmentState throws.
            thread.SetApartmentState(ApartmentState.STA);
            thread.Start();
            thread.Join();
        }

        private unsafe void LoadXML()
        {
            WelvidexApplicationProductManager* pProductsManager = this.m_pProductsManager;
            if (pProductsManager != null)
            {
                ProductManagerNative.LoadProductsXml(pProductsManager);
            }
            // Keeps this instance reachable until the native call has returned.
            GC.KeepAlive((object)this);
        }
    }
}
