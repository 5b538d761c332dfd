/*
 * Exception that prefixes every message with the bracketed tag [T5_LORMEVEX_PAC_TS].
 */
using System;

namespace T5_LORMEVEX_PAC_TS
{
    class T5Exception : Exception
    {
        public T5Exception(string ipMessage) : base("[T5_LORMEVEX_PAC_TS] " + ipMessage) { }
    }
}
