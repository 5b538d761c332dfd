/*
 * Fronts three generator objects held in the data object, one per function (Chauffage, Ecs,
 * Refroidissement), behind the single extension interface the host loads. Each Run method records
 * which function is running in _Data.IdFonction and then delegates to that generator, passing the
 * engine's one calendar holder. The per-function outputs read afterwards therefore come from the
 * generator that ran last. Setters for shared inputs such as Theta_amb are copied to all three
 * generators, and Initialise, Init_OnNewHour and Termine are forwarded to each one. Data must be
 * assigned before any member other than the calendar properties is used, since those members all
 * go through _Data.
 */
using System;
using System.Xml.Serialization;
using RT2012.Extensions;
using RT2012;
using System.ComponentModel.Composition;
using T5_LORMEVEX_PAC_TS.interne;
using T5_LORMEVEX_PAC_TS.interne.element;
using T5_LORMEVEX_PAC_TS.interne.elementbase;

namespace T5_LORMEVEX_PAC_TS
{
    /// <summary>
    /// MEF export under the extension interface; the DataType metadata names the data class, and
    /// the Data setter casts whatever it receives to that class.
    /// </summary>
    [Export(typeof(IMoteur_Generateur_Extension))]
    [ExportMetadata("DataType", "T5_LORMEVEX_PAC_TS.T5_LORMEVEX_PAC_TS_Data")]
    public class T5_LORMEVEX_PAC_TS_Moteur : IMoteur_Generateur_Extension
    {
        public T5_LORMEVEX_PAC_TS_Moteur()
        {
        }

        /// <summary>
        /// Null until Data is set; every member except the calendar properties dereferences it, so
        /// using them earlier throws NullReferenceException.
        /// </summary>
        private T5_LORMEVEX_PAC_TS_Data _Data;

        public IMoteur_Generateur_Thermodynamique Generateur_Thermo_Chauffage { get { return _Data.GenerateurChauffage; } }
        public IMoteur_Generateur_Thermodynamique Generateur_Thermo_ECS { get { return _Data.GenerateurEcs; } }
        public IMoteur_Generateur_Thermodynamique Generateur_Thermo_Refroidissement { get { return _Data.GenerateurRefroidissement; } }

        public double Rat_TempsdeBasculement_Fr { get { return 0.25; } }
        public double Pn_Gen_Ch { get { return _Data.GenerateurChauffage.Pn_Gen_Ch; } }
        public RT_Consommations_Energies Q_Cef_Ch { get { return _Data.GenerateurChauffage.Q_Cef_Ch; } }
        public double dPauxCommune { get; set; }

        /// <summary>
        /// Setting IdFonction before delegating makes Id_En_Gen, Phi_vc, Pmax and the other
        /// per-function getters report the heating generator until another Run call switches it.
        /// </summary>
        public double Run_Ch(double aQreq, double aTheta_aval, double aRat_puiDispo)
        {
            _Data.IdFonction = T5_LORMEVEX_PAC_TS_Data.EnumIdFonction.Chauffage;
            return _Data.GenerateurChauffage.Run_Ch(aQreq, aTheta_aval, aRat_puiDispo, _donneesCalendrier);
        }
        public int Id_Refroidi { get { return _Data.GenerateurRefroidissement.Id_Refroidi; } set { _Data.GenerateurRefroidissement.Id_Refroidi = value; } }
        public double Pn_Gen_Fr { get { return _Data.GenerateurRefroidissement.Pn_Gen_Fr; } }
        public RT_Consommations_Energies Q_Cef_Fr { get { return _Data.GenerateurRefroidissement.Q_Cef_Fr; } }

        /// <summary>
        /// Same pattern as Run_Ch, selecting the cooling generator for the per-function getters.
        /// </summary>
        public double Run_Fr(double aQreq, double aTheta_aval, double aRat_puiDispo)
        {
            _Data.IdFonction = T5_LORMEVEX_PAC_TS_Data.EnumIdFonction.Refroidissement;
            return _Data.GenerateurRefroidissement.Run_Fr(aQreq, aTheta_aval, aRat_puiDispo, _donneesCalendrier);
        }

        /// <summary>
        /// The calendar properties are stored in _donneesCalendrier; each Run call hands that same
        /// instance to its generator, so values assigned here are what the generators read.
        /// </summary>
        [RT_SortieCalendrier(RT_Types_SortiesCalendrier.Heure_Legal)]
        public ISortieMoteur<int> Heure_Legal { get { return _donneesCalendrier.Heure_Legal; } set { _donneesCalendrier.Heure_Legal = value; } }

        [RT_SortieCalendrier(RT_Types_SortiesCalendrier.T_Simul)]
        public ISortieMoteur<int> T_Simul { get { return _donneesCalendrier.T_Simul; } set { _donneesCalendrier.T_Simul = value; } }

        [RT_SortieCalendrier(RT_Types_SortiesCalendrier.Mois)]
        public ISortieMoteur<RT_Mois> IMOIS { get { return _donneesCalendrier.IMOIS; } set { _donneesCalendrier.IMOIS = value; } }

        [RT_SortieCalendrier(RT_Types_SortiesCalendrier.Jour_Semaine)]
        public ISortieMoteur<RT_Jour> Jsem { get { return _donneesCalendrier.Jsem; } set { _donneesCalendrier.Jsem = value; } }

        [RT_SortieCalendrier(RT_Types_SortiesCalendrier.Jour_Mois)]
        public ISortieMoteur<int> Jmois { get { return _donneesCalendrier.Jmois; } set { _donneesCalendrier.Jmois = value; } }

        public int IdEcs_Seul { get { return _Data.GenerateurEcs.IdEcs_Seul; } set { _Data.GenerateurEcs.IdEcs_Seul = value; } }
        public double Pn_Gen_Ecs { get { return _Data.GenerateurEcs.Pn_Gen_Ecs; } }
        public RT_Consommations_Energies Q_Cef_Ecs { get { return _Data.GenerateurEcs.Q_Cef_Ecs; } }
        public double R_fonctecs { get { return _Data.GenerateurEcs.R_fonctecs; } }
        /// <summary>
        /// Same pattern as Run_Ch, for the Ecs generator.
        /// </summary>
        public double Run_Ecs(double aQreq, double aTheta_aval, double aRat_puiDispo)
        {
            _Data.IdFonction = T5_LORMEVEX_PAC_TS_Data.EnumIdFonction.Ecs;
            return _Data.GenerateurEcs.Run_Ecs(aQreq, aTheta_aval, aRat_puiDispo, _donneesCalendrier);
        }

        /// <summary>
        /// The setter casts to T5_LORMEVEX_PAC_TS_Data, so any other ICOMETH_Data_Generateur
        /// implementation throws InvalidCastException.
        /// </summary>
        public ICOMETH_Data_Generateur Data { get { return _Data; } set { _Data = (T5_LORMEVEX_PAC_TS_Data)value; } }
        /// <summary>
        /// These getters look up the entry for the current IdFonction in
        /// ListeGenerateurParFonction; before any Run call they use whatever IdFonction the data
        /// object starts with.
        /// </summary>
        public RT_Types_Energies Id_En_Gen { get { return _Data.ListeGenerateurParFonction[_Data.IdFonction].Id_En_Gen; } }
        public double Phi_vc { get { return _Data.ListeGenerateurParFonction[_Data.IdFonction].Phi_vc; } }
        public double Pmax { get { return _Data.ListeGenerateurParFonction[_Data.IdFonction].Pmax; } }
        public double Q_cons { get { return _Data.ListeGenerateurParFonction[_Data.IdFonction].Q_cons; } }
        public double Q_fou { get { return _Data.ListeGenerateurParFonction[_Data.IdFonction].Q_fou; } }
        /// <summary>
        /// Written to all three generators but read back from the Ecs one; the copies stay equal
        /// only while they are set through this property.
        /// </summary>
        public double Theta_amb
        {
            get { return _Data.GenerateurEcs.Theta_amb; }
            set
            {
                _Data.GenerateurEcs.Theta_amb = value;
                _Data.GenerateurRefroidissement.Theta_amb = value;
                _Data.GenerateurChauffage.Theta_amb = value;
            }
        }
        public double Waux_Pro { get { return _Data.ListeGenerateurParFonction[_Data.IdFonction].Waux_Pro; } }
        public double Phi_Rejet { get { return _Data.ListeGenerateurParFonction[_Data.IdFonction].Phi_Rejet; } }
        /// <summary>
        /// Broadcast like Theta_amb, so one upstream source is shared by the three generators.
        /// </summary>
        public IMoteur_Source_Amont Source_Amont
        {
            get { return _Data.GenerateurEcs.Source_Amont; }
            set
            {
                _Data.GenerateurEcs.Source_Amont = value;
                _Data.GenerateurRefroidissement.Source_Amont = value;
                _Data.GenerateurChauffage.Source_Amont = value;
            }
        }

        /// <summary>
        /// Same broadcast as Theta_amb; the getter again reads the Ecs generator.
        /// </summary>
        public double Theta_amont
        {
            get { return _Data.GenerateurEcs.Theta_amont; }
            set
            {
                _Data.GenerateurEcs.Theta_amont = value;
                _Data.GenerateurChauffage.Theta_amont = value;
                _Data.GenerateurRefroidissement.Theta_amont = value;
            }
        }
        public double Waux_Am
        {
            get { return _Data.GenerateurEcs.Waux_Am; }
            set
            {
                _Data.GenerateurEcs.Waux_Am = value;
                _Data.GenerateurChauffage.Waux_Am = value;
                _Data.GenerateurRefroidissement.Waux_Am = value;
            }
        }

        public RT_Types_Fonctionnements_Generateur Id_Fou_Gen { get { return RT_Types_Fonctionnements_Generateur.EnumFonctionnement_6; } }
        public double Qprelec { get { return _Data.ListeGenerateurParFonction[_Data.IdFonction].Qprelec; } }
        public double Qrest { get { return _Data.ListeGenerateurParFonction[_Data.IdFonction].Qrest; } }
        public double Taux_Charge { get { return _Data.ListeGenerateurParFonction[_Data.IdFonction].Taux_Charge; } }

        /// <summary>
        /// Created with the engine, so the calendar properties work before Data is assigned.
        /// </summary>
        private DonneesCalendrier _donneesCalendrier = new DonneesCalendrier();

        /// <summary>
        /// Forwards the hourly event to Ecs, then heating, then cooling.
        /// </summary>
        public void Init_OnNewHour(object sender, EventArgs e)
        {
            _Data.GenerateurEcs.Init_OnNewHour(sender, e);
            _Data.GenerateurChauffage.Init_OnNewHour(sender, e);
            _Data.GenerateurRefroidissement.Init_OnNewHour(sender, e);
        }

        /// <summary>
        /// Each generator initialises first; only then is the heating generator's Paux_Commune_Ch
        /// read and copied into Paux_Commune of all three, so the copied value reflects the state
        /// left by heating's Initialise.
        /// </summary>
        public void Initialise()
        {
            _Data.GenerateurEcs.Initialise();
            _Data.GenerateurChauffage.Initialise();
            _Data.GenerateurRefroidissement.Initialise();

            _Data.GenerateurEcs.Paux_Commune = _Data.GenerateurChauffage.Paux_Commune_Ch;
            _Data.GenerateurChauffage.Paux_Commune = _Data.GenerateurChauffage.Paux_Commune_Ch;
            _Data.GenerateurRefroidissement.Paux_Commune = _Data.GenerateurChauffage.Paux_Commune_Ch;
        }

        /// <summary>
        /// Forwards the end of the run to the three generators in the same order as the hourly
        /// event.
        /// </summary>
        public void Termine(object sender, EventArgs e)
        {
            _Data.GenerateurEcs.Termine(sender, e);
            _Data.GenerateurChauffage.Termine(sender, e);
            _Data.GenerateurRefroidissement.Termine(sender, e);
        }
    }
}
