using System;
using System.Linq;
using RT2012.Extensions;
using CSTB_Data;


namespace BRAROTO_PAC_MG
{
    /// <summary>
    /// Moteur de calcul de la production indirecte d'ECS d'un générateur pompe à chaleur multi-gradins.
    /// </summary>
    internal class Production_Indirecte_ECS : Moteur_Object_Base, IMoteur_Generateur, IMoteur_Service_ECS
    {
        #region Constantes et champs 
        /// <summary>
        /// Usable maximum efficiencies that bound the pivot; heating is much lower than cooling.
        /// </summary>
        private const double Eff_ECS_util_max_ch = 0.15;
        private const double Eff_ECS_util_max_fr = 0.5;

        /// <summary>
        /// Matrice d'efficacité Qecs/Qabs_g_pro en mode chauffage
        /// </summary>
        protected double[,] m_Matrice_Eff_ECS_Ch;

        /// <summary>
        /// Matrice d'efficacité Qecs/Qabs_g_pro en mode froid
        /// </summary>
        protected double[,] m_Matrice_Eff_ECS_Fr;

        /// <summary>
        /// Tableau des valeurs de température normée de la source amont 
        /// permettant de constituer la matrice en mode chauffage du calcul de COP
        /// </summary>
        protected double[] m_Val_Theta_Amont_Ch;

        /// <summary>
        /// Tableau des valeurs de température normée de la source amont 
        /// permettant de constituer la matrice en mode froid du calcul de COP
        /// </summary>
        protected double[] m_Val_Theta_Amont_Fr;

        /// <summary>
        /// Tableau des valeurs de température normée de la source aval 
        /// permettant de constituer la matrice en mode chauffage du calcul de COP
        /// </summary>
        protected double[] m_Val_Theta_Aval_Ch;

        /// <summary>
        /// Tableau des valeurs de température normée de la source aval 
        /// permettant de constituer la matrice en mode froid du calcul de COP
        /// </summary>
        protected double[] m_Val_Theta_Aval_Fr;

        /// <summary>
        /// Attribut interne - résultat de la récupération ECS potentielle sur l'évaporateur
        /// </summary>
        protected double m_Eff_ECS_pc;

        /// <summary>
        /// Attribut interne - facteur du (des) limitateur(s) du dispositif de récupération 
        /// </summary>
        protected double m_LIM_ecs;
        #endregion //Constantes et champs 

        #region Constructeur(s)
        /// <summary>
        /// Constructeur par défaut
        /// </summary>
        public Production_Indirecte_ECS() : base()
        {
            Q_Cef_Ecs = new RT_Consommations_Energies();
        }
        /// <summary>
        /// Destructeur
        /// </summary>
        ~Production_Indirecte_ECS()
        {
            Q_Cef_Ecs = null;
        }
        #endregion Constructeur(s)

        #region IMoteur_Generateur - Méthodes & Propriétés 

        /// <summary>
        /// Retourne les données spécifiques au générateur.
        /// </summary>
        public ICOMETH_Data_Generateur Data
        {
            get;
            set;
        }

        /// <summary>
        /// Données spécifiques au type de générateur
        /// </summary>
        protected BRAROTO_PAC_MG_Avec_ECS_Data pData
        {
            // Returns null if Data is not an instance of this data class, and every pData call
            // below would then fail.
            get { return Data as BRAROTO_PAC_MG_Avec_ECS_Data; }
        }

        #endregion //IMoteur_Generateur

        #region Attributs utilitaires
        /// <summary>
        /// Matrice efficacité de production d'ECS en indirect en mode chauffage
        /// </summary>
        protected double[,] Matrice_Eff_ECS_Ch
        {
            get { return m_Matrice_Eff_ECS_Ch; }
            set { m_Matrice_Eff_ECS_Ch = value; }
        }

        /// <summary>
        /// Matrice efficacité de production d'ECS en indirect en mode froid
        /// </summary>
        protected double[,] Matrice_Eff_ECS_Fr
        {
            get { return m_Matrice_Eff_ECS_Fr; }
            set { m_Matrice_Eff_ECS_Fr = value; }
        }

        /// <summary>
        /// Tableau des températures de la source amont en mode chauffage
        /// </summary>
        protected double[] Val_Theta_Amont_Ch
        {
            get { return m_Val_Theta_Amont_Ch; }
            set { m_Val_Theta_Amont_Ch = value; }
        }


        /// <summary>
        /// Tableau des températures de la source amont en mode froid
        /// </summary>
        protected double[] Val_Theta_Amont_Fr
        {
            get { return m_Val_Theta_Amont_Fr; }
            set { m_Val_Theta_Amont_Fr = value; }
        }

        /// <summary>
        /// Tableau des températures de la source aval en mode chauffage
        /// </summary>
        protected double[] Val_Theta_Aval_Ch
        {
            get { return m_Val_Theta_Aval_Ch; }
            set { m_Val_Theta_Aval_Ch = value; }
        }

        /// <summary>
        /// Tableau des températures de la source aval en mode froid
        /// </summary>
        protected double[] Val_Theta_Aval_Fr
        {
            get { return m_Val_Theta_Aval_Fr; }
            set { m_Val_Theta_Aval_Fr = value; }
        }
        #endregion //Attributs utilitaires


        #region IMoteur_Service_ECS - Méthodes & Propriétés 

        /// <summary>
        /// Type de fonctionnement du générateur
        /// </summary>
        public RT_Types_Fonctionnements_Generateur Id_Fou_Gen
        {
            get { return RT_Types_Fonctionnements_Generateur.Production_Chauffage_Ecs; }
        }

        /// <summary>
        /// Source amont calculée par le moteur (Température de l'air exterieur ou air recyclé)
        /// </summary>
        public IMoteur_Source_Amont Source_Amont { get; set; }
        /// <summary>
        /// Température de la source amont
        /// </summary>
        public double Theta_amont { get; set; }

        /// <summary>
        /// Puissance consommée par les auxiliaires de la source amont
        /// </summary>
        public double Waux_Am { get; set; }

        /// <summary>
        /// Température ambiante
        /// </summary>
        public double Theta_amb { get; set; }

        /// <summary>
        /// Type d'énergie utilisée pour le fonctionnement du générateur (électricité)
        /// </summary>
        public RT_Types_Energies Id_En_Gen
        {
            get { return RT_Types_Energies.Electricité; }
        }

        /// <summary>
        /// Indice relatif à l'ECS produite par le système indiquant si celle-ci est en mode direct ou indirect.
        /// </summary>
        public int IdEcs_Seul { get; set; }

        /// <summary>
        /// Puissance des auxiliaires de production d'ECS
        /// </summary>
        public double Wpompe_ecs { get; protected set; }

        /// <summary>
        /// Quantité d'ECS disponible sur la période après avoir faire appel à la ressource d'énergie thermique excedentaire
        /// </summary>
        public double Qecs_dispo { get; protected set; }

        /// <summary>
        /// Rejet thermique du ventilateur
        /// </summary>
        public double Phi_Rejet { get; protected set; }

        /// <summary>
        /// Energie thermique fournie par le générateur
        /// </summary>
        public double Q_fou { get; protected set; }

        /// <summary>
        /// Efficacité effective du générateur
        /// </summary>
        public double Eta_eff { get; protected set; }

        /// <summary>
        /// Besoin thermique restant à fournir pour atteindre la consigne
        /// </summary>
        public double Qrest { get; protected set; }

        /// <summary>
        /// Portance chauffage du système producteur complémentaire (attribut utilisé seulement dans le cas des générateurs multi-services)
        /// </summary>
        public double Phi_vc { get; protected set; }

        /// <summary>
        /// Besoin d'ecs couvert par la production indirecte
        /// </summary>
        public double Qprelec { get; protected set; }

        /// <summary>
        /// Consommation totale des auxiliaires du générateur sur le pas de temps
        /// </summary>
        public double Waux_Pro { get; protected set; }

        /// <summary>
        /// Puissance maximale fournie par le générateur
        /// </summary>
        public double Pmax { get; protected set; }

        /// <summary>
        /// Consommation du générateur
        /// </summary>
        public double Q_cons { get; protected set; }

        /// <summary>
        /// Taux de charge
        /// </summary>
        public double Taux_Charge { get; protected set; }

        /// <summary>
        /// Puissance pour le service ECS
        /// </summary>
        public double Pn_Gen_Ecs { get; private set; }

        /// <summary>
        /// Consommations d'énergie pour le service ECS
        /// </summary>
        public RT_Consommations_Energies Q_Cef_Ecs { get; private set; }

        /// <summary>
        /// Ratio ou fonction du ratio représentant le fonctionnement en mode ECS
        /// </summary>
        public double R_fonctecs { get; private set; }


        /// <summary>
        /// Initialisations diverses (au début de l'exécution du calcul) - Construction des matrices
        /// En base du catalogue.
        /// </summary>
        public void Initialise()
        {
            // Both matrices and their axes are rebuilt here through the ref fields, so this must
            // run before any Calcul_RecupECS call. Those methods read the arrays without checking
            // for null.
            pData.Create_Matrice_Eff_ECS_ch(pData.Name,
                (int)pData.Statut_Prod_ECS_ch,
                (int)pData.Statut_Eff_ECS_pivot_ch,
                pData.Eff_ECS_pivot_ch,
                Eff_ECS_util_max_ch,
                pData.Eff_ECS_Ch,
                pData.Statut_Ch,
                ref m_Val_Theta_Amont_Ch,
                ref m_Val_Theta_Aval_Ch,
                ref m_Matrice_Eff_ECS_Ch,
                (int)pData.Theta_Aval_Air_Air_Ch,
                (int)pData.Theta_Amont_Air_Air_Ch, pData.Theta_am_moteur_seul);

            pData.Create_Matrice_Eff_ECS_fr(pData.Name,
                (int)pData.Statut_Prod_ECS_fr,
                (int)pData.Statut_Eff_ECS_pivot_fr,
                pData.Eff_ECS_pivot_fr,
                Eff_ECS_util_max_fr,
                pData.Eff_ECS_Fr,
                pData.Statut_Fr,
                ref m_Val_Theta_Amont_Fr,
                ref m_Val_Theta_Aval_Fr,
                ref m_Matrice_Eff_ECS_Fr,
                (int)pData.Theta_Aval_Air_Air_Fr,
                (int)pData.Theta_Amont_Air_Air_Fr);
        }


        /// <summary>
        /// Initialisations horaires.
        /// </summary>
        public void Init_OnNewHour()
        {
            // Qecs_dispo is not reset here; it is reset at the end of Run_Ecs instead.
            m_Eff_ECS_pc = 0.0;
            m_LIM_ecs = 0.0;
            Wpompe_ecs = 0.0;
        }

        /// <summary>
        /// Calcul de la quantité ECS disponible en mode chauffage, avant limitation :
        ///     - recherche des températures présentes dans la matrice, des valeurs situées juste en-dessous
        ///     - calcul de l'efficacité de récupération ECS de la pompe à chaleur
        ///     - calcul de la quantité d'ECS disponible
        /// </summary>
        /// <param name="aQabs">
        /// Quantité de chaleur absorbée ou thermique fois avant correction à destination ECS
        /// </param>
        /// <param name="aTamont">
        /// Température de la source amont
        /// </param>
        /// <param name="aTaval">
        /// Température de la source aval (sortie réciproque)
        /// </param>
        public void Calcul_RecupECS_Ch(double aQabs, double aTamont, double aTaval)
        {
            // The search starts at 1 because the lower bracket is always index - 1, so iAval is at
            // least 1 and the interpolation cell [iAval-1, iAval] always exists.
            int iAval = 1; // Indice ligne courante (température aval)
            int iAmont = 1; // Indice colonne courante (température amont)
            int iLastAval = m_Val_Theta_Aval_Ch.Length - 1; // Indice ligne dernière (température aval) 
            int iLastAmont = m_Val_Theta_Amont_Ch.Length - 1; // Indice colonne dernière (température amont)

            #region - recherche de la température aval juste en-dessous
            // Stops at the first point greater than or equal to the temperature, or at the last
            // point. For example, a downstream value of 12 on 5, 10, 15, 20, 25 gives iAval 2,
            // which brackets 10 and 15.
            while ((aTaval > m_Val_Theta_Aval_Ch[iAval]) && (iAval < iLastAval))
            {
                iAval++;
            }
            #endregion //- recherche de la température aval juste en-dessous

            #region - recherche de la température amont juste en-dessous
            while ((aTamont > m_Val_Theta_Amont_Ch[iAmont]) && (iAmont < iLastAmont))
            {
                iAmont++;
            }
            #endregion //- recherche de la température amont juste en-dessous

            #region - calcul de la performance de la pompe à chaleur par interpolation bilinéaire
            // NOTE: Attention tenir compte des températures extremes (température amont haute et basse, température aval) !
            double lCoefTAval = (Math.Max(Math.Min(aTaval, m_Val_Theta_Aval_Ch[iLastAval]), m_Val_Theta_Aval_Ch[0]) - m_Val_Theta_Aval_Ch[iAval - 1]) /
                                    (m_Val_Theta_Aval_Ch[iAval] - m_Val_Theta_Aval_Ch[iAval - 1]);

            // The denominator is zero if two neighbouring axis values are equal, which can happen
            // in heating because the stratification temperature replaces the -7 point.
            double lCoefTAmont = (m_Val_Theta_Amont_Ch[iAmont] == m_Val_Theta_Amont_Ch[iAmont - 1]) ? 0.0 :
                                    (Math.Max(Math.Min(aTamont, m_Val_Theta_Amont_Ch[iLastAmont]), m_Val_Theta_Amont_Ch[0]) - m_Val_Theta_Amont_Ch[iAmont - 1]) /
                                    (m_Val_Theta_Amont_Ch[iAmont] - m_Val_Theta_Amont_Ch[iAmont - 1]);

            // Bilinear weighting of the four neighbouring cells; the weights always add up to 1.
            m_Eff_ECS_pc = (1.0 - lCoefTAval) * (1.0 - lCoefTAmont) * m_Matrice_Eff_ECS_Ch[iAval - 1, iAmont - 1] +
                            (1.0 - lCoefTAval) * lCoefTAmont * m_Matrice_Eff_ECS_Ch[iAval - 1, iAmont] +
                            lCoefTAval * (1.0 - lCoefTAmont) * m_Matrice_Eff_ECS_Ch[iAval, iAmont - 1] +
                            lCoefTAval * lCoefTAmont * m_Matrice_Eff_ECS_Ch[iAval, iAmont];
            #endregion //- calcul de la performance de la pompe à chaleur par interpolation bilinéaire

            #region - calcul des quantités d'ECS disponibles
            // Unlimited quantity: Run_Ecs later applies the tank factor and then resets the value
            // to zero.
            Qecs_dispo = aQabs * m_Eff_ECS_pc;
            #endregion //- calcul des quantités d'ECS disponibles
        }

        /// <summary>
        /// Calcul de la quantité ECS disponible en mode froid, avant limitation :
        ///     - recherche des températures présentes dans la matrice, des valeurs situées juste en-dessous
        ///     - calcul de l'efficacité de récupération ECS de la pompe à chaleur
        ///     - calcul de la quantité d'ECS disponible
        /// </summary>
        /// <param name="aQabs">
        /// Quantité de chaleur absorbée ou thermique fois avant correction à destination ECS
        /// </param>
        /// <param name="aTamont">
        /// Température de la source amont
        /// </param>
        /// <param name="aTaval">
        /// Température de la source aval (sortie réciproque)
        /// </param>
        public void Calcul_RecupECS_Fr(double aQabs, double aTamont, double aTaval)
        {
            int iAval = 1; // Indice ligne courante (température aval)
            int iAmont = 1; // Indice colonne courante (température amont)
            int iLastAval = m_Val_Theta_Aval_Fr.Length - 1; // Indice ligne dernière (température aval) 
            int iLastAmont = m_Val_Theta_Amont_Fr.Length - 1; // Indice colonne dernière (température amont)

            #region - recherche de la température aval juste en-dessous
            // Same bracket search as in heating, on the 4-point cooling downstream axis.
            while ((aTaval > m_Val_Theta_Aval_Fr[iAval]) && (iAval < iLastAval))
            {
                iAval++;
            }
            #endregion //- recherche de la température aval juste en-dessous

            #region - recherche de la température amont juste en-dessous
            while ((aTamont > m_Val_Theta_Amont_Fr[iAmont]) && (iAmont < iLastAmont))
            {
                iAmont++;
            }
            #endregion //- recherche de la température amont juste en-dessous

            #region - calcul de la performance de la pompe à chaleur par interpolation bilinéaire
            // NOTE: Attention tenir compte des températures extremes (température amont haute et basse, température aval) !
            double lCoefTAval = (Math.Max(Math.Min(aTaval, m_Val_Theta_Aval_Fr[iLastAval]), m_Val_Theta_Aval_Fr[0]) - m_Val_Theta_Aval_Fr[iAval - 1]) /
                                    (m_Val_Theta_Aval_Fr[iAval] - m_Val_Theta_Aval_Fr[iAval - 1]);

            // The cooling upstream axis is fixed and increasing, so the denominator is never zero
            // here.
            double lCoefTAmont = (Math.Max(Math.Min(aTamont, m_Val_Theta_Amont_Fr[iLastAmont]), m_Val_Theta_Amont_Fr[0]) - m_Val_Theta_Amont_Fr[iAmont - 1]) /
                                    (m_Val_Theta_Amont_Fr[iAmont] - m_Val_Theta_Amont_Fr[iAmont - 1]);

            m_Eff_ECS_pc = (1.0 - lCoefTAval) * (1.0 - lCoefTAmont) * m_Matrice_Eff_ECS_Fr[iAval - 1, iAmont - 1] +
                            (1.0 - lCoefTAval) * lCoefTAmont * m_Matrice_Eff_ECS_Fr[iAval - 1, iAmont] +
                            lCoefTAval * (1.0 - lCoefTAmont) * m_Matrice_Eff_ECS_Fr[iAval, iAmont - 1] +
                            lCoefTAval * lCoefTAmont * m_Matrice_Eff_ECS_Fr[iAval, iAmont];
            #endregion //- calcul de la performance de la pompe à chaleur par interpolation bilinéaire

            #region - calcul des quantités d'ECS disponibles
            Qecs_dispo = aQabs * m_Eff_ECS_pc;
            #endregion //- calcul des quantités d'ECS disponibles
        }

        /// <summary>
        /// Calcul de la limitation du prélèvement thermique en fonction de la température de stockage ECS
        /// - si la température de l'eau chaude dans le ballon ECS est supérieure à Tecs_max - 5K: plus de production d'ECS possible
        /// - sinon la fonction est affine, bornée à 1
        /// </summary>
        /// <param name="aTaval">
        /// Température de stockage actuelle ECS
        /// </param>
        /// <returns>
        /// Facteur de limitation compris entre 0 et 1
        /// </returns>
        public double Limitation_Ech(double aTaval)
        {
            // Above Tecs_max - 5, which is 70 by default, production stops. At or below that
            // temperature the factor is (75 - T) / 20, capped at 1; for example 65 gives 0.5 and
            // 55 or lower gives 1. So the lowest non-zero factor, reached at 70, is 0.25.
            if (aTaval > (pData.Tecs_max - 5.0))
            {
                return 0.0;
            }

            return Math.Min(1.0, (Math.Max(0.0, pData.Tecs_max - aTaval) / (pData.Tecs_max - pData.Taval_ecs_nom)));
        }

        /// <summary>
        /// Calcul de la consommation électrique de la pompe de charge ECS si production d'ECS
        /// </summary>
        /// <param name="aQfou">
        /// Quantité d'ECS produite par le générateur sur le pas de temps
        /// </param>
        /// <returns>
        /// Consommation électrique de la pompe de charge ECS
        /// </returns>
        public double Consommation_Pompe_ECS(double aQfou)
        {
            // The pump counts at full nominal power for any positive output, however small; it is
            // not prorated.
            if (aQfou > 0.0)
            {
                return pData.Ppompe_ECS;
            }
            else
            {
                return 0.0;
            }
        }

        /// <summary>
        /// Calcul du fonctionnement du système en mode ECS en production indirecte
        /// - limitation de la quantité ECS disponible grâce à la ressource thermique excedentaire en fonction de la température du ballon
        /// </summary>
        /// <param name="aQreq">
        /// Quantité d'ECS requise
        /// </param>
        /// <param name="aTaval">
        /// Température de l'ECS
        /// </param>
        /// <param name="aRat_puiDispo">
        /// Ratio représentant la capacité puissance du système
        /// </param>
        /// <returns>
        /// Quantité d'ECS produite par le générateur
        /// </returns>
        public double Run_Ecs(double aQreq, double aTaval, double aRat_puiDispo)
        {
            #region - 16-Calcul des limitations du prélèvement sur la demande d'ECS conformément à COMETH_METH_G_CCF_P2 (pp. 147-149)
            //LIMITATION DU PRELEVEMENT THERMIQUE PAR LA BALLON ECS
            m_LIM_ecs = Limitation_Ech(aTaval);

            // This relies on Qecs_dispo having been set by Calcul_RecupECS_Ch or
            // Calcul_RecupECS_Fr earlier in the same step; otherwise it is 0 after the previous
            // run. aQreq and aRat_puiDispo do not cap the result.
            Qecs_dispo *= m_LIM_ecs;

            Q_fou = Qecs_dispo;
            #endregion //- 16-Calcul des limitations du prélèvement sur la demande d'ECS conformément à COMETH_METH_G_CCF_P2 (pp. 147-149)

            Wpompe_ecs = Consommation_Pompe_ECS(Q_fou);

            // Reset so that a later call without a new recovery calculation returns zero instead
            // of reusing the old quantity.
            Qecs_dispo = 0.0;

            return Q_fou;
        }
        #endregion //IMoteur_Service_ECS
    }
}
