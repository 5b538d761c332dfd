using System;
using System.Collections.Generic;
using System.ComponentModel.Composition;
using T5_LORMEVEX_PAC_TS.interne.element;
using T5_LORMEVEX_PAC_TS.interne.elementbase;
using T5_LORMEVEX_PAC_TS.interne;
using RT2012.Extensions;
using CSTB_Data;

namespace T5_LORMEVEX_PAC_TS
{
    // DATA_PAC_TS du générateur à triple service

    [System.Xml.Serialization.XmlRootAttribute("T5_LORMEVEX_PAC_TS")]
    [Export(typeof(IData_Source_Ballon_Base_Extension))]
    public class T5_LORMEVEX_PAC_TS_Data : Data_Object_Base, IData_Generateur_Thermodynamique
    {

        #region enum interne

        /// <summary>
        /// The integer values 1 to 3 identify the services and are used as keys in
        /// ListeGenerateurParFonction.
        /// </summary>
        internal enum EnumIdFonction
        {
            Chauffage = 1 , Refroidissement = 2, Ecs = 3
        }

        #endregion



        #region membre interne

        //les générateurs
        internal Dictionary<EnumIdFonction, GenPacBase> ListeGenerateurParFonction = null;

        /// <summary>
        /// Each generator is created once with the object and is never replaced. The properties
        /// below forward to these instances instead of holding their own state.
        /// </summary>
        private Gen_T5_LORMEVEX_PAC_TS_Ecs _GenerateurEcs = new Gen_T5_LORMEVEX_PAC_TS_Ecs();
        private Gen_T5_LORMEVEX_PAC_TS_Chauffage _GenerateurChauffage = new Gen_T5_LORMEVEX_PAC_TS_Chauffage();
        private Gen_T5_LORMEVEX_PAC_TS_Refroidissement _GenerateurRefroidissement = new Gen_T5_LORMEVEX_PAC_TS_Refroidissement();

        #endregion

        #region Constructeur

        /// <summary>
        /// Builds the three per-service generators and indexes them by service. The dictionary
        /// holds the same instances as the private fields, so a setting written through a property
        /// is seen through ListeGenerateurParFonction too.
        /// </summary>
        public T5_LORMEVEX_PAC_TS_Data()
        {
            ListeGenerateurParFonction = new Dictionary<EnumIdFonction, GenPacBase>(){
                                                                                        {EnumIdFonction.Chauffage, _GenerateurChauffage},
                                                                                        {EnumIdFonction.Refroidissement, _GenerateurRefroidissement},
                                                                                        {EnumIdFonction.Ecs, _GenerateurEcs}
                                                                                    };
            // The active service starts as ECS. IdFonction is XmlIgnore, so a deserialized object
            // always comes back with ECS here.
            IdFonction = EnumIdFonction.Ecs;
        }

        #endregion


        #region Propriétés communes

        /// <summary>
        /// XmlIgnore is needed because the generator's state is already serialized through the
        /// public forwarding properties.
        /// </summary>
        [System.Xml.Serialization.XmlIgnore]
        internal Gen_T5_LORMEVEX_PAC_TS_Ecs GenerateurEcs
        {
            get { return _GenerateurEcs; }
        }

        internal Gen_T5_LORMEVEX_PAC_TS_Chauffage GenerateurChauffage
        {
            get { return _GenerateurChauffage; }
        }
        internal Gen_T5_LORMEVEX_PAC_TS_Refroidissement GenerateurRefroidissement
        {
            get { return _GenerateurRefroidissement; }
        }

        [System.Xml.Serialization.XmlIgnore]
        internal EnumIdFonction IdFonction { get; set; }
       
        /// <summary>
        /// Identificateur du fluide amont. Doit valoir Eau (1) ou Air (2)
        /// </summary>
        [CSTB_Data.CSTB_Data_Property(Title = "Identificateur du fluide amont.", Min = "1", Max = "2")]
        [System.Xml.Serialization.XmlIgnore]
        public RT_Id_Fl_Amont Id_Fl_Amont
        {
            // This getter has side effects: each read writes the derived fluid into the Donnees of
            // all three generators. Code that needs Donnees.Id_Fl_Amont filled must read this
            // property first. Since it is XmlIgnore, nothing restores it after deserialization.
            get {
                // Air is the default. Every technology other than the two water-source ones listed
                // below maps to Air.
                RT_Id_Fl_Amont ret = RT_Id_Fl_Amont.Air;
                
                // Only the ECS generator's technology is checked. This works because the
                // Syst_thermo_TS setter writes the same value to all three generators. A generator
                // whose mSyst_thermo_TS was set directly could disagree.
                if ((_GenerateurEcs.mSyst_thermo_TS == GenPacBase.EnumSyst_thermo_TS.Eau_glycolee_Eau) || 
                    (_GenerateurEcs.mSyst_thermo_TS == GenPacBase.EnumSyst_thermo_TS.Eau_nappe_Eau))
                {
                    ret = RT_Id_Fl_Amont.Eau;
                }
                // The order of the three writes does not matter, because they all receive the same
                // value.
                _GenerateurEcs.Donnees.Id_Fl_Amont = ret;
                _GenerateurChauffage.Donnees.Id_Fl_Amont = ret;
                _GenerateurRefroidissement.Donnees.Id_Fl_Amont = ret;
                
                return ret; }
        }

        /// <summary>
        /// Source amont à laquelle le générateur est connecté
        /// </summary>
        [CSTB_Data.CSTB_Data_Link(Title = "Identifiant de la source amont", Link = "projet/generation/source_amont")]
        public int Id_Source_Amont { get; set; }

        /// <summary>
        /// Nombre de générateurs du type décrit par les caractéristiques 
        /// </summary>
        [CSTB_Data.CSTB_Data_Property(Title = "Nombre de générateurs identiques", Min = "1", Max = "+infini", Unit = "-")]
        public int Rdim
        {
            // Read from ECS only. The setter writes all three generators, so they always agree
            // when set through this property.
            get { return _GenerateurEcs.Donnees.Rdim;}
            set
            {
                // The number of identical machines applies to every service and is copied to all
                // three generators' Donnees.
                _GenerateurEcs.Donnees.Rdim = value;
                _GenerateurChauffage.Donnees.Rdim = value;
                _GenerateurRefroidissement.Donnees.Rdim = value;
            }
        }
        
        /// <summary>
        /// Identificateur du fluide aval Doit valoir Eau (liquide)
        /// </summary>
        [CSTB_Data.CSTB_Data_Property(Title = "Identificateur du fluide aval. Doit valoir Eau (1)", Min = "1", Max = "1", Unit = "-")]
        [System.Xml.Serialization.XmlIgnore]
        public E_Id_Fluide Id_Fl_Aval
        {
            get
            {
                // Read from ECS only. The private setter keeps all three generators equal.
                return _GenerateurEcs.Donnees.Id_Fl_Aval;
            }

            private set
            {
                _GenerateurEcs.Donnees.Id_Fl_Aval = value;
                _GenerateurChauffage.Donnees.Id_Fl_Aval = value;
                _GenerateurRefroidissement.Donnees.Id_Fl_Aval = value;
            }
        }

        
        /// <summary>
        /// Fonction du générateur ( = 6 d'office)
        /// </summary>
        [CSTB_Data.CSTB_Data_Property(Title = "Fonction du générateur.", Min = "6", Max = "6", Unit = "-")]
        public RT_Types_Fonctionnements_Generateur Id_Fou_Gen
        {
            // Always Multiple, because this is a triple-service machine. The property is get-only,
            // so XML never writes it back.
            get
            {return RT_Types_Fonctionnements_Generateur.Multiple; }
        }
        

        /// <summary>
        /// Indice de priorité du générateur en ECS 
        /// </summary>
        [CSTB_Data.CSTB_Data_Property(Title = "Indice de priorité du générateur en ECS", Min = "1", Max = "+infini", Unit = "-")]
        public int Idpriorite_Ecs { get; set; }

        /// <summary>
        /// Indice de priorité en chauffage
        /// </summary>
        [CSTB_Data.CSTB_Data_Property(Title = "Indice de priorité en chauffage", Min = "1", Max = "+infini", Unit = "-")]
        public int Idpriorite_Ch { get; set; }


        /// <summary>
        /// température maximale avant aval de l'installation générale  à prendre en compte pour le dimensionnement en chauffage.
        /// </summary>
        [CSTB_Data.CSTB_Data_Property(Title = "Theta_max_av_IGen")]
        [System.Xml.Serialization.XmlIgnore]
        public double Theta_max_av_IGen { get; set; }

        /// <summary>
        /// Indice de priorité en refroidissement
        /// </summary>
        [CSTB_Data.CSTB_Data_Property(Title = "Indice de priorité en refroidissement", Min = "1", Max = "+infini", Unit = "-")]
        public int Idpriorite_Fr { get; set; }

        /// <summary>
        /// température minimale avant aval de l'installation générale  à prendre en compte pour le dimensionnement en refroidissement.
        /// </summary>
        [CSTB_Data.CSTB_Data_Property(Title = "Theta_min_av_IGen")]
        [System.Xml.Serialization.XmlIgnore]
        public double Theta_min_av_IGen { get; set; }

        #endregion


        #region Propriétés éditables

        #region Propriétés communes

        /// <summary>
        /// Technologie de la PAC triple service 
        /// </summary>
        [CSTB_Data.CSTB_Data_Property(Title = "Technologie de la PAC triple-service", Min = "1", Max = "3", Unit = "-")]
        public E_Techno_PAC_TS Syst_thermo_TS
        {
            get
            {
                // Reads from the ECS generator alone; the setter keeps the other two equal to it.
                // The cast between E_Techno_PAC_TS and GenPacBase.EnumSyst_thermo_TS works by
                // numeric value, so the two enums must keep the same integer values.
                return (E_Techno_PAC_TS)_GenerateurEcs.mSyst_thermo_TS;
            }
            set
            {
                // The same technology is pushed to all three generators. Id_Fl_Amont and the
                // per-service models depend on it, so a value changed on one generator only would
                // desynchronise them.
                _GenerateurChauffage.mSyst_thermo_TS = (GenPacBase.EnumSyst_thermo_TS)value; 
                _GenerateurEcs.mSyst_thermo_TS = (GenPacBase.EnumSyst_thermo_TS)value; 
                _GenerateurRefroidissement.mSyst_thermo_TS = (GenPacBase.EnumSyst_thermo_TS)value; 
            }
        }

        #endregion

        #region Propriétés ECS
        /// <summary>
        /// Matrice des performances en mode ECS (formulaire)
        /// </summary>
        [CSTB_Data.CSTB_Data_Property(Title = "Matrice des performances (COP) en mode ECS", Min = "0", Max = "+infini", Unit = "-")]
        public string Performance_Ecs
        {
            get
            {
                return _GenerateurEcs.MatriceTexteEntreePerformance;
            }

            set
            {
                _GenerateurEcs.MatriceTexteEntreePerformance = value;
            }
        }

        /// <summary>
        /// Matrice des puissances électriques absorbées en mode ECS (formulaire)
        /// </summary>
        [CSTB_Data.CSTB_Data_Property(Title = "Matrice des puissances électriques absorbées en mode ECS", Min = "0", Max = "+infini", Unit = "kW")]
        public string Pabs_Ecs
        {
            get
            {
                return _GenerateurEcs.MatriceTexteEntreePabs;
            }

            set
            {
                _GenerateurEcs.MatriceTexteEntreePabs = value;
            }
        }

        /// <summary>
        /// Matrice des indicateurs de certification(1) ou de justification (2) en mode ECS (formulaire)
        /// </summary>
        [CSTB_Data.CSTB_Data_Property(Title = "Matrice des indiateurs de certification (1) ou de justification (2) en mode ECS", Min = "0", Max = "2", Unit = "-")]
        public string COR_Ecs
        {
            get
            {
                return _GenerateurEcs.MatriceTexteEntreeCor;
            }

            set
            {
                _GenerateurEcs.MatriceTexteEntreeCor = value;
            }
        }

        /// <summary>
        /// Valeurs des températures aval pour la PAC Air extérieur/Eau en mode ECS (index formulaire)
        /// </summary>
        [CSTB_Data.CSTB_Data_Property(Title = "Valeurs des températures aval pour la PAC Air extérieur/Eau en mode ECS", Min = "0", Max = "7", Unit = "-")]
        public E_Temperatures_Aval_Ecs  Theta_Aval_Air_Eau_Ecs
        {
            get
            {
                // The three ECS downstream-temperature properties (Air/Eau, Eau de nappe/Eau, Eau
                // glycolée/Eau) all share the single ChoixTempAval index. Writing any one of them
                // overwrites the others. None is XmlIgnore, so XmlSerializer writes all three and,
                // on reading, sets them in declaration order; the last one, the Eau glycolée/Eau
                // property, decides the stored value.
                return (E_Temperatures_Aval_Ecs)_GenerateurEcs.ChoixTempAval;
            }
            set
            {
                // Stored as a bare int. The reading side casts it back to whichever enum the
                // property exposes, so the meaning of an index depends on which technology is
                // selected.
                _GenerateurEcs.ChoixTempAval = (int)value;
            }
        }

        /// <summary>
        /// Valeurs des températures amont pour la PAC Air extérieur/Eau en mode ECS (index formulaire)
        /// </summary>
        [CSTB_Data.CSTB_Data_Property(Title = "Valeurs des températures amont pour la PAC Air extérieur/Eau en mode ECS", Min = "0", Max = "5", Unit = "-")]
        public E_Temperatures_Amont_Air_Eau_Ecs Theta_Amont_Air_Eau_Ecs
        {
            get
            {
                // The three ECS upstream-temperature properties all share ChoixTempAmont, and the
                // last one deserialized wins, just as for ChoixTempAval. Their declared ranges
                // differ (0 to 5 for air and glycol water, 0 to 4 for ground water). An index
                // valid for one technology can therefore be out of range when read through another
                // enum.
                return (E_Temperatures_Amont_Air_Eau_Ecs)_GenerateurEcs.ChoixTempAmont;
            }
            set
            {
                _GenerateurEcs.ChoixTempAmont = (int)value;
            }
        }

        /// <summary>
        /// Valeurs des températures aval pour la PAC Eau de nappe/Eau en mode ECS (index formulaire)
        /// </summary>
        [CSTB_Data.CSTB_Data_Property(Title = "Valeurs des températures aval pour la PAC Eau de nappe/Eau en mode ECS", Min = "0", Max = "7", Unit = "-")]
        public E_Temperatures_Aval_Ecs  Theta_Aval_Eau_nappe_Eau_Ecs
        {
            get
            {
                return (E_Temperatures_Aval_Ecs)_GenerateurEcs.ChoixTempAval;
            }
            set
            {
                _GenerateurEcs.ChoixTempAval = (int)value;
            }
        }

        /// <summary>
        /// Valeurs des températures amont pour la PAC Eau de nappe/Eau en mode ECS (index formulaire)
        /// </summary>
        [CSTB_Data.CSTB_Data_Property(Title = "Valeurs des températures amont pour la PAC Eau de nappe/Eau en mode ECS", Min = "0", Max = "4", Unit = "-")]
        public E_Temperatures_Amont_Eau_nappe_Eau_Ch_Ecs Theta_Amont_Eau_nappe_Eau_Ecs
        {
            get
            {
                // Uses the enum shared with heating (…_Ch_Ecs). The same index table applies to
                // both services for ground-water machines.
                return (E_Temperatures_Amont_Eau_nappe_Eau_Ch_Ecs)_GenerateurEcs.ChoixTempAmont;
            }
            set
            {
                _GenerateurEcs.ChoixTempAmont = (int)value;
            }
        }

        /// <summary>
        /// Valeurs des températures aval pour la PAC Eau glycolée/Eau en mode ECS (index formulaire)
        /// </summary>
        [CSTB_Data.CSTB_Data_Property(Title = "Valeurs des températures aval pour la PAC Eau glycolée/Eau en mode ECS", Min = "0", Max = "7", Unit = "-")]
        public E_Temperatures_Aval_Ecs Theta_Aval_Eau_glycolee_Eau_Ecs
        {
            get
            {
                return (E_Temperatures_Aval_Ecs)_GenerateurEcs.ChoixTempAval;
            }
            set
            {
                _GenerateurEcs.ChoixTempAval = (int)value;
            }
        }

        /// <summary>
        /// Valeurs des températures amont pour la PAC Eau glycolée/Eau en mode ECS (index formulaire)
        /// </summary>
        [CSTB_Data.CSTB_Data_Property(Title = "Valeurs des températures amont pour la PAC Eau glycolée/Eau en mode ECS", Min = "0", Max = "5", Unit = "-")]
        public E_Temperatures_Amont_Eau_glycolee_Eau_Ch_Ecs Theta_Amont_Eau_glycolee_Eau_Ecs
        {
            get
            {
                // Uses the enum shared with heating (…_Ch_Ecs), as for the ground-water variant
                // above.
                return (E_Temperatures_Amont_Eau_glycolee_Eau_Ch_Ecs)_GenerateurEcs.ChoixTempAmont;
            }
            set
            {
                _GenerateurEcs.ChoixTempAmont = (int)value;
            }
        }

        /// <summary>
        /// Arrêt de la PAC dû aux limites des températures des sources en mode ECS (index formulaire)
        /// </summary>
        [CSTB_Data.CSTB_Data_Property(Title = "Arrêt de la PAC dû aux limites des températures des sources en mode ECS", Min = "0", Max = "2", Unit = "-")]
        public E_Lim_Theta Lim_Theta_Ecs
        {
            get
            {
                return (E_Lim_Theta)_GenerateurEcs.LimTheta;
            }

            set
            {
                // ECS uses GenPac_Ecs.EnumLimTheta, while heating and cooling use
                // GenPacBaseChFr.EnumLimTheta. All are cast from E_Lim_Theta by numeric value, so
                // their integer values must match.
                _GenerateurEcs.LimTheta = (GenPac_Ecs.EnumLimTheta)value;
            }
        }

        /// <summary>
        /// Température maximale avant aval au delà de laquelle la PAC ne peut plus fonctionner en mode ECS
        /// </summary>
        [CSTB_Data.CSTB_Data_Property(Title = "Température maximale aval au delà de laquelle la PAC ne peut plus fonctionner en mode ECS", Min = "0", Max = "+infini", Unit = "°C")]
        public double Theta_Max_Av_Ecs
        {
            get
            {
                // The ECS shutdown limit is on the downstream maximum and the upstream minimum, as
                // for heating. Cooling instead uses a downstream minimum and an upstream maximum.
                return _GenerateurEcs.Theta_Max_Av;
            }

            set
            {
                _GenerateurEcs.Theta_Max_Av = value;
            }
        }

        /// <summary>
        /// Température minimale amont en-dessous de laquelle la PAC ne peut plus fonctionner en mode ECS
        /// </summary>
        [CSTB_Data.CSTB_Data_Property(Title = "Température minimale amont en-dessous de laquelle la PAC ne peut plus fonctionner en mode ECS", Min = "-infini", Max = "+infini", Unit = "°C")]
        public double Theta_Min_Am_Ecs
        {
            get
            {
                return _GenerateurEcs.Theta_Min_Am;
            }

            set
            {
                _GenerateurEcs.Theta_Min_Am = value;
            }
        }

        /// <summary>
        /// Statut des données concernant l'existence de valeurs de performances certifiées ou mesurées en mode ECS 
        /// </summary>
        [CSTB_Data.CSTB_Data_Property(Title = "Statut des données concernant l'existence de valeurs de performances certifiées ou mesurées en mode ECS", Min = "0", Max = "2", Unit = "-")]
        public E_Existe_Valeur_Certifiee_Mesuree Statut_Donnee_Ecs
        {
            get
            {
                return (E_Existe_Valeur_Certifiee_Mesuree)_GenerateurEcs.StatutDonnee;
            }

            set
            {
                // Each service keeps its own data status. Setting it here affects ECS only.
                _GenerateurEcs.StatutDonnee = (GenPacBase.EnumStatutDonnee)value;
            }
        }

        /// <summary>
        /// Valeur pivot déclarée de la performance (COP) en mode ECS lorsqu’il n’y a pas de performance certifiée ou justifiée
        /// </summary>
        [CSTB_Data.CSTB_Data_Property(Title = "Valeur pivot déclarée de la performance (COP) en mode ECS lorsqu’il n’y a pas de performance certifiée ou justifiée", Min = "0", Max = "+infini", Unit = "-")]
        public double Val_Cop_Ecs
        {
            get
            {
                // ECS and heating store their COP, and cooling its EER, in the same generator
                // member name Val_EerOuCop.
                return _GenerateurEcs.Val_EerOuCop;
            }

            set
            {
                _GenerateurEcs.Val_EerOuCop = value;
            }
        }

        /// <summary>
        /// Valeur pivot déclarée de la puissance électrique absorbée en mode ECS lorsqu’il n’y a pas de performance certifiée ou justifiée
        /// </summary>
        [CSTB_Data.CSTB_Data_Property(Title = "Valeur pivot déclarée de la puissance électrique absorbée en mode ECS lorsqu’il n’y a pas de performance certifiée ou justifiée", Min = "0", Max = "+infini", Unit = "kW")]
        public double Val_Pabs_Ecs
        {
            get
            {
                return _GenerateurEcs.Val_Pabs;
            }

            set
            {
                _GenerateurEcs.Val_Pabs = value;
            }
        }

        /// <summary>
        /// Statut de la valeur pivot en mode ECS (1: Valeur déclarée (provenant de l’enregistrement des propriétés d'un emetteur), 2: Valeur par défaut)
        /// </summary>
        [CSTB_Data.CSTB_Data_Property(Title = "Statut de la valeur pivot en mode ECS (1: Valeur déclarée, 2: Valeur par défaut)", Min = "0", Max = "2", Unit = "-")]
        public E_Valeur_Declaree_Defaut Statut_Val_Pivot_Ecs
        {
            get
            {
                return (E_Valeur_Declaree_Defaut)_GenerateurEcs.StatutValPivot;
            }

            set
            {
                // ECS only. Each service has its own pivot-value status.
                _GenerateurEcs.StatutValPivot = (GenPacBase.EnumStatutValPivot)value;
            }
        }

        #endregion

        #region Propriétés Chauffage

        /// <summary>
        /// Matrice des performances en mode chauffage (formulaire)
        /// </summary>
        [CSTB_Data.CSTB_Data_Property(Title = "Matrice des performances (COP) en mode chauffage", Min = "0", Max = "+infini", Unit = "-")]
        public string Performance_Ch
        {
            get
            {
                return _GenerateurChauffage.MatriceTexteEntreePerformance;
            }

            set
            {
                _GenerateurChauffage.MatriceTexteEntreePerformance = value;
            }
        }
        
        /// <summary>
        /// Matrice des puissances électriques absorbées en mode chauffage (formulaire)
        /// </summary>
        [CSTB_Data.CSTB_Data_Property(Title = "Matrice des puissances électriques absorbées en mode chauffage", Min = "0", Max = "+infini", Unit = "kW")]
        public string Pabs_Ch
        {
            get
            {
                return _GenerateurChauffage.MatriceTexteEntreePabs;
            }

            set
            {
                _GenerateurChauffage.MatriceTexteEntreePabs = value;
            }
        }

        /// <summary>
        /// Matrice des indicateurs de certification (1) ou de justification (2) en mode chauffage (formulaire)
        /// </summary>
        [CSTB_Data.CSTB_Data_Property(Title = "Matrice des indicateurs de certification (1) ou de justification (2) en mode chauffage", Min = "0", Max = "2", Unit = "-")]
        public string COR_Ch
        {
            get
            {
                return _GenerateurChauffage.MatriceTexteEntreeCor;
            }

            set
            {
                _GenerateurChauffage.MatriceTexteEntreeCor = value;
            }
        }
        
        /// <summary>
        /// Valeurs des températures aval pour la PAC Air extérieur/Eau en mode chauffage (index formulaire)
        /// </summary>
        [CSTB_Data.CSTB_Data_Property(Title = "Valeurs des températures aval pour la PAC Air extérieur/Eau en mode chauffage", Min = "0", Max = "5", Unit = "-")]
        public E_Temperatures_Aval_Ch  Theta_Aval_Air_Eau_Ch
        {
            get
            {
                // The three heating downstream-temperature properties share
                // _GenerateurChauffage.ChoixTempAval. The last one written, and on XML load the
                // Eau glycolée/Eau property, decides the stored index.
                return (E_Temperatures_Aval_Ch)_GenerateurChauffage.ChoixTempAval;
            }
            set
            {
                _GenerateurChauffage.ChoixTempAval = (int)value;
            }
        }

        /// <summary>
        /// Valeurs des températures amont pour la PAC Air extérieur/Eau en mode chauffage (index formulaire)
        /// </summary>
        [CSTB_Data.CSTB_Data_Property(Title = "Valeurs des températures amont pour la PAC Air extérieur/Eau en mode chauffage", Min = "0", Max = "5", Unit = "-")]
        public E_Temperatures_Amont_Air_Eau_Ch Theta_Amont_Air_Eau_Ch
        {
            get
            {
                // The three heating upstream-temperature properties share
                // _GenerateurChauffage.ChoixTempAmont, with the same last-writer-wins behaviour as
                // above.
                return (E_Temperatures_Amont_Air_Eau_Ch)_GenerateurChauffage.ChoixTempAmont;
            }
            set
            {
                _GenerateurChauffage.ChoixTempAmont = (int)value;
            }
        }

        /// <summary>
        /// Valeurs des températures aval pour la PAC Eau de nappe/Eau en mode chauffage (index formulaire)
        /// </summary>
        [CSTB_Data.CSTB_Data_Property(Title = "Valeurs des températures aval pour la PAC Eau de nappe/Eau en mode chauffage", Min = "0", Max = "5", Unit = "-")]
        public E_Temperatures_Aval_Ch  Theta_Aval_Eau_nappe_Eau_Ch
        {
            get
            {
                return (E_Temperatures_Aval_Ch)_GenerateurChauffage.ChoixTempAval;
            }
            set
            {
                _GenerateurChauffage.ChoixTempAval = (int)value;
            }
        }

        /// <summary>
        /// Valeurs des températures amont pour la PAC Eau de nappe/Eau en mode chauffage (index formulaire)
        /// </summary>
        [CSTB_Data.CSTB_Data_Property(Title = "Valeurs des températures amont pour la PAC Eau de nappe/Eau en mode chauffage", Min = "0", Max = "4", Unit = "-")]
        public E_Temperatures_Amont_Eau_nappe_Eau_Ch_Ecs Theta_Amont_Eau_nappe_Eau_Ch
        {
            get
            {
                return (E_Temperatures_Amont_Eau_nappe_Eau_Ch_Ecs)_GenerateurChauffage.ChoixTempAmont;
            }
            set
            {
                _GenerateurChauffage.ChoixTempAmont = (int)value;
            }
        }

        /// <summary>
        /// Valeurs des températures aval pour la PAC Eau glycolée/Eau en mode chauffage (index formulaire)
        /// </summary>
        [CSTB_Data.CSTB_Data_Property(Title = "Valeurs des températures aval pour la PAC Eau glycolée/Eau en mode chauffage", Min = "0", Max = "5", Unit = "-")]
        public E_Temperatures_Aval_Ch  Theta_Aval_Eau_glycolee_Eau_Ch
        {
            get
            {
                return (E_Temperatures_Aval_Ch)_GenerateurChauffage.ChoixTempAval;
            }
            set
            {
                _GenerateurChauffage.ChoixTempAval = (int)value;
            }
        }

        /// <summary>
        /// Valeurs des températures amont pour la PAC Eau glycolée/Eau en mode chauffage (index formulaire)
        /// </summary>
        [CSTB_Data.CSTB_Data_Property(Title = "Valeurs des températures amont pour la PAC Eau glycolée/Eau en mode chauffage", Min = "0", Max = "5", Unit = "-")]
        public E_Temperatures_Amont_Eau_glycolee_Eau_Ch_Ecs Theta_Amont_Eau_glycolee_Eau_Ch
        {
            get
            {
                return (E_Temperatures_Amont_Eau_glycolee_Eau_Ch_Ecs)_GenerateurChauffage.ChoixTempAmont;
            }
            set
            {
                _GenerateurChauffage.ChoixTempAmont = (int)value;
            }
        }
               
        /// <summary>
        /// Statut du Taux en mode chauffage (formulaire)
        /// </summary>
        [CSTB_Data.CSTB_Data_Property(Title = "Statut du Taux en mode chauffage", Min = "0", Max = "2", Unit = "-")]
        public E_Valeur_Certifie_Justifiee_Defaut Statut_Taux_Ch
        {
            get
            {
                // The getter reads only the heating generator. This is consistent because the
                // setter copies the value to all three services.
                return (E_Valeur_Certifie_Justifiee_Defaut)_GenerateurChauffage.Statut_Taux;
            }
            set
            {
                // The auxiliary-rate status is a machine-wide setting even though it is edited
                // under heating. It is copied to ECS and cooling too. There is no separate _Ecs or
                // _Fr property that could set it per service.
                _GenerateurChauffage.Statut_Taux = (GenPacBase.EnumStatutTaux)value;
                _GenerateurEcs.Statut_Taux = (GenPacBase.EnumStatutTaux)value;
                _GenerateurRefroidissement.Statut_Taux = (GenPacBase.EnumStatutTaux)value;
            }
        }

        /// <summary>
        /// Taux chauffage (formulaire)
        /// </summary>
        [CSTB_Data.CSTB_Data_Property(Title = "Part de la puissance électrique des auxiliaires dans la puissance électrique totale", Min = "0", Max = "+infini", Unit = "-")]
        public double Taux_Ch
        {
            get
            {
                // Read from heating only; the setter keeps all three equal.
                return _GenerateurChauffage.TauxInitial;
            }
            set
            {
                // The auxiliary power share is shared by all three services. Writing it only to
                // heating would leave ECS and cooling with a different rate.
                _GenerateurChauffage.TauxInitial = value;
                _GenerateurEcs.TauxInitial = value;
                _GenerateurRefroidissement.TauxInitial = value;
            }
        }

        /// <summary>
        /// Arrêt de la PAC dû aux limites des températures des sources en mode chauffage (formulaire)
        /// </summary>
        [CSTB_Data.CSTB_Data_Property(Title = "Arrêt de la PAC dû aux limites des températures des sources en mode chauffage", Min = "0", Max = "2", Unit = "-")]
        public E_Lim_Theta Lim_Theta_Ch
        {
            get
            {
                   return (E_Lim_Theta)_GenerateurChauffage.LimTheta;
            }

            set
            {
                // Heating and cooling share the GenPacBaseChFr enum types; ECS has its own in
                // GenPac_Ecs.
                _GenerateurChauffage.LimTheta = (GenPacBaseChFr.EnumLimTheta)value;
            }
        }

        /// <summary>
        /// Température maximale avant aval au delà de laquelle la PAC ne peut plus fonctionner en mode chauffage
        /// </summary>
        [CSTB_Data.CSTB_Data_Property(Title = "Température maximale aval au delà de laquelle la PAC ne peut plus fonctionner en mode chauffage", Min = "0", Max = "+infini", Unit = "°C")]
        public double Theta_Max_Av_Ch
        {
            get
            {
                return _GenerateurChauffage.Theta_Max_Av;
            }

            set
            {
                _GenerateurChauffage.Theta_Max_Av = value;
            }
        }

        /// <summary>
        /// Température minimale amont en-dessous de laquelle la PAC ne peut plus fonctionner en mode chauffage
        /// </summary>
        [CSTB_Data.CSTB_Data_Property(Title = "Température minimale amont en-dessous de laquelle la PAC ne peut plus fonctionner en mode chauffage", Min = "-infini", Max = "+infini", Unit = "°C")]
        public double Theta_Min_Am_Ch
        {
            get
            {
                return _GenerateurChauffage.Theta_Min_Am;
            }

            set
            {
                _GenerateurChauffage.Theta_Min_Am = value;
            }
        }

        /// <summary>
        /// Type de fonctionnement du compresseur en mode chauffage (index formulaire)
        /// </summary>
        [CSTB_Data.CSTB_Data_Property(Title = "Type de fonctionnement du compresseur en mode chauffage", Min = "1", Max = "2", Unit = "-")]
        public E_Fonctionnement_Compresseur Fonctionnement_Compresseur_Ch
        {
            get
            {
                // Reads heating. ECS is kept equal by the setter, so the value shown is valid for
                // both.
                return (E_Fonctionnement_Compresseur)_GenerateurChauffage.Fonctionnement_Compresseur;
            }

            set
            {
                // The heating compressor mode is also applied to ECS, but not to cooling, which
                // has its own Fonctionnement_Compresseur_Fr. If the ECS generator is changed
                // directly, this getter will not show it. The value is cast to two different enum
                // types, so GenPacBaseChFr.EnumFoncCompr and GenPac_Ecs.EnumFoncCompr must keep
                // matching integers.
                _GenerateurChauffage.Fonctionnement_Compresseur = (GenPacBaseChFr.EnumFoncCompr)value;
                _GenerateurEcs.Fonctionnement_Compresseur = (GenPac_Ecs.EnumFoncCompr)value;
            }
        }


        /// <summary>
        /// Statut de la définition des performances à charge partielle en mode chauffage (formualire)
        /// </summary>
        [CSTB_Data.CSTB_Data_Property(Title = "Statut de la définition des performances à charge partielle", Min = "0", Max = "2", Unit = "-")]
        public E_Valeur_Declaree_Defaut Statut_Fonct_Part_Ch
        {
            get
            {
                return (E_Valeur_Declaree_Defaut)_GenerateurChauffage.Statut_Fonct_Part;
            }
            set
            {
                // The partial-load status is shared between heating and ECS. Cooling is set
                // separately through Statut_Fonct_Part_Fr.
                _GenerateurChauffage.Statut_Fonct_Part = (GenPacBaseChFr.EnumStatutFonctPart)value;
                _GenerateurEcs.Statut_Fonct_Part = (GenPac_Ecs.EnumStatutFonctPart)value;
            }
        }


        /// <summary>
        /// Statuts des valeurs utilisées pour paramétrer le fonctionnement continu en mode chauffage (index formuaire)
        /// </summary>
        [CSTB_Data.CSTB_Data_Property(Title = "Statuts des valeurs utilisées pour paramétrer le fonctionnement continu", Min = "0", Max = "2", Unit = "-")]
        public E_Valeur_Certifie_Justifiee_Defaut Statut_Fonctionnement_Continu_Ch
        {
            get
            {
                return (E_Valeur_Certifie_Justifiee_Defaut)_GenerateurChauffage.Statut_Fonctionnement_Continu;
            }
            set
            {
                // The continuous-operation status is shared by heating and ECS; cooling has its
                // own property.
                _GenerateurChauffage.Statut_Fonctionnement_Continu = (GenPacBaseChFr.EnumStatutFonctContinu)value;
                _GenerateurEcs.Statut_Fonctionnement_Continu = (GenPac_Ecs.EnumStatutFonctContinu)value;
            }
        }

        /// <summary>
        /// Taux minimal de charge en fonctionnement continu (formualire)
        /// </summary>
        [CSTB_Data.CSTB_Data_Property(Title = "Taux minimal de charge en fonctionnement continu en mode chauffage", Min = "0", Max = "1", Unit = "-")]
        public double LRcontmin_Ch
        {
            get
            {
                // The getter reads heating only; ECS receives the same value from the setter.
                return (double)_GenerateurChauffage.LRContminInitial;
            }
            set
            {
                // The minimum continuous load ratio (declared range 0 to 1) is copied to ECS,
                // which has no property of its own for it. Cooling keeps a separate value in
                // LRcontmin_Fr.
                _GenerateurChauffage.LRContminInitial = value;
                _GenerateurEcs.LRContminInitial = value;
            }
        }

        /// <summary>
        /// Correction de performance en fonction de la charge à LRcontmin (formulaire)
        /// </summary>
        [CSTB_Data.CSTB_Data_Property(Title = "Correction de performance en fonction de la charge à LRcontmin en mode chauffage", Min = "0", Max = "2", Unit = "-")]
        public double CCP_LRcontmin_Ch
        {
            get
            {
                return (double)_GenerateurChauffage.CcpLRContminInitial;
            }
            set
            {
                // The correction at LRcontmin (declared range 0 to 2) is likewise shared by
                // heating and ECS only.
                _GenerateurChauffage.CcpLRContminInitial = value;
                _GenerateurEcs.CcpLRContminInitial = value;
            }
        }

        /// <summary>
        /// Typologie du système d'émission de chauffage (index formulaire)
        /// </summary>
        [CSTB_Data.CSTB_Data_Property(Title = "Typologie du système d'émission de chauffage", Min = "1", Max = "4", Unit = "-")]
        public E_Type_Emetteur Typo_Emetteur_Ch
        {
            get
            {
                return (E_Type_Emetteur)_GenerateurChauffage.Typo_Emetteur;
            }

            set
            {
                // The emitter type is heating-only and is not propagated. ECS has no emitter
                // setting here.
                _GenerateurChauffage.Typo_Emetteur = (GenPacBaseChFr.EnumTypoEmetteur)value;
            }
        }

        /// <summary>
        /// Statut des données concernant l'existence de valeurs de performance certifiées ou mesurées en mode chauffage (index formulaire)
        /// </summary>
        [CSTB_Data.CSTB_Data_Property(Title = "Statut des données concernant l'existence de valeurs de performance certifiées ou mesurées en mode chauffage", Min = "1", Max = "2", Unit = "-")]
        public E_Existe_Valeur_Certifiee_Mesuree Statut_Donnee_Ch
        {
            get
            {
                return (E_Existe_Valeur_Certifiee_Mesuree)_GenerateurChauffage.StatutDonnee;
            }

            set
            {
                // Affects heating only. Note that the declared range starts at 1 here, but at 0
                // for ECS.
                _GenerateurChauffage.StatutDonnee = (GenPacBase.EnumStatutDonnee)value;
            }
        }

        /// <summary>
        /// Valeur pivot déclarée de la performance (COP) en mode chauffage lorsqu’il n’y a pas de performance 
        /// certifiée ou justifiée (entier ou décimal)
        /// </summary>
        [CSTB_Data.CSTB_Data_Property(Title = "Valeur pivot déclarée de la performance (COP) en mode chauffage lorsqu’il n’y a pas de performance certifiée ou justifiée", Min = "0", Max = "+infini", Unit = "-")]
        public double Val_Cop_Ch
        {
            get
            {
                return _GenerateurChauffage.Val_EerOuCop;
            }

            set
            {
                 // Stored in the heating generator's Val_EerOuCop, where it is a COP.
                 _GenerateurChauffage.Val_EerOuCop = value;
            }
        }

        /// <summary>
        /// Valeur pivot déclarée de la puissance électrique absorbée (Pabs) en mode chauffage 
        /// lorsqu’il n’y a pas de performance certifiée ou justifiée (kW)
        /// </summary>
        [CSTB_Data.CSTB_Data_Property(Title = "Valeur pivot déclarée de la puissance électrique absorbée en mode chauffage lorsqu’il n’y a pas de performance certifiée ou justifiée", Min = "0", Max = "+infini", Unit = "kW")]
        public double Val_Pabs_Ch
        {
            get
            {
                return _GenerateurChauffage.Val_Pabs;
            }

            set
            {
                _GenerateurChauffage.Val_Pabs = value;
            }
        }

        /// <summary>
        /// Statut de la valeur pivot en mode chauffage (1: Valeur déclarée (provenant de l’enregistrement des propriétés d'un emetteur), 2: Valeur par défaut)
        /// </summary>
        [CSTB_Data.CSTB_Data_Property(Title = "Statut de la valeur pivot en mode chauffage (1: Valeur déclarée, 2: Valeur par défaut)", Min = "0", Max = "2", Unit = "-")]
        public E_Valeur_Declaree_Defaut Statut_Val_Pivot_Ch
        {
            get
            {
                return (E_Valeur_Declaree_Defaut)_GenerateurChauffage.StatutValPivot;
            }

            set
            {
                _GenerateurChauffage.StatutValPivot = (GenPacBase.EnumStatutValPivot)value;
            }
        }

        #endregion


        #region Propriétés Refroidissement

        /// <summary>
        /// Matrice des performances en mode refroidissement (formulaire)
        /// </summary>
        [CSTB_Data.CSTB_Data_Property(Title = "Matrice des performances (EER) en mode refroidissement", Min = "0", Max = "+infini", Unit = "-")]
        public string Performance_Fr
        {
            get
            {
                return _GenerateurRefroidissement.MatriceTexteEntreePerformance;
            }

            set
            {
                _GenerateurRefroidissement.MatriceTexteEntreePerformance = value;
            }
        }

        /// <summary>
        /// Matrice des puissances absorbées à pleine charge en mode refroidissement (formulaire)
        /// </summary>
        [CSTB_Data.CSTB_Data_Property(Title = "Matrice des puissances absorbées à pleine charge en mode refroidissement", Min = "0", Max = "+infini", Unit = "kW")]
        public string Pabs_Fr
        {
            get
            {
                return _GenerateurRefroidissement.MatriceTexteEntreePabs;
            }

            set
            {
                _GenerateurRefroidissement.MatriceTexteEntreePabs = value;
            }
        }

        /// <summary>
        /// Matrice des indicateurs de certification (1) ou de justification (2) en mode refroidissement (formulaire)
        /// </summary>
        [CSTB_Data.CSTB_Data_Property(Title = "Matrice des indicateurs de certification (1) ou de justification (2) en mode refroidissement", Min = "0", Max = "2", Unit = "-")]
        public string COR_Fr
        {
            get
            {
                return _GenerateurRefroidissement.MatriceTexteEntreeCor;
            }

            set
            {
                _GenerateurRefroidissement.MatriceTexteEntreeCor = value;
            }
        }

        /// <summary>
        /// Valeurs des températures aval pour la PAC Air extérieur/Eau en mode refroidissement (index formulaire)
        /// </summary>
        [CSTB_Data.CSTB_Data_Property(Title = "Valeurs des températures amont pour la PAC Air extérieur/Eau en mode refroidissement", Min = "0", Max = "5", Unit = "-")]
        public E_Temperatures_Aval_Fr  Theta_Aval_Air_Eau_Fr
        {
            get
            {
                // The three cooling downstream-temperature properties share
                // _GenerateurRefroidissement.ChoixTempAval. The last written, and on XML load the
                // Eau glycolée/Eau property, wins.
                return (E_Temperatures_Aval_Fr)_GenerateurRefroidissement.ChoixTempAval;
            }
            set
            {
                _GenerateurRefroidissement.ChoixTempAval = (int)value;
            }
        }

        /// <summary>
        /// Valeurs des températures amont pour la PAC Air extérieur/Eau en mode refroidissement (index formulaire)
        /// </summary>
        [CSTB_Data.CSTB_Data_Property(Title = "Valeurs des températures amont pour la PAC Air extérieur/Eau en mode refroidissement", Min = "0", Max = "5", Unit = "-")]
        public E_Temperatures_Amont_Air_Eau_Fr Theta_Amont_Air_Eau_Fr
        {
            get
            {
                // The three cooling upstream-temperature properties share ChoixTempAmont.
                // Ground-water and glycol-water machines use the same enum,
                // E_Temperatures_Amont_Eau_Eau_Fr.
                return (E_Temperatures_Amont_Air_Eau_Fr)_GenerateurRefroidissement.ChoixTempAmont;
            }
            set
            {
                _GenerateurRefroidissement.ChoixTempAmont = (int)value;
            }
        }

        /// <summary>
        /// Valeurs des températures aval pour la PAC Eau de nappe/Eau en mode refroidissement (index formulaire)
        /// </summary>
        [CSTB_Data.CSTB_Data_Property(Title = "Valeurs des températures aval pour la PAC Eau de nappe/Eau en mode refroidissement", Min = "0", Max = "5", Unit = "-")]
        public E_Temperatures_Aval_Fr  Theta_Aval_Eau_nappe_Eau_Fr
        {
            get
            {
                return (E_Temperatures_Aval_Fr)_GenerateurRefroidissement.ChoixTempAval;
            }
            set
            {
                _GenerateurRefroidissement.ChoixTempAval = (int)value;
            }
        }

        /// <summary>
        /// Valeurs des températures amont pour la PAC Eau de nappe/Eau en mode refroidissement (index formulaire)
        /// </summary>
        [CSTB_Data.CSTB_Data_Property(Title = "Valeurs des températures amont pour la PAC Eau de nappe/Eau en mode refroidissement", Min = "0", Max = "5", Unit = "-")]
        public E_Temperatures_Amont_Eau_Eau_Fr Theta_Amont_Eau_nappe_Eau_Fr
        {
            get
            {
                return (E_Temperatures_Amont_Eau_Eau_Fr)_GenerateurRefroidissement.ChoixTempAmont;
            }
            set
            {
                _GenerateurRefroidissement.ChoixTempAmont = (int)value;
            }
        }

        /// <summary>
        /// Valeurs des températures aval pour la PAC Eau glycolée/Eau en mode refroidissement (index formulaire)
        /// </summary>
        [CSTB_Data.CSTB_Data_Property(Title = "Valeurs des températures aval pour la PAC Eau glycolée/Eau en mode refroidissement", Min = "0", Max = "5", Unit = "-")]
        public E_Temperatures_Aval_Fr  Theta_Aval_Eau_glycolee_Eau_Fr
        {
            get
            {
                return (E_Temperatures_Aval_Fr)_GenerateurRefroidissement.ChoixTempAval;
            }
            set
            {
                _GenerateurRefroidissement.ChoixTempAval = (int)value;
            }
        }

        /// <summary>
        /// Valeurs des températures amont pour la PAC Eau glycolée/Eau en mode refroidissement (index formulaire)
        /// </summary>
        [CSTB_Data.CSTB_Data_Property(Title = "Valeurs des températures amont pour la PAC Eau glycolée/Eau en mode refroidissement", Min = "0", Max = "5", Unit = "-")]
        public E_Temperatures_Amont_Eau_Eau_Fr Theta_Amont_Eau_glycolee_Eau_Fr
        {
            get
            {
                return (E_Temperatures_Amont_Eau_Eau_Fr)_GenerateurRefroidissement.ChoixTempAmont;
            }
            set
            {
                _GenerateurRefroidissement.ChoixTempAmont = (int)value;
            }
        }

        
        /// <summary>
        /// Arrêt de la PAC dû aux limites des températures des sources en mode refroidissement (formualire)
        /// </summary>
        [CSTB_Data.CSTB_Data_Property(Title = "Arrêt de la PAC dû aux limites des températures des sources en mode refroidissement", Min = "0", Max = "2", Unit = "-")]
        public E_Lim_Theta Lim_Theta_Fr
        {
            get
            {
                return (E_Lim_Theta)_GenerateurRefroidissement.LimTheta;
            }

            set
            {
                // Cooling only. Uses the GenPacBaseChFr enum shared with heating.
                _GenerateurRefroidissement.LimTheta = (GenPacBaseChFr.EnumLimTheta)value;
            }
        }


        /// <summary>
        /// Température minimale aval en dessous de laquelle la PAC ne peut plus fonctionner en mode refroidissement (formulaire)
        /// </summary>
        [CSTB_Data.CSTB_Data_Property(Title = "Température minimale aval en dessous de laquelle la PAC ne peut plus fonctionner en mode refroidissement", Min = "-infini", Max = "+infini", Unit = "°C")]
        public double Theta_Min_Av_Fr
        {
            get
            {
                // For cooling the limits are inverted compared with heating and ECS: the machine
                // stops below a downstream minimum and above an upstream maximum.
                return _GenerateurRefroidissement.Theta_Min_Av;
            }

            set
            {
                 _GenerateurRefroidissement.Theta_Min_Av = value;
            }
        }


        /// <summary>
        /// Température maximale amont au dessus de laquelle la PAC ne peut plus fonctionner en mode refroidissement (formulaire)
        /// </summary>
        [CSTB_Data.CSTB_Data_Property(Title = "Température maximale amont au dessus de laquelle la PAC ne peut plus fonctionner en mode refroidissement", Min = "-infini", Max = "+infini", Unit = "°C")]
        public double Theta_Max_Am_Fr
        {
            get
            {
                return _GenerateurRefroidissement.Theta_Max_Am;
            }

            set
            {
                _GenerateurRefroidissement.Theta_Max_Am = value;
            }
        }

        /// <summary>
        /// Type de fonctionnement du compresseur en mode refroidissement (index formulaire)
        /// </summary>
        [CSTB_Data.CSTB_Data_Property(Title = "Type de fonctionnement du compresseur en mode refroidissement", Min = "1", Max = "2", Unit = "-")]
        public E_Fonctionnement_Compresseur Fonctionnement_Compresseur_Fr
        {
            get
            {
                return (E_Fonctionnement_Compresseur)_GenerateurRefroidissement.Fonctionnement_Compresseur;
            }

            set
            {
                // Cooling only. Unlike the heating setter, this is not propagated to any other
                // service.
                _GenerateurRefroidissement.Fonctionnement_Compresseur =  (GenPacBaseChFr.EnumFoncCompr)value;
            }
        }


        /// <summary>
        /// Statut de la définition des performances à charge partielle en mode refroidissement (index formualire)
        /// </summary>
        [CSTB_Data.CSTB_Data_Property(Title = "Statut de la définition des performances à charge partielle en mode refroidissement", Min = "0", Max = "2", Unit = "-")]
        public E_Valeur_Declaree_Defaut Statut_Fonct_Part_Fr
        {
            get
            {
                return (E_Valeur_Declaree_Defaut)_GenerateurRefroidissement.Statut_Fonct_Part;
            }
            set
            {
                // Cooling only; heating and ECS share Statut_Fonct_Part_Ch.
                _GenerateurRefroidissement.Statut_Fonct_Part =   (GenPacBaseChFr.EnumStatutFonctPart)value; 
            }
        }


        /// <summary>
        /// Statut des valeurs utilisées pour paramétrer le fonctionnement continu en mode refroidissement (index formuaire)
        /// </summary>
        [CSTB_Data.CSTB_Data_Property(Title = "Statut des valeurs utilisées pour paramétrer le fonctionnement continu en mode refroidissement", Min = "0", Max = "2", Unit = "-")]
        public E_Valeur_Certifie_Justifiee_Defaut Statut_Fonctionnement_Continu_Fr
        {
            get
            {
                return (E_Valeur_Certifie_Justifiee_Defaut)_GenerateurRefroidissement.Statut_Fonctionnement_Continu;
            }
            set
            {
                // Cooling only; heating and ECS share Statut_Fonctionnement_Continu_Ch.
                _GenerateurRefroidissement.Statut_Fonctionnement_Continu = (GenPacBaseChFr.EnumStatutFonctContinu)value;
            }
        }

        /// <summary>
        /// Taux minimal de charge en fonctionnement continu en mode refroidissement (formualire)
        /// </summary>
        [CSTB_Data.CSTB_Data_Property(Title = "Taux minimal de charge en fonctionnement continu en mode refroidissement", Min = "0", Max = "1", Unit = "-")]
        public double LRcontmin_Fr
        {
            get
            {
                return (double)_GenerateurRefroidissement.LRContminInitial;
            }
            set
            {
                 // Cooling keeps its own minimum continuous load ratio, independent of heating and
                 // ECS.
                 _GenerateurRefroidissement.LRContminInitial = value;
            }
        }

        /// <summary>
        /// Correction de performance en fonction de la charge à LRcontmin en mode refroidissement (formulaire)
        /// </summary>
        [CSTB_Data.CSTB_Data_Property(Title = "Correction de performance en fonction de la charge à LRcontmin en mode refroidissement", Min = "0", Max = "2", Unit = "-")]
        public double CCP_LRcontmin_Fr
        {
            get
            {
                return (double)_GenerateurRefroidissement.CcpLRContminInitial;
            }
            set
            {
                 // Cooling keeps its own LRcontmin correction, independent of heating and ECS.
                 _GenerateurRefroidissement.CcpLRContminInitial = value;
            }
        }


        /// <summary>
        /// Typologie du système d'émission de froid (index formulaire)
        /// </summary>
        [CSTB_Data.CSTB_Data_Property(Title = "Typologie du système d'émission de froid", Min = "1", Max = "4", Unit = "-")]
        public E_Type_Emetteur Typo_Emetteur_Fr
        {
            get
            {
                return (E_Type_Emetteur)_GenerateurRefroidissement.Typo_Emetteur;
            }

            set
            {
                _GenerateurRefroidissement.Typo_Emetteur = (GenPacBaseChFr.EnumTypoEmetteur)value;
            }
        }

        /// <summary>
        /// Statut des données concernant l'existence de valeurs de performance certifiées ou mesurées en mode refroidissement (index formulaire)
        /// </summary>
        [CSTB_Data.CSTB_Data_Property(Title = "Statut des données concernant l'existence de valeurs de performance certifiées ou mesurées en mode refroidissement", Min = "1", Max = "2", Unit = "-")]
        public E_Existe_Valeur_Certifiee_Mesuree Statut_Donnee_Fr
        {
            get
            {
                return (E_Existe_Valeur_Certifiee_Mesuree)_GenerateurRefroidissement.StatutDonnee;
            }

            set
            {
                _GenerateurRefroidissement.StatutDonnee = (GenPacBase.EnumStatutDonnee)value;
            }
        }

        /// <summary>
        /// Valeur pivot déclarée de la performance (EER) en refroidissement lorsqu’il n’y a pas de performance 
        /// certifiée ou justifiée (entier ou décimal)
        /// </summary>
        [CSTB_Data.CSTB_Data_Property(Title = "Valeur pivot déclarée de la performance (EER) en refroidissement lorsqu’il n’y a pas de performance certifiée ou justifiée", Min = "0", Max = "+infini", Unit = "-")]
        public double Val_Eer
        {
            get
            {
                // Stored in the cooling generator's Val_EerOuCop, where it is an EER rather than a
                // COP.
                return _GenerateurRefroidissement.Val_EerOuCop;
            }

            set
            {
                _GenerateurRefroidissement.Val_EerOuCop = value;
            }
        }

        /// <summary>
        /// Valeur pivot déclarée de la puissance électrique absorbée (Pabs) en refroidissement
        /// lorsqu’il n’y a pas de performance certifiée ou justifiée (kW)
        /// </summary>
        [CSTB_Data.CSTB_Data_Property(Title = "Valeur pivot déclarée de la puissance électrique absorbée en refroidissement lorsqu’il n’y a pas de performance certifiée ou justifiée", Min = "0", Max = "+infini", Unit = "kW")]
        public double Val_Pabs_Fr
        {
            get
            {
                return _GenerateurRefroidissement.Val_Pabs;
            }

            set
            {
                _GenerateurRefroidissement.Val_Pabs = value;
            }
        }

        /// <summary>
        /// Statut de la valeur pivot en refroidissement (1: Valeur déclarée (provenant de l’enregistrement des propriétés d'un emetteur), 2: Valeur par défaut)
        /// </summary>
        [CSTB_Data.CSTB_Data_Property(Title = "Statut de la valeur pivot en refroidissement (1: Valeur déclarée, 2: Valeur par défaut)", Min = "0", Max = "2", Unit = "-")]
        public E_Valeur_Declaree_Defaut Statut_Val_Pivot_Fr
        {
            get
            {
                return (E_Valeur_Declaree_Defaut)_GenerateurRefroidissement.StatutValPivot;
            }

            set
            {
                _GenerateurRefroidissement.StatutValPivot = (GenPacBase.EnumStatutValPivot)value;
            }
        }

        #endregion

        #endregion



        #region DataContrat en explicit interface

        
        /// <summary>
        /// The IRT contract exposes Index and Name read-only.
        /// </summary>
        int IRT_Data_Generateur.Index { get { return base.Index; } }
        string IRT_Data_Generateur.Name { get { return base.Name; } }

        /// <summary>
        /// The ICOMETH contract exposes Index and Name read-write. Both contracts forward to the
        /// same base members, so a write through ICOMETH is seen through IRT.
        /// </summary>
        int ICOMETH_Data_Generateur.Index { get { return base.Index; } set { base.Index = value; } }
        string ICOMETH_Data_Generateur.Name { get { return base.Name; } set { base.Name = value; } }

        #endregion


    }//fin class
}//fin namespace
