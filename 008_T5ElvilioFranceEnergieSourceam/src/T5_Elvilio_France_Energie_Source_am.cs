/*
 * Describes an upstream heat source ("source amont") for the RT2012 engine as two MEF-exported
 * parts: a serializable data class and a calculation engine that the engine pairs with it. The
 * data class always reports air as the fluid, outdoor air as the air source and the network as the
 * water source. Of its properties, only Index, Name and Id_SF_Extraction carry user input. The
 * engine receives that data through Data. Every hour, Init_OnNewHour zeroes its heating and DHW
 * accumulators and copies values from the connected single-flow extraction ventilation into
 * private fields and into Pvent_Gaine, Pvent_Tour and Ppompes_Tour. Data and VMC_DF_SF_Extraction
 * must both be assigned before the hourly call or any data-backed getter is used.
 */
using System;
using System.Collections.Generic;
using System.Xml.Serialization;
using RT2012.Extensions;
using RT2012.Extensions.EspaceTampon;
using CSTB_Data;
using System.ComponentModel.Composition;

namespace T5_Elvilio_France_Energie_Source_am
{
    #region Data
    /// <summary>
    /// MEF discovers this type as an IData_Source_Amont_Extension. XmlSerializer writes only public
    /// read-write properties that are not XmlIgnore, so Index, Name and Id_SF_Extraction are what
    /// round-trip.
    /// </summary>
    [Export(typeof(IData_Source_Amont_Extension)
    )]
    [XmlRoot("T5_Elvilio_France_Energie_Source_am")]
    public class T5_Elvilio_France_Energie_Source_am_Data : RT2012.Extensions.IData_Source_Amont_Extension
    {
        #region Id_Fl_Amont
        /// <summary>
        /// The private setter writes this field, but the getter returns the constant AIR without
        /// reading it, so the value seen by the engine cannot change.
        /// </summary>
        private RT_Type_Fluide _Id_Fl_Amont;

        /// <summary>
        /// GetSet Id_Fl_Amont
        /// </summary>
        [XmlIgnore()]
        public RT_Type_Fluide Id_Fl_Amont
        {
            get
            {
                // The engine's Id_Fl_Amont turns this AIR into the code 2.
                return RT_Type_Fluide.AIR;
            }
            private set
            {
                _Id_Fl_Amont = value;
            }
        }
        #endregion

        #region Source_Amont_Air
        private RT2012.Extensions.RT_Types_Source_Amont_Air _Source_Amont_Air;

        /// <summary>
        /// GetSet Source_Amont_Air
        /// </summary>
        [XmlIgnore()]
        public RT2012.Extensions.RT_Types_Source_Amont_Air Source_Amont_Air
        {
            get
            {
                // Returns EXTERIEUR whatever _Source_Amont_Air holds; the engine's
                // Idamont_Air_Type forwards this value unchanged.
                return RT_Types_Source_Amont_Air.EXTERIEUR;
            }
            private set
            {
                _Source_Amont_Air = value;
            }
        }
        #endregion

        #region Source_Amont_Eau
        private RT2012.Extensions.RT_Source_Amont_Eau _Source_Amont_Eau;

        /// <summary>
        /// GetSet Source_Amont_Eau
        /// </summary>
        [XmlIgnore()]
        public RT2012.Extensions.RT_Source_Amont_Eau Source_Amont_Eau
        {
            get
            {
                // Returns RESEAU whatever _Source_Amont_Eau holds; the engine's Idamont_Eau_Type
                // forwards this value.
                return RT_Source_Amont_Eau.RESEAU;
            }
            private set
            {
                _Source_Amont_Eau = value;
            }
        }
        #endregion

        #region Index
        /// <summary>
        /// GetSet de l'Indentifiant unique du composant "Source Amont Spécifique"
        /// </summary>
        [CSTB_Data_Property(Title="Identifiant unique d'un composant")]
        public int Index { get; set; }
        #endregion

        #region Name
        /// <summary>
        /// GetSet du nom du composant.
        /// </summary>  
        [CSTB_Data_Property(Title="Nom du composant")]
        public string Name { get; set; }
        #endregion

        #region Id_SF_Extraction
        /// <summary>
        /// GetSet de l'identifiant de la de la ventilation mécanique SF : -.
        /// </summary>
        [CSTB_Data.CSTB_Data_PropertyAttribute(Title = "Indice de la ventilation mécanique de type Simple Flux Extraction connectée au récupérateur", Unit = "-", Value = "1", Min = "1", Max = "+infini")]
        public int Id_SF_Extraction { get; set; }
        #endregion

    } 
    #endregion

    #region Moteur 
    /// <summary>
    /// The DataType metadata string must match the data class's full name. This is what lets the
    /// engine pair this calculator with T5_Elvilio_France_Energie_Source_am_Data.
    /// </summary>
    [System.ComponentModel.Composition.Export(typeof(RT2012.Extensions.IMoteur_Source_Amont_Extension)
    )]
    [ExportMetadata("DataType", "T5_Elvilio_France_Energie_Source_am.T5_Elvilio_France_Energie_Source_am_Data")]

    public class T5_Elvilio_France_Energie_Source_am_Moteur : RT2012.Extensions.IMoteur_Source_Amont_Extension
    {
        /// <summary>
        /// Assigned through the Data setter. Index, Id_DF_SF_Extraction, Id_Fl_Amont and the
        /// Idamont getters dereference it, so reading them before Data is set throws
        /// NullReferenceException.
        /// </summary>
        public T5_Elvilio_France_Energie_Source_am_Data _Data;
        // Il doit implémenter : RT2012.Extensions.IData_Source_Amont_Extension

        #region Données internes au calcul
        private int m_Aut_Ch;
        /// <summary>
        /// These private copies of the ventilation's values are refreshed at the start of each hour
        /// by Init_OnNewHour. Three of them are then republished through public properties.
        /// </summary>
        private int m_Id_Et;
        private int m_Index;
        private double m_Q_Chaud;
        private double m_Qm_Air_Extrait;
        private double m_T_air_int_moy;
        private double m_T_Extrait;
        private double m_W_Int;
        #endregion

        #region Constructeurs - Destructeur
        /// <summary>
        /// Binding the delegate here means Calcul_Puissance_Fournie_Maximale is non-null from
        /// construction, and the generator list starts empty rather than null.
        /// </summary>
        public T5_Elvilio_France_Energie_Source_am_Moteur()
        {
            Generateurs_Thermodynamiques_connectes = new List<IMoteur_Generateur_Thermodynamique>();

            m_Calcul_Puissance_Fournie_Maximale = new D_Calcul_Puissance_Fournie_Maximale(Mon_Calcul_Puissance_Fournie_Maximale);
        }

        /// <summary>
        /// Runs only when the garbage collector finalizes the object; it clears the list reference
        /// and the delegate reference.
        /// </summary>
        ~T5_Elvilio_France_Energie_Source_am_Moteur()
        {
            Generateurs_Thermodynamiques_connectes = null;
            m_Calcul_Puissance_Fournie_Maximale = null;
        } 
        #endregion

        #region Membres de RT2012.Extensions.IData_Source_amont_Extension
        // Membres implémentés diretement par T5_Elvilio_France_Energie_Source_am_Data

        // implémentation de RT2012.Extensions.IMoteur_Source_Amont_Extension
        // Membres implémentés diretement par T5_Elvilio_France_Energie_Source_am_Data

        /// <summary>
        /// Le delegate de calcul de la puissance fournie maximale
        /// </summary>
        internal D_Calcul_Puissance_Fournie_Maximale m_Calcul_Puissance_Fournie_Maximale;

        /// <summary>
        /// Callers invoke this with a COP ratio and an operating mode; through
        /// Mon_Calcul_Puissance_Fournie_Maximale the result is 1,000,000 for any arguments.
        /// </summary>
        public D_Calcul_Puissance_Fournie_Maximale Calcul_Puissance_Fournie_Maximale
        {
            get
            {
                return m_Calcul_Puissance_Fournie_Maximale;
            }
        }
        #endregion

        #region Membres de RT2012.Extensions.ICOMETH_Data_Source_amont
        // implémentation de RT2012.Extensions.ICOMETH_Data_Source_Amont
        public ICOMETH_Data_Source_Amont Data
        {
            // The cast throws InvalidCastException if another ICOMETH_Data_Source_Amont
            // implementation is passed; null passes the cast and leaves _Data null.
            set { _Data = (T5_Elvilio_France_Energie_Source_am_Data)value; }
            get { return _Data; }
        }
        #endregion

        #region Membres de la classe IMoteur_Source_Amont
        /// <summary>
        /// 6.8.2.1 - GetSet liste des références des géénrateurs connectés
        /// </summary>
        public List<IMoteur_Generateur_Thermodynamique> Generateurs_Thermodynamiques_connectes { get; set; }

        /// <summary>
        /// 6.8.2.1 - GetSet la VMC Simple Flux Extraction associée à la ventilation de type DF ( VENTILATION_DF_SIMPLE = 4) connectée au récupérateur
        /// </summary>
        public IMoteur_Ventilation_Mecanique VMC_DF_SF_Extraction { get; set; }

        /// <summary>
        /// GetSet de l'Indentifiant unique du composant "Source Amont Spécifique"
        /// </summary>
        public int Index
        {
            get { return _Data.Index; }
        }

        /// <summary>
        /// Température de l'espace tampon.
        /// </summary>
        public double Theta_ET { get; set; }

        /// <summary>
        /// 6.8.2.1 - GetSet les coefficients du bilan Q issu de RTE
        /// </summary>
        public double B2nd { get; set; }


        /// <summary>
        /// Stays 0.0 for every hour, because Run_Temp_Amont computes nothing.
        /// </summary>
        public double Theta_Amont_Gnr
        {
            get { return 0.0; }
        }
        #endregion

        #region
        /// <summary>
        /// GetSet de la température de base extérieure pour les besoins d'ECS
        /// </summary>
        public double Theta_be
        {
            get
            {
                // A constant 0.0, not read from the data or the climate outputs.
                return 0.0;
            }
        }
        #endregion

        #region 
        /// <summary>
        /// GetSet de l'indentidiant de l'espace tampon
        /// </summary>
        public int Id_Et
            {
                get
                {
                    // Always 0. It is distinct from m_Id_Et, which is copied from the ventilation
                    // each hour.
                    return 0;
                }
            }
        #endregion

        #region 
        /// <summary>
        /// GetSet de l'indentidiant du ventilateur Double Flux associé
        /// </summary>
        public int Id_DF_SF_Extraction
        {
            get
            {
                // Forwards the ventilation index from the data; its attribute metadata gives
                // default 1 and minimum 1.
                return _Data.Id_SF_Extraction;
            }
        }
        #endregion

        #region Identifiant amont de chaleur (--)
        /// <summary>
        /// GetSet de l'identifiant avont : -
        /// </summary>
        public int Id_Fl_Amont
        {
            // Maps the fluid to a numeric code: EAU gives 1, AIR gives 2, SOLAIRE_THERMIQUE gives
            // 3, and anything else gives 0. Since the data getter is fixed to AIR, this returns 2.
            get
            {
                if (_Data.Id_Fl_Amont == RT_Type_Fluide.EAU)
                {
                    return 1;
                }
                else if (_Data.Id_Fl_Amont == RT_Type_Fluide.AIR)
                {
                    return 2;
                }
                else if (_Data.Id_Fl_Amont == RT_Type_Fluide.SOLAIRE_THERMIQUE)
                {
                    return 3;
                }
                else
                {
                    return 0;
                }
            }
        }
        #endregion

        #region Idamont_Eau_Type
        public  RT_Source_Amont_Eau Idamont_Eau_Type
        {
            get
            {
                return _Data.Source_Amont_Eau;
            }
        }
        #endregion

        #region Idamont_Air_Type
        public RT2012.Extensions.RT_Types_Source_Amont_Air Idamont_Air_Type
        {
            get
            {
                return _Data.Source_Amont_Air;
            }
        }
        #endregion

        #region Puissances auxiliaires
        //***************************************
        // Calcul PAC gaine Meta
        public double Pvent_Gaine { get; set; }
        //******************************************
        // FROID
        public double Qv_nom_tour { get { return 0; } }
        /// <summary>
        /// The tower nominal flow and set-point are fixed at 0. Pvent_Tour and Ppompes_Tour are
        /// overwritten in every Init_OnNewHour, so any value set from outside lasts only until the
        /// next hour.
        /// </summary>
        public double Theta_Es_Tour_Consigne { get { return 0; } }
        public double Pvent_Tour { get; set; }
        public double Ppompes_Tour { get; set; }
        #endregion

        #region Sorties climat et calendrier
        /// <summary>
        /// The attribute tells the engine which climate output to inject into each property.
        /// </summary>
        [RT_SortieClimat(RT_Types_SortiesClimat.Text)]
        public ISortieMoteur<double> Text { get; set; }

        [RT_SortieClimat(RT_Types_SortiesClimat.Wext)]
        public ISortieMoteur<double> Wext { get; set; }

        /// <summary>
        /// Calendar outputs are bound the same way, through RT_SortieCalendrier with the matching
        /// calendar type.
        /// </summary>
        [RT_SortieCalendrier(RT_Types_SortiesCalendrier.Heure_legal)]
        public ISortieMoteur<int> Heure_legal { get; set; }

        [RT_SortieCalendrier(RT_Types_SortiesCalendrier.NumMois)]
        public ISortieMoteur<RT_Mois> NumMois { get; set; }

        [RT_SortieCalendrier(RT_Types_SortiesCalendrier.NumJour)]
        public ISortieMoteur<int> NumJour { get; set; }

        [RT_SortieCalendrier(RT_Types_SortiesCalendrier.NumJour_sem)]
        public ISortieMoteur<RT_Jour> NumJour_sem { get; set; }

        [RT_SortieCalendrier(RT_Types_SortiesCalendrier.Pastemps)]
        public ISortieMoteur<int> Pastemps { get; set; }
        #endregion

        #region Membres de la classe IMoteur_Extension
        /// <summary>
        /// Nothing is prepared here: the constructor sets up the list and the delegate, and
        /// Init_OnNewHour sets the per-hour state.
        /// </summary>
        public void Initialise()
        {
        }

        public void Termine(object sender, System.EventArgs e)
        {
        }

        /// <summary>
        /// Runs at the start of each hour, in two stages. It first clears every heating (_ch) and
        /// DHW (_ecs) quantity, then pulls the current values from the connected ventilation.
        /// </summary>
        public void Init_OnNewHour(object sender, EventArgs e)
        {
			m_Pmax_ch = 0.0;
            m_Q_cons_ch = 0.0;
            m_Q_fou_ch = 0.0;
            m_Qrest_ch = 0.0;
            m_Taux_Charge_ch = 0.0;
            m_Theta_amb_ch = 0.0;
            m_Theta_amont_ch = 0.0;
            m_Waux_Am_ch = 0.0;
            m_Waux_Pro_ch = 0.0;
            // This copy has to come before m_Phi_rejet_ch is zeroed on the next line; in the
            // reverse order the previous-hour value would always be 0.
            m_Phi_rejet_ch_hmoins1 = m_Phi_rejet_ch; // pas utilisé
            m_Phi_rejet_ch = 0.0;

            m_Pmax_ecs = 0.0;
            m_Q_cons_ecs = 0.0;
            m_Q_fou_ecs = 0.0;
            m_Qrest_ecs = 0.0;
            m_Taux_Charge_ecs = 0.0;
            m_Theta_amb_ecs = 0.0;
            m_Theta_amont_ecs = 0.0;
            m_Waux_Am_ecs = 0.0;
            m_Waux_Pro_ecs = 0.0;
            m_Phi_rejet_ecs = 0.0;

            //******************
            m_Aut_Ch = VMC_DF_SF_Extraction.Aut_Ch;
            m_Id_Et = VMC_DF_SF_Extraction.Id_Et;
            m_Index = VMC_DF_SF_Extraction.Index;
            m_Q_Chaud = VMC_DF_SF_Extraction.Q_Chaud;
            m_Qm_Air_Extrait = VMC_DF_SF_Extraction.Qm_Air_Extrait;
            m_T_air_int_moy = VMC_DF_SF_Extraction.T_air_int_moy;
            m_T_Extrait = VMC_DF_SF_Extraction.T_Extrait;
            // Only the first entry of Ventil_Specifique_Repris_Collection is read; indexing [0]
            // fails if the collection is empty.
            m_W_Int = VMC_DF_SF_Extraction.Ventil_Specifique_Repris_Collection[0].W_Int;
            //*****************************************
            // Pour export sur Excel uniquement Meta calcul PAC GAINE
            Pvent_Gaine = -m_Qm_Air_Extrait;
            //*****************************************
            // FROID/Tour Seche
            Pvent_Tour = m_T_air_int_moy;
            Ppompes_Tour = m_W_Int;
        }

        private double m_Pmax_ch;
        private double m_Q_cons_ch;
        private double m_Q_fou_ch;
        private double m_Qrest_ch;
        private double m_Taux_Charge_ch;
        private double m_Theta_amb_ch;
        private double m_Theta_amont_ch;
        private double m_Waux_Am_ch;
        private double m_Waux_Pro_ch;
        private double m_Phi_rejet_ch;
        private double m_Phi_rejet_ch_hmoins1;
        public int nb_cumul = 0;
        public RT_Types_Fonctionnements_Generateur m_Id_Fou_Gen_ch;
        public RT_Types_Fonctionnements_Generateur m_Id_Fou_Gen_ecs;

        private double m_Pmax_ecs;
        private double m_Q_cons_ecs;
        private double m_Q_fou_ecs;
        private double m_Qrest_ecs;
        private double m_Taux_Charge_ecs;
        private double m_Theta_amb_ecs;
        private double m_Theta_amont_ecs;
        private double m_Waux_Am_ecs;
        private double m_Waux_Pro_ecs;
        private double m_Phi_rejet_ecs;
        private double m_Phi_rejet;

        /// <summary>
        /// Both parameters are ignored. The default of 0 lets callers omit the mode, in which case
        /// the enum value with numeric value zero is used.
        /// </summary>
        private double Mon_Calcul_Puissance_Fournie_Maximale(double aRatioCop, RT2012.Extensions.RT_Types_Fonctionnements_Generateur aId_Fou_Gen = 0)
	    {
            // valeur choise arbitrairement afin que la temperature de sortie du generateur amont soit 'grande', ce qui garantit que le probleme soit bien pose pour un generateur aval
            // THEBE-P2016-0003 PAC gaine sur evaporateur, condenseur sur generateur aval
            return 1000000;
	    }

        #endregion

        #region Fonctions membres
        /// <summary>
        /// No auxiliary consumption is computed, and the arguments are not used.
        /// </summary>
        public void Run_Conso_Aux(int aAut_gen_ch, int aAut_gen_fr, int aId_encl_e, List<IMoteur_Generateur> aGenerateur_en_froid)
        {
        }

        /// <summary>
        /// Does nothing, so Theta_Amont_Gnr keeps its fixed value of 0.0 in every time step.
        /// </summary>
        public void Run_Temp_Amont()
        {
        }
        #endregion

    } 
    #endregion
}
