/*
 * Runs a reversible heat pump as two sub-generators, one for heating and one for cooling, that
 * share this object's Data, and mirrors onto its own outputs whichever of them ran last. Data must
 * be assigned before Initialise, which hands it to both sub-generators and then copies their
 * nominal powers. Each Run_Ch or Run_Fr call clears both consumption tables and resets the
 * per-step values. It then pushes ambient and upstream inputs into the chosen sub-generator, runs
 * it, records its main-energy and auxiliary consumption, and adds its weighted load ratio.
 * Init_OnNewHour resets the hourly totals here and forwards the reset to both sub-generators.
 */
using System;
using System.ComponentModel.Composition;
using RT2012.Extensions;

namespace BRAROTO_PAC_MG.Moteur
{
    /// <summary>
    /// Moteur de calcul du générateur
    /// </summary>
    /// 
    [Export(typeof(IMoteur_Generateur_Extension)),
      ExportMetadata("DataType", "BRAROTO_PAC_MG.BRAROTO_PAC_MG_Sans_ECS_Data")]
    class BRAROTO_PAC_MG_Sans_ECS : Moteur_Object_Base, IMoteur_Generateur_Extension, IMoteur_Extension, IMoteur_Service_Chauffage, IMoteur_Service_Refroidissement, IMoteur_Generateur_Thermodynamique_Reversible, IMoteur_Generateur_Thermodynamique, IMoteur_Generateur
    {
        Gen_Thermo_MG_Chauffage m_Generateur_Thermo_Chauffage;
        Generateur_Thermo_MG_Refroidissement m_Generateur_Thermo_Refroidissement;
        /// <summary>
        /// Set by each run and cleared by Init_Variables, so it is non-null only from a run until
        /// the next reset; Calcul_Final_Donnees_Sortie reads from it.
        /// </summary>
        Generateur_Thermo_MG_MonoPoste m_Poste_Utilise_En_Dernier;

        public BRAROTO_PAC_MG_Sans_ECS()
        {
            Q_Cef_Ch = new RT_Consommations_Energies();
            Q_Cef_Fr = new RT_Consommations_Energies();
            m_Generateur_Thermo_Chauffage = new Gen_Thermo_MG_Chauffage() ;
            m_Generateur_Thermo_Refroidissement = new Generateur_Thermo_MG_Refroidissement() ;
        }

        ~BRAROTO_PAC_MG_Sans_ECS()
        {
            m_Generateur_Thermo_Chauffage = null;
            m_Generateur_Thermo_Refroidissement = null;
            Q_Cef_Ch = null;
            Q_Cef_Fr = null;
        }

        /// <summary>
        /// The as cast yields null when Data is of another type, so every member that goes through
        /// pData depends on Data being a BRAROTO_PAC_MG_Sans_ECS_Data.
        /// </summary>
        private BRAROTO_PAC_MG_Sans_ECS_Data pData
        {
            get { return Data as BRAROTO_PAC_MG_Sans_ECS_Data; }
        }

        #region IMoteur_Generateur Members

        public RT_Types_Fonctionnements_Generateur Id_Fou_Gen
        {
            get { return pData.Id_Fou_Gen; }
        }

        public IMoteur_Source_Amont Source_Amont
        {
            get;
            set;
        }

        public double Theta_amont { get; set; }

        public double Waux_Am { get; set; }

        #endregion


        public ICOMETH_Data_Generateur Data { get; set; }

        public double Theta_amb { get; set; }

        public RT_Types_Energies Id_En_Gen
        {
            get { return pData.Id_En_Gen; }
        }

        public double Eta_eff {get; private set;}

        public double Q_fou {get; private set;}

        public double Q_cons {get; private set;}

        public double Qrest {get; private set;}

        public double Waux_Pro {get; private set;}

        public double Taux_Charge {get; private set;}

        public double Phi_Rejet {get; private set;}

        public double Phi_vc {get; private set;}

        public double Qprelec {get; private set;}

        public double Pmax {get; private set;}

        public RT_Consommations_Energies Q_Cef_Fr { get; private set; }

        public RT_Consommations_Energies Q_Cef_Ch { get; private set; }

        public double Pn_Gen_Ch { get; private set; }

        public double Pn_Gen_Fr { get; private set; }

        /// <summary>
        /// Kept on this object only; the value is not passed on to the cooling sub-generator's own
        /// Id_Refroidi.
        /// </summary>
        int IMoteur_Service_Refroidissement.Id_Refroidi { get; set; }

        public void Initialise()
        {
            m_Id = pData.Index;
            m_Name = pData.Name;
            
            // Each sub-generator reads its Data inside its Initialise, so Data is assigned first.
            m_Generateur_Thermo_Chauffage.Data = this.Data;
            m_Generateur_Thermo_Chauffage.Initialise();
            m_Generateur_Thermo_Refroidissement.Data = this.Data;
            m_Generateur_Thermo_Refroidissement.Initialise();

            // Read only after both Initialise calls, because the sub-generators compute their
            // nominal powers there.
            Pn_Gen_Ch = m_Generateur_Thermo_Chauffage.Pn_Gen_Ch;
            Pn_Gen_Fr = m_Generateur_Thermo_Refroidissement.Pn_Gen_Fr;
        }

        public void Termine(object sender, EventArgs e)
        {
        }

        /// <summary>
        /// Only Q_cons and Phi_vc are reset per call; Q_fou, Qrest, Waux_Pro and Taux_Charge are
        /// reset once per hour in Init_OnNewHour.
        /// </summary>
        public void Init_Variables()
        {
            Q_cons = 0;
            Phi_vc = 0;
            m_Poste_Utilise_En_Dernier = null;
        }

        public void Init_OnNewHour(object sender, EventArgs e)
        {
            Q_fou = 0;
            Qrest = 0;
            Waux_Pro = 0;
            Taux_Charge = 0;
            Waux_Am = 0;

            m_Generateur_Thermo_Chauffage.Init_OnNewHour();
            m_Generateur_Thermo_Refroidissement.Init_OnNewHour();
        }

        double IMoteur_Service_Chauffage.Run_Ch(double aQreq, double aTheta_aval, double aRat_puiDispo)
        {
            // Both tables are cleared, so after a heating call the cooling table is empty, and the
            // reverse.
            Q_Cef_Ch.Clear();
            Q_Cef_Fr.Clear();
            Init_Variables();
            // Inputs are copied before the run, so the sub-generator uses the current ambient and
            // upstream values.
            Transfert_Data(m_Generateur_Thermo_Chauffage);

            m_Generateur_Thermo_Chauffage.Run_Ch(aQreq, aTheta_aval, aRat_puiDispo);
            Q_Cef_Ch[Id_En_Gen] = m_Generateur_Thermo_Chauffage.Q_Cef_Ch[Id_En_Gen];
            // The sub-generator's auxiliary consumption for the step, beside its main energy.
            Q_Cef_Ch[RT_Types_Energies.Auxiliaires] = m_Generateur_Thermo_Chauffage.Waux_Pro;
            // Accumulates over the hour: a heating call with aRat_puiDispo 0.5 and a sub-generator
            // load of 0.8 adds 0.4, and a later cooling call with 0.5 and 0.6 adds 0.3, giving 0.7
            // until Init_OnNewHour.
            Taux_Charge += aRat_puiDispo * m_Generateur_Thermo_Chauffage.Taux_Charge;
            m_Poste_Utilise_En_Dernier = m_Generateur_Thermo_Chauffage;
            Calcul_Final_Donnees_Sortie();
            return Q_fou;
        }
        
        double IMoteur_Service_Refroidissement.Run_Fr(double aQreq, double aTheta_aval, double aRat_puiDispo)
        {
            Q_Cef_Ch.Clear();
            Q_Cef_Fr.Clear();
            Init_Variables();
            Transfert_Data(m_Generateur_Thermo_Refroidissement);

            m_Generateur_Thermo_Refroidissement.Run_Fr(aQreq, aTheta_aval, aRat_puiDispo);
            // Reads the cooling sub-generator's table under this engine's Id_En_Gen, which the
            // sub-generator also uses to fill it.
            Q_Cef_Fr[Id_En_Gen] = m_Generateur_Thermo_Refroidissement.Q_Cef_Fr[Id_En_Gen];
            Q_Cef_Fr[RT_Types_Energies.Auxiliaires] = m_Generateur_Thermo_Refroidissement.Waux_Pro;
            Taux_Charge += aRat_puiDispo * m_Generateur_Thermo_Refroidissement.Taux_Charge;
            m_Poste_Utilise_En_Dernier = m_Generateur_Thermo_Refroidissement;
            Calcul_Final_Donnees_Sortie();
            return Q_fou;
        }

        /// <summary>
        /// Waux_Am and Theta_amb-independent values such as Data are not passed here; Data is
        /// shared once in Initialise.
        /// </summary>
        private void Transfert_Data(Generateur_Thermo_MG_MonoPoste lGenerateur)
        {
            lGenerateur.Theta_amb = this.Theta_amb;
            lGenerateur.Source_Amont = this.Source_Amont;
            lGenerateur.Theta_amont = this.Theta_amont;
        }

        private void Calcul_Final_Donnees_Sortie()
        {
            // Waux_Pro is not copied here. Auxiliary use is reported only through the Auxiliaires entry
            // of the consumption tables.
            Q_cons = m_Poste_Utilise_En_Dernier.Q_cons;
            // Taux_Charge is not taken from the sub-generator here because the run methods add to
            // it directly.
            Q_fou = m_Poste_Utilise_En_Dernier.Q_fou;
            Eta_eff = m_Poste_Utilise_En_Dernier.Eta_eff;
            Qrest = m_Poste_Utilise_En_Dernier.Qrest;
            Phi_Rejet = m_Poste_Utilise_En_Dernier.Phi_Rejet;
            Pmax = m_Poste_Utilise_En_Dernier.Pmax;
        }

        /// <summary>
        /// Gives callers direct access to each sub-generator through the reversible interface.
        /// </summary>
        IMoteur_Generateur_Thermodynamique IMoteur_Generateur_Thermodynamique_Reversible.Generateur_Thermo_Chauffage
        {
            get { return m_Generateur_Thermo_Chauffage; }
        }

        IMoteur_Generateur_Thermodynamique IMoteur_Generateur_Thermodynamique_Reversible.Generateur_Thermo_Refroidissement
        {
            get { return m_Generateur_Thermo_Refroidissement; }
        }
    }
}
