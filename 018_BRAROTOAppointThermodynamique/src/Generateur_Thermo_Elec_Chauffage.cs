/*
 * Models an electric heat pump that provides space heating. Initialise turns the module data into
 * working parameters, and Run_Ch then computes absorbed and delivered power on each call.
 * Initialise must run first: it builds the performance and absorbed-power matrices for the chosen
 * heat-pump technology, sets auxiliary power from the heating rate, and binds the partial-load
 * routine for either continuous or on/off compressor operation. Run_Ch then chains full-load
 * interpolation, delivered power and the partial-load correction. The steps pass their results
 * through shared fields such as m_Pabs_pc, m_Pfou_pc, m_LR and m_Pabs_LR, so the order of the
 * calls matters.
 */
#region Fichiers généré par l'assistant du module RT2012.

using System;
using System.ComponentModel.Composition;
using System.Linq;
using System.Xml.Serialization;
using RT2012.Extensions;
using GARTARA_Data_Lib;
using GARTARA_Data_Lib.Conversion_Unites;
using GARTARA_Data_Lib.Outils_Chargement_Fichier;
using GARTARA_Data_Lib.SAF_Data_Service;

#endregion

namespace BRAROTO_Appoint_Thermodynamique
{
    #region Implémentation des contrats

    /// <summary>
    /// Contrat pour l'extension Mono-Poste <see cref="BRAROTO_Appoint_Thermodynamique_DS_Data"/>.
    /// </summary>
    internal class Generateur_Thermo_Elec_Chauffage
        : Generateur_Thermo_Elec_MonoPoste, IMoteur_Service_Chauffage
    {
        #region Accesseurs

        /// <summary>
        /// Obtient une référence correctement typée sur les données négociées avec le module pour la connexion.
        /// </summary>
        // ReSharper disable once RedundantNameQualifier
        protected new BRAROTO_Appoint_Thermodynamique_DS_Data pData { get { return Data as BRAROTO_Appoint_Thermodynamique_DS_Data; }}

        #region Calcul des risques sanitaires

        /// <summary>Puissance électrique absorbée par le cycle de fonctionnement du compresseur dans le cas d'un fonctionnement du compresseur à la charge partielle en mode continu.
        /// Uniquement valable pour Fonctionnement_Compresseur = Fonctionnement_mode_continu_compresseur.</summary>
        protected double m_Pcomp_LRcontmin = 0.0;

        /// <summary>Rapport de cycle </summary>
        protected double m_LR_cycl = 0.0;

        /// <summary>CCP du cycle</summary>
        protected double m_CCP_LRcontmin_net = 0.0;

        /// <summary>COP du cycle à charge partielle LR </summary>
        protected double m_COP_LR_net = 0.0;

        /// <summary>COP du cycle à charge partielle pleine charge Qgthnth </summary>
        protected double m_COP_pc_net = 0.0;


        #endregion Calcul des risques sanitaires


        #endregion

        #region Constructeur

        // ReSharper disable ArrangeThisQualifier

        /// <summary>
        /// Initialise une nouvelle instance de la classe <see cref="Generateur_Thermo_Elec_Chauffage"/>.
        /// </summary>
        public Generateur_Thermo_Elec_Chauffage()
        {
            // Q_Cef_Ch has only a private setter and is assigned nowhere else in this class.
            // Run_Ch clears and refills it on every call, so it must exist before the first run.
            this.Q_Cef_Ch = new RT_Consommations_Energies();
        }

        /// <summary>
        /// Destructeur.
        /// </summary>
        ~Generateur_Thermo_Elec_Chauffage()
        {
            // Drops the reference to the consumption container when the instance is finalised.
            this.Q_Cef_Ch = null;
        }

        // ReSharper restore ArrangeThisQualifier

        #endregion

        // Les descriptions sont fournies avec les interfaces

        /// <summary>Taux de chauffage par défaut pour le cas d'une production électrique mono poste : eau chaude chauffage et eau chaude sanitaire </summary>
        internal static readonly double Taux_ChEcs_Default = 0.02;

        /// <summary>Correction sur le calcul du Cout du courant actif faisant intervenir la valeur du taux chauffage.</summary>
        internal static readonly double Taux_Correction = 1.1;

        // ReSharper restore InconsistentNaming

        #region Variables membres privées

        /// <summary>Calcul des performances à charge partielle non nulle selon le mode de fonctionnement du compresseur.</summary>
        private Generateur_Thermo_Elec_Chauffage.D_Calcul_Performance_Charge_Non_Nulle_Partielle Calcul_Performance_Charge_Non_Nulle_Partielle;

        /// <summary>Valeur conventionnelle de Deq.</summary>
        private const double Deq_conventionnel = 0.50;

        // ReSharper restore InconsistentNaming

        /// <summary>Pour le calcul du risque sanitaire, capacité calorifique spécifique de l'air.</summary>
        private const double Cpa = 1006.0;

        /// <summary>Pour le cas du mode continu du compresseur, rapport de cycle minimal du compresseur en chaud.</summary>
        private const double LRContMin_Elec_Default = 0.40;

        /// <summary>Pour le cas du mode continu du compresseur, rapport CCP minimal du compresseur en chaud.</summary>
        private const double CCP_LRContMin_Elec_Default = 1.0;

        /// <summary>Pour le cas du mode continu du compresseur, correction sur les rapports de cycle minimal du compresseur en chaud.</summary>
        private const double LRContMin_Correction = 0.05;

        /// <summary>Pour le cas du mode continu du compresseur, correction sur les rapports CCP minimal du compresseur en chaud.</summary>
        private const double CcpLRContMin_Correction = 0.9;

        /// <summary>
        /// Ceiling on the usable COP for air-to-water units. It is passed to the matrix builder
        /// when that technology is selected.
        /// </summary>
        private const double COP_util_max_air_eau_Ch = 3.5;

        /// <summary>
        /// Ceiling on the usable COP for groundwater-to-water units, passed to the matrix builder
        /// in the same way.
        /// </summary>
        private const double COP_util_max_eau_de_nappe_eau_Ch = 4.7;

        /// <summary>
        /// Ceiling on the usable COP for glycol-water-to-water units, passed to the matrix builder
        /// in the same way.
        /// </summary>
        private const double COP_util_max_eau_glycolee_eau_Ch = 3.7;

        #region Données de fonctionnement du compresseur
        /// <summary>
        /// Plain wrappers over the fields below. Convert_Donnees_Generateur writes them once per
        /// Initialise, and the partial-load routines only read them afterwards.
        /// </summary>
        private E_Fonctionnement_Compresseur Fonctionnement_Compresseur
        {
            get { return this.m_Fonctionnement_Compresseur;}
            set { this.m_Fonctionnement_Compresseur = value;}
        }

        private double LRcontmin
        {
            get { return this.m_LRcontmin;}
            set { this.m_LRcontmin = value;}
        }

        private double CCP_LRcontmin
        {
            get { return this.m_CCP_LRcontmin;}
            set { this.m_CCP_LRcontmin = value;}
        }

        private double Deq
        {
            get { return this.m_Deq;}
            set { this.m_Deq = value;}
        }

        private double Dfou0
        {
            get { return this.m_Dfou0;}
            set { this.m_Dfou0 = value;}
        }

        /// <summary>
        /// Holds the compressor mode chosen from the input data. Initialise reads it to pick the
        /// partial-load routine.
        /// </summary>
        private E_Fonctionnement_Compresseur m_Fonctionnement_Compresseur;

        /// <summary>
        /// Holds the minimum continuous load ratio. It is 1.0 whenever the compressor is not in
        /// continuous mode.
        /// </summary>
        private double m_LRcontmin;

        /// <summary>
        /// Holds the efficiency ratio at the minimum continuous load. It is 1.0 whenever the
        /// compressor is not in continuous mode.
        /// </summary>
        private double m_CCP_LRcontmin;

        /// <summary>
        /// Always the conventional value 0.50 once the data has been converted.
        /// </summary>
        private double m_Deq;

        /// <summary>
        /// Set from the heating emitter type: 32, 19, 6 or 2. It is the divisor in the cycling-loss
        /// term m_Pcompma.
        /// </summary>
        private double m_Dfou0;
        #endregion

        #endregion

        #region Private Functions

        private void Convert_Donnees_Generateur()
        {
            // Copies the identity of the generator from the negotiated data.
            this.m_Id = pData.Index;
            this.m_Name = pData.Name;

            //----- Valeur conventionnelle de Deq ---------
            this.Deq = Deq_conventionnel;

            //------- Dfou0 selon le type d'émetteur en chauffage ---------
            if (pData.Typo_Emetteur_Ch == E_Emetteur.Plancher_et_plafond_chauffant_ou_rafraichissant_integres_au_bati_inertie_forte)
                this.Dfou0 = 32.0;
            else if (pData.Typo_Emetteur_Ch == E_Emetteur.Radiateurs_et_plafonds_chauffants_ou_rafraichissant_d_inertie_moyenne)
                this.Dfou0 = 19.0;
            else if (pData.Typo_Emetteur_Ch == E_Emetteur.VCV_plafonds_chauffants_ou_rafraichissant_d_inertie_faible)
                this.Dfou0 = 6.0;
            else if (pData.Typo_Emetteur_Ch == E_Emetteur.systemes_a_air)
                this.Dfou0 = 2.0;
            else
                throw new System.Exception("La valeur du type d'emetteur en chauffage n'est pas correctement saisie");

            //------- Statut du fonctionnement du compresseur ---------
            if (pData.Statut_Fonct_Part == E_Valeur_Declaree_Defaut.Valeur_Par_Defaut)
                this.Fonctionnement_Compresseur = E_Fonctionnement_Compresseur.Fonctionnement_cycle_marche_arret_compresseur;
            else
                this.Fonctionnement_Compresseur = pData.Fonctionnement_Compresseur;

            // Only continuous mode reads the declared minimum-load values. Justified values are
            // penalised: for example, LRcontmin 0.30 becomes 0.35 and CCP 1.2 becomes 1.08.
            // Certified values are used as given.
            if (this.Fonctionnement_Compresseur == E_Fonctionnement_Compresseur.Fonctionnement_mode_continu_compresseur)
            {
                if (pData.Statut_Fonctionnement_Continu == E_Valeur_Certifie_Justifiee_Defaut.Valeur_Par_Defaut)
                {
                    this.LRcontmin = LRContMin_Elec_Default;
                    this.CCP_LRcontmin = CCP_LRContMin_Elec_Default;
                }
                else if (pData.Statut_Fonctionnement_Continu == E_Valeur_Certifie_Justifiee_Defaut.Valeur_Justifiee)
                {
                    this.LRcontmin = pData.LRcontmin + LRContMin_Correction;
                    this.CCP_LRcontmin = pData.CCP_LRcontmin * CcpLRContMin_Correction;
                }
                else if (pData.Statut_Fonctionnement_Continu == E_Valeur_Certifie_Justifiee_Defaut.Valeur_Certifiee)
                {
                    this.LRcontmin = pData.LRcontmin;
                    this.CCP_LRcontmin = pData.CCP_LRcontmin;
                }
                else
                    throw new System.Exception("La valeur prise par Statut_Fonctionnement_Continu est inconnue. Choisir entre 0, 1 ou 2");
            }
            else
            {
                // With both values at 1.0, the shared formulas reduce to plain on/off cycling:
                // m_LR_cycl equals m_LR and m_CCP_LRcontmin_net equals 1.
                this.LRcontmin = 1.0;
                this.CCP_LRcontmin = 1.0;
            }

            //------- Statut du taux de chauffe Tch=Tchauffe_fecs_co02ef/Tch_e,dep (taux chauffage) ---------
            if (pData.Statut_Taux == E_Valeur_Certifie_Justifiee_Defaut.Valeur_Par_Defaut)
            {
                // A justified rate is raised by 10%, so a declared 0.03 becomes 0.033. The
                // resulting Taux later sets m_Paux = Taux * Pabs_Nom.
                this.Taux = Taux_ChEcs_Default;
            }
            else if (pData.Statut_Taux == E_Valeur_Certifie_Justifiee_Defaut.Valeur_Justifiee)
                this.Taux = pData.Taux * Taux_Correction;
            else if (pData.Statut_Taux == E_Valeur_Certifie_Justifiee_Defaut.Valeur_Certifiee)
                this.Taux = pData.Taux;
            else
                throw new System.Exception("La valeur prise par Statut_Taux est inconnue. Choisir entre 0, 1 ou 2");

            #region Convert_Donnees_Thermo_Service_Chauffage

            // These thresholds and the limit mode decide in Run_Ch whether the unit runs at all.
            this.Theta_Max_Av = pData.Theta_Max_Av_Ch;
            this.Theta_Min_Am = pData.Theta_Min_Am_Ch;
            this.Lim_Theta = pData.Lim_Theta_Ch;

            //--- CONSTRUCTION DE LA MATRICE COP POUR LA POMPE A CHALEUR ---

            ////-------Statut de donnees Matrice COP certifiees disponibles (Certifie ou a defaut) ou Consommations operationnelles certifiees du module multiposte disponibles

            if (pData.Sys_Thermo == E_Systeme_Thermodynamique_Double_Service.Pac_air_exterieur_eau)
            {

                // Fills the temperature axes and both matrices through out parameters. They must
                // be set here, because the interpolation and the axis counts below read them.
                Outils_Prepro_Generateur.InstancePartagee.Create_Matrices_Pac_air_exterieur_eau_Ch(pData.Name,
                                                    (int)pData.Statut_Donnee_Ch,
                                                    (int)pData.Statut_Val_Pivot_Ch,
                                                    pData.Val_Pabs_Ch,
                                                    pData.Val_Cop_Ch,
                                                    COP_util_max_air_eau_Ch,
                                                    pData.Pabs_Ch,
                                                    pData.Performance_Ch,
                                                    pData.COR_Ch,
                                                    out m_Val_Theta_Amont,
                                                    out m_Val_Theta_Aval,
                                                    out m_Matrice_Performances,
                                                    out m_Matrice_Puissance_Absorbee_Pleine_Charge,
                                                    (int)pData.Theta_Aval_Air_Eau_Ch,
                                                    (int)pData.Theta_Amont_Air_Eau_Ch);

                //----- CONSTRUCTION des  MATRICES PUISSANCE ABSORBEE---------
                //--- CONSTRUCTION DES PUISSANCE NOM ET PABS NOM ---
                Pabs_Nom = m_Matrice_Puissance_Absorbee_Pleine_Charge[1, 3];
                // For air-to-water units, the nominal point is matrix cell [1,3]. Nominal output
                // is absorbed power times COP, so Pabs 3 and COP 3 give Pn_Gen_Ch 9.
                Pn_Gen_Ch = m_Matrice_Puissance_Absorbee_Pleine_Charge[1, 3] * m_Matrice_Performances[1, 3];
            }
            else if (pData.Sys_Thermo == E_Systeme_Thermodynamique_Double_Service.Pac_eau_de_nappe_eau)
            {
                // Same construction for groundwater-to-water units, with that technology's COP
                // ceiling and temperature selections.
                Outils_Prepro_Generateur.InstancePartagee.Create_Matrices_Pac_eau_de_nappe_eau_Ch(pData.Name,
                                                    (int)pData.Statut_Donnee_Ch,
                                                    (int)pData.Statut_Val_Pivot_Ch,
                                                    pData.Val_Pabs_Ch,
                                                    pData.Val_Cop_Ch,
                                                    COP_util_max_eau_de_nappe_eau_Ch,
                                                    pData.Pabs_Ch,
                                                    pData.Performance_Ch,
                                                    pData.COR_Ch,
                                                    out m_Val_Theta_Amont,
                                                    out m_Val_Theta_Aval,
                                                    out m_Matrice_Performances,
                                                    out m_Matrice_Puissance_Absorbee_Pleine_Charge,
                                                    (int)pData.Theta_Aval_Eau_De_Nappe_Eau_Ch,
                                                    (int)pData.Theta_Amont_Eau_De_Nappe_Eau_Ch);
                //--- CONSTRUCTION DES PUISSANCE NOM ET PABS NOM ---
                Pabs_Nom = m_Matrice_Puissance_Absorbee_Pleine_Charge[1, 1];
                // For groundwater units, the nominal point is cell [1,1] rather than [1,3].
                Pn_Gen_Ch = m_Matrice_Puissance_Absorbee_Pleine_Charge[1, 1] * m_Matrice_Performances[1, 1];
            }
            else if (pData.Sys_Thermo == E_Systeme_Thermodynamique_Double_Service.Pac_eau_glycolee_eau)
            {
                // Same construction for glycol-water-to-water units.
                Outils_Prepro_Generateur.InstancePartagee.Create_Matrices_Pac_eau_glycolee_eau_Ch(pData.Name,
                                                    (int)pData.Statut_Donnee_Ch,
                                                    (int)pData.Statut_Val_Pivot_Ch,
                                                    pData.Val_Pabs_Ch,
                                                    pData.Val_Cop_Ch,
                                                    COP_util_max_eau_glycolee_eau_Ch,
                                                    pData.Pabs_Ch,
                                                    pData.Performance_Ch,
                                                    pData.COR_Ch,
                                                    out m_Val_Theta_Amont,
                                                    out m_Val_Theta_Aval,
                                                    out m_Matrice_Performances,
                                                    out m_Matrice_Puissance_Absorbee_Pleine_Charge,
                                                    (int)pData.Theta_Aval_Eau_Glycolee_Eau_Ch,
                                                    (int)pData.Theta_Amont_Eau_Glycolee_Eau_Ch);

                //--- CONSTRUCTION DES PUISSANCE NOM ET PABS NOM ---
                Pabs_Nom = m_Matrice_Puissance_Absorbee_Pleine_Charge[1, 1];
                // Glycol-water units also take their nominal point from cell [1,1].
                Pn_Gen_Ch = m_Matrice_Puissance_Absorbee_Pleine_Charge[1, 1] * m_Matrice_Performances[1, 1];
            }
            else if (pData.Sys_Thermo == E_Systeme_Thermodynamique_Double_Service.Pac_sol_eau)
            {
                // The ground-to-water builder is called statically and returns both nominal values
                // through out parameters, instead of having them read from a fixed matrix cell.
                double dPabs_Nom_cour = 0;
                double dPab_Nom = 0;
                int[] tg_choix_Matrice_PACsol_eau = { 1, 2 };
                double dT_Ref_PACSOL_EAU_nom_loc = 3.8;
                  
                // The selection array and the reference value above are passed to the builder
                // exactly as they are.
                Outils_Prepro_Generateur.Create_Matrices_sol_eau_Ch(pData.Name,
                                              (int)pData.Statut_Donnee_Ch,
                                              (int)pData.Statut_Val_Pivot_Ch,
                                              tg_choix_Matrice_PACsol_eau,
                                                pData.Pabs_Ch,
                                                out dPab_Nom,
                                               (int)pData.Theta_Aval_Sol_Eau_Ch,
                                               (int)pData.Theta_Amont_Sol_Eau_Ch,

                                                pData.Performance_Ch,
                                               out m_Matrice_Performances,
                                               out m_Val_Theta_Amont,
                                               out m_Val_Theta_Aval,
                                                pData.COR_Ch,
                                               out m_Matrice_Puissance_Absorbee_Pleine_Charge,

                                               pData.Val_Pabs_Ch,
                                               pData.Val_Cop_Ch,
                                               dT_Ref_PACSOL_EAU_nom_loc,

                                               out dPabs_Nom_cour);
                //--- CONSTRUCTION DES PUISSANCE NOM ET PABS NOM ---
                Pn_Gen_Ch = dPabs_Nom_cour;
                // Nominal output and nominal absorbed power come straight from the builder's
                // outputs for this technology.
                Pabs_Nom = dPab_Nom;
            }
            else
                throw new System.Exception("Titre V Appoint Thermodynamique double service: seules les technologies air extérieur - eau, eau de nappe - eau, eau glycolée - eau et sol - eau sont disponibles. Modifier le paramètre Sys_Thermo.");

            //Calcul de la puissance auxiliaire
            this.m_Paux = this.Taux * this.Pabs_Nom;

            // The axis lengths are taken from the arrays that the matrix builder returned, so they
            // always match the matrices just built.
            this.m_Nb_Theta_Amont = this.m_Val_Theta_Amont.Length;
            // The count of downstream temperatures is taken the same way, from the returned axis
            // array.
            this.m_Nb_Theta_Aval = this.m_Val_Theta_Aval.Length;

            // Pmax starts at nominal output. Calcul_Final_Donnees_Sortie replaces it with the
            // current full-load output after each run.
            this.Pmax = this.Pn_Gen_Ch;

            #endregion
        }
        #endregion

        #region IMoteur_Thermo_Service_Ch Membres

        /// <summary>
        /// <see cref="RT2012.Extensions.Module_Base.Initialise"/>.
        /// </summary>
        public void Initialise()
        {
            // Conversion must finish first, because the choice below depends on the compressor
            // mode it sets. Run_Ch reaches the delegate only after Initialise has assigned it.
            this.Convert_Donnees_Generateur();
            // The routine is bound once per Initialise. Any compressor mode other than the two
            // handled here stops initialisation with an exception.
            if(Fonctionnement_Compresseur == E_Fonctionnement_Compresseur.Fonctionnement_mode_continu_compresseur)
                Calcul_Performance_Charge_Non_Nulle_Partielle = Calcul_Performance_Charge_Non_Nulle_Partielle_Mode_Continu;
            else if(Fonctionnement_Compresseur == E_Fonctionnement_Compresseur.Fonctionnement_cycle_marche_arret_compresseur)
                Calcul_Performance_Charge_Non_Nulle_Partielle = Calcul_Performance_Charge_Non_Nulle_Partielle_En_Fonctionnement_Cycle_Marche_Arret;
            else
                throw new NotSupportedException("Ce type de fonctionnement du compresseur n'est pas supporté.");
        }

        /// <summary>
        /// <see cref="Generateur_Thermo_Elec_MonoPoste.Calcul_Differencie"/>.
        /// </summary>
        protected override void Calcul_Differencie(double aQreq, double aTheta_aval, double aRat_puiDispo)
        {
            // Each later step reads the result of the one before it. Absorbed power must be known
            // before partial load can subtract auxiliaries from it, and full-load output must be
            // known before the load ratio can be formed.
            this.Calcul_Performance_Pleine_Charge(aTheta_aval);            
            this.Calcul_Puissance_Absorbee_Pleine_Charge(aRat_puiDispo);
            this.Calcul_Puissance_Fournie_Pleine_Charge();
            this.Calcul_Performance_Charge_Partielle(aRat_puiDispo);
        }

        /// <summary>
        /// <see cref="Generateur_Thermo_Elec_MonoPoste"/>.
        /// </summary>
        private void Calcul_Puissance_Absorbee_Pleine_Charge(double aRat_puiDispo) //pour le générateur L4
        {
            // Complements of the interpolation weights. With CTheta_Av 0.25 and CTheta_Am 0.5, the
            // four corner weights are 0.375, 0.375, 0.125 and 0.125, which sum to 1.
            var dCTheta_Av_1 = 1.0 - this.m_CTheta_Av;
            var dCTheta_Am_1 = 1.0 - this.m_CTheta_Am;

            // Bilinear interpolation over the four surrounding matrix cells; the indices are
            // 1-based, hence the -1. Corners 2, 3, 4 and 5 with the weights above give 3.0.
            double Vpabs_courante_calc =
                    dCTheta_Av_1 * dCTheta_Am_1 * Matrice_Puissance_Absorbee_Pleine_Charge[this.m_I_Theta_Av_1 - 1, this.m_I_Theta_Am_1 - 1]
                  + dCTheta_Av_1 * this.m_CTheta_Am * Matrice_Puissance_Absorbee_Pleine_Charge[this.m_I_Theta_Av_1 - 1, this.m_I_Theta_Am_2 - 1]
                  + this.m_CTheta_Av * dCTheta_Am_1 * Matrice_Puissance_Absorbee_Pleine_Charge[this.m_I_Theta_Av_2 - 1, this.m_I_Theta_Am_1 - 1]
                  + this.m_CTheta_Av * this.m_CTheta_Am * Matrice_Puissance_Absorbee_Pleine_Charge[this.m_I_Theta_Av_2 - 1, this.m_I_Theta_Am_2 - 1];
            // Scaled by available capacity, so a ratio of 0.8 turns 3.0 into 2.4.
            this.m_Pabs_pc = Vpabs_courante_calc * aRat_puiDispo;
        }

        /// <summary>
        /// Pour le générateur L4, le calcul des performances à charge partielle dépennd du mode de fonctionnement du système.
        /// </summary>
        private void Calcul_Performance_Charge_Partielle(double aRat_puiDispo)
        {
            // The non-zero path divides by m_Pfou_pc. This guard sends both zero output and zero
            // demand to the auxiliary-only case.
            if (m_Pfou_pc != 0 && Qreqact != 0)
                this.Calcul_Performance_Charge_Non_Nulle_Partielle(aRat_puiDispo);
            else
                this.Calcul_Performance_Charge_Nulle(aRat_puiDispo);
        }

        private void Calcul_Performance_Charge_Nulle(double aRat_puiDispo) //pour le générateur L4
        {
            // With no useful output, only auxiliaries draw power, scaled by available capacity.
            // For example, m_Paux 0.06 and a ratio of 1 give 0.06.
            this.m_Pabs_LR = this.m_Paux * aRat_puiDispo;
        }

        private void Init_Calcul_Performance_Charge_Non_Nulle_Partielle(double aRat_puiDispo)
        {
            // Compressor power is full-load absorbed power minus auxiliaries. For example, 3 -
            // 0.06 * 1 = 2.94.
            this.m_Pcomp_pc = this.m_Pabs_pc - this.m_Paux * aRat_puiDispo;
            // Output is capped at full-load capacity. A full-load output of 9 with demand 4.5
            // gives Pfou_LR 4.5 and LR 0.5, while demand 12 would give LR 1.
            this.m_Pfou_LR = Math.Min(Qreqact, this.m_Pfou_pc);
            this.m_LR = this.m_Pfou_LR / this.m_Pfou_pc; //Pfou_pc calculé dans méthode calcul_puissance_fournie_pleine_charge
        }

        /// <summary>
        /// Continuous mode. Above LRcontmin the compressor modulates and COP is interpolated. Below
        /// it, the compressor cycles from the minimum point and pays a cycling penalty.
        /// </summary>
        private void Calcul_Performance_Charge_Non_Nulle_Partielle_Mode_Continu(double aRat_puiDispo)
        {
            this.Init_Calcul_Performance_Charge_Non_Nulle_Partielle(aRat_puiDispo);

            // Using 2.94 absorbed, 3 full-load, 0.06 auxiliary and 9 output, with LRcontmin 0.4
            // and CCP 1.0, gives COP_pc_net about 3.061 and CCP_LRcontmin_net = 1.176 / 1.14,
            // about 1.032.
            this.m_LR_cycl = this.m_LR / this.LRcontmin;
            this.m_COP_pc_net = this.m_Pfou_pc / this.m_Pcomp_pc;
            this.m_CCP_LRcontmin_net = this.LRcontmin * this.m_Pcomp_pc * this.CCP_LRcontmin / (this.LRcontmin * this.m_Pabs_pc - this.CCP_LRcontmin * this.m_Paux * aRat_puiDispo);

            //cas fonctionnement au-dessus du LRcontmin: COP_LR obtenu par interpolation entre COP_pc_net et CCP_LRcontmin_net x COP_pc_net
            if (this.m_LR >= this.LRcontmin)
            {
                // COP moves linearly from COP_pc_net at LR 1 to COP_pc_net * CCP_LRcontmin_net at
                // LRcontmin. At LR 0.5 this gives about 3.142, so Pcomp_LR is about 4.5 / 3.142 =
                // 1.432. The else branch covers LRcontmin of 1 or more, which would make the
                // interpolation divide by zero or less.
                if (this.LRcontmin < 1)
                    this.m_COP_LR_net = this.m_COP_pc_net * (1 + (this.m_CCP_LRcontmin_net - 1) * (1 - this.m_LR) / (1 - this.LRcontmin));
                else
                    this.m_COP_LR_net = this.m_COP_pc_net * this.m_CCP_LRcontmin_net;

                this.m_Pcomp_LR = this.m_Pfou_LR / this.m_COP_LR_net;
                this.m_Pcompma = 0.0;
            }
            else
            {
                // At LR equal to LRcontmin this equals the upper branch's result and Pcompma is 0,
                // so the two branches meet. For example, 9 * 0.4 / (3.061 * 1.032) gives about
                // 1.140.
                this.m_Pcomp_LRcontmin = this.m_Pfou_pc * this.LRcontmin / (this.m_COP_pc_net * this.m_CCP_LRcontmin_net);
                // This reduces to Pcomp_LRcontmin * LR / LRcontmin, a linear scaling. LR 0.2 gives
                // about 0.570.
                this.m_Pcomp_LR = this.m_Pcomp_LRcontmin * (1 - (this.LRcontmin - this.m_LR) / this.LRcontmin);

                // The cycling penalty peaks at m_LR_cycl 0.5. Using 1.140, Deq 0.5 and Dfou0 19,
                // it is 1.140 * 0.5 * 0.25 / 19, about 0.0075.
                this.m_Pcompma = this.m_Pcomp_LRcontmin * this.Deq * this.m_LR_cycl * (1 - this.m_LR_cycl) / this.Dfou0;
            }

            // Total absorbed power is compressor power plus auxiliaries plus the cycling penalty.
            // For example, 0.570 + 0.06 + 0.0075 gives about 0.6375.
            this.m_Pabs_LR = this.m_Pcomp_LR + this.m_Paux * aRat_puiDispo + this.m_Pcompma;
        }

        /// <summary>
        /// On/off mode. Because conversion set LRcontmin and CCP_LRcontmin to 1, CCP_LRcontmin_net
        /// becomes exactly 1 and Pcomp_LRcontmin equals m_Pcomp_pc.
        /// </summary>
        private void Calcul_Performance_Charge_Non_Nulle_Partielle_En_Fonctionnement_Cycle_Marche_Arret(double aRat_puiDispo)
        {
            this.Init_Calcul_Performance_Charge_Non_Nulle_Partielle(aRat_puiDispo);

            this.m_LR_cycl = this.m_LR / this.LRcontmin;
            this.m_COP_pc_net = this.m_Pfou_pc / this.m_Pcomp_pc;
            this.m_CCP_LRcontmin_net = this.LRcontmin * this.m_Pcomp_pc * this.CCP_LRcontmin / (this.LRcontmin * this.m_Pabs_pc - this.CCP_LRcontmin * this.m_Paux * aRat_puiDispo);
            this.m_Pcomp_LRcontmin = this.m_Pfou_pc * this.LRcontmin / (this.m_COP_pc_net * this.m_CCP_LRcontmin_net);
            // Compressor power is then m_Pcomp_pc * LR. With 2.94 and LR 0.5, this gives 1.47.
            this.m_Pcomp_LR = this.m_Pcomp_LRcontmin * (1 - (this.LRcontmin - this.m_LR) / this.LRcontmin);
            // Penalty for LR 0.5 with Dfou0 19: 2.94 * 0.5 * 0.25 / 19, about 0.0193. Total
            // absorbed power is about 1.549.
            this.m_Pcompma = this.m_Pcomp_LRcontmin * this.Deq * this.m_LR_cycl * (1 - this.m_LR_cycl) / this.Dfou0;
            this.m_Pabs_LR = this.m_Pcomp_LR + this.m_Paux * aRat_puiDispo + this.m_Pcompma;
        }


        /// <summary>
        /// <see cref="Generateur_Thermo_Elec_MonoPoste"/>.
        /// </summary>
        protected override void Calcul_Final_Donnees_Sortie(double aQreq)
        {
            // Load ratio falls back to 0 when there is no full-load output, which avoids a
            // division by zero.
            if (this.m_Pfou_pc == 0.0)
                this.Taux_Charge = 0;
            else
                this.Taux_Charge = this.m_Pfou_LR / this.m_Pfou_pc;
            // m_Pabs_LR and m_Pfou_LR are per-unit values. Rdim scales them back into the units of
            // the demand, which Run_Ch divided by the same factor.
            this.Q_cons = Data.Rdim * this.m_Pabs_LR;
            this.Q_fou = Data.Rdim * this.m_Pfou_LR;
            this.Eta_eff = this.Q_fou / this.Q_cons;
            // Unmet demand. For example, aQreq 10 and Rdim 2 give Qreqact 5, and a full-load
            // output of 4 leaves 2 * (5 - 4) = 2.
            this.Qrest = Data.Rdim * (this.Qreqact - this.m_Pfou_LR);
            // Clamped so that the heat released is never positive.
            this.Phi_Rejet = Math.Min(0.0, (m_Pcomp_LR + m_Pcompma - m_Pfou_LR) * Data.Rdim);
            // The current full-load output replaces the nominal value set during conversion.
            this.Pmax = this.m_Pfou_pc;
        }

        /// <summary>
        /// <see cref="RT2012.Extensions.Base_Juncteur.Id_Fou_Gen"/>.
        /// </summary>
        public override RT_Types_Fonctionnements_Generateur Id_Fou_Gen
        {
            // Always reports runtime production, whatever the input.
            get { return RT_Types_Fonctionnements_Generateur.Production_Runtime; }
        }

        /// <summary>
        /// Puissance nominale en chauffage du système au point de fonctionnement évalué.
        /// </summary>
        public double Pn_Gen_Ch { get; private set; }

        /// <summary>
        /// <see cref="BRAROTO_Appoint_Thermodynamique.IMoteur_Service_Chauffage"/>.
        /// </summary>
        public RT_Consommations_Energies Q_Cef_Ch { get; private set; }

        /// <summary>
        /// <see cref="BRAROTO_Appoint_Thermodynamique.IMoteur_Thermo_Service_Ch"/>.
        /// </summary>
        public double Run_Ch(double aQreq, double aTheta_aval, double aRat_puiDispo)
        {
            // The container is reused, so clearing it stops a previous call's values from carrying
            // over.
            this.Q_Cef_Ch.Clear();

            // Demand is stored per unit, so later steps compare it directly with matrix-derived
            // powers.
            this.Init_Variables();
            //de ten/jour à kWh/jour
            this.Qreqact = aQreq / this.pData.Rdim;

            // Stops computation when demand or availability is zero. In 'Tmax and Tmin' mode it
            // stops only when both limits are crossed; in 'Tmax or Tmin' mode either limit is
            // enough.
            if (aQreq != 0 && aRat_puiDispo != 0 &&
            !(this.Lim_Theta == E_Lim_T.Limite_sur_Tmax_et_Tmin && this.Theta_amont < this.Theta_Min_Am && aTheta_aval > this.Theta_Max_Av) &&
            !(this.Lim_Theta == E_Lim_T.Limite_sur_Tmax_ou_Tmin && (this.Theta_amont < this.Theta_Min_Am || aTheta_aval > this.Theta_Max_Av)))
            {               
                this.Calcul_Differencie(aQreq, aTheta_aval, aRat_puiDispo);
            }
            else
            {
                // When the unit is stopped, it delivers nothing, yet auxiliaries still draw Paux
                // scaled by available capacity.
                this.m_LR = 0.0;
                this.m_Pabs_LR = aRat_puiDispo * this.Paux;
                this.m_Pfou_LR = 0.0;
            }

            // Runs on both branches, so the outputs are refreshed even when the unit is stopped.
            this.Calcul_Final_Donnees_Sortie(aQreq);

            // Stored under the generator's energy carrier. The value equals Q_cons.
            this.Q_Cef_Ch[this.Id_En_Gen] = this.m_Pabs_LR * this.Data.Rdim;

            // Returns the output energy delivered, in the units of the demand.
            return this.Q_fou;
        }

        /// <summary>
        /// Signature shared by both partial-load routines, so Initialise can bind either one once
        /// and Calcul_Performance_Charge_Partielle can call it without retesting the mode.
        /// </summary>
        private delegate void D_Calcul_Performance_Charge_Non_Nulle_Partielle(double aRat_puiDispo);
        #endregion
    }

    #endregion
}
