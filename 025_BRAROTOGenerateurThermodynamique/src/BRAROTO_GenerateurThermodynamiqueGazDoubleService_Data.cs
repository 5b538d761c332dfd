/*
 * Holds the input parameters of a gas double-service thermodynamic generator, with heating (Ch)
 * and Ecs described in parallel: full-load performance, absorbed power, certification and
 * auxiliary-power matrices, pivot values, source temperature limits and part-load settings. The
 * class is exported through MEF as IData_Source_Ballon_Base_Extension and serialized by
 * XmlSerializer under its XmlRoot element. Each double[,] matrix carries XmlIgnore and travels
 * instead through a paired hidden string property. That property calls the converter helpers
 * below, which write rows separated by ';' and values separated by spaces in invariant culture.
 * The RT2012 members at the end derive fluid identifiers and a downstream temperature cap from the
 * stored settings.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using System.ComponentModel.Composition;
using System.Xml.Serialization;
using CSTB_Data;
using RT2012.Extensions;

namespace BRAROTO_GenerateurThermodynamiqueGazDoubleService
{
    /// <summary>
    /// Description of a in memory <see cref= "http://fr.wikipedia.org/wiki /Data_Transfer_Object"> Data Transfert Object </ see> for the Extension.
    /// It contains mostly CSTB_Data attributes.
    /// </summary>
    [XmlRoot("BRAROTO_GenerateurThermodynamiqueGazDoubleService")]
    [Export(typeof(IData_Source_Ballon_Base_Extension))]
    public class BRAROTO_GenerateurThermodynamiqueGazDoubleService_Data : Data_Object_Base, IData_Source_Ballon_Base_Extension
    {
        /// <summary>
        /// XmlSerializer needs this public parameterless constructor to create the object. The
        /// constructor applies none of the attribute Values, so every property starts at its CLR
        /// default (0, the enum's zero value, null arrays) until something assigns it.
        /// </summary>
        public BRAROTO_GenerateurThermodynamiqueGazDoubleService_Data()
        { }

        ~BRAROTO_GenerateurThermodynamiqueGazDoubleService_Data()
        {
        }

        // nombre de générateurs identiques
        [CSTB_Data_Property(Title = "Nombre de générateurs identiques", Value="1", Min="1" )]
        public int Rdim { get; set; }

        /// <summary>
        /// Priority indices for heating and Ecs are kept separately, each declared with Min 1.
        /// </summary>
        [CSTB_Data_Property(Title = "Indice de priorité en Chauffage", Value = "1", Min = "1")]
        public int Idpriorite_Ch { get; set; }

        [CSTB_Data_Property(Title = "Indice de priorité en Ecs", Value = "1", Min = "1")]
        public int Idpriorite_Ecs { get; set; }

        //Source amont
        [CSTB_Data_Link(Title = "Identifiant de la source amont", Link = "projet/generation/source_amont")]
        public int Id_Source_Amont { get; set; }


        // Valeurs fonctionnement double service 
        #region valeur fonctionnement double service

        #region valeurs services

        // type de Service double thermodynamique. 
        [CSTB_Data_Property(Title = "Liste des systèmes themodynamiques en fonctionnement double service", Value = "1")]
        public E_Systeme_Thermodynamique_Gaz_Double_Service Sys_Thermo_ds { get; set; }

        #endregion
        // valeur chauffage
        #region valeur chauffage

        #region valeurs perf à pleine charge
        
        // Statut de l'existance de performance certifie / mesurées
        [CSTB_Data_Property(Title = "Statut des données concernant l'existance des valeurs de performance certifiées ou mesurées en Chauffage",
                            Value = "1")]
        [CSTB_Data_Group("Performances à pleine charge")]
        public E_Existe_Valeur_Certifiee Statut_Donnee_Ch { get; set; }

        // Température de sources

        // Valeurs de sources pour machine aire/eau haute température
        [CSTB_Data_Property(Title = "Valeurs des températures aval pour la machine air/eau haute température en fonctionnement chauffage",
                            Value = "1")]
        public E_Temperatures_Aval_Air_Eau_Haute_Temperature_Ch Theta_Aval_Air_Eau_Haute_Temperature_Ch { get; set; }
        /// <summary>
        /// Source temperatures come as an aval/amont pair for each machine type. The amont enum
        /// types are shared between Ch and Ecs, while each mode has its own aval enum types.
        /// </summary>
        [CSTB_Data_Property(Title = "Valeurs des températures amont pour la machine air/eau haute température en fonctionnement chauffage",
                            Value = "1")]
        public E_Temperatures_Amont_Air_Eau_Haute_Temperature Theta_Amont_Air_Eau_Haute_Temperature_Ch  { get; set; }

        // Valeurs de sources pour machine eau glyocolée/eau haute température
        [CSTB_Data_Property(Title = "Valeurs des températures aval pour la machine eau glycolée/eau haute température en fonctionnement chauffage",
                            Value = "1")]
        public E_Temperatures_Aval_Eau_Glycolee_Eau_Haute_Temperature_Ch Theta_Aval_Eau_Glycolee_Eau_Haute_Temperature_Ch { get; set; }
        [CSTB_Data_Property(Title = "Valeurs des températures amont pour la machine eau glycolée/eau haute température en fonctionnement chauffage",
                            Value = "1")]
        public E_Temperatures_Amont_Eau_Glycolee_Eau_Haute_Temperature Theta_Amont_Eau_Glycolee_Eau_Haute_Temperature_Ch { get; set; }

        // Valeurs de sources pour machine eau/eau
        [CSTB_Data_Property(Title = "Valeurs des températures aval pour la machine eau /eau en fonctionnement chauffage",
                            Value = "1")]
        public E_Temperatures_Aval_Eau_Eau_Ch Theta_Aval_Eau_Eau_Ch { get; set; }
        [CSTB_Data_Property(Title = "Valeurs des températures amont pour la machine eau/eau en fonctionnement chauffage",
                            Value = "1")]
        public E_Temperatures_Amont_Eau_Eau Theta_Amont_Eau_Eau_Ch { get; set; }

        #region perf GUE

        /// <summary>
        /// XmlSerializer cannot handle multidimensional arrays, so the matrix is excluded with
        /// XmlIgnore and persisted through Performance_DTO_Ch. No size is enforced here: the shape
        /// comes from whatever array was assigned or string was parsed.
        /// </summary>
        [XmlIgnore]
        [CSTB_Data_Matrix(IsColored=true)]
        [CSTB_Data_Property(Title = "Matrice des performances (GUE ou EER)",
                            Value = "0",
                            Min="0")]
        public double[,] Performance_Ch 
        {
            get;
            set;
        }

        /// <summary>
        /// Serialized under the element name Performance_Ch, so the XML keeps the matrix's name,
        /// while Browsable and EditorBrowsable hide this string from property grids and
        /// IntelliSense.
        /// </summary>
        [XmlElement("Performance_Ch")]
        [System.ComponentModel.Browsable(false)]
        [System.ComponentModel.EditorBrowsable(System.ComponentModel.EditorBrowsableState.Never)]
        public string Performance_DTO_Ch
        {
            get
            {
                // Reading this requires Performance_Ch to be non-null, because the converter reads
                // its bounds. A 2×2 matrix {{1,2},{3,4}} is written as "1 2 ;3 4".
                return ConvertDouble2DArrayToString(Performance_Ch);
            }
            set
            {
                // Replaces the whole matrix with a new array sized from the text, so "1 2 ;3 4"
                // gives back the same 2×2 array. A null value throws NullReferenceException before
                // anything is assigned.
                Performance_Ch = ConvertStringToDouble2DArray(value);
            }
        }

        #endregion

        #region Perf Pabs

        /// <summary>
        /// Absorbed power for each matrix cell, in kW, persisted through Pabs_DTO_Ch in the same
        /// way as the performance matrix.
        /// </summary>
        [CSTB_Data_Matrix(IsColored = true)]
        [XmlIgnore]
        [CSTB_Data_Property(Title = "Matrice des puissances absorbées à pleine charge en chauffage",
                                   Value = "0",
                                   Unit="kW",
                                   Min = "0")]
        public double[,] Pabs_Ch { get; set; }

        /// <summary>
        /// Same hidden-string pattern as Performance_DTO_Ch, written under the element Pabs_Ch.
        /// </summary>
        [XmlElement("Pabs_Ch")]
        [System.ComponentModel.Browsable(false)]
        [System.ComponentModel.EditorBrowsable(System.ComponentModel.EditorBrowsableState.Never)]
        public string Pabs_DTO_Ch
        {
            // Throws NullReferenceException if Pabs_Ch was never assigned. Because XmlSerializer
            // reads every such string property, all eight matrices must be set before a new object
            // can be serialized.
            get { return ConvertDouble2DArrayToString(Pabs_Ch); }
            set
            {
                // Commas inside values are read as decimal points, so "0,5" parses as 0.5.
                Pabs_Ch = ConvertStringToDouble2DArray(value);
            }
        }

        #endregion

        #region matrice COR
        /// <summary>
        /// Cell indicators are declared between 0 and 2 but stored as double and parsed by the same
        /// converter. A cell like 1.5 is therefore accepted, since nothing in this class rounds or
        /// range-checks the cells.
        /// </summary>
        [XmlIgnore]
        [CSTB_Data_Matrix(IsColored = true)]
        [CSTB_Data_Property( Title = "Matrice des indiateurs de certification (1) ou de justification (2) en chauffage.",
                             Value = "0",
                             Min="0",
                             Max="2")]
        public double[,] COR_Ch { get; set; }

        /// <summary>
        /// Written under the element COR_Ch, using the same text form with space-separated values
        /// and ';' between rows.
        /// </summary>
        [XmlElement("COR_Ch")]
        [System.ComponentModel.Browsable(false)]
        [System.ComponentModel.EditorBrowsable(System.ComponentModel.EditorBrowsableState.Never)]
        public string COR_DTO_Ch
        {
            get { return ConvertDouble2DArrayToString(COR_Ch); }
            set
            {
                COR_Ch = ConvertStringToDouble2DArray(value);
            }
        }
        #endregion

        #region perf Paux_pc
        
        /// <summary>
        /// Auxiliary power at full load in kW, one value per cell, paired with Paux_pc_DTO_Ch for
        /// XML.
        /// </summary>
        [CSTB_Data_Matrix(IsColored = true)]
        [XmlIgnore]
        [CSTB_Data_Property(Title = "Matrice des puissances d’auxiliaires à pleine charge en Chauffage",
                                   Value = "0",
                                   Unit="kW",
                                   Min = "0")]
        public double[,] Paux_pc_Ch { get; set; }

        /// <summary>
        /// Hidden text form of Paux_pc_Ch, written under the element Paux_pc_Ch.
        /// </summary>
        [XmlElement("Paux_pc_Ch")]
        [System.ComponentModel.Browsable(false)]
        [System.ComponentModel.EditorBrowsable(System.ComponentModel.EditorBrowsableState.Never)]
        public string Paux_pc_DTO_Ch
        {
            get
            {
                return ConvertDouble2DArrayToString(Paux_pc_Ch);
            }
            set
            {
                Paux_pc_Ch = ConvertStringToDouble2DArray(value);
            }
        }

        #endregion

        // type de la valeur pivot 
        [CSTB_Data_Property(Title = "Statut de la valeur pivot en chauffage, 1: valeur déclarée, 2: valeur par défaut", 
                            Value = "1")]
        public E_Valeur_Declaree_Defaut Statut_Val_Pivot_Ch { get; set; }
        //valeur du pivot de GUE
        [CSTB_Data_Property(Title = "Valeur pivot déclarée de la performance (GUE ou EER) en chauffage des machines lorsqu’il n’y a pas de performance certifiée ou justifiée",
                                    Value = "0",
                                    Min = "0")]
        public double Val_GUE_Ch { get; set; }
        //valeur du Pivot de PΛS
        [CSTB_Data_Property(Title = "Valeur pivot déclarée de la puissance absorbée des machines en chauffage lorsqu’il n’y a pas de performance certifiée ou justifiée",
                                    Unit="kW",
                                    Value = "0",
                                    Min = "0")]
        public double Val_Pabs_Ch { get; set; }

        // type de la valeur pivot des auxiliaires
        [CSTB_Data_Property(Title = "Statut de la valeur pivot, 1: valeur déclarée, 2: valeur par défaut en chauffage", 
                            Value = "1")]
        public E_Valeur_Declaree_Defaut Statut_Paux_Pivot_Ch { get; set; }
        // valeur  pivot des auxiliaires
        [CSTB_Data_Property(Title = "Valeur pivot déclarée de la puissance d'auxiliaire des machines en chauffage",
                                    Unit="kW",
                                    Value = "0",
                                    Min = "0")]
        public double Val_Paux_pc_Ch { get; set; }
        #endregion

        #region températures limites de fonctionnement
        /// <summary>
        /// When this is set to Pas_de_limite, Theta_max_av_IGen ignores Theta_Max_Av_Ch.
        /// </summary>
        [CSTB_Data_Property(Title = "Arrêt de la machine dû aux limites des températures des sources en Chauffage",
                                    Value = "1")]
        [CSTB_Data_Group("Températures limites de fonctionnement")]
        public E_Lim_T Lim_Theta_Ch { get; set; }
        /// <summary>
        /// Stored as entered: nothing in this class clamps it to the declared Min of 0, and the
        /// limit of 100 is applied only when Theta_max_av_IGen is read.
        /// </summary>
        [CSTB_Data_Property(Title = "Température maximale aval au delà de laquelle la machine ne peut plus fonctionner en Chauffage",
                                    Unit="°C",
                                    Value = "0",
                                    Min="0")]
        public double Theta_Max_Av_Ch { get; set; }
        //valeur minimale en dessous de laquelle la machine ne peut plus fonctionner
        [CSTB_Data_Property(Title = "Température minimale amont en-dessous de laquelle la machine ne peut plus fonctionner en Chauffage",
                                    Unit="°C",
                                    Value = "0")]
        public double Theta_Min_Am_Ch { get; set; }
        #endregion

        #endregion

        #region valeur ECS
        #region valeur perf pleine charge

        // Création de variable pour l'interface
        [CSTB_Data_Property(Title = "Statut des données concernant l'existance des valeurs de performance certifiées ou mesurées en Ecs",
                            Value="1")]
        [CSTB_Data_Group("Performances à pleine charge")]
        public E_Existe_Valeur_Certifiee Statut_Donnee_Ecs { get; set; }
        // Température de sources

        // Valeurs de temperatures de sources pour la machine air/eau haute température
        [CSTB_Data_Property(Title="Valeurs des températures aval pour la machine air/eau haute température en fonctionnement Ecs",
                                   Value = "1")]
        public E_Temperatures_Aval_Air_Eau_Haute_Temperature_Ecs Theta_Aval_Air_Eau_Haute_Temperature_Ecs { get; set; }
        [CSTB_Data_Property( Title = "Valeurs des températures amont pour la machine air/eau haute température en fonctionnement Ecs",
                                  Value = "1")]
        public E_Temperatures_Amont_Air_Eau_Haute_Temperature Theta_Amont_Air_Eau_Haute_Temperature_Ecs { get; set; }

        // Valeurs de temperatures de source pour la machine eau glycolée/eau haute température en ECS
        [CSTB_Data_Property(Title = "Valeurs des températures aval pour la machine eau glycolée/eau haute température en fonctionnement Ecs",
                                   Value = "1")]
        public E_Temperatures_Aval_Eau_Glycolee_Eau_Haute_Temperature_Ecs Theta_Aval_Eau_Glycolee_Eau_Haute_Temperature_Ecs { get; set; }
        [CSTB_Data_Property(Title = "Valeurs des températures amont pour la machine eau glycolée/eau haute température en fonctionnement Ecs",
                                    Value = "1")]
        public E_Temperatures_Amont_Eau_Glycolee_Eau_Haute_Temperature Theta_Amont_Eau_Glycolee_Eau_Haute_Temperature_Ecs { get; set; }

        // Valeurs de temperatures de source pour la machine eau /eau en ECS
        [CSTB_Data_Property(Title = "Valeurs des températures aval pour la machine eau/eau en fonctionnement Ecs",
            Value = "1")]
        public E_Temperatures_Aval_Eau_Eau_Ecs Theta_Aval_Eau_Eau_Ecs { get; set; }
        [CSTB_Data_Property(Title = "Valeurs des températures amont pour la machine eau /eau en fonctionnement Ecs",
                                   Value = "1")]
        public E_Temperatures_Amont_Eau_Eau Theta_Amont_Eau_Eau_Ecs { get; set; }
        #region perf GUE - Ecs
        /// <summary>
        /// Kept separate from Performance_Ch. The Ch and Ecs matrices can differ in size, because
        /// each is parsed from its own string.
        /// </summary>
        [CSTB_Data_Matrix(IsColored = true)]
        [CSTB_Data_Property(Title = "Matrice des performances (GUE ou EER) en ECS",
                                   Value = "0",
                                   Min = "0")]
        [XmlIgnore]
        public double[,] Performance_Ecs { get; set; }

        /// <summary>
        /// The attributes are listed in a different order from the heating twin, but the effect is
        /// the same: a hidden string written as the element Performance_Ecs.
        /// </summary>
        [System.ComponentModel.EditorBrowsable(System.ComponentModel.EditorBrowsableState.Never)]
        [System.ComponentModel.Browsable(false)]
        [XmlElement("Performance_Ecs")]
        public string Performance_DTO_Ecs
        {
            get
            {
                return ConvertDouble2DArrayToString(Performance_Ecs);
            }
            set
            {
                // The row count equals the number of ';'-separated segments, so "1 2;" yields two
                // rows, the second all zeros.
                Performance_Ecs = ConvertStringToDouble2DArray(value);
            }
        }

        #endregion

        #region Perf Pabs - Ecs
        /// <summary>
        /// Ecs absorbed power in kW at full load.
        /// </summary>
        [CSTB_Data_Matrix(IsColored = true)]
        [XmlIgnore]
        [CSTB_Data_Property(Title = "Matrice des puissances absorbées à pleine charge en Ecs",
                                    Unit="kW",
                                   Value = "0",
                                   Min = "0")]
        public double[,] Pabs_Ecs { get; set; }

        [System.ComponentModel.Browsable(false)]
        [System.ComponentModel.EditorBrowsable(System.ComponentModel.EditorBrowsableState.Never)]
        [XmlElement("Pabs_Ecs")]
        public string Pabs_DTO_Ecs
        {
            get { return ConvertDouble2DArrayToString(Pabs_Ecs); }
            set
            {
                // Rows of uneven length are padded with zeros to the width of the widest row: "1
                // 2;3" gives {{1,2},{3,0}}.
                Pabs_Ecs = ConvertStringToDouble2DArray(value);
            }
        }

        #endregion

        #region matrice COR - ECS
        /// <summary>
        /// Ecs indicators, declared 0 to 2 like COR_Ch and equally unchecked here.
        /// </summary>
        [CSTB_Data_Matrix( IsColored = true)]
        [CSTB_Data_Property(Title= "Matrice des indiateurs de certification (1) ou de justification (2) en ecs.",
                                    Value = "0",
                                    Min="0",
                                    Max="2")]
        [XmlIgnore]
        public double[,] COR_Ecs { get; set; }

        [System.ComponentModel.Browsable(false)]
        [System.ComponentModel.EditorBrowsable(System.ComponentModel.EditorBrowsableState.Never)]
        [XmlElement("COR_Ecs")]
        public string COR_DTO_Ecs
        {
            get { return ConvertDouble2DArrayToString(COR_Ecs); }
            set
            {
                // An empty string parses to a 1×0 array, and writing that back makes the converter
                // throw ArgumentOutOfRangeException.
                COR_Ecs = ConvertStringToDouble2DArray(value);
            }
        }
        #endregion

        #region perf Paux_pc
        
        /// <summary>
        /// Ecs auxiliary power at full load in kW.
        /// </summary>
        [XmlIgnore]
        [CSTB_Data_Matrix(IsColored = true)]
        [CSTB_Data_Property(Title = "Matrice des puissances d’auxiliaires à pleine charge en Ecs",
                                   Value = "0",
                                   Unit="kW",
                                   Min = "0")]
        public double[,] Paux_pc_Ecs { get; set; }

        [XmlElement("Paux_pc_Ecs")]
        [System.ComponentModel.Browsable(false)]
        [System.ComponentModel.EditorBrowsable(System.ComponentModel.EditorBrowsableState.Never)]
        public string Paux_pc_DTO_Ecs
        {
            get
            {
                return ConvertDouble2DArrayToString(Paux_pc_Ecs);
            }
            set
            {
                Paux_pc_Ecs = ConvertStringToDouble2DArray(value);
            }
        }
        #endregion

        // type de la valeur pivot 
        [CSTB_Data_Property(Title = "Statut de la valeur pivot en Ecs, 1: valeur déclarée, 2: valeur par défaut", 
                            Value = "1")]
        public E_Valeur_Declaree_Defaut Statut_Val_Pivot_Ecs { get; set; }
        //valeur du pivot de GUE
        [CSTB_Data_Property(Title = "Valeur pivot déclarée de la performance (GUE ou EER) en ecs  des machines lorsqu’il n’y a pas de performance certifiée ou justifiée",
                                    Value = "0",
                                    Min = "0")]
        public double Val_GUE_Ecs { get; set; }
        //valeur du Pivot de PΛS
        [CSTB_Data_Property(Title = "Valeur pivot déclarée de la puissance absorbée des machines en ecs lorsqu’il n’y a pas de performance certifiée ou justifiée",
                                    Unit="kW",
                                    Value = "0",
                                    Min = "0")]
        public double Val_Pabs_Ecs { get; set; }

        // type de la valeur pivot des auxiliaires
        [CSTB_Data_Property(Title = "Statut de la valeur pivot, 1: valeur déclarée, 2: valeur par défaut en Ecs", 
                            Value = "1")]
        public E_Valeur_Declaree_Defaut Statut_Paux_Pivot_Ecs { get; set; }
        // valeur  pivot des auxiliaires
        [CSTB_Data_Property(Title = "Valeur pivot déclarée de la puissance d'auxiliaire des machines en Ecs",
                                    Unit="kW",
                                    Value = "0",
                                    Min = "0")]
        public double Val_Paux_pc_Ecs { get; set; }
        #endregion

        #region températures limites de fonctionnement
        /// <summary>
        /// When this is set to Pas_de_limite, Theta_max_av_IGen ignores Theta_Max_Av_Ecs.
        /// </summary>
        [CSTB_Data_Property(Title = "Arrêt de la machine dû aux limites des températures des sources en ecs",
                                    Value = "1")]
        [CSTB_Data_Group("Températures limites de fonctionnement")]
        public E_Lim_T Lim_Theta_Ecs { get; set; }
        /// <summary>
        /// Ecs maximum downstream temperature. While its limit is active, Theta_max_av_IGen
        /// combines it with Theta_Max_Av_Ch by taking the lower value.
        /// </summary>
        [CSTB_Data_Property(Title = "Température maximale aval au delà de laquelle la machine ne peut plus fonctionner en Ecs",
                                    Unit="°C",
                                    Value = "0",
                                    Min="0")]
        public double Theta_Max_Av_Ecs { get; set; }
        //valeur minimale en dessous de laquelle la machine ne peut plus fonctionner
        [CSTB_Data_Property(Title = "Température minimale amont en-dessous de laquelle la machine ne peut plus fonctionner en Ecs",
                                    Unit="°C",
                                    Value = "0")]
        public double Theta_Min_Am_Ecs { get; set; }
        #endregion
        #endregion

        #region fonctionnement à charge reelle

        #region CH

        /// <summary>
        /// Start of the part-load settings, which exist only for heating. Rdt_Comp, Pertes_40deg
        /// and Paux0 sit outside the CH region and have no Ch/Ecs split.
        /// </summary>
        [CSTB_Data_Group("Fonctionnement à charge réelle")]
        [CSTB_Data_Property(Title = "Statut de la définition des performances à charge partielle",
                            Value = "1")]
        public E_Valeur_Declaree_Defaut Statut_Bruleur_Ch { get; set; }

        [CSTB_Data_Property(Title = "Le mode de fonctionnement du brûleur",
                                        Value = "1")]
        public E_Fonctionnement_Bruleur Fonctionnement_Bruleur_Ch { get; set; }

        // Valeurs ? déclarées ou par défaut
        [CSTB_Data_Property(Title = "Valeurs déclarées et par défaut",
                                    Value = "1")]
        public E_Valeur_Declaree_Defaut Statut_Echangeur { get; set; }

        /// <summary>
        /// Declared with Value 0, unlike most enum properties here, which declare 1.
        /// </summary>
        [CSTB_Data_Property(Title = "Echangeur eau chauffage ou fumeés",
                                   Value = "0")]
        public E_Oui_Non Echangeur_Eau_Ch_Fumee { get; set; }


        [CSTB_Data_Property(Title = "Statut des valeurs utilisées pour paramétrer le fonctionnement continu",
                                   Value = "1")]
        public E_Valeur_Certifie_Justifiee_Defaut Statut_Autres_Donnees_Ch { get; set; }
        
        /// <summary>
        /// A fraction of full load, declared between 0 and 1. CCP_LRcontmin_Ch, declared between 0
        /// and 2, gives the correction at this load.
        /// </summary>
        [CSTB_Data_Property(Title = "Taux minimal de charge en fonctionnement continu",
                                   Value = "0",
                                   Min="0",
                                   Max="1")]
        public double LRcontmin_Ch { get; set; }

        [CSTB_Data_Property(Title = "Correction performance en fonction de la charge à LRcontmin",
                                   Value = "0",
                                   Min="0",
                                   Max="2")]
        public double CCP_LRcontmin_Ch { get; set; }

        // Système d'émission
        [CSTB_Data_Property(Title = "Typologies du système d'émission pour le chaffage",
                                    Value = "1")]
        public E_Emetteur Typo_Emetteur_Ch { get; set; }

        #endregion
        // limites de fonction sont dans la température de fonctionnement max et min

        // Rendement global
        [CSTB_Data_Property(Title = "Rendement sur PCI de combustion du gaz (en %)",
                            Value = "0",
                            Min="0",
                            Max="150")]
        public double Rdt_Comp { get; set; }

        // Pertes de la machine en FA
        // Il ne faudra évidemment pas confondre cette variable avec les perfts de la vapo à la charge part.
        [CSTB_Data_Property(Title = "Pertes_40deg de la machine durant les phases arrêt",
                             Value = "0", 
                             Unit="W",
                             Min="0")]
        public double Pertes_40deg { get; set; }
        // puissance auxiliaire à charge nulle
        [ CSTB_Data_Property(Title = "Puissances d’auxiliaires à charge nulle",
                                   Value = "0",
                                   Unit="W",
                                   Min="0")]
        public double Paux0 { get; set; }
        #endregion
        #endregion

        #region interface RT2012
        /// <summary>
        /// The downstream fluid is fixed: the getter always returns Fl_Eau and there is no setter,
        /// so no stored value affects it and XmlSerializer skips it.
        /// </summary>
        public E_Id_Fluide Id_Fl_Aval { get { return E_Id_Fluide.Fl_Eau; } }

        /// <summary>
        /// The upstream fluid follows Sys_Thermo_ds. The air/eau high-temperature system maps to
        /// Fl_Air, the enum's default value to Fl_Eau_Glycole, and every other value to Fl_Eau.
        /// </summary>
        public RT_Id_Fl_Amont Id_Fl_Amont
        {
            get {
                
                if (this.Sys_Thermo_ds == E_Systeme_Thermodynamique_Gaz_Double_Service.gahp_air_eau_haute_temperature)
                {
                    return RT_Id_Fl_Amont.Fl_Air;
                }
                // This compares with default(...) rather than with a named member. The zero-valued
                // member, which is also the value of a never-assigned property, therefore maps to
                // glycol water. The air test above runs first and wins if the air member is that
                // default.
                if (this.Sys_Thermo_ds == default(E_Systeme_Thermodynamique_Gaz_Double_Service))
                {
                    return RT_Id_Fl_Amont.Fl_Eau_Glycole;
                }
                // le double service gaz s'affiche comme une eau/eau, car il est plus simple à paramétrer en réhabilitation
                return RT_Id_Fl_Amont.Fl_Eau;
            }
        }

        /// <summary>
        /// Unlike the matrices, a one-dimensional array is handled by XmlSerializer directly, so it
        /// has no string twin. It stays null until assigned.
        /// </summary>
        public double[] Val_Temp_Aval { get; set; }

        // type fonctionnement (exterieur, solaire, geothermie, chaleur récupéré, machine ballons)
        public RT_Types_Fonctionnements_Generateur Id_Fou_Gen { get { return RT_Types_Fonctionnements_Generateur.doubleservice; } }

        /// <summary>
        /// Writes each value in invariant culture followed by a space, then drops the final space,
        /// so {1.5, 2} gives "1.5 2". An empty array leaves nothing to remove, and Remove(-1, 1)
        /// throws ArgumentOutOfRangeException.
        /// </summary>
        protected string ConvertDoubleArrayToString(double[] anArray)
        {
            StringBuilder stringValue = new StringBuilder();
            // Invariant culture makes '.' the decimal separator whatever the machine's culture, so
            // text written under a culture that uses ',' still parses back.
            System.Globalization.CultureInfo anEnCultureInfo
                                  = System.Globalization.CultureInfo.InvariantCulture;

            for (int i = 0; i < anArray.Length; i++)
            {
                stringValue.Append(anArray[i].ToString(anEnCultureInfo) + " ");
            }
            // Delete the extra space at the end of the string
            stringValue = stringValue.Remove(stringValue.Length - 1, 1);
            return stringValue.ToString();
        }

        /// <summary>
        /// Splits on spaces and drops empty entries, so repeated spaces are harmless. Each token is
        /// parsed in invariant culture after ',' is turned into '.', so "1,5 2" gives {1.5, 2}. A
        /// non-numeric token throws FormatException, and null throws NullReferenceException.
        /// </summary>
        protected double[] ConvertStringToDoubleArray(string anArray)
        {
            var anValues = anArray.Split(new char[] { ' ' }, StringSplitOptions.RemoveEmptyEntries);
            var anArrayDouble = new double[anValues.Length];
            var index = 0;
            foreach (var anValue in anValues)
            {
                anArrayDouble[index] = double.Parse(anValue.Trim().Replace(",", "."),
                                                       System.Globalization.CultureInfo.InvariantCulture);
                index++;
            }
            return anArrayDouble;
        }

        /// <summary>
        /// Inverse of ConvertDouble2DArrayToString: ';' separates rows and spaces separate values.
        /// Empty segments are kept as rows, the column count is the width of the widest row, and
        /// missing cells stay 0. The result's shape therefore depends only on the text; an empty
        /// string yields a 1×0 array.
        /// </summary>
        protected double[,] ConvertStringToDouble2DArray(string anArray)
        {
            var anValues = anArray.Split(new char[] { ';' });
            var anList = new List<String[]>();
            // Transfert each Line into new table
            foreach (var anValue in anValues)
            {
                anList.Add(anValue.Split(new char[] { ' ' }, StringSplitOptions.RemoveEmptyEntries));
            }

            // Width of the widest row. Max never sees an empty sequence, because Split always
            // returns at least one segment.
            var indexColone = anList.Select(column => column.Count()).Max();
            // Counts every segment, including the empty one left after a trailing ';'.
            var indexRow = anValues.Count();
            var anArrayDouble = new double[indexRow, indexColone];
            var counter = 0;
            System.Globalization.CultureInfo anEnCultureInfo = System.Globalization.CultureInfo.InvariantCulture;

            foreach (var anTableair in anList)
            {
                // The column index restarts for each row, while counter tracks the row.
                var indexLine = 0;
                foreach (var anElement in anTableair)
                {
                    anArrayDouble[counter, indexLine] = double.Parse(anElement.Trim().Replace(",", "."), anEnCultureInfo);
                    indexLine++;
                }
                counter++;
            }
            return anArrayDouble;
        }

        /// <summary>
        /// Each value gets a trailing space and each row a trailing ';', then the last two
        /// characters (the final space and ';') are removed. {{1,2},{3,4}} becomes "1 2 ;3 4",
        /// which ConvertStringToDouble2DArray reads back as the same 2×2 array. With no rows, or a
        /// single row of zero columns, fewer than two characters remain and Remove throws
        /// ArgumentOutOfRangeException.
        /// </summary>
        protected string ConvertDouble2DArrayToString(double[,] anArray)
        {
            var sbValue = new StringBuilder();
            System.Globalization.CultureInfo anEnCultureInfo = System.Globalization.CultureInfo.InvariantCulture;
            // GetUpperBound gives the last index, hence the <= test. For dimension lengths of 2
            // and 3 it returns 1 and 2.
            for (int index = 0; index <= anArray.GetUpperBound(0); index++)
            {
                for (int index2 = 0; index2 <= anArray.GetUpperBound(1); index2++)
                {
                    sbValue.Append(anArray[index, index2].ToString(anEnCultureInfo) + " ");
                }
                sbValue.Append(";");
            }
            // Delete the extra space at the end of the string
            sbValue = sbValue.Remove(sbValue.Length - 2, 2);
            return sbValue.ToString();
        }

        /// <summary>
        /// Float twin of ConvertStringToDouble2DArray, with the same rules: ';' between rows,
        /// space-separated values, ',' read as '.', and shorter rows padded with 0.
        /// </summary>
        protected float[,] ConvertStringToFloat2DArray(string anArray)
        {
            var anValues = anArray.Split(new char[] { ';' });
            var anList = new List<String[]>();
            foreach (var anValue in anValues)
            {
                anList.Add(anValue.Split(new char[] { ' ' }, StringSplitOptions.RemoveEmptyEntries));
            }
            var indexColone = anList.Select(column => column.Count()).Max();

            var indexRow = anValues.Count();
            var anArrayFloat = new float[indexRow, indexColone];
            var counter = 0;
            System.Globalization.CultureInfo anEnCultureInfo = System.Globalization.CultureInfo.InvariantCulture;
            foreach (var anTableair in anList)
            {
                var indexLine = 0;
                foreach (var anElement in anTableair)
                {
                    // float.Parse rounds each value to single precision, so "0.1" becomes the
                    // nearest float rather than the double 0.1.
                    anArrayFloat[counter, indexLine] = float.Parse(anElement.Trim().Replace(",", "."),
                                                                            anEnCultureInfo);
                    indexLine++;
                }
                counter++;
            }
            return anArrayFloat;
        }

        /// <summary>
        /// Float twin of ConvertDouble2DArrayToString. It produces the same text form with ';'
        /// between rows and throws on the same empty shapes.
        /// </summary>
        protected string ConvertFloat2DArrayToString(float[,] anArray)
        {
            var stringValue = new StringBuilder();
            System.Globalization.CultureInfo anEnCultureInfo = System.Globalization.CultureInfo.InvariantCulture;
            for (int index = 0; index <= anArray.GetUpperBound(0); index++)
            {
                for (int index2 = 0; index2 <= anArray.GetUpperBound(1); index2++)
                {
                    stringValue.Append(anArray[index, index2].ToString(anEnCultureInfo) + " ");
                }
                stringValue.Append(";");
            }

            // Delete the extra space at the end of the string
            stringValue = stringValue.Remove(stringValue.Length - 2, 2);
            return stringValue.ToString();
        }

        /// <summary>
        /// Writes space-separated integers and removes the final space. An empty array throws
        /// ArgumentOutOfRangeException at the Remove.
        /// </summary>
        protected string ConvertIntArrayToString(int[] anArray)
        {
            var stringValue = new StringBuilder();
            System.Globalization.CultureInfo anEnCultureInfo = System.Globalization.CultureInfo.InvariantCulture;
            for (int i = 0; i < anArray.Length; i++)
            {
                stringValue.Append(anArray[i].ToString(anEnCultureInfo) + " ");
            }
            // Delete the extra space at the end of the string
            stringValue = stringValue.Remove(stringValue.Length - 1, 1);
            return stringValue.ToString();
        }

        /// <summary>
        /// There is no ',' to '.' replacement here, so a token like "1,5" makes int.Parse throw
        /// FormatException.
        /// </summary>
        protected int[] ConvertStringToIntArray(string anArray)
        {
            var anValues = anArray.Split(new char[] { ' ' }, StringSplitOptions.RemoveEmptyEntries);
            var anArrayDouble = new int[anValues.Length];
            var index = 0;
            foreach (var anValue in anValues)
            {
                anArrayDouble[index] = int.Parse(anValue.Trim(), System.Globalization.CultureInfo.InvariantCulture);
                index++;
            }
            return anArrayDouble;
        }

        /// <summary>
        /// Integer twin of ConvertStringToDouble2DArray: ';' between rows, padding with 0 to the
        /// widest row, and no comma handling.
        /// </summary>
        protected int[,] ConvertStringToInt2DArray(string anArray)
        {
            var anValues = anArray.Split(new char[] { ';' });
            var anList = new List<String[]>();
            foreach (var anValue in anValues)
            {
                anList.Add(anValue.Split(new char[] { ' ' }, StringSplitOptions.RemoveEmptyEntries));
            }
            var indexColone = anList.Select(column => column.Count()).Max();
                   
            var indexRow = anValues.Count();

            var anArrayInt = new int[indexRow, indexColone];
            var counter = 0;

            System.Globalization.CultureInfo anEnCultureInfo = System.Globalization.CultureInfo.InvariantCulture;

            foreach (var anTableair in anList)
            {
                var indexLine = 0;
                foreach (var anElement in anTableair)
                {
                    anArrayInt[counter, indexLine] = int.Parse(anElement.Trim(), anEnCultureInfo);
                    indexLine++;
                }
                counter++;
            }
            return anArrayInt;
        }

        /// <summary>
        /// Integer twin of ConvertDouble2DArrayToString: {{1,2},{3,4}} gives "1 2 ;3 4".
        /// </summary>
        protected string ConvertInt2DArrayToString(int[,] anArray)
        {
            var stringValue = new StringBuilder();
            System.Globalization.CultureInfo anEnCultureInfo = System.Globalization.CultureInfo.InvariantCulture;

            for (int index = 0; index <= anArray.GetUpperBound(0); index++)
            {
                for (int index2 = 0; index2 <= anArray.GetUpperBound(1); index2++)
                {
                    stringValue.Append(anArray[index, index2].ToString(anEnCultureInfo) + " ");
                }
                stringValue.Append(";");
            }
            // Delete the extra space at the end of the string
            stringValue = stringValue.Remove(stringValue.Length - 2, 2);
            return stringValue.ToString();
        }

        /// <summary>
        /// The downstream temperature cap starts at 100 °C and is lowered by each mode whose limit
        /// is active. For example, a heating limit of 55 with the hot water limit set to Pas_de_limite gives
        /// 55. With both limits set to Pas_de_limite, the result stays 100.
        /// </summary>
        public double Theta_max_av_IGen
        {
            // The two limits are checked independently, so with both active the lower one wins: a
            // heating limit of 55 and an Ecs limit of 65 give 55.
            get
            {
                // Also acts as the ceiling for any active limit: an active limit of 120 still
                // yields 100.
                double anValue = 100;
                if (this.Lim_Theta_Ch != E_Lim_T.Pas_de_limite)
                {
                    // An active limit whose temperature was never set is 0, which drives the cap
                    // to 0.
                    anValue = Math.Min(anValue, this.Theta_Max_Av_Ch);
                }
                if (this.Lim_Theta_Ecs != E_Lim_T.Pas_de_limite)
                {
                    anValue = Math.Min(anValue, this.Theta_Max_Av_Ecs);
                }
                return anValue;
            }
            
        }
        #endregion interface RT2012
    }
}
