/*
 * Computes, for one time step, the gas use, delivered heat, auxiliary power and unmet demand of a
 * gas-fired heat pump running in heating mode. Initialise must run first: it turns the input data
 * into part-load limits, interpolation tables and auxiliary powers, and binds the part-load
 * delegate to either the continuous or the on/off routine. Run_Ch calls that delegate, so calling
 * Run_Ch before Initialise fails on a null delegate. Each Run_Ch resets the step state. It then
 * either takes the no-load path or runs full-load interpolation followed by the part-load
 * correction. Finally it scales the per-unit results by Rdim into the public outputs and Q_Cef_Ch.
 */
using System;
using RT2012.Extensions;
using RT2012.Extensions.Enums;
using ELTAZA;

namespace BRAROTO_PAC_MG
{

    class Gen_Thermo_MG_Chauffage : Generateur_Thermo_MG_MonoPoste, IMoteur_Service_Chauffage
    {
        /// <summary>
        /// Shared signature of the continuous and on/off part-load routines, so Initialise picks
        /// one once and Calcul_Performance_Charge_Partielle calls it without testing the mode each
        /// step.
        /// </summary>
        private delegate void D_Calcul_Performance_Charge_Non_Nulle_Partielle(double aRat_puiDispo);

        const double Cpa = 1006;
        const double GUE_util_max_air_air = 1.4;

        protected double m_Tcyc, m_Acont, m_Pgaz_LRcontmin;
        protected double m_LR_cycl, m_CCP_LR, m_COP_pc_net;

        /// <summary>
        /// Null until Initialise assigns it; Run_Ch reaches it through Calcul_Differencie and
        /// Calcul_Performance_Charge_Partielle.
        /// </summary>
        D_Calcul_Performance_Charge_Non_Nulle_Partielle Calcul_Performance_Charge_Non_Nulle_Partielle;

        public Gen_Thermo_MG_Chauffage()
            :
            base()
        {
        	Q_Cef_Ch = new RT_Consommations_Energies();
        }
        
    	~Gen_Thermo_MG_Chauffage()
        {
            Q_Cef_Ch = null;
        }

        private E_Fonctionnement_Moteur Fonct_Moteur { get { return pData.Fonct_Moteur_Ch; } }
        
        private double LRcontmin { get; set; }
        private double CCP_LRcontmin { get; set; }
        private double Deq { get; set; }
        private double Dfou0 { get; set; }
        
        /// <summary>
        /// Sets the part-load limits LRcontmin and CCP_LRcontmin from the motor mode and data
        /// status, builds the three tables through pData, and derives the nominal and auxiliary
        /// powers from them. Deq and Dfou0 are read only by the cycling formulas used below
        /// LRcontmin.
        /// </summary>
        protected override void Convert_Donnees_Generateur()
        {

            m_Id = pData.Index;
            m_Name = pData.Name;
            Deq = 0.5;
            Dfou0 = 2.0;
            
            // Only a variable-speed motor gets a continuous range; on/off uses LRcontmin = 1 and
            // CCP_LRcontmin = 1, so every load below full load goes through the cycling formula.
            if (Fonct_Moteur == E_Fonctionnement_Moteur.Vitesse_variable) {
                
                switch(pData.Statut_CP_Ch){
                    
                    case E_Valeur_Certifie_Justifiee_Defaut.Valeur_Par_Defaut:
                        LRcontmin = 0.4;
                        CCP_LRcontmin = 1.0;
                        break;
                        
                        // A justified value is degraded against a certified one: declared
                        // LRcontmin 0.30 and CCP 1.10 become 0.35 and 0.99.
                        case E_Valeur_Certifie_Justifiee_Defaut.Valeur_Justifiee:
                        LRcontmin = pData.LRcontmin_Ch + 0.05;
                        CCP_LRcontmin = pData.CCP_LRcontmin_Ch * 0.9;
                        break;
                        
                        case E_Valeur_Certifie_Justifiee_Defaut.Valeur_Certifiee:
                        LRcontmin = pData.LRcontmin_Ch;
                        CCP_LRcontmin = pData.CCP_LRcontmin_Ch;
                        break;
                        
                        default :
                            throw new Exception("La valeur prise par Statut_CP_Fr est aberrante. Ce paramètre doit être compris entre 0 et 2");
                        
                }
                
            }
            else {
                LRcontmin = 1.0;
                CCP_LRcontmin = 1.0;
            }           

            // Fills the temperature axes and the performance, absorbed-power and auxiliary-power
            // matrices passed by ref; these are read later as [downstream index, upstream index].
            pData.Create_Matrices_Pac_Gaz_air_exterieur_air_Ch(
                pData.Name,
                (int)pData.Statut_Donnee_PC_Ch,
                (int)pData.Statut_Val_GUE_Pivot,
                pData.Val_Pabs_pivot_Ch,
                pData.Val_GUE_pivot,
                GUE_util_max_air_air,
                (int)pData.Statut_Val_Paux_uext_Pivot_Ch,
                pData.Val_Paux_uext_Pivot_Ch,
                pData.Pabs_Ch,
                pData.GUE,
                pData.Paux_uext_Ch,
                pData.Statut_Ch,
                ref m_Val_Theta_Amont,
                ref m_Val_Theta_Aval,
                ref m_Matrice_Performances,
                ref m_Matrice_Puissance_Absorbee_Pleine_Charge,
                ref m_Matrice_Puissance_Auxi_Pleine_Charge,
                (int)pData.Theta_Aval_Air_Air_Ch,
                (int)pData.Theta_Amont_Air_Air_Ch,
                pData.Theta_am_moteur_seul);

            // Entry [3,3] serves as the nominal point: Pabs_Nom is the absorbed power there, and
            // Pn_Gen_Ch is that power times the performance at the same node, e.g. 20000 × 1.3 =
            // 26000.
            Pabs_Nom = m_Matrice_Puissance_Absorbee_Pleine_Charge[3, 3];
            Pn_Gen_Ch = m_Matrice_Puissance_Absorbee_Pleine_Charge[3, 3] * m_Matrice_Performances[3, 3];
            // These axis lengths bound the bracket searches in the base class.
            m_Nb_Theta_Amont = m_Val_Theta_Amont.Length;
            m_Nb_Theta_Aval = m_Val_Theta_Aval.Length;

            Pmax = Pn_Gen_Ch;

            // Internal auxiliary power: a declared value is multiplied by 1000 and the default is
            // 6 % of Pabs_Nom. Any other status stops initialisation with an exception.
            if (pData.Statut_Paux_uint_Ch == RT_Valeur_Declaree_Defaut.Valeur_Declaree) {
                m_Paux_int = pData.Paux_uint_Ch * 1000;
            }
            else if (pData.Statut_Paux_uint_Ch == RT_Valeur_Declaree_Defaut.Valeur_Par_Defaut) {
                m_Paux_int = 0.06 * Pabs_Nom;
            }
            else {
                throw new Exception("La valeur prise par Statut_Val_Paux_uint est inconnue. Choisir entre 1 ou 2");
            }

            // Standby auxiliary power follows the same pattern, with certified and justified
            // values treated alike and 120 as the default.
            if (pData.Statut_Paux0_Ch == E_Valeur_Certifie_Justifiee_Defaut.Valeur_Certifiee || pData.Statut_Paux0_Ch == E_Valeur_Certifie_Justifiee_Defaut.Valeur_Justifiee)
            {
                m_Paux0 = pData.Paux0_Ch * 1000;
            }
            else if (pData.Statut_Paux0_Ch == E_Valeur_Certifie_Justifiee_Defaut.Valeur_Par_Defaut)
            {
                m_Paux0 = 120;
            }
            else
            {
                throw new Exception("La valeur prise par Statut_Paux0 est inconnue. Choisir entre 1 ou 2");
            }
        }

        /// <summary>
        /// Call once before Run_Ch; besides converting the data, it binds the part-load delegate by
        /// motor mode and throws for any other mode.
        /// </summary>
        public void Initialise() 
        {
            Convert_Donnees_Generateur();

            if (Fonct_Moteur == E_Fonctionnement_Moteur.Vitesse_variable)
            {
                Calcul_Performance_Charge_Non_Nulle_Partielle = Calcul_Performance_Charge_Non_Nulle_Partielle_Mode_Continu;
            }
            else if (Fonct_Moteur == E_Fonctionnement_Moteur.Marche_arret)
            {
                Calcul_Performance_Charge_Non_Nulle_Partielle = Calcul_Performance_Charge_Non_Nulle_Partielle_En_Fonctionnement_Cycle_Marche_Arret;
            }
            else
            {
                throw new NotSupportedException("Ce type de fonctionnement du compresseur n'est pas supporté.");
            }
        }

        /// <summary>
        /// Order matters. Full-load interpolation sets the indices and weights read by the absorbed
        /// and auxiliary power steps. Delivered power needs m_Pgaz_pc and m_GUE_pc, and part load
        /// needs m_Pfou_pc.
        /// </summary>
        protected override void Calcul_Differencie(double aQreq, double aTheta_aval, double aRat_puiDispo)
        {
            Calcul_Performance_Pleine_Charge(aTheta_aval);
            Calcul_Puissance_Absorbee_Pleine_Charge(aRat_puiDispo);
            Calcul_Puissance_Auxiliaire_Pleine_Charge(aRat_puiDispo);
            Calcul_Puissance_Fournie_Pleine_Charge();
            Calcul_Performance_Charge_Partielle(aRat_puiDispo);

        }

        /// <summary>
        /// Bilinear interpolation of the auxiliary-power matrix with the base-class weights, scaled
        /// by the available-power ratio; with both weights 0.5 the result is the mean of the four
        /// corner values times aRat_puiDispo.
        /// </summary>
        protected void Calcul_Puissance_Auxiliaire_Pleine_Charge(double aRat_puiDispo)
        {
            double CTheta_Avc = 1 - m_CTheta_Av;
            double CTheta_Amc = 1 - m_CTheta_Am;

            #region calcul_des_puissances_auxiliaires_0_Chaud
            m_Paux_pc = ( CTheta_Avc*CTheta_Amc*m_Matrice_Puissance_Auxi_Pleine_Charge[m_I_Theta_Av_1 -1, m_I_Theta_Am_1 -1]
                    +CTheta_Avc*m_CTheta_Am*m_Matrice_Puissance_Auxi_Pleine_Charge[m_I_Theta_Av_1 -1, m_I_Theta_Am_2 -1]
                    +m_CTheta_Av*CTheta_Amc*m_Matrice_Puissance_Auxi_Pleine_Charge[m_I_Theta_Av_2 -1, m_I_Theta_Am_1 -1]
                    +m_CTheta_Av*m_CTheta_Am*m_Matrice_Puissance_Auxi_Pleine_Charge[m_I_Theta_Av_2 -1, m_I_Theta_Am_2 -1]) * aRat_puiDispo;
            #endregion
        }

        /// <summary>
        /// Same bilinear scheme on the absorbed-power matrix; the result feeds m_Pfou_pc in the
        /// base class.
        /// </summary>
        protected void Calcul_Puissance_Absorbee_Pleine_Charge(double aRat_puiDispo)
        {

            double CTheta_Avc = 1 - m_CTheta_Av;
            double CTheta_Amc = 1 - m_CTheta_Am;

            #region calcul_des_puissances_absorbees_0_Chaud
            m_Pgaz_pc = (CTheta_Avc*CTheta_Amc*m_Matrice_Puissance_Absorbee_Pleine_Charge[m_I_Theta_Av_1 -1, m_I_Theta_Am_1 -1] 
                        + CTheta_Avc*m_CTheta_Am*m_Matrice_Puissance_Absorbee_Pleine_Charge[m_I_Theta_Av_1 -1, m_I_Theta_Am_2 -1] 
                        + m_CTheta_Av*CTheta_Amc*m_Matrice_Puissance_Absorbee_Pleine_Charge[m_I_Theta_Av_2 -1, m_I_Theta_Am_1 -1] 
                        + m_CTheta_Av*m_CTheta_Am*m_Matrice_Puissance_Absorbee_Pleine_Charge[m_I_Theta_Av_2 -1, m_I_Theta_Am_2 -1] ) * aRat_puiDispo;
            #endregion
        }

        private void Calcul_Performance_Charge_Partielle(double aRat_puiDispo)
        {
            Calcul_Performance_Charge_Non_Nulle_Partielle(aRat_puiDispo);
        }

        /// <summary>
        /// Delivered power is capped at full-load capacity, so m_LR stays within [0, 1] for
        /// non-negative demand. m_LR_cycl expresses it as a share of LRcontmin: LR 0.2 with
        /// LRcontmin 0.4 gives 0.5.
        /// </summary>
        private void Init_Calcul_Performance_Charge_Non_Nulle_Partielle()
        {
            #region Calcul_des_performances_en_charge_partielle_0_Chaud_Fonctionnement_continu
            m_Pfou_LR = Math.Min(Qreqact, m_Pfou_pc);
            m_LR = m_Pfou_LR / m_Pfou_pc;
            m_LR_cycl = m_LR / LRcontmin;
            #endregion
        }

        /// <summary>
        /// Adds the internal auxiliaries to the full-load value, then scales between standby and
        /// full power by m_LR / LRcontmin, capped at full power. With Paux_pc 500 after the
        /// addition, Paux0 120, ratio 1, LR 0.2 and LRcontmin 0.4, the result is 120 + 380 × 0.5 =
        /// 310. m_Paux_pc is changed in place, so this must run once per Calcul_Differencie.
        /// </summary>
        protected void Calcul_Puissance_Auxiliaire_Charge_Partielle(double aRat_puiDispo)
        {
            m_Paux_pc += m_Paux_int;

            m_Paux = Math.Min(m_Paux_pc, m_Paux0 * aRat_puiDispo + (m_Paux_pc - m_Paux0 * aRat_puiDispo)  * m_LR / LRcontmin);
        }

        /// <summary>
        /// Three cases by load ratio. Exactly full load uses the full-load performance, loads from
        /// LRcontmin upward get a linear correction, and lower loads are treated as cycling at
        /// LRcontmin.
        /// </summary>
        private void Calcul_Performance_Charge_Non_Nulle_Partielle_Mode_Continu(double aRat_puiDispo)
        {
            Init_Calcul_Performance_Charge_Non_Nulle_Partielle();

            if (m_LR == 1.0) {
                m_Pgaz_LR = m_Pfou_LR / m_GUE_pc;
                m_Pgaz_ma_LR = 0.0 ;
            }
            else if (m_LR >= LRcontmin)
            {
                // CCP_LR goes linearly from 1 at full load to CCP_LRcontmin at LRcontmin; with
                // LRcontmin 0.35, CCP_LRcontmin 0.99 and LR 0.675 it is 1 − 0.01 × 0.5 = 0.995.
                m_Acont = m_GUE_pc * (CCP_LRcontmin - 1.0) / (1.0 - LRcontmin);
                m_CCP_LR = 1.0 + m_Acont * ( 1.0-m_LR) / m_GUE_pc;
                m_Pgaz_LR = m_Pfou_LR / (m_CCP_LR * m_GUE_pc);
                m_Pgaz_ma_LR = 0.0;
            } else{
                // Below LRcontmin the machine runs at LRcontmin for a share m_LR_cycl of the time,
                // plus a cycling loss Deq / Tcyc. With m_LR_cycl 0.5, Tcyc = 2 / 0.25 = 8, so the
                // loss is 0.0625 × m_Pgaz_LRcontmin and the total is 0.5625 × m_Pgaz_LRcontmin.
                m_Pgaz_LRcontmin = m_Pfou_pc * LRcontmin / (m_GUE_pc * CCP_LRcontmin);
                m_Pgaz_LR = m_Pgaz_LRcontmin * m_LR_cycl;
                m_Tcyc = Dfou0 / (m_LR_cycl * (1.00 - m_LR_cycl));
                m_Pgaz_ma_LR = m_Pgaz_LRcontmin * Deq /m_Tcyc;
            }

            m_Pgaz_cons_LR = m_Pgaz_ma_LR + m_Pgaz_LR;

            m_GUE_LR = m_Pfou_LR / m_Pgaz_cons_LR;

            Calcul_Puissance_Auxiliaire_Charge_Partielle(aRat_puiDispo);
        }

        /// <summary>
        /// In on/off mode LRcontmin and CCP_LRcontmin are both 1, so m_Pgaz_LRcontmin equals
        /// m_Pfou_pc / m_GUE_pc and every load uses the cycling formula. At LR = 1 the Tcyc
        /// denominator is zero, which gives positive infinity in double arithmetic, so the cycling
        /// loss becomes 0 instead of an error.
        /// </summary>
        private void Calcul_Performance_Charge_Non_Nulle_Partielle_En_Fonctionnement_Cycle_Marche_Arret(double aRat_puiDispo)
        {
            Init_Calcul_Performance_Charge_Non_Nulle_Partielle();

            m_Pgaz_LRcontmin = m_Pfou_pc * LRcontmin / (m_GUE_pc * CCP_LRcontmin);
            m_Pgaz_LR = m_Pgaz_LRcontmin * m_LR_cycl;
            m_Tcyc = Dfou0 / (m_LR_cycl * (1.00 - m_LR_cycl));
            m_Pgaz_ma_LR = m_Pgaz_LRcontmin * Deq / m_Tcyc;
            m_Pgaz_cons_LR = m_Pgaz_ma_LR + m_Pgaz_LR;
            m_GUE_LR = m_Pfou_LR / m_Pgaz_cons_LR;

            Calcul_Puissance_Auxiliaire_Charge_Partielle(aRat_puiDispo);

        }

        /// <summary>
        /// Turns per-unit results into outputs scaled by Rdim. Taux_Charge is guarded against zero
        /// capacity, which is the state Init_Variables leaves on the no-load path.
        /// </summary>
        protected override void Calcul_Final_Donnees_Sortie(double aQreq)
        {

            if (m_Pfou_pc == 0.0)
            {
                Taux_Charge = 0.0;
            }
            else
            {
                Taux_Charge = m_Pfou_LR / m_Pfou_pc;
            }

            Q_cons = Data.Rdim * m_Pgaz_cons_LR;
            Q_fou = Data.Rdim * m_Pfou_LR;

            // With zero gas use the ratio is undefined, so Eta_eff is set to 0 on the no-load path.
            Eta_eff = (Q_cons == 0.0) ? 0.0 : Q_fou / Q_cons;

            // Unmet demand; on the no-load path with aRat_puiDispo 0 it equals the whole request
            // aQreq.
            Qrest = Data.Rdim * (Qreqact - m_Pfou_LR );
            // Never positive: it holds gas energy minus delivered heat only when delivery exceeds
            // consumption, and 0 otherwise.
            Phi_Rejet = Math.Min(0, Q_cons - Q_fou);

            // Reports the current full-load capacity, replacing the nominal value set in
            // Convert_Donnees_Generateur; it is 0 on the no-load path.
            Pmax = m_Pfou_pc;
            Waux_Pro = Data.Rdim * m_Paux;

        }
        public override RT_Types_Fonctionnements_Generateur Id_Fou_Gen { get { return RT_Types_Fonctionnements_Generateur.Chauffage; } }
        public double Pn_Gen_Ch { get; private set; }

        public RT_Consommations_Energies Q_Cef_Ch { get; private set;}

        /// <summary>
        /// Per-step entry point: aQreq is divided by Rdim into per-unit demand. A zero demand or a
        /// zero available ratio skips the computation but still charges standby auxiliaries m_Paux0
        /// × aRat_puiDispo. Gas use is stored under the gas energy key of Q_Cef_Ch, and the
        /// delivered heat is returned.
        /// </summary>
        public double Run_Ch(double aQreq, double aTheta_aval, double aRat_puiDispo)
        {
            Q_Cef_Ch.Clear();
            Init_Variables();

            Qreqact = aQreq / pData.Rdim;

            if (aQreq == 0 || aRat_puiDispo == 0)
            {
                m_LR = 0; m_Pgaz_cons_LR = 0 ; m_Pfou_LR = 0 ; m_Paux = m_Paux0 * aRat_puiDispo; ;
            }
            else
            {
                Calcul_Differencie(aQreq, aTheta_aval, aRat_puiDispo);
            }

            Calcul_Final_Donnees_Sortie(aQreq);
            Q_Cef_Ch[this.Id_En_Gen] = m_Pgaz_cons_LR * Data.Rdim;

            return Q_fou;
        }
    }
}
