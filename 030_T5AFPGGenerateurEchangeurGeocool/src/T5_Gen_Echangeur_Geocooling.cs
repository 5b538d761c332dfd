/*
 * Models a geocooling heat exchanger as an instantaneous cooling generator, exported through MEF
 * so that a calculation engine can find it. The data class holds the user inputs (flows,
 * temperature differences, UA, pump power and association mode) and gives fixed answers for fluid
 * and operating type. The engine class reads these inputs through pData. Initialise validates the
 * association mode and sizes a nominal cooling power at fixed return temperatures. Each hour,
 * Init_OnNewHour resets the outputs and clears Q_Cef_Fr. Run_Fr then decides whether the exchanger
 * runs, recomputes its effectiveness at the current flow, returns the cooling delivered and adds
 * pump electricity to Q_Cef_Fr.
 */
using System;
using CSTB_Data;
using RT2012.Extensions;
using System.ComponentModel.Composition;
using System.Xml.Serialization;

namespace T5_AFPG_Generateur_Echangeur_Geocooling
{
    /// <summary>
    /// Holds an index and a name that derived classes fill in themselves; here Initialise copies
    /// them from the data object.
    /// </summary>
    abstract class Moteur_Object_Base
    {
        protected int m_Id;
        public int Index
        {
            get
            {
                return m_Id;
            }
        }
        protected string m_Name;
        public string Name
        {
            get
            {
                return m_Name;
            }
        }
        public Moteur_Object_Base()
        {
        }
        ~Moteur_Object_Base()
        {
        }
    }
    /// <summary>
    /// Classe Données associée au composant de type générateur instantané avec fonction refroidissement uniquement.
    /// </summary>
    [Export(typeof(IData_Generateur_Instantane_Extension))]
    [XmlRoot("T5_AFPG_Gen_Echangeur_Geocooling")]
    public class T5_AFPG_Generateur_Echangeur_Geocooling_Data : Data_Object_Base, IData_Generateur_Instantane_Extension
    {
        ~T5_AFPG_Generateur_Echangeur_Geocooling_Data()
        {
        }
        /// <summary>
        /// Définit le type d'association avec les autres générateurs de froid: 
        /// 0 - EchGeocooling fonctionne en base + complément;
        /// 1 - EchGeocooling fonctionne en alterné.
        /// </summary>
        [CSTB_Data_Property(Title = "Type d'association avec les autres générateurs de froid: 0 - base + complément, 1 - alterné", Value = "0", Min = "0", Max = "1")]
        public E_Type_Association Type_Association { get; set; }
        /// <summary>
        /// Nombre de générateur identique
        /// </summary>
        [CSTB_Data_Property(Title = "Nombre de générateur identique", Value = "1", Min = "1")]
        [XmlIgnore]
        public int Rdim { get; set; }
        /// <summary>
        /// Indice de priorité en refroidissement
        /// </summary>
        [CSTB_Data_Property(Title = "Indice de priorité en refroidissement", Value = "1", Min = "1")]
        public int Idpriorite_Fr { get; set; }       
        /// <summary>
        /// Stored as a plain integer; the attribute ties it to the upstream source entries of the
        /// project.
        /// </summary>
        [CSTB_Data_Link(Title = "Identifiant de la source amont", Link = "projet/generation/source_amont")]
        public int Id_Source_Amont { get; set; }
        /// <summary>
        /// Used twice: half of it is added to the supply temperature in On_Off, and all of it sizes
        /// the distribution flow in Run_Fr. At zero, that flow division gives infinity, so Math.Min
        /// falls back to the nominal flow.
        /// </summary>
        [CSTB_Data_Property(Title = "Ecart de température nominal aux bornes de l’échangeur côté distribution", Unit = "°C", Value = "5", Min = "0")]
        public double Delta_Theta_aval { get; set; }
        [CSTB_Data_Property(Title = "Débit volumique nominal circulant dans l’échangeur de geocooling côté distribution", Unit = "m3/h", Value = "0", Min = "0")]
        public double qv_nom_aval { get; set; }
        /// <summary>
        /// The exchanger runs only while the estimated source return temperature stays below this
        /// limit. With the default of 0, it stays off unless the source return is below 0 °C.
        /// </summary>
        [CSTB_Data_Property(Title = "Température limite de retour d’eau côté source pour la désactivation de la fonction geocooling", Unit = "°C", Value = "0", Min = "0", Max = "25")]
        public double Theta_r_source_lim { get; set; }
        [CSTB_Data_Property(Title = "Ecart de température nominal aux bornes de l’échangeur côté la source amont", Unit = "°C", Value = "5", Min = "0")]
        public double Delta_Theta_amont { get; set; }
        /// <summary>
        /// Numerator of the NTU. At 0 the effectiveness is 0 in both formula branches, so no
        /// cooling is produced.
        /// </summary>
        [CSTB_Data_Property(Title = "Coefficient de transfert thermique de l’échangeur de geocooling aux débits nominaux de part et d’autre", Unit = "W/K", Value = "0", Min = "0")]
        public double UA_geo_nom { get; set; }
        [CSTB_Data_Property(Title = "Débit volumique nominal circulant dans l’échangeur de geocooling côté source géothermique", Unit = "m^3/h", Value = "0", Min = "0")]
        public double qv_nom_amont { get; set; }
        /// <summary>
        /// Scaled in Run_Fr by the ratio of the actual to the nominal distribution flow.
        /// </summary>
        [CSTB_Data_Property(Title = "Puissance du circulateur du circuit primaire associée à l’échangeur de geocooling (le cas échéant) ", Unit = "W", Value = "0", Min = "0")]
        public double Pcprim_nom { get; set; }
        public E_Id_Fluide Id_Fl_Aval
        {
            get
            {
                return E_Id_Fluide.Eau;
            }
        }

        public RT_Id_Fl_Amont Id_Fl_Amont
        {
            get
            {
                return RT_Id_Fl_Amont.Eau_Amont;
            }
        }

        public double[] Val_Temp_Aval { get; set; }

        public RT_Types_Fonctionnements_Generateur Id_Fou_Gen
        {
            get
            {
                return RT_Types_Fonctionnements_Generateur.Dynamique;
            }
        }

        public double Theta_min_av_IGen
        {
            get
            {
                return -99.0;
            }
        }
    }
    /// <summary>
    /// Modèle calcul associé au composant de type générateur instantané avec fonction refroidissement décrit dans la fiche d’extension T5.AFPG.J.
    /// </summary>    
    [ExportMetadata("DataType", "T5_AFPG_Generateur_Echangeur_Geocooling.T5_AFPG_Generateur_Echangeur_Geocooling_Data")]
    [Export(typeof(IMoteur_Generateur_Extension))]
    class T5_AFPG_Generateur_Echangeur_Geocooling : Moteur_Object_Base, IMoteur_Generateur_Extension
    {
        /// <summary>
        /// Température d'entrée nominale en mode froid
        /// </summary>
        const double m_Theta_vc_ref_fr = 26;
        /// <summary>
        /// Chaleur spécifique de l'eau en J.kg-1.K-1
        /// </summary>
        double m_Ce = 4190;
        /// <summary>
        /// rho / 3600
        /// </summary>
        const double m_RhoSur3600 = 0.27944444444444444;
        /// <summary>
        /// Working state shared between methods. On_Off writes the two return temperatures, and
        /// Run_Fr reads them straight after, so On_Off must run before the exchanger calculation.
        /// </summary>
        double m_Theta_r_amont;
        double m_Theta_d_amont;
        double m_qv_amont;
        double m_Theta_d_aval_pc;
        double m_Theta_r_aval;
        double m_qv_aval;
        double m_P_froid_tot;
        #region Constructeurs/Destructeur
        /// <summary>
        /// Constructeur
        /// </summary>
        public T5_AFPG_Generateur_Echangeur_Geocooling()
        {
            // Created once here. It is cleared at each new hour and added to at the end of every
            // Run_Fr call.
            Q_Cef_Fr = new RT_Consommations_Energies();
        }
        ~T5_AFPG_Generateur_Echangeur_Geocooling()
        {
            Q_Cef_Fr = null;
        }
        #endregion Constructeurs/Destructeur

        /// <summary>
        /// Casts Data. If Data is null or of another type, this yields null, and every pData access
        /// then throws NullReferenceException.
        /// </summary>
        private T5_AFPG_Generateur_Echangeur_Geocooling_Data pData { get { return Data as T5_AFPG_Generateur_Echangeur_Geocooling_Data; } }

        /// <summary>
        /// Forwards Phi_vc, which always returns 0.
        /// </summary>
        public double Phi_Vc_Gen
        {
            get
            {
                return Phi_vc;
            }
        }

        /// <summary>
        /// Puissance fournie par le générateur (W)
        /// </summary>
        #region Propriétés    
        # region Propriétés spécifiques au Générateur Geocooling
        public double Q_fou { get; private set; }
        /// <summary>
        /// Efficacité en froid
        /// </summary>
        public double Eta_eff { get; private set; }
        #endregion Propriétés spécifiques au Générateur Geocooling
        #region IMoteur_Generateur
        public ICOMETH_Data_Generateur Data { get; set; }
        public double Theta_amb { get; set; }
        public IMoteur_Source_Amont Source_Amont { get; set; }
        public double Theta_amont { get; set; }
        public double Waux_Am { get; set; }
        public RT_Types_Energies Id_En_Gen
        {
            get
            {
                return RT_Types_Energies.Electricite;
            }
        }
        /// <summary>
        /// Puissance rejetée par le générateur (W)
        /// </summary>
        public double Phi_Rejet { get; set; }

        /// <summary>
        /// Delegates to the data object, which always answers Dynamique.
        /// </summary>
        public RT_Types_Fonctionnements_Generateur Id_Fou_Gen
        {
            get
            {
                return pData.Id_Fou_Gen;
            }
        }        
        /// <summary>
        /// The part of the request left for other generators: the whole request when off, the
        /// shortfall above Pmax when on.
        /// </summary>
        public double Qrest { get; private set; }
        public double Waux_Pro { get; private set; }
        public double Pmax { get; private set; }
        public double Q_cons { get { return 0; } }
        public double Taux_Charge { get; private set; }
        
        public double Phi_vc { get { return 0; } }

        public double Qprelec { get { return 0; } }
        public RT_Consommations_Energies Q_Cef_Fr { get; private set; }
        #endregion IMoteur_Generateur
        #region IMoteur_Generateur_Instantane
        /// <summary>
        /// Puissance nominale de refroidissement du générateur Geocooling
        /// </summary>
        public double Pn_Gen_Fr { get; private set; }
        public int Id_Refroidi { get; set; }
        #endregion IMoteur_Generateur_Instantane
        #endregion Propriétés

        #region Méthodes
        /// <summary>
        /// Initialisation du Generateur Geocooling
        /// Cette méthode est appeler par le moteur de calcul à l'initialisation de la simulation
        /// </summary>
        public void Initialise()
        {
            // Initialise copies the identity from the data object before validating it.
            m_Id = pData.Index;
            m_Name = pData.Name;
            // C'est un générateur instantané on vérifie que le type de foncitonnement est possible pour ce générateur
            if( pData.Type_Association != E_Type_Association.Alterne && pData.Type_Association != E_Type_Association.Base_Complement)
            {
                // Reached only when an integer other than 0 or 1 has been cast into the enum, for
                // example an input value of 2.
                throw new Exception("T5_Gen_Echangeur_Geocooling: le paramètre Type_Association ne peut être saisi qu'aux valeurs 0 (Base + complément) ou 1 (Alterné). Corriger la saisie.");
            }
            m_qv_aval = pData.qv_nom_aval;
            m_qv_amont = pData.qv_nom_amont;
            // Fixed returns of 10 °C (source) and 20 °C (distribution) are used only for nominal
            // sizing; On_Off overwrites both each hour.
            m_Theta_r_amont = 10.0;
            m_Theta_r_aval = 20.0;
            // m_RhoSur3600 × m_Ce ≈ 1170.9, which turns m3/h into W/K. Example: UA = 2000 W/K with
            // both flows at 2 m3/h gives a minimum capacity rate of 2341.7 W/K and NTU ≈ 0.854.
            double m_NTU = pData.UA_geo_nom / (m_RhoSur3600 * m_Ce * Math.Min(m_qv_aval, m_qv_amont));
            double m_Ratio_debits = Math.Min(m_qv_amont, m_qv_aval) / Math.Max(m_qv_amont, m_qv_aval);
            double m_Efficacite;
            // This is the counter-flow effectiveness-NTU relation. At a flow ratio of exactly 1
            // the general formula becomes 0/0, so its limit NTU/(NTU+1) is used instead. Example:
            // 0.854/1.854 ≈ 0.461.
            if(m_Ratio_debits == 1)
            {
                m_Efficacite = m_NTU / (m_NTU + 1);
            }
            else
            {
                m_Efficacite = (1 - Math.Exp(-1 * m_NTU * (1 - m_Ratio_debits))) / (1 - m_Ratio_debits * Math.Exp(-1 * m_NTU * (1 - m_Ratio_debits)));
            }
            // Distribution supply temperature after exchange. Continuing the example: 20 + 0.461 ×
            // 2 × (10 − 20) / 2 ≈ 15.39 °C.
            m_Theta_d_aval_pc = m_Theta_r_aval + m_Efficacite * Math.Min(m_qv_amont, m_qv_aval) * (m_Theta_r_amont - m_Theta_r_aval) / m_qv_aval;
            // Example: 2 × 1170.9 × (20 − 15.39) ≈ 10.8 kW. The clamp at 0 covers a source that is
            // warmer than the distribution return.
            Pn_Gen_Fr = Math.Max(0, m_qv_aval * m_RhoSur3600 * m_Ce * (m_Theta_r_aval - m_Theta_d_aval_pc));
        }

        /// <summary>
        /// Méthode appelé à la fin de la simulation
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        public void Termine(object sender, EventArgs e)
        {

        }
        /// <summary>
        /// Méthode appelée en début d'heure
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        public void Init_OnNewHour(object sender, EventArgs e)
        {
            // Hourly reset. Clearing Q_Cef_Fr means the += in Run_Fr sums pump energy only within
            // the current hour.
            Q_fou = 0;
            Qrest = 0;
            Waux_Pro = 0;
            Eta_eff = 0;
            Taux_Charge = 0;
            Waux_Am = 0;
            Q_Cef_Fr.Clear();
        }

        /// <summary>
        /// Turns temperatures into estimated returns. Example: supply 18 °C with a delta of 5 gives
        /// a distribution return of 20.5 °C; Theta_amont 12 °C with a delta of 5 gives a source
        /// return of 9.5 °C. The exchanger runs if 9.5 is below the limit and 20.5 is above 9.5.
        /// </summary>
        bool On_Off(double aTheta_aval)
        {
            m_Theta_r_aval = aTheta_aval + pData.Delta_Theta_aval / 2;
            m_Theta_r_amont = Theta_amont - pData.Delta_Theta_amont / 2;
            if (m_Theta_r_amont < pData.Theta_r_source_lim && m_Theta_r_aval > m_Theta_r_amont)
                return true;
            return false;
        }

        /// <summary>
        /// Zeroes every output and hands the whole request on through Qrest.
        /// </summary>
        void Calcul_Sorties_Off(double aQreq)
        {
            Pmax = 0;
            Taux_Charge = 0;
            Q_fou = 0;
            Phi_Rejet = 0;
            Qrest = aQreq;
            Waux_Pro = 0;
            Id_Refroidi = 0;
            Eta_eff = 0;
        }

        /// <summary>
        /// Returns the cooling delivered in W. It must follow Init_OnNewHour each hour for Q_Cef_Fr
        /// to hold only that hour's consumption.
        /// </summary>
        public double Run_Fr(double aQreq, double aTheta_aval, double aRat_puiDispo)
        {
            if (On_Off(aTheta_aval) && aQreq > 0)
            {
                // Lowers the flow to what just carries the request at the nominal delta. Example:
                // 5000 W / (1170.9 × 5) ≈ 0.854 m3/h, capped at the nominal flow.
                m_qv_aval = Math.Min(pData.qv_nom_aval, aQreq / (m_RhoSur3600 * m_Ce * pData.Delta_Theta_aval));
                m_qv_amont = pData.qv_nom_amont;
                // Recomputed because the flow, and with it the NTU and flow ratio, change every
                // call.
                double m_NTU = pData.UA_geo_nom / (m_RhoSur3600 * m_Ce * Math.Min(m_qv_aval, m_qv_amont));
                double m_Ratio_debits = Math.Min(m_qv_amont, m_qv_aval) / Math.Max(m_qv_amont, m_qv_aval);
                double m_Efficacite;
                if (m_Ratio_debits == 1)
                {
                    m_Efficacite = m_NTU / (m_NTU + 1);
                }
                else
                {
                    m_Efficacite = (1 - Math.Exp(-1 * m_NTU * (1 - m_Ratio_debits))) / (1 - m_Ratio_debits * Math.Exp(-1 * m_NTU * (1 - m_Ratio_debits)));
                }
                m_Theta_d_aval_pc = m_Theta_r_aval + m_Efficacite * Math.Min(m_qv_amont, m_qv_aval) * (m_Theta_r_amont - m_Theta_r_aval) / m_qv_aval;
                // Capacity at the current flow and return temperatures; it can fall below the
                // request when the source is not cold enough.
                Pmax = Math.Max(0, m_qv_aval * m_RhoSur3600 * m_Ce * (m_Theta_r_aval - m_Theta_d_aval_pc));
                // && binds tighter than ||, so this reads (Alterne and request ≤ Pmax) or
                // Base_Complement. In alternating mode the exchanger covers the whole request or
                // nothing; in base mode it covers up to Pmax.
                if (pData.Type_Association == E_Type_Association.Alterne && aQreq <= Pmax || pData.Type_Association == E_Type_Association.Base_Complement)
                {
                    // Example: a flow of 0.854 m3/h against a nominal 2 m3/h with 100 W nominal
                    // pump power gives 42.7 W.
                    Waux_Pro = (m_qv_aval / pData.qv_nom_aval) * pData.Pcprim_nom;
                    // If Pmax is 0, the division yields infinity and Math.Min gives 1, while Q_fou
                    // stays 0.
                    Taux_Charge = Math.Min(1, Math.Abs(aQreq / Pmax));
                    Q_fou = Math.Min(aQreq, Pmax);
                    // The heat rejected is set equal to the cooling delivered.
                    Phi_Rejet = Q_fou;
                    Qrest = aQreq - Q_fou;
                    Id_Refroidi = 1;
                }
                else
                {
                    Calcul_Sorties_Off(aQreq);
                }
            }
            else
            {
                Calcul_Sorties_Off(aQreq);
            }
            // Runs after both branches; the off branch adds 0 because Waux_Pro was zeroed.
            Q_Cef_Fr[Id_En_Gen] += Waux_Pro;
            return Q_fou;
        }

        #endregion Methodes
    }
    /// <summary>
    /// Values serialise as "0" and "1", matching the Min and Max declared on Type_Association.
    /// </summary>
    public enum E_Type_Association
    {
        [CSTB_Data_Enum("Fonctionnement à base geocooling et complément par générateur de froid")]
        [XmlEnum("0")]
        Base_Complement = 0,
        [XmlEnum("1")]
        [CSTB_Data_Enum("Fonctionnement alterné geocooling/générateur de froid selon besoin.")]
        Alterne = 1
    }
}
