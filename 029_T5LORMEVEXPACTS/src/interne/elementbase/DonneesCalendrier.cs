/*
 * Holds five calendar engine outputs; the engine creates one instance and passes it to whichever
 * generator runs, so all three read the same values.
 */
using RT2012.Extensions;
using RT2012;

namespace T5_LORMEVEX_PAC_TS.interne.elementbase
{
    class DonneesCalendrier
    {
        public ISortieMoteur<int> Heure_Legal { get; set; }
        public ISortieMoteur<RT_Mois> IMOIS { get; set; }
        public ISortieMoteur<RT_Jour> Jsem { get; set; }
        public ISortieMoteur<int> Jmois { get; set; }
        public ISortieMoteur<int> T_Simul { get; set; }
    }
}
