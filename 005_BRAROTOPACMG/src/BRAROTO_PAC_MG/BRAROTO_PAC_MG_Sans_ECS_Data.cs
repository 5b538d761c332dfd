/*
 * Holds the inputs of a gas-engine air-to-air heat pump generator for heating and cooling, and
 * turns declared or default full-load data into complete matrices indexed by temperature. Settable
 * properties hold the inputs. Getter-only ones return constants for energy type, operating mode,
 * fluids, temperature-set choices and pivot statuses. Each two-dimensional matrix is left out of
 * XML and carried by a string companion converted through Outils_Data, so loading a file fills the
 * matrices through those strings. Both Create_Matrices methods build fixed temperature vectors,
 * validate or seed one pivot cell, fill empty cells from it with fixed ratios, then convert
 * absorbed and auxiliary power from kW to W. They read no instance state: everything comes in
 * through parameters and goes out through ref arguments.
 */
using CSTB_Data;
using ELTAZA;
using RT2012.Extensions;
using RT2012.Extensions.Enums;
using System;
using System.ComponentModel;
using System.ComponentModel.Composition;
using System.Xml.Serialization;

namespace BRAROTO_PAC_MG
{
    /// <summary>
    /// Classe contenant l'ensemble des données propres à l'extension BRAROTO_PAC_MG_Sans_ECS
    /// </summary>
    [System.ComponentModel.Composition.Export(typeof(IData_Generateur_Instantane_Extension))]
    [XmlRootAttribute("BRAROTO_PAC_MG")]
    public class BRAROTO_PAC_MG_Sans_ECS_Data : CSTB_Data.Data_Object_Base, IData_Generateur_Thermodynamique
    {
        /// <summary>
        /// Parameterless constructor, needed by XmlSerializer and by MEF to create the exported
        /// part. It sets nothing, so numbers start at 0, enums at their zero value and arrays at
        /// null until a caller or a loaded file fills them.
        /// </summary>
        public BRAROTO_PAC_MG_Sans_ECS_Data()
        {
        }

        /// <summary>
        /// Finalizer body is empty and releases nothing.
        /// </summary>
        ~BRAROTO_PAC_MG_Sans_ECS_Data()
        {
        }

        #region "Interface IData_Generateur_Instantane_Extension"
        #region "Propriétés Générateur"
        /// <summary>
        /// Plain stored value with no check; neither matrix builder below reads it.
        /// </summary>
        public double Qrep { get; set; }

        //  0 : Electrique; 2 : Gaz; 3 : Gazole; 5 : DPGN; 6 : Fioul; 20 : PAC réversible; 30 : PAC Air_Eau réversible.
        public RT_Types_Energies Id_En_Gen {
            // Getter only, so this generator always reports gas whatever a caller or a file holds,
            // and XmlSerializer writes nothing for it.
            get { return RT_Types_Energies.Gaz; }
        }
        // Identifiant fonctionnement Générateur
        // 5 : Chauffage et refroidissement
        // 18 : ECS
        // 26 : Froid de procédé
        public RT_Types_Fonctionnements_Generateur Id_Fou_Gen
        {
            // Constant heating-and-cooling mode, consistent with the class carrying both a heating
            // (_Ch) and a cooling (_Fr) matrix builder.
            get { return RT_Types_Fonctionnements_Generateur.Chauffage_Refroidissement; }
        }
        //Exterieur(2)
        public E_Id_Fluide Id_Fl_Aval
        {
            // Constant: the downstream fluid is always outdoor air, independent of any input.
            get { return E_Id_Fluide.AirExterieur; }
            //8 : Immergé, 1 : Extérieur (air)  2  : Extérieur(ou sortie collecteur), 14 : Ventilation, 3 : Ventilation neuve, 4 : Ventilation double flux, 5 : Géocollecteur, 6  : Sonde, 7  : Nappe souterraine, 9  : Mur, 10 : Plafond, 11 : Interétage, 17 : Plancher, 12 : Circuit chauffage/froid, 30 : Ventilation + Géocollecteur, 13 : Ventilation + GLHE, 15 :  échangeur à plaques en variable, 16 : échangeur à plaques marche continue, 21 : échangeur primaire chauffage à plaques (température constante), 22 : échangeur primaire chaufffage à plaques (consigne variable), 23 : échangeur bouclage ECS à plaques, 20 : échangeur primaire chauffage à plaques (fonctionnement en 2 étages : 20 + 22).
        }
        //Variable Toutes émissions
        public RT_Id_Fl_Amont Id_Fl_Amont
        {
            // Constant: the upstream fluid is always extracted air.
            get { return RT_Id_Fl_Amont.AirExtrait; }
            //13 : Ventilation neuve et extrait sans recyclage (air neuf uniquement), 14 : Ventilation double flux sans recyclage (air neuf uniquement), 15 : Eau provenant émission recyclage froid gainable, 16 : Eau provenant émission recyclage radiateur eau chaude, 17: Eau provenant émission recyclage plancher chauffant, 18 : Eau provenant émission recyclage plafond modulaire, 19 : Eau provenant émission recyclage poutre froide, 20 : Eau provenant émission recyclage plafond chauffant, 39 : Eau retour ballon thermo/accu, 40 : Eau retour ballon thermo/accu + PAC, 41 : Eau retour PAC, 42 : Eau retour échangeur idéal, 10 : Ventilation recyclage froid gainable, 11 : Ventilation neuve et extrait, 12 : Ventilation double flux
        }

        /// <summary>
        /// Temperature vectors are stored as given. Nothing here keeps N_Theta_Aval and
        /// N_Theta_Amont equal to their lengths, so code that sets an array must also set its
        /// count.
        /// </summary>
        public double[] Theta_Aval { get; set; }

        public double[] Theta_Amont { get; set; }

        /// <summary>
        /// Count stored independently of Theta_Aval.Length.
        /// </summary>
        public int N_Theta_Aval { get; set; }

        public int N_Theta_Amont { get; set; }

        /// <summary>
        /// Always -3. The heating builder receives an engine-only upstream temperature as its last
        /// argument and, in the declared case, writes it into slot 1 of the upstream vector.
        /// </summary>
        public double Theta_am_moteur_seul
        {
            get
            {
                // -3 °
                return -3;
            }
        }

        // Variables Générateur Instantanée
        public double Theta_max_av_IGen { get; set; }

        /// <summary>
        /// Downstream temperature bounds stored as plain values; nothing checks that the minimum
        /// stays below the maximum.
        /// </summary>
        public double Theta_min_av_IGen { get; set; }
        #endregion "Propriétés Générateur"
        #endregion "Interface IData_Generateur_Instantane_Extension"

        #region "Corrections : Implémentation de l'extension IData_Generateur_Instantane_Extension"
        #region "Chauffage"
        #region "Enoncés Paramétriques"

        /// <summary>
        /// Number of identical machines. The minimum of 1 exists only in the attribute; the setter
        /// itself accepts 0 or negatives.
        /// </summary>
        [CSTB_Data_GroupAttribute("Paramètres généraux")]
        [CSTB_Data_PropertyAttribute(Value = "1", Min = "1", Title = "Nombre de machines identiques")]
        public int Rdim { get; set; }


        /// <summary>
        /// Integer link to an upstream source entry named by the attribute path; this class stores
        /// it and never resolves it.
        /// </summary>
        [CSTB_Data_LinkAttribute(Link = "projet/generation/source_amont", Title = "Identifiant de la source amont")]
        public int Id_Source_Amont { get; set; }

        /// <summary>
        /// Heating and cooling priorities are separate, so one machine can rank differently in each
        /// mode. Both are plain ints with no check in the setter.
        /// </summary>
        [CSTB_Data_PropertyAttribute(Value = "1", Min = "1", Title = "Indice de priorité en Chauffage")]
        public int Idpriorite_Ch { get; set; }

        [CSTB_Data_PropertyAttribute(Value = "1", Min = "1", Title = "Indice de priorité en refroidissement")]
        public int Idpriorite_Fr { get; set; }

        /// <summary>
        /// The heating builder takes a full-load status as the int Statut_Donnee: 1 uses declared
        /// matrices, 2 builds from pivot values, and any other value leaves every output cell at
        /// zero.
        /// </summary>
        [CSTB_Data_PropertyAttribute(Value = "1", Title = "Statut des performances à pleine charge renseignées")]
        [CSTB_Data_GroupAttribute("CHAUFFAGE : Fonctionnement à pleine charge")]
        public E_Existe_Valeur_Certifiee Statut_Donnee_PC_Ch { get; set; }

        /// <summary>
        /// Constant: always the pc option. The upstream heating set and both cooling sets below
        /// return pc as well.
        /// </summary>
        [CSTB_Data_PropertyAttribute(Value = "1", Title = "Valeurs des températures aval pour la machine air/air moteur gaz en fonctionnement chauffage")]
        public E_Temperatures_Aval_Air_Extrait_Air_Recycle Theta_Aval_Air_Air_Ch
        {
            get
            {
                return E_Temperatures_Aval_Air_Extrait_Air_Recycle.pc;
            }
        }

        [CSTB_Data_PropertyAttribute(Value = "1", Title = "Valeurs des températures amont pour la machine air/air moteur gaz en fonctionnement chauffage")]
        public E_Temperatures_Amont_Air_Extrait_Air_Recycle Theta_Amont_Air_Air_Ch
        {
            get
            {
                return E_Temperatures_Amont_Air_Extrait_Air_Recycle.pc;
            }
        }

        /// <summary>
        /// Heating performance matrix, rows for downstream and columns for upstream temperatures. A
        /// matrix passed as GUE with Statut_Donnee 1 must be 5x5. XmlIgnore is needed because
        /// XmlSerializer cannot write multidimensional arrays; GUE_DTO carries the data instead.
        /// </summary>
        [CSTB_Data_PropertyAttribute(Value = "0", Min = "0", Title = @"Matrice des performances en mode chauffage selon les températures amont et aval avant correction", Unit = "kW")]
        [CSTB_Data_MatrixAttribute(IsColored = true)]
        [XmlIgnore]
        public double[,] GUE { get; set; }

        /// <summary>
        /// String mirror of GUE for XML. It is hidden from property grids and editors and written
        /// under element name GUE, so the file keeps the matrix name.
        /// </summary>
        [System.ComponentModel.Browsable(false)]
        [System.ComponentModel.EditorBrowsable(EditorBrowsableState.Never)]
        [XmlElement("GUE")]
        public string GUE_DTO
        {
            // Each read serializes the current GUE again, so there is no cached string to keep in
            // sync.
            get { return Outils_Data.InstancePartagee.ConvertDouble2DArrayToString(GUE); }
            // Each write replaces GUE with a newly parsed array; this setter is the path by which
            // a loaded file fills the matrix.
            set { GUE = Outils_Data.InstancePartagee.ConvertStringToDouble2DArray(value); }
        }

        /// <summary>
        /// Indicator matrix for heating. A matrix of this kind passed as COR keeps a cell with code
        /// 1 and lowers it by 10 % with code 2. Any other code is accepted only beside a zero cell.
        /// The cells are stored as double even though only whole codes are meaningful.
        /// </summary>
        [CSTB_Data_PropertyAttribute(Value = "0", Min = "0", Max = "2", Title = "Matrice des indicateurs de certification (1) ou de justification (2). en chauffage")]
        [CSTB_Data_MatrixAttribute(IsColored = true)]
        [XmlIgnore]
        public double[,] Statut_Ch { get; set; }
        /// <summary>
        /// String companion of Statut_Ch under element Statut_Ch; it reads and writes the same way
        /// as GUE_DTO.
        /// </summary>
        [System.ComponentModel.Browsable(false)]
        [System.ComponentModel.EditorBrowsable(EditorBrowsableState.Never)]
        [XmlElement("Statut_Ch")]
        public string Statut_DTO_Ch
        {
            get { return Outils_Data.InstancePartagee.ConvertDouble2DArrayToString(Statut_Ch); }
            set { Statut_Ch = Outils_Data.InstancePartagee.ConvertStringToDouble2DArray(value); }
        }

        /// <summary>
        /// Absorbed gas power in kW. The builders copy an input of this kind into a new output
        /// before scaling by 1000, so the array held here stays in kW.
        /// </summary>
        [CSTB_Data_PropertyAttribute(Value = "0", Min = "0", Title = "Matrice des puissances absorbées en gaz selon les températures amont et aval en chauffage", Unit = "kW")]
        [CSTB_Data_MatrixAttribute(IsColored = true)]
        [XmlIgnore]
        public double[,] Pabs_Ch { get; set; }
        /// <summary>
        /// String companion of Pabs_Ch under element Pabs_Ch.
        /// </summary>
        [System.ComponentModel.Browsable(false)]
        [System.ComponentModel.EditorBrowsable(EditorBrowsableState.Never)]
        [XmlElement("Pabs_Ch")]
        public string Pabs_Ch_DTO
        {
            get { return Outils_Data.InstancePartagee.ConvertDouble2DArrayToString(Pabs_Ch); }
            set { Pabs_Ch = Outils_Data.InstancePartagee.ConvertStringToDouble2DArray(value); }
        }

        /// <summary>
        /// Full-load auxiliary power for heating, in kW. Only the builder's output copy gets the 10
        /// % reduction and the conversion to W; this array is left as it is.
        /// </summary>
        [CSTB_Data_PropertyAttribute(Value = "0", Min = "0", Title = "Matrice des puissances électriques d’auxiliaires absorbées en chauffage", Unit = "kW")]
        [CSTB_Data_MatrixAttribute(IsColored = true)]
        [XmlIgnore]
        public double[,] Paux_uext_Ch { get; set; }
        [System.ComponentModel.Browsable(false)]
        [System.ComponentModel.EditorBrowsable(EditorBrowsableState.Never)]
        [XmlElement("Paux_uext_Ch")]
        public string Paux_uext_Ch_DTO
        {
            get { return Outils_Data.InstancePartagee.ConvertDouble2DArrayToString(Paux_uext_Ch); }
            set { Paux_uext_Ch = Outils_Data.InstancePartagee.ConvertStringToDouble2DArray(value); }
        }
        #endregion "Enoncés Paramétriques"
        #region "Enoncés Experts"

        // Valeurs en sortie : toutes disjointes (sauf Val_GUE)
        // Val_Theta_Aval
        // Val_Theta_Amont
        // Matrice_Performances
        // Matrice_Puissance_Absorbee_Pleine_Charge
        // Matrice_Puissance_Auxi_Pleine_Charge
        // Val_GUE
        [CSTB_Data_PropertyAttribute(Value = "1", Title = "Statut de la valeur pivot Val_GUE_pivot")]
        public RT_Valeur_Declaree_Defaut Statut_Val_GUE_Pivot { get; set; }

        //Performance chauffage
        [CSTB_Data_PropertyAttribute(Value = "0", Min = "0", Title = "Valeur pivot déclarée des machines en mode chauffage lorsqu'il n'y a pas de performance certifiée ou justifiée")]
        public double Val_GUE_pivot { get; set; }

        /// <summary>
        /// Fixed status: the heating absorbed-power pivot is always declared-not-justified. It has
        /// no setter and is kept out of XML.
        /// </summary>
        [XmlIgnore]
        public RT_Valeur_Declaree_Defaut Statut_Val_Pabs_Pivot_Ch
        {
            get { return RT_Valeur_Declaree_Defaut.Declaree_Non_Justifiee; }
        }

        /// <summary>
        /// Pivot absorbed power in kW. Passed as Val_Pabs with Statut_Donnee 2, it must be non-zero
        /// or the builder throws.
        /// </summary>
        [CSTB_Data_PropertyAttribute(Value = "0", Min = "0", Title = "Valeur pivot déclarée de la puissance absorbée en gaz lorsqu'il n'y a pas de performance certifiée ou justifiée en chauffage", Unit = "kW")]
        public double Val_Pabs_pivot_Ch { get; set; }

        /// <summary>
        /// The builder's matching int is Statut_Paux_Pivot. With 1 it uses Val_Paux_pc; with any
        /// other value it falls back to a share of absorbed power.
        /// </summary>
        [CSTB_Data_PropertyAttribute(Value = "1", Title = "Statut de la valeur pivot Val_Paux_pivot_Ch en chauffage")]
        public RT_Valeur_Declaree_Defaut Statut_Val_Paux_uext_Pivot_Ch { get; set; }

        // Puissance électrique d'auxiliaires absorbée
        [CSTB_Data_PropertyAttribute(Value = "0", Min = "0", Title = "Valeur déclarée de la puissance electrique d'auxiliaires lorsqu'il n'y a pas de performance certifiée ou justifiée en chauffage", Unit = "kW")]
        public double Val_Paux_uext_Pivot_Ch { get; set; }


        /// <summary>
        /// Inner auxiliary status and value for heating are stored only; neither matrix builder
        /// here uses them.
        /// </summary>
        [CSTB_Data_PropertyAttribute(Value = "1", Title = "Statut de la valeur Paux_uint_Ch en chauffage")]
        public RT_Valeur_Declaree_Defaut Statut_Paux_uint_Ch { get; set; }

        [CSTB_Data_PropertyAttribute(Value = "0", Min = "0", Title = "Valeur déclarée de la puissance electrique d'auxiliaires lorsqu'il n'y a pas de performance certifiée ou justifiée en chauffage", Unit = "kW")]
        public double Paux_uint_Ch { get; set; }
        #endregion "Enoncés Experts"

        #region "Entrées Complémentaires"
        #region "Little"

        /// <summary>
        /// Real-load heating inputs from here on are only stored; neither matrix builder reads
        /// them.
        /// </summary>
        [CSTB_Data_PropertyAttribute(Value = "1", Title = "Type de fonctionnement du moteur en chauffage")]
        [CSTB_Data_GroupAttribute("CHAUFFAGE : Fonctionnement à charge réelle")]
        public E_Fonctionnement_Moteur Fonct_Moteur_Ch { get; set; }

        [CSTB_Data_PropertyAttribute(Value = "1", Title = "Statut des valeurs utilisées pour paramétrer le fonctionnement continu")]
        public E_Valeur_Certifie_Justifiee_Defaut Statut_CP_Ch { get; set; }

        /// <summary>
        /// Minimum continuous load ratio, expected between 0 and 1 per the attribute; the setter
        /// does not clamp it.
        /// </summary>
        [CSTB_Data_PropertyAttribute(Value = "0", Min = "0", Max = "1", Title = "Taux minimal de charge en fonctionnement continu")]
        public double LRcontmin_Ch { get; set; }

        /// <summary>
        /// Performance correction at LRcontmin_Ch, bounded 0 to 2 in the attribute and stored as
        /// given.
        /// </summary>
        [CSTB_Data_PropertyAttribute(Value = "0", Min = "0", Max = "2", Title = "Correction performance en fonction de la charge à LRcontmin")]
        public double CCP_LRcontmin_Ch { get; set; }

        [CSTB_Data_PropertyAttribute(Value = "0", Min = "0", Max = "2", Title = "Statut de la saisie de la puissance d’auxiliaires à charge nulle en chauffage")]
        public E_Valeur_Certifie_Justifiee_Defaut Statut_Paux0_Ch { get; set; }

        /// <summary>
        /// Zero-load auxiliary power in kW, paired with Statut_Paux0_Ch.
        /// </summary>
        [CSTB_Data_PropertyAttribute(Value = "0", Min = "0", Title = "Puissances d’auxiliaires à charge nulle", Unit = "kW")]
        public double Paux0_Ch { get; set; }

        #endregion "Little"
        #endregion "Entrées Complémentaires"
        #endregion "Chauffage"
        #region "Refroidissement"
        #region "Enoncés Paramétriques"
        /// <summary>
        /// Cooling full-load status; the cooling builder gives its Statut_Donnee the same 1 / 2
        /// meaning as in heating.
        /// </summary>
        [CSTB_Data_PropertyAttribute(Value = "1", Title = "Statut des performances à pleine charge renseignées")]
        [CSTB_Data_GroupAttribute("REFROIDISSEMENT : Fonctionnement à pleine charge")]
        public E_Existe_Valeur_Certifiee Statut_Donnee_PC_Fr { get; set; }

        /// <summary>
        /// Constant: always pc, like its upstream counterpart below.
        /// </summary>
        [CSTB_Data_PropertyAttribute(Value = "1", Title = "Valeurs des températures aval pour la machine air/air moteur gaz en fonctionnement refroidissement")]
        public E_Temperatures_Aval_Air_Exterieur_Air_Recycle_Fr Theta_Aval_Air_Air_Fr
        {
            get
            {
                return E_Temperatures_Aval_Air_Exterieur_Air_Recycle_Fr.pc;
            }
        }

        [CSTB_Data_PropertyAttribute(Value = "1", Title = "Valeurs des températures amont pour la machine air/air moteur gaz en fonctionnement refroidissement")]
        public E_Temperatures_Amont_Air_Exterieur_Air_Recycle_Fr Theta_Amont_Air_Air_Fr
        {
            get
            {
                return E_Temperatures_Amont_Air_Exterieur_Air_Recycle_Fr.pc;
            }
        }

        /// <summary>
        /// Cooling performance matrix. When declared, the cooling builder needs 4 rows (downstream
        /// 22, 27, 32, 37 °C) by 5 columns (upstream 5 to 45 °C). It is left out of XML for the
        /// same reason as GUE.
        /// </summary>
        [CSTB_Data_PropertyAttribute(Value = "0", Min = "0", Title = @"Matrice des performances en mode refroidissement selon les températures amont et aval avant correction", Unit = "kW")]
        [CSTB_Data_MatrixAttribute(IsColored = true)]
        [XmlIgnore]
        public double[,] EER { get; set; }

        /// <summary>
        /// String form of EER under element EER; reading serializes again, writing replaces the
        /// array.
        /// </summary>
        [System.ComponentModel.Browsable(false)]
        [System.ComponentModel.EditorBrowsable(EditorBrowsableState.Never)]
        [XmlElement("EER")]
        public string EER_DTO
        {
            get { return Outils_Data.InstancePartagee.ConvertDouble2DArrayToString(EER); }
            set { EER = Outils_Data.InstancePartagee.ConvertStringToDouble2DArray(value); }
        }

        /// <summary>
        /// Cooling indicator matrix with the same 1 / 2 codes as Statut_Ch.
        /// </summary>
        [CSTB_Data_PropertyAttribute(Value = "0", Min = "0", Max = "2", Title = "Matrice des indicateurs de certification (1) ou de justification (2). en refroidissement")]
        [CSTB_Data_MatrixAttribute(IsColored = true)]
        [XmlIgnore]
        public double[,] Statut_Fr { get; set; }
        [System.ComponentModel.Browsable(false)]
        [System.ComponentModel.EditorBrowsable(EditorBrowsableState.Never)]
        [XmlElement("Statut_Fr")]
        public string Statut_DTO_Fr
        {
            get { return Outils_Data.InstancePartagee.ConvertDouble2DArrayToString(Statut_Fr); }
            set { Statut_Fr = Outils_Data.InstancePartagee.ConvertStringToDouble2DArray(value); }
        }

        /// <summary>
        /// Absorbed gas power for cooling in kW, with the same 4x5 shape requirement as EER when
        /// declared.
        /// </summary>
        [CSTB_Data_PropertyAttribute(Value = "0", Min = "0", Title = "Matrice des puissances absorbées en gaz selon les températures amont et aval en refroidissement", Unit = "kW")]
        [CSTB_Data_MatrixAttribute(IsColored = true)]
        [XmlIgnore]
        public double[,] Pabs_Fr { get; set; }
        [System.ComponentModel.Browsable(false)]
        [System.ComponentModel.EditorBrowsable(EditorBrowsableState.Never)]
        [XmlElement("Pabs_Fr")]
        public string Pabs_Fr_DTO
        {
            get { return Outils_Data.InstancePartagee.ConvertDouble2DArrayToString(Pabs_Fr); }
            set { Pabs_Fr = Outils_Data.InstancePartagee.ConvertStringToDouble2DArray(value); }
        }

        /// <summary>
        /// Cooling auxiliary power matrix in kW, carried in XML by the string companion below.
        /// </summary>
        [CSTB_Data_PropertyAttribute(Value = "0", Min = "0", Title = "Matrice des puissances électriques d’auxiliaires absorbées en refroidissement", Unit = "kW")]
        [CSTB_Data_MatrixAttribute(IsColored = true)]
        [XmlIgnore]
        public double[,] Paux_uext_Fr { get; set; }
        [System.ComponentModel.Browsable(false)]
        [System.ComponentModel.EditorBrowsable(EditorBrowsableState.Never)]
        [XmlElement("Paux_uext_Fr")]
        public string Paux_uext_Fr_DTO
        {
            get { return Outils_Data.InstancePartagee.ConvertDouble2DArrayToString(Paux_uext_Fr); }
            set { Paux_uext_Fr = Outils_Data.InstancePartagee.ConvertStringToDouble2DArray(value); }
        }

        /// <summary>
        /// Status of the cooling performance pivot. The cooling builder's Statut_EER_Pivot reads 1
        /// as a declared value and anything else as the default.
        /// </summary>
        [CSTB_Data_PropertyAttribute(Value = "1", Title = "Statut de la valeur pivot Val_EER_pivot")]
        public RT_Valeur_Declaree_Defaut Statut_Val_EER_Pivot { get; set; }

        // Val_EER
        // Valeur pivot déclarée
        // Ecran expert
        // Généralisation et obligatoire
        // Unité W/W, numeric
        //Performance refroidissement

        [CSTB_Data_PropertyAttribute(Value = "0", Min = "0", Title = "Valeur pivot déclarée des machines en mode refroidissement lorsqu'il n'y a pas de performance certifiée ou justifiée")]
        public double Val_EER_pivot { get; set; }

        /// <summary>
        /// Fixed status: the cooling absorbed-power pivot is always declared-not-justified, with no
        /// setter and no XML output.
        /// </summary>
        [XmlIgnore]
        public RT_Valeur_Declaree_Defaut Statut_Val_Pabs_Pivot_Fr
        {
            get { return RT_Valeur_Declaree_Defaut.Declaree_Non_Justifiee; }
        }

        //Valeur pivot déclarée
        //Ecran expert
        //Généralisation et obligatoire
        //Unité kW, numeric
        [CSTB_Data_PropertyAttribute(Value = "0", Min = "0", Title = "Valeur pivot déclarée de la puissance absorbée en gaz lorsqu'il n'y a pas de performance certifiée ou justifiée en refroidissement", Unit = "kW")]
        public double Val_Pabs_pivot_Fr { get; set; }

        /// <summary>
        /// Status of the cooling auxiliary pivot; the builder treats 1 as declared and any other
        /// value as the default.
        /// </summary>
        [CSTB_Data_PropertyAttribute(Value = "1", Title = "Statut de la valeur pivot Val_Paux_pivot_Fr en refroidissement")]
        public RT_Valeur_Declaree_Defaut Statut_Val_Paux_uext_Pivot_Fr { get; set; }

        //Puissance électrique d'auxiliaires absorbée
        //Valeur pivot déclarée
        //Ecran expert
        //Généralisation et obligatoire
        //Unité kW, numeric
        [CSTB_Data_PropertyAttribute(Value = "0", Min = "0", Title = "Valeur pivot déclarée de la puissance electrique d'auxiliaires lorsqu'il n'y a pas de performance certifiée ou justifiée en refroidissement", Unit = "kW")]
        public double Val_Paux_uext_Pivot_Fr { get; set; }

        /// <summary>
        /// Inner auxiliary status and value for cooling are stored only; no builder here uses them.
        /// </summary>
        [CSTB_Data_PropertyAttribute(Value = "0", Title = "Statut de la valeur Paux_uint_Fr en refroidissement")]
        public RT_Valeur_Declaree_Defaut Statut_Paux_uint_Fr { get; set; }

        //Puissance électrique d'auxiliaires absorbée
        [CSTB_Data_PropertyAttribute(Value = "0", Min = "0", Title = "Valeur déclarée de la puissance electrique d'auxiliaires lorsqu'il n'y a pas de performance certifiée ou justifiée en refroidissement", Unit = "kW")]
        public double Paux_uint_Fr { get; set; }
        #endregion "Enoncés Paramétriques"
        #region "Entrées Complémentaires"
        #region "Little"
        /// <summary>
        /// Real-load cooling inputs mirror the heating ones and are only stored.
        /// </summary>
        [CSTB_Data_PropertyAttribute(Value = "1", Title = "Type de fonctionnement du moteur en refroidissement")]
        [CSTB_Data_GroupAttribute("REFROIDISSEMENT : Fonctionnement à charge réelle")]
        public E_Fonctionnement_Moteur Fonct_Moteur_Fr { get; set; }

        [CSTB_Data_PropertyAttribute(Value = "1", Title = "Statut des valeurs utilisées pour paramétrer le fonctionnement continu")]
        public E_Valeur_Certifie_Justifiee_Defaut Statut_CP_Fr { get; set; }

        /// <summary>
        /// Minimum continuous load ratio for cooling, expected between 0 and 1 and not clamped.
        /// </summary>
        [CSTB_Data_PropertyAttribute(Value = "0", Min = "0", Max = "1", Title = "Taux minimal de charge en fonctionnement continu")]
        public double LRcontmin_Fr { get; set; }

        [CSTB_Data_PropertyAttribute(Value = "0", Min = "0", Max = "2", Title = "Correction performance en fonction de la charge à LRcontmin")]
        public double CCP_LRcontmin_Fr { get; set; }

        [CSTB_Data_PropertyAttribute(Value = "0", Min = "0", Max = "2", Title = "Statut de la saisie de la puissance d’auxiliaires à charge nulle en refroidissement")]
        public E_Valeur_Certifie_Justifiee_Defaut Statut_Paux0_Fr { get; set; }

        /// <summary>
        /// Zero-load auxiliary power for cooling, in kW.
        /// </summary>
        [CSTB_Data_PropertyAttribute(Value = "0", Min = "0", Title = "Puissances d’auxiliaires à charge nulle", Unit = "kW")]
        public double Paux0_Fr { get; set; }

        #endregion "Little"
        #endregion "Entrées Complémentaires"

        #endregion "Refroidissement"

        #endregion

        #region "Matrice Pac Gaz C(tem int)_(tem ext)V(au neuf)"

        /// <summary>
        /// Construction des matrices de données "GUE", "Pabs" "Paux" pour la "PAC à moteur gaz Air-Air"
        /// </summary>
        /// <param name="Name">Identifiant générateur</param>
        /// <param name="Statut_Donnee">1 : Matrice déclarée; 2 : Valeurs par défaut</param>
        /// <param name="Statut_GUE_Pivot">1 : Valeur déclarée non justifié; 0 : Valeur par défaut</param>
        /// <param name="Val_Pabs">Puissance absorbée à pleine charge (en kW)</param>
        /// <param name="Val_GUE">Coefficient de performance nominal (réf T° Amont moteur/int = 7°C)</param>
        /// <param name="GUE_util_max">Coefficient de performance maximum pouvant être pris en compte</param>
        /// <param name="Statut_Paux_Pivot">1 : Valeur déclarée de la PAux à pleine charge; 0 : Valeur par défaut</param>
        /// <param name="Val_Paux_pc">Puissance d'auxiliaires à pleine charge</param>
        /// <param name="Pabs">Matrice puissance absorbée à pleine charge</param>
        /// <param name="GUE">Matrice des coefficients de performance</param>
        /// <param name="Paux_pc">Matrice des puissances d'auxiliaires pour un fonctionnement à pleine charge</param>
        /// <param name="COR">Matrice des indicateurs de corrections</param>
        /// <param name="Val_Temp_Amont">Vecteur des valeurs des températures Amont</param>
        /// <param name="Val_Temp_Aval">Vecteur des valeurs des températures Aval</param>
        /// <param name="Matrice_Performances">Matrice des coefficients de performance</param>
        /// <param name="Matrice_Puissance_Absorbee_Pleine_Charge">Matrice puissance absorbée à pleine charge</param>
        /// <param name="Matrice_Puissance_Auxi_Pleine_Charge">Matrice des puissances d'auxiliaires</param>
        /// <param name="lChoix_Temps_Aval">Choix des températures aval dispo opt_1 = .false. et opt_2 = .true.</param>
        /// <param name="lChoix_Temps_Amont">Choix des températures amont dispo opt_1 = .false. et opt_2 = .true. </param>
        /// <param name="aTheta_am_moteur_seul">Température de l'air amont du moteur pour modélisation</param>
        public void Create_Matrices_Pac_Gaz_air_exterieur_air_Ch(string Name, int Statut_Donnee,
                                                             int Statut_GUE_Pivot, double Val_Pabs,
                                                             double Val_GUE, double GUE_util_max, int Statut_Paux_Pivot,
                                                             double Val_Paux_pc, double[,] Pabs, double[,] GUE,
                                                             double[,] Paux_pc, double[,] COR,
                                                             ref double[] Val_Temp_Amont, ref double[] Val_Temp_Aval,
                                                             ref double[,] Matrice_Performances, ref double[,] Matrice_Puissance_Absorbee_Pleine_Charge,
                                                             ref double[,] Matrice_Puissance_Auxi_Pleine_Charge,
                                                             int lChoix_Temps_Aval,
                                                             int lChoix_Temps_Amont,
                                                             double aTheta_am_moteur_seul)
        {
            // Row index 3 is 20 °C in Val_Temp_Aval. Every heating default is derived from cell
            // [3,3], so changing either temperature vector means moving these indices too.
            int nbPivot_Aval = 3;   // 20 °C
            // Column index 3 is 7 °C in Val_Temp_Amont.
            int nbPivot_Amont = 3;  // 7 °C

            // Rapports selon la température amont (colonnes)
            double rapport_perf_amont_m7 = 0.75;
            // Upstream ratios multiply column 3 of the same row for -7, 2 and 20 °C. The -15 °C
            // column instead copies the -7 °C cell with ratio 1, so when both start empty, -15 °C
            // ends equal to -7 °C.
            double rapport_perf_amont_2 = 0.8;
            double rapport_perf_amont_20 = 1.1;
            double rapport_perf_amont_m15 = 1;

            // Absorbed-power ratios rise as upstream air gets colder (1.35 at -7 °C, 1.15 at 2 °C)
            // and fall to 0.9 at 20 °C, all relative to column 3.
            double rapport_pabs_amont_m7 = 1.35;
            double rapport_pabs_amont_2 = 1.15;
            double rapport_pabs_amont_20 = 0.9;
            double rapport_pabs_amont_m15 = 1;

            // Auxiliary ratios are 0.3 at -7 °C, 0.65 at 2 °C and 1 at 20 °C. Because -15 °C takes
            // 0.3 of the -7 °C cell, an empty row ends there at 0.09 of its 7 °C cell.
            double rapport_paux_amont_m7 = 0.3;
            double rapport_paux_amont_2 = 0.65;
            double rapport_paux_amont_20 = 1;
            double rapport_paux_amont_m15 = 0.3;

            // Rapports selon la température aval (lignes)
            double rapport_perf_aval_15 = 0.97;
            // Downstream ratios carry the pivot into the other rows of column 3. Performance peaks
            // at the 20 °C pivot row (implicit 1) and drops to 0.91 at 5 °C.
            double rapport_perf_aval_25 = 0.92;
            double rapport_perf_aval_10 = 0.94;
            double rapport_perf_aval_5 = 0.91;

            // Absorbed power rises as downstream temperature drops below 20 °C, up to 1.15 at 5
            // °C; at 25 °C it keeps the pivot value.
            double rapport_pabs_aval_15 = 1.05;
            double rapport_pabs_aval_25 = 1;
            double rapport_pabs_aval_10 = 1.1;
            double rapport_pabs_aval_5 = 1.15;

            // All auxiliary downstream ratios are 1, so every empty cell of column 3 copies the
            // auxiliary pivot.
            double rapport_paux_aval_15 = 1;
            double rapport_paux_aval_25 = 1;
            double rapport_paux_aval_10 = 1;
            double rapport_paux_aval_5 = 1;

            // Définition du vecteur Température Amont
            Val_Temp_Amont = new double[] { -15, -7,  2,  7, 20 };
            // Définition du vecteur Température Aval
            Val_Temp_Aval = new double[] { 5, 10, 15, 20, 25 };
            // These lengths (5 and 5) drive both the size checks and the fill loops.
            int nbTemp_Amont = Val_Temp_Amont.Length;
            int nbTemp_Aval = Val_Temp_Aval.Length;
            // Définition des matrices
            Matrice_Performances = new double[nbTemp_Aval, nbTemp_Amont];
            // Outputs are always newly allocated and zero-filled, whatever the caller passed by
            // ref; zero is the marker the fill steps use for an empty cell. If Statut_Donnee is
            // neither 1 nor 2, no branch runs, the pivot stays 0, and every output cell ends as 0.
            Matrice_Puissance_Absorbee_Pleine_Charge = new double[nbTemp_Aval, nbTemp_Amont];
            Matrice_Puissance_Auxi_Pleine_Charge = new double[nbTemp_Aval, nbTemp_Amont];

            // Vérification de la concordances entre les dimensions des matrices et les tableaux temp aval/amont
            if (Statut_Donnee == 1)
            {
                // Size checks run only for declared data: each input matrix must be exactly 5x5. A
                // null matrix fails here, before any pivot test.
                if (GUE.GetLength(0) != nbTemp_Aval)
                    throw new Exception("La matrice des performances doit avoir " + nbTemp_Aval + " lignes pour cette machine. ");
                if (GUE.GetLength(1) != nbTemp_Amont)
                    throw new Exception("La matrice des performances doit avoir " + nbTemp_Amont + " colonnes pour cette machine. ");
                if (Pabs.GetLength(0) != nbTemp_Aval)
                    throw new Exception("La matrice des puissances absorbées doit avoir " + nbTemp_Aval + " lignes pour cette machine. ");
                if (Pabs.GetLength(1) != nbTemp_Amont)
                    throw new Exception("La matrice des puissances absorbées performances doit avoir " + nbTemp_Amont + " colonnes pour cette machine. ");
                if (COR.GetLength(0) != nbTemp_Aval)
                    throw new Exception("La matrice des indiateurs de certification doit avoir " + nbTemp_Aval + " lignes pour cette machine. ");
                if (COR.GetLength(1) != nbTemp_Amont)
                    throw new Exception("La matrice des indiateurs de certification doit avoir " + nbTemp_Amont + " colonnes pour cette machine. ");
                if (Paux_pc.GetLength(0) != nbTemp_Aval)
                    throw new Exception("La matrice des puissances d'auxiliares doit avoir " + nbTemp_Aval + " lignes pour cette machine. ");
                if (Paux_pc.GetLength(1) != nbTemp_Amont)
                    throw new Exception("La matrice des puissances d'auxiliares doit avoir " + nbTemp_Amont + " colonnes pour cette machine. ");
            }
            // Génération des matrices en fonction des données saisies
            // Cas Déclaré
            if (Statut_Donnee == 1)
            {
                // Vérification des valeurs 'pivot' des matrices
                if (Pabs[nbPivot_Aval, nbPivot_Amont] == 0)
                    throw new Exception("Générateur: " + Name + ", La valeur 'pivot' de la matrice  des puissances absorbées à pleine charge est nulle");
                // A declared matrix must carry its own pivot. A zero there throws instead of being
                // filled, since every filled cell derives from it.
                if (GUE[nbPivot_Aval, nbPivot_Amont] == 0)
                    throw new Exception("Générateur: " + Name + ", La valeur 'pivot' de la matrice  des performances est nulle");
                // Pivots are checked in the order Pabs, GUE, Paux_pc, so the first zero in that
                // order is the one reported.
                if (Paux_pc[nbPivot_Aval, nbPivot_Amont] == 0)
                    throw new Exception("Générateur: " + Name + ", La valeur 'pivot' de la matrice  des puissances d'auxiliares à pleine charge est nulle");
                // Verification des valeurs aux limites des matrices
                double[] lIndiceTemperatureAval = Outils_Prepro_Generateur.InstancePartagee.extractTemps_Aval_Air_Exterieur_Air_Recycle(lChoix_Temps_Aval);
                // Index vectors for the chosen temperature options come from
                // Outils_Prepro_Generateur; the same pair serves all four checks below.
                double[] lIndiceTemperatureAmont = Outils_Prepro_Generateur.InstancePartagee.extractTemps_Amont_Air_Exterieur_Air_Recycle(lChoix_Temps_Amont);
                // A false result means the matrix has non-zero cells outside the needed
                // temperatures. GUE, Pabs, COR and Paux_pc are checked in that order, and the
                // first failure throws. These checks still see -7 at index 1 of Val_Temp_Amont.
                if (!Outils_Prepro_Generateur.InstancePartagee.checkValeursDefauts(GUE,
                        Val_Temp_Aval,
                        Val_Temp_Amont,
                        lIndiceTemperatureAval,
                        lIndiceTemperatureAmont))
                    throw new Exception("Générateur: " + Name + ", certaines valeurs de la matrice Performance en dehors de celles nécessaires ne sont pas nulles");
                if (!Outils_Prepro_Generateur.InstancePartagee.checkValeursDefauts(Pabs,
                        Val_Temp_Aval,
                        Val_Temp_Amont,
                        lIndiceTemperatureAval,
                        lIndiceTemperatureAmont))
                    throw new Exception("Générateur: " + Name + ", certaines valeurs de la matrice Pabs en dehors de celles nécessaires ne sont pas nulles");
                if (!Outils_Prepro_Generateur.InstancePartagee.checkValeursDefauts(COR,
                       Val_Temp_Aval,
                       Val_Temp_Amont,
                       lIndiceTemperatureAval,
                       lIndiceTemperatureAmont))
                    throw new Exception("Générateur: " + Name + ", certaines valeurs de la matrice COR en dehors de celles nécessaires ne sont pas nulles");
                if (!Outils_Prepro_Generateur.InstancePartagee.checkValeursDefauts(Paux_pc,
                        Val_Temp_Aval,
                        Val_Temp_Amont,
                        lIndiceTemperatureAval,
                        lIndiceTemperatureAmont))
                    throw new Exception("Générateur: " + Name + ", certaines valeurs de la matrice Paux_pc en dehors de celles nécessaires ne sont pas nulles");


                // Only in the declared case, and only after the checks, the -7 °C entry is
                // replaced by aTheta_am_moteur_seul; the default case returns the vector with -7.
                // Matrix columns do not move, so column 1 now stands for that temperature.
                Val_Temp_Amont[1] = aTheta_am_moteur_seul;
                // Remplissage des matrices 'pivot'
                for (int i = 0; i < Matrice_Puissance_Absorbee_Pleine_Charge.GetLength(0); i++)
                    for (int j = 0; j < Matrice_Puissance_Absorbee_Pleine_Charge.GetLength(1); j++)
                        Matrice_Puissance_Absorbee_Pleine_Charge[i, j] = Pabs[i, j];
                // Copying into the new outputs leaves the caller's GUE, Pabs and Paux_pc untouched
                // by the corrections and the conversion to W below.
                for (int i = 0; i < Matrice_Performances.GetLength(0); i++)
                    for (int j = 0; j < Matrice_Performances.GetLength(1); j++)
                        Matrice_Performances[i, j] = GUE[i, j];
                for (int i = 0; i < Matrice_Puissance_Auxi_Pleine_Charge.GetLength(0); i++)
                    for (int j = 0; j < Matrice_Puissance_Auxi_Pleine_Charge.GetLength(1); j++)
                        Matrice_Puissance_Auxi_Pleine_Charge[i, j] = Paux_pc[i, j];

                // Gestions des Corrections
                for (int i = 0; i < COR.GetLength(0); i++)
                    for (int j = 0; j < COR.GetLength(1); j++)
                    {
                        // Code 2 lowers a performance cell by 10 %, so 1.30 becomes 1.17; code 1
                        // keeps it. Any other code throws only if the cell is non-zero, so empty
                        // cells may carry 0. They are filled by the ratio steps after this loop
                        // and are therefore never reduced.
                        if (COR[i, j] == 2)
                            Matrice_Performances[i, j] = 0.9 * Matrice_Performances[i, j];
                        else if (COR[i, j] != 1 && Matrice_Performances[i, j] != 0)
                            throw new Exception("Les valeur de cette matrices sont à choisir parmi 1 et 2");
                    }
                // The same rule applies to auxiliary power. Absorbed power is never corrected by
                // COR.
                for (int i = 0; i < COR.GetLength(0); i++)
                    for (int j = 0; j < COR.GetLength(1); j++)
                    {
                        if (COR[i, j] == 2)
                            Matrice_Puissance_Auxi_Pleine_Charge[i, j] = 0.9 * Matrice_Puissance_Auxi_Pleine_Charge[i, j];
                        else if (COR[i, j] != 1 && Matrice_Puissance_Auxi_Pleine_Charge[i, j] != 0)
                            throw new Exception("Les valeur de cette matrices sont à choisir parmi 1 et 2");
                    }
            }
            // Cas Defaut
            else if (Statut_Donnee == 2)
            {
                // Remplissage valeur pivot pour Matrice des puissances absorbées
                if (Val_Pabs != 0)
                    Matrice_Puissance_Absorbee_Pleine_Charge[nbPivot_Aval, nbPivot_Amont] = Val_Pabs;
                else
                    throw new Exception("Générateur: " + Name + ", La valeur 'pivot' de la matrice  des puissances absorbées à pleine charge est nulle");

                // Remplissage valeur pivot pour la Matrice des performances 
                if (Statut_GUE_Pivot == 1)    // Valeur déclarée non justifiée
                {
                    // A declared performance pivot of zero throws rather than falling back to the
                    // default.
                    if (Val_GUE == 0)
                        throw new Exception("Générateur: " + Name + ", La valeur 'pivot' de la matrice  des performances est nulle");
                    // The pivot is 80 % of Val_GUE, capped at GUE_util_max: Val_GUE 1.5 with a cap
                    // of 1.4 gives min(1.2, 1.4) = 1.2.
                    Matrice_Performances[nbPivot_Aval, nbPivot_Amont] = Math.Min(0.8 * Val_GUE, GUE_util_max);
                }
                else  //0  Valeur par défaut
                {
                    // Any Statut_GUE_Pivot other than 1, not only 0, lands here: 80 % of
                    // GUE_util_max, so 1.4 gives 1.12.
                    Matrice_Performances[nbPivot_Aval, nbPivot_Amont] = 0.8 * GUE_util_max;
                }

                // Remplissage partie Auxiliaires
                double lPabs_defaut = 0.03 * Val_Pabs;
                // Cas Explicite
                if (Statut_Paux_Pivot == 1)
                {
                    // Saisie d'une valeur d'auxiliaire pivot incohérente
                    if (Val_Paux_pc == 0)
                        throw new Exception("Générateur: " + Name + ", La valeur 'pivot' de la matrice des puissances d'auxiliares à pleine charge est nulle");
                    // The declared auxiliary pivot is raised by 20 % and never falls below 3 % of
                    // absorbed power. With Val_Pabs 10 kW the floor is 0.3 kW, so Val_Paux_pc 0.2
                    // gives max(0.24, 0.3) = 0.3, and 0.5 gives 0.6.
                    Matrice_Puissance_Auxi_Pleine_Charge[nbPivot_Aval, nbPivot_Amont] = Math.Max(1.2 * Val_Paux_pc, lPabs_defaut);
                }
                // Cas Défaut
                else
                {
                    // The default auxiliary pivot is 1.2 × 3 % = 3.6 % of absorbed power, 0.36 kW
                    // for a 10 kW pivot. In this branch only pivot cells are set; everything else
                    // is filled below.
                    Matrice_Puissance_Auxi_Pleine_Charge[nbPivot_Aval, nbPivot_Amont] = 1.2 * lPabs_defaut;
                }
            }

            // Remplissage des matrices grâce aux différentes équations
            // Performances : colonne amont 7 °C à partir de la valeur pivot
            // Aval 5 °C
            if (Matrice_Performances[0, 3] == 0)
                Matrice_Performances[0, 3] = Matrice_Performances[nbPivot_Aval, nbPivot_Amont] * rapport_perf_aval_5;
            // Aval 10 °C
            if (Matrice_Performances[1, 3] == 0)
                Matrice_Performances[1, 3] = Matrice_Performances[nbPivot_Aval, nbPivot_Amont] * rapport_perf_aval_10;
            // Aval 15 °C
            if (Matrice_Performances[2, 3] == 0)
                Matrice_Performances[2, 3] = Matrice_Performances[nbPivot_Aval, nbPivot_Amont] * rapport_perf_aval_15;
            // Aval 25 °C
            if (Matrice_Performances[4, 3] == 0)
                Matrice_Performances[4, 3] = Matrice_Performances[nbPivot_Aval, nbPivot_Amont] * rapport_perf_aval_25;

            // Each row fills its empty cells from column 3 of the same row, which is why the
            // column-3 step above runs first. Column 0 comes last because it reads column 1.
            // Non-zero cells are left as they are. Trace from a 1.2 pivot: [0,3] = 1.2 × 0.91 =
            // 1.092, [0,1] = 0.819, [0,0] = 0.819, [0,2] = 0.8736, [0,4] = 1.2012.
            for (int v = 0; v < nbTemp_Aval; v++)
            {
                // Amont -7 °C
                if (Matrice_Performances[v, 1] == 0)
                    Matrice_Performances[v, 1] = Matrice_Performances[v, 3] * rapport_perf_amont_m7;
                // Amont 2 °C
                if (Matrice_Performances[v, 2] == 0)
                    Matrice_Performances[v, 2] = Matrice_Performances[v, 3] * rapport_perf_amont_2;
                // Amont 20 °C
                if (Matrice_Performances[v, 4] == 0)
                    Matrice_Performances[v, 4] = Matrice_Performances[v, 3] * rapport_perf_amont_20;
                // Amont -15 °C
                if (Matrice_Performances[v, 0] == 0)
                    Matrice_Performances[v, 0] = Matrice_Performances[v, 1] * rapport_perf_amont_m15;
            }

            // Puissances absorbées
            // Aval 5 °C
            if (Matrice_Puissance_Absorbee_Pleine_Charge[0, 3] == 0)
                Matrice_Puissance_Absorbee_Pleine_Charge[0, 3] = Matrice_Puissance_Absorbee_Pleine_Charge[nbPivot_Aval, nbPivot_Amont] * rapport_pabs_aval_5;
            // Aval 10 °C
            if (Matrice_Puissance_Absorbee_Pleine_Charge[1, 3] == 0)
                Matrice_Puissance_Absorbee_Pleine_Charge[1, 3] = Matrice_Puissance_Absorbee_Pleine_Charge[nbPivot_Aval, nbPivot_Amont] * rapport_pabs_aval_10;
            // Aval 15 °C
            if (Matrice_Puissance_Absorbee_Pleine_Charge[2, 3] == 0)
                Matrice_Puissance_Absorbee_Pleine_Charge[2, 3] = Matrice_Puissance_Absorbee_Pleine_Charge[nbPivot_Aval, nbPivot_Amont] * rapport_pabs_aval_15;
            // Aval 25 °C
            if (Matrice_Puissance_Absorbee_Pleine_Charge[4, 3] == 0)
                Matrice_Puissance_Absorbee_Pleine_Charge[4, 3] = Matrice_Puissance_Absorbee_Pleine_Charge[nbPivot_Aval, nbPivot_Amont] * rapport_pabs_aval_25;


            // Absorbed power fills the same way while still in kW. With a 10 kW pivot, [0,3] =
            // 11.5, [0,1] = 11.5 × 1.35 = 15.525, and [0,0] copies it.
            for (int v = 0; v < nbTemp_Aval; v++)
            {
                // Amont -7 °C
                if (Matrice_Puissance_Absorbee_Pleine_Charge[v, 1] == 0)
                    Matrice_Puissance_Absorbee_Pleine_Charge[v, 1] = Matrice_Puissance_Absorbee_Pleine_Charge[v, 3] * rapport_pabs_amont_m7;
                // Amont 2 °C
                if (Matrice_Puissance_Absorbee_Pleine_Charge[v, 2] == 0)
                    Matrice_Puissance_Absorbee_Pleine_Charge[v, 2] = Matrice_Puissance_Absorbee_Pleine_Charge[v, 3] * rapport_pabs_amont_2;
                // Amont 20 °C
                if (Matrice_Puissance_Absorbee_Pleine_Charge[v, 4] == 0)
                    Matrice_Puissance_Absorbee_Pleine_Charge[v, 4] = Matrice_Puissance_Absorbee_Pleine_Charge[v, 3] * rapport_pabs_amont_20;
                // Amont -15 °C
                if (Matrice_Puissance_Absorbee_Pleine_Charge[v, 0] == 0)
                    Matrice_Puissance_Absorbee_Pleine_Charge[v, 0] = Matrice_Puissance_Absorbee_Pleine_Charge[v, 1] * rapport_pabs_amont_m15;
            }
            // Conversion to W runs only after every cell is filled, because the fill tests compare
            // against zero and the ratios are unitless. So 15.525 kW becomes 15525 W. Performance
            // cells are never converted.
            for (int k = 0; k < nbTemp_Aval; k++)
                for (int l = 0; l < nbTemp_Amont; l++)
                    Matrice_Puissance_Absorbee_Pleine_Charge[k, l] *= 1000;  // Conversion en W


            // Puissances Auxiliaires

            // Aval 5 °C
            if (Matrice_Puissance_Auxi_Pleine_Charge[0, 3] == 0)
                Matrice_Puissance_Auxi_Pleine_Charge[0, 3] = Matrice_Puissance_Auxi_Pleine_Charge[nbPivot_Aval, nbPivot_Amont] * rapport_paux_aval_5;
            // Aval 10 °C
            if (Matrice_Puissance_Auxi_Pleine_Charge[1, 3] == 0)
                Matrice_Puissance_Auxi_Pleine_Charge[1, 3] = Matrice_Puissance_Auxi_Pleine_Charge[nbPivot_Aval, nbPivot_Amont] * rapport_paux_aval_10;
            // Aval 15 °C
            if (Matrice_Puissance_Auxi_Pleine_Charge[2, 3] == 0)
                Matrice_Puissance_Auxi_Pleine_Charge[2, 3] = Matrice_Puissance_Auxi_Pleine_Charge[nbPivot_Aval, nbPivot_Amont] * rapport_paux_aval_15;
            // Aval 25 °C
            if (Matrice_Puissance_Auxi_Pleine_Charge[4, 3] == 0)
                Matrice_Puissance_Auxi_Pleine_Charge[4, 3] = Matrice_Puissance_Auxi_Pleine_Charge[nbPivot_Aval, nbPivot_Amont] * rapport_paux_aval_25;

            // In the default case column 3 equals the pivot in every row. A 0.36 kW pivot then
            // gives each row 0.108 at -7 °C, 0.234 at 2 °C, 0.36 at 20 °C and 0.0324 at -15 °C.
            for (int v = 0; v < nbTemp_Aval; v++)
            {
                // Amont -7 °C
                if (Matrice_Puissance_Auxi_Pleine_Charge[v, 1] == 0)
                    Matrice_Puissance_Auxi_Pleine_Charge[v, 1] = Matrice_Puissance_Auxi_Pleine_Charge[v, 3] * rapport_paux_amont_m7;
                // Amont 2 °C
                if (Matrice_Puissance_Auxi_Pleine_Charge[v, 2] == 0)
                    Matrice_Puissance_Auxi_Pleine_Charge[v, 2] = Matrice_Puissance_Auxi_Pleine_Charge[v, 3] * rapport_paux_amont_2;
                // Amont 20 °C
                if (Matrice_Puissance_Auxi_Pleine_Charge[v, 4] == 0)
                    Matrice_Puissance_Auxi_Pleine_Charge[v, 4] = Matrice_Puissance_Auxi_Pleine_Charge[v, 3] * rapport_paux_amont_20;
                // Amont -15 °C
                if (Matrice_Puissance_Auxi_Pleine_Charge[v, 0] == 0)
                    Matrice_Puissance_Auxi_Pleine_Charge[v, 0] = Matrice_Puissance_Auxi_Pleine_Charge[v, 1] * rapport_paux_amont_m15;
            }
            // Auxiliary power is converted to W last, like absorbed power; 0.36 kW becomes 360 W.
            for (int k = 0; k < nbTemp_Aval; k++)
                for (int l = 0; l < nbTemp_Amont; l++)
                    Matrice_Puissance_Auxi_Pleine_Charge[k, l] *= 1000;  // Conversion en W
        }

        #endregion

        #region "Matrice Pac Gaz extérieur extérieur air V(au neuf)"

        /// <summary>
        /// Construction des matrices de données "EER", "Pabs" "Paux" pour la "PAC à moteur gaz Air-Air"
        /// </summary>
        /// <param name="Name">Identifiant générateur</param>
        /// <param name="Statut_Donnee">1 : Matrice déclarée; 2 : Valeurs par défaut</param>
        /// <param name="Statut_EER_Pivot">1 : Valeur déclarée non justifiée; 0 : Valeur par défaut</param>
        /// <param name="Val_Pabs">Puissance absorbée à pleine charge (en kW)</param>
        /// <param name="Val_EER">Coefficient de performance nominal</param>
        /// <param name="EER_util_max">Coefficient de performance nominal maximum pouvant être pris en compte</param>
        /// <param name="Statut_Paux_Pivot">1 : Valeur déclarée de la PAux à pleine charge; 0 : Valeur par défaut</param>
        /// <param name="Val_Paux_pc">Puissance d'auxiliaires à pleine charge</param>
        /// <param name="Pabs">Matrice puissance absorbée à pleine charge</param>
        /// <param name="EER">Matrice des coefficients de performance</param>
        /// <param name="Paux_pc">Matrice des puissances d'auxiliaires pour un fonctionnement à pleine charge</param>
        /// <param name="COR">Matrice des indicateurs de corrections</param>
        /// <param name="Val_Temp_Amont">Vecteur des valeurs des températures Amont</param>
        /// <param name="Val_Temp_Aval">Vecteur des valeurs des températures Aval</param>
        /// <param name="Matrice_Performances">Matrice des coefficients de performance</param>
        /// <param name="Matrice_Puissance_Absorbee_Pleine_Charge">Matrice puissance absorbée à pleine charge</param>
        /// <param name="Matrice_Puissance_Auxi_Pleine_Charge">Matrice des puissances d'auxiliaires</param>
        /// <param name="lChoix_Temps_Aval">Choix des températures aval dispo opt_1 = .false. et opt_2 = .true.</param>
        /// <param name="lChoix_Temps_Amont">Choix des températures amont dispo opt_1 = .false. et opt_2 = .true. </param>
        public void Create_Matrices_Pac_Gaz_air_exterieur_air_Fr(string Name, int Statut_Donnee,
                                                             int Statut_EER_Pivot, double Val_Pabs,
                                                             double Val_EER, double EER_util_max, int Statut_Paux_Pivot,
                                                             double Val_Paux_pc, double[,] Pabs, double[,] EER,
                                                             double[,] Paux_pc, double[,] COR,
                                                             ref double[] Val_Temp_Amont, ref double[] Val_Temp_Aval,
                                                             ref double[,] Matrice_Performances, ref double[,] Matrice_Puissance_Absorbee_Pleine_Charge,
                                                            ref double[,] Matrice_Puissance_Auxi_Pleine_Charge,
                                                             int lChoix_Temps_Aval,
                                                             int lChoix_Temps_Amont)
        {
            // Cooling pivot row 1 is 27 °C in the four-value downstream vector, unlike the heating
            // pivot row 3.
            int nbPivot_Aval = 1;   // 27 °C
            // Pivot column 3 is 35 °C upstream; every cooling default derives from cell [1,3].
            int nbPivot_Amont = 3;  // 35 °C

            // Rapports selon la température amont (colonnes)
            double rapport_amont_5 = 1.3;
            // One set of upstream ratios serves performance, absorbed power and auxiliaries, each
            // applied to column 3 of the same row. The 5 °C column also reads column 3 rather than
            // a neighbouring column.
            double rapport_amont_15 = 1.19;
            double rapport_amont_25 = 1.1;
            double rapport_amont_45 = 0.7;

            // Rapports selon la température aval (lignes)
            double rapport_aval_22 = 0.97;
            // Downstream ratios cover rows 0, 2 and 3 only; pivot row 1 needs none, and 32 and 37
            // °C share 1.01.
            double rapport_aval_32 = 1.01;
            double rapport_aval_37 = 1.01;

            // Définition du vecteur Température Amont
            Val_Temp_Amont = new double[] {5, 15, 25, 35, 45};
            // Définition du vecteur Température Aval
            Val_Temp_Aval = new double[] {22, 27, 32, 37};
            // Five upstream and four downstream temperatures give 4x5 outputs, so declared cooling
            // matrices need 4 rows where heating needs 5.
            int nbTemp_Amont = Val_Temp_Amont.Length;
            int nbTemp_Aval = Val_Temp_Aval.Length;
            // Définition des matrices
            Matrice_Performances = new double[nbTemp_Aval, nbTemp_Amont];
            // Outputs are newly allocated and zero-filled as in heating. A Statut_Donnee other
            // than 1 or 2 again yields all-zero outputs.
            Matrice_Puissance_Absorbee_Pleine_Charge = new double[nbTemp_Aval, nbTemp_Amont];
            Matrice_Puissance_Auxi_Pleine_Charge = new double[nbTemp_Aval, nbTemp_Amont];

            // Vérification de la concordances entre les dimensions des matrices et les tableaux temp aval/amont
            if (Statut_Donnee == 1)
            {
                // Shape checks run only with Statut_Donnee 1: EER, Pabs, COR and Paux_pc must each
                // be 4x5.
                if (EER.GetLength(0) != nbTemp_Aval)
                    throw new Exception("La matrice des performances doit avoir " + nbTemp_Aval + " lignes pour cette machine. ");
                if (EER.GetLength(1) != nbTemp_Amont)
                    throw new Exception("La matrice des performances doit avoir " + nbTemp_Amont + " colonnes pour cette machine. ");
                if (Pabs.GetLength(0) != nbTemp_Aval)
                    throw new Exception("La matrice des puissances absorbées doit avoir " + nbTemp_Aval + " lignes pour cette machine. ");
                if (Pabs.GetLength(1) != nbTemp_Amont)
                    throw new Exception("La matrice des puissances absorbées performances doit avoir " + nbTemp_Amont + " colonnes pour cette machine. ");
                if (COR.GetLength(0) != nbTemp_Aval)
                    throw new Exception("La matrice des indiateurs de certification doit avoir " + nbTemp_Aval + " lignes pour cette machine. ");
                if (COR.GetLength(1) != nbTemp_Amont)
                    throw new Exception("La matrice des indiateurs de certification doit avoir " + nbTemp_Amont + " colonnes pour cette machine. ");
                if (Paux_pc.GetLength(0) != nbTemp_Aval)
                    throw new Exception("La matrice des puissances d'auxiliares doit avoir " + nbTemp_Aval + " lignes pour cette machine. ");
                if (Paux_pc.GetLength(1) != nbTemp_Amont)
                    throw new Exception("La matrice des puissances d'auxiliares doit avoir " + nbTemp_Amont + " colonnes pour cette machine. ");
            }
            // Génération des matrices en fonction des données saisies
            // Cas Déclaré
            if (Statut_Donnee == 1)
            {
                // Vérification des valeurs 'pivot' des matrices
                if (Pabs[nbPivot_Aval, nbPivot_Amont] == 0)
                    throw new Exception("Générateur: " + Name + ", La valeur 'pivot' de la matrice  des puissances absorbées à pleine charge est nulle");
                // Declared pivots are read at [1,3] (27 °C, 35 °C); a zero in Pabs, EER or Paux_pc
                // there throws.
                if (EER[nbPivot_Aval, nbPivot_Amont] == 0)
                    throw new Exception("Générateur: " + Name + ", La valeur 'pivot' de la matrice  des performances est nulle");
                if (Paux_pc[nbPivot_Aval, nbPivot_Amont] == 0)
                    throw new Exception("Générateur: " + Name + ", La valeur 'pivot' de la matrice  des puissances d'auxiliares à pleine charge est nulle");
                // Verification des valeurs aux limites des matrices
                double[] lIndiceTemperatureAval = Outils_Prepro_Generateur.InstancePartagee.extractTemps_Aval_Air_Exterieur_Air_Recycle_Fr(lChoix_Temps_Aval);
                // Cooling uses its own _Fr extractors to turn lChoix_Temps_Aval and
                // lChoix_Temps_Amont into index vectors.
                double[] lIndiceTemperatureAmont = Outils_Prepro_Generateur.InstancePartagee.extractTemps_Amont_Air_Exterieur_Air_Recycle_Fr(lChoix_Temps_Amont);
                // The same four outside-value checks as heating run, in the order EER, Pabs, COR,
                // Paux_pc. Unlike heating, the upstream vector is not altered afterwards.
                if (!Outils_Prepro_Generateur.InstancePartagee.checkValeursDefauts(EER,
                       Val_Temp_Aval,
                       Val_Temp_Amont,
                       lIndiceTemperatureAval,
                       lIndiceTemperatureAmont))
                    throw new Exception("Générateur: " + Name + ", certaines valeurs de la matrice Performance en dehors de celles nécessaires ne sont pas nulles");
                if (!Outils_Prepro_Generateur.InstancePartagee.checkValeursDefauts(Pabs,
                        Val_Temp_Aval,
                        Val_Temp_Amont,
                        lIndiceTemperatureAval,
                        lIndiceTemperatureAmont))
                    throw new Exception("Générateur: " + Name + ", certaines valeurs de la matrice Pabs en dehors de celles nécessaires ne sont pas nulles");
                if (!Outils_Prepro_Generateur.InstancePartagee.checkValeursDefauts(COR,
                      Val_Temp_Aval, 
                      Val_Temp_Amont, 
                      lIndiceTemperatureAval, 
                      lIndiceTemperatureAmont)) 
                    throw new Exception("Générateur: " + Name + ", certaines valeurs de la matrice COR en dehors de celles nécessaires ne sont pas nulles");
                if (!Outils_Prepro_Generateur.InstancePartagee.checkValeursDefauts(Paux_pc,
                        Val_Temp_Aval,
                        Val_Temp_Amont,
                        lIndiceTemperatureAval,
                        lIndiceTemperatureAmont))
                    throw new Exception("Générateur: " + Name + ", certaines valeurs de la matrice Paux_pc en dehors de celles nécessaires ne sont pas nulles");
                
                // Remplissage des matrices 'pivot'
                for (int i = 0; i < Matrice_Puissance_Absorbee_Pleine_Charge.GetLength(0); i++)
                    for (int j = 0; j < Matrice_Puissance_Absorbee_Pleine_Charge.GetLength(1); j++)
                        Matrice_Puissance_Absorbee_Pleine_Charge[i, j] = Pabs[i, j];
                // Copying into the new outputs leaves the caller's EER, Pabs and Paux_pc
                // untouched.
                for (int i = 0; i < Matrice_Performances.GetLength(0); i++)
                    for (int j = 0; j < Matrice_Performances.GetLength(1); j++)
                        Matrice_Performances[i, j] = EER[i, j];
                for (int i = 0; i < Matrice_Puissance_Auxi_Pleine_Charge.GetLength(0); i++)
                    for (int j = 0; j < Matrice_Puissance_Auxi_Pleine_Charge.GetLength(1); j++)
                        Matrice_Puissance_Auxi_Pleine_Charge[i, j] = Paux_pc[i, j];

                // Gestions des Corrections
                for (int i = 0; i < COR.GetLength(0); i++)
                    for (int j = 0; j < COR.GetLength(1); j++)
                    {
                        // Code 2 lowers an EER cell by 10 %, so 3.0 becomes 2.7; code 1 keeps it.
                        // Other codes are allowed only where the cell is zero, and those cells are
                        // filled later without any reduction.
                        if (COR[i, j] == 2)
                            Matrice_Performances[i, j] = 0.9 * Matrice_Performances[i, j];
                        else if (COR[i, j] != 1 && Matrice_Performances[i, j] != 0)
                            throw new Exception("Les valeur de cette matrices sont à choisir parmi 1 et 2");
                    }
                // Auxiliary cells follow the same rule; absorbed power is not corrected.
                for (int i = 0; i < COR.GetLength(0); i++)
                    for (int j = 0; j < COR.GetLength(1); j++)
                    {
                        if (COR[i, j] == 2)
                            Matrice_Puissance_Auxi_Pleine_Charge[i, j] = 0.9 * Matrice_Puissance_Auxi_Pleine_Charge[i, j];
                        else if (COR[i, j] != 1 && Matrice_Puissance_Auxi_Pleine_Charge[i, j] != 0)
                            throw new Exception("Les valeur de cette matrices sont à choisir parmi 1 et 2");
                    }
            }
            // Cas Defaut
            else if (Statut_Donnee == 2)
            {
                // Remplissage valeur pivot pour Matrice des puissances absorbées
                if (Val_Pabs != 0)
                    Matrice_Puissance_Absorbee_Pleine_Charge[nbPivot_Aval, nbPivot_Amont] = Val_Pabs;
                else
                    throw new Exception("Générateur: " + Name + ", La valeur 'pivot' de la matrice  des puissances absorbées à pleine charge est nulle");

                // Remplissage valeur pivot pour la Matrice des performances 
                if (Statut_EER_Pivot == 1)    // Valeur déclarée non justifiée
                {
                    // A declared EER pivot of zero throws.
                    if (Val_EER == 0)
                        throw new Exception("Générateur: " + Name + ", La valeur 'pivot' de la matrice  des performances est nulle");
                    // The pivot is 80 % of Val_EER, capped by EER_util_max: Val_EER 3.5 with a cap
                    // of 2.5 gives min(2.8, 2.5) = 2.5.
                    Matrice_Performances[nbPivot_Aval, nbPivot_Amont] = Math.Min(0.8 * Val_EER, EER_util_max);
                }
                else  //0  Valeur par défaut
                {
                    // Any status other than 1 gives 80 % of EER_util_max, so 3 gives 2.4.
                    Matrice_Performances[nbPivot_Aval, nbPivot_Amont] = 0.8 * EER_util_max;
                }

                // Remplissage partie Auxiliaires
                double lPabs_defaut = 0.03 * Val_Pabs;
                // Cas Explicite
                if (Statut_Paux_Pivot == 1)
                {
                    // Saisie d'une valeur d'auxiliaire pivot incohérente
                    if (Val_Paux_pc == 0)
                        throw new Exception("Générateur: " + Name + ", La valeur 'pivot' de la matrice des puissances d'auxiliares à pleine charge est nulle");
                    // The auxiliary pivot is max(1.2 × Val_Paux_pc, 3 % of Val_Pabs), the same
                    // rule as in heating.
                    Matrice_Puissance_Auxi_Pleine_Charge[nbPivot_Aval, nbPivot_Amont] = Math.Max(1.2 * Val_Paux_pc, lPabs_defaut);
                }
                // Cas Défaut
                else
                {
                    // The default auxiliary pivot is 3.6 % of Val_Pabs.
                    Matrice_Puissance_Auxi_Pleine_Charge[nbPivot_Aval, nbPivot_Amont] = 1.2 * lPabs_defaut;
                }
            }

            // Remplissage des matrices grâce aux différentes équations
            // Performances : colonne amont 35 °C à partir de la valeur pivot

            // Aval 22 °C
            if (Matrice_Performances[0, 3] == 0)
                Matrice_Performances[0, 3] = Matrice_Performances[nbPivot_Aval, nbPivot_Amont] * rapport_aval_22;
            // Aval 32 °C
            if (Matrice_Performances[2, 3] == 0)
                Matrice_Performances[2, 3] = Matrice_Performances[nbPivot_Aval, nbPivot_Amont] * rapport_aval_32;
            // Aval 37 °C
            if (Matrice_Performances[3, 3] == 0)
                Matrice_Performances[3, 3] = Matrice_Performances[nbPivot_Aval, nbPivot_Amont] * rapport_aval_37;

            // Rows fill from their own column 3, so the column-3 step above must come first. All
            // four upstream columns read column 3, so their order does not matter. Trace from a
            // 2.4 pivot: [0,3] = 2.328, [0,0] = 3.0264, [0,1] = 2.77032, [0,2] = 2.5608, [0,4] =
            // 1.6296.
            for (int v = 0; v < nbTemp_Aval; v++)
            {
                // Amont 15 °C
                if (Matrice_Performances[v, 1] == 0)
                    Matrice_Performances[v, 1] = Matrice_Performances[v, 3] * rapport_amont_15;

                // Amont 25 °C
                if (Matrice_Performances[v, 2] == 0)
                    Matrice_Performances[v, 2] = Matrice_Performances[v, 3] * rapport_amont_25;

                // Amont 45 °C
                if (Matrice_Performances[v, 4] == 0)
                    Matrice_Performances[v, 4] = Matrice_Performances[v, 3] * rapport_amont_45;

                // Amont 5 °C
                if (Matrice_Performances[v, 0] == 0)
                    Matrice_Performances[v, 0] = Matrice_Performances[v, 3] * rapport_amont_5;
            }

            // Puissances absorbées
            // Aval 22 °C
            if (Matrice_Puissance_Absorbee_Pleine_Charge[0, 3] == 0)
                Matrice_Puissance_Absorbee_Pleine_Charge[0, 3] = Matrice_Puissance_Absorbee_Pleine_Charge[nbPivot_Aval, nbPivot_Amont] * rapport_aval_22;
            // Aval 32 °C
            if (Matrice_Puissance_Absorbee_Pleine_Charge[2, 3] == 0)
                Matrice_Puissance_Absorbee_Pleine_Charge[2, 3] = Matrice_Puissance_Absorbee_Pleine_Charge[nbPivot_Aval, nbPivot_Amont] * rapport_aval_32;
            // Aval 37 °C
            if (Matrice_Puissance_Absorbee_Pleine_Charge[3, 3] == 0)
                Matrice_Puissance_Absorbee_Pleine_Charge[3, 3] = Matrice_Puissance_Absorbee_Pleine_Charge[nbPivot_Aval, nbPivot_Amont] * rapport_aval_37;

            // Absorbed power reuses the EER ratios: a 10 kW pivot gives [3,3] = 10.1 and [3,0] =
            // 13.13 kW.
            for (int v = 0; v < nbTemp_Aval; v++)
            {
                // Amont 15 °C
                if (Matrice_Puissance_Absorbee_Pleine_Charge[v, 1] == 0)
                    Matrice_Puissance_Absorbee_Pleine_Charge[v, 1] = Matrice_Puissance_Absorbee_Pleine_Charge[v, 3] * rapport_amont_15;
                // Amont 25 °C
                if (Matrice_Puissance_Absorbee_Pleine_Charge[v, 2] == 0)
                    Matrice_Puissance_Absorbee_Pleine_Charge[v, 2] = Matrice_Puissance_Absorbee_Pleine_Charge[v, 3] * rapport_amont_25;
                // Amont 45 °C
                if (Matrice_Puissance_Absorbee_Pleine_Charge[v, 4] == 0)
                    Matrice_Puissance_Absorbee_Pleine_Charge[v, 4] = Matrice_Puissance_Absorbee_Pleine_Charge[v, 3] * rapport_amont_45;
                // Amont 5 °C
                if (Matrice_Puissance_Absorbee_Pleine_Charge[v, 0] == 0)
                    Matrice_Puissance_Absorbee_Pleine_Charge[v, 0] = Matrice_Puissance_Absorbee_Pleine_Charge[v, 3] * rapport_amont_5;
            }
            // Conversion to W happens after filling, so 13.13 kW becomes 13130 W; EER stays
            // unitless.
            for (int k = 0; k < nbTemp_Aval; k++)
                for (int l = 0; l < nbTemp_Amont; l++)
                    Matrice_Puissance_Absorbee_Pleine_Charge[k, l] *= 1000;  // Conversion en W


            // Puissances Auxiliaires
            // Aval 22 °C
            if (Matrice_Puissance_Auxi_Pleine_Charge[0, 3] == 0)
                Matrice_Puissance_Auxi_Pleine_Charge[0, 3] = Matrice_Puissance_Auxi_Pleine_Charge[nbPivot_Aval, nbPivot_Amont] * rapport_aval_22;
            // Aval 32 °C
            if (Matrice_Puissance_Auxi_Pleine_Charge[2, 3] == 0)
                Matrice_Puissance_Auxi_Pleine_Charge[2, 3] = Matrice_Puissance_Auxi_Pleine_Charge[nbPivot_Aval, nbPivot_Amont] * rapport_aval_32;
            // Aval 37 °C
            if (Matrice_Puissance_Auxi_Pleine_Charge[3, 3] == 0)
                Matrice_Puissance_Auxi_Pleine_Charge[3, 3] = Matrice_Puissance_Auxi_Pleine_Charge[nbPivot_Aval, nbPivot_Amont] * rapport_aval_37;

            // Unlike heating, auxiliaries here reuse the performance ratios. With a 0.36 kW pivot,
            // [0,3] = 0.3492 and [0,0] = 0.45396.
            for (int v = 0; v < nbTemp_Aval; v++)
            {
                // Amont 15 °C
                if (Matrice_Puissance_Auxi_Pleine_Charge[v, 1] == 0)
                    Matrice_Puissance_Auxi_Pleine_Charge[v, 1] = Matrice_Puissance_Auxi_Pleine_Charge[v, 3] * rapport_amont_15;
                // Amont 25 °C
                if (Matrice_Puissance_Auxi_Pleine_Charge[v, 2] == 0)
                    Matrice_Puissance_Auxi_Pleine_Charge[v, 2] = Matrice_Puissance_Auxi_Pleine_Charge[v, 3] * rapport_amont_25;
                // Amont 45 °C
                if (Matrice_Puissance_Auxi_Pleine_Charge[v, 4] == 0)
                    Matrice_Puissance_Auxi_Pleine_Charge[v, 4] = Matrice_Puissance_Auxi_Pleine_Charge[v, 3] * rapport_amont_45;
                // Amont 5 °C
                if (Matrice_Puissance_Auxi_Pleine_Charge[v, 0] == 0)
                    Matrice_Puissance_Auxi_Pleine_Charge[v, 0] = Matrice_Puissance_Auxi_Pleine_Charge[v, 3] * rapport_amont_5;
            }

            // Auxiliary power is converted to W last, so 0.45396 kW becomes 453.96 W.
            for (int k = 0; k < nbTemp_Aval; k++)
                for (int l = 0; l < nbTemp_Amont; l++)
                    Matrice_Puissance_Auxi_Pleine_Charge[k, l] *= 1000;  // Conversion en W
        }
        #endregion
    }
}
