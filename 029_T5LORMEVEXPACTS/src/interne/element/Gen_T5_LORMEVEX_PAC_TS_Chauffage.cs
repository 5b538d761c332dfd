/*
 * Heating generator that stores the calendar holder passed by the engine in the inherited field,
 * then runs the base GenPac_Ch heating calculation.
 */
using RT2012.Extensions;
using RT2012;
using T5_LORMEVEX_PAC_TS.interne.elementbase;

namespace T5_LORMEVEX_PAC_TS.interne.element
{
    class Gen_T5_LORMEVEX_PAC_TS_Chauffage : GenPac_Ch
    {
        public double Run_Ch(double ipQreq, double ipTheta_aval, double ipRat_puiDispo,DonneesCalendrier ipDonneesCalendrier)
        {
            _DonneesCalendrier = ipDonneesCalendrier;
            return base.Run_Ch(ipQreq, ipTheta_aval, ipRat_puiDispo);
        }
    }
}
