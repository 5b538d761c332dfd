using System;
using System.Xml.Serialization;

using RT2012.Extensions;
using RT2012.Extensions.Boucle_Solaire;
using RT2012.Extensions.PlugOut;
using System.ComponentModel.Composition;
using CSTB_Data;

namespace T5_CALDEDEX_PAC_Heliothermique
{
    /// <summary>
    /// The Export attribute makes the class discoverable through MEF as an
    /// IData_Source_Ballon_Base_Extension, and XmlRoot sets the root element name used by
    /// XmlSerializer. Auto-properties without XmlIgnore are written to and read from XML. XmlIgnore
    /// members are either computed or fixed by their getters, or left at their defaults after
    /// deserialization.
    /// </summary>
    [Export(typeof(IData_Source_Ballon_Base_Extension))]
    [XmlRoot("T5_CALDEDEX_PAC_Heliothermique")]
    public class PAC_Heliothermique_Data :  IData_Source_Ballon_Base_Extension
    {

        #region Spécifications
        public enum E_Type_Systeme
        {
            /// <summary>
            /// Each XmlEnum string is the text stored in XML, so files hold "0" or "1" rather than
            /// member names. Renaming a member keeps existing files readable, but changing an
            /// XmlEnum string does not. CSTB_Data_Enum holds the label shown for the value.
            /// </summary>
            [XmlEnum("0"), CSTB_Data_Enum("CET")]
            CET = 0,

            /// <summary>
            /// PAC_DS is the only value besides CET. Id_Fou_Gen maps it to combined hot water and
            /// heating production.
            /// </summary>
            [XmlEnum("1"), CSTB_Data_Enum("PAC Double Service")]
            PAC_DS = 1,
        }

        /// <summary>
        /// These are the two time windows offered for Type_horloge. The same windows are repeated
        /// in that property's title.
        /// </summary>
        public enum E_Horloge
        {
            [XmlEnum("0"), CSTB_Data_Enum("Horloge 1 : 10/21h hiver et 11/21h été")]
            Horloge_1 = 0,

            [XmlEnum("1"), CSTB_Data_Enum("Horloge 2 : 10/17h hiver et 11/17h été")]
            Horloge_2 = 1,
        }

        /// <summary>
        /// This is a three-level status shared by Statut_Taux_Ecs, Statut_Taux_Ch and
        /// Statut_Fonctionnement_Continu_Ch. It differs from E_Statut_Performances, which adds a
        /// Declare level between Justifie and Defaut.
        /// </summary>
        public enum E_Valeur_Certifie_Justifiee_Defaut
        {
            [XmlEnum("0"), CSTB_Data_Enum("Valeur certifiée")]
            Valeur_Certifiee = 0,

            [XmlEnum("1"), CSTB_Data_Enum("Valeur justifiée")]
            Valeur_Justifiee = 1,

            [XmlEnum("2"), CSTB_Data_Enum("Valeur par défaut")]
            Valeur_Par_Defaut = 2,
        }

        /// <summary>
        /// This is used only by Statut_Performances_Ecs. It has four levels, so its XML values run
        /// from "0" to "3".
        /// </summary>
        public enum E_Statut_Performances
        {
            [XmlEnum("0"), CSTB_Data_Enum("Certifié")]
            Certifie = 0,

            [XmlEnum("1"), CSTB_Data_Enum("Justifié")]
            Justifie = 1,

            [XmlEnum("2"), CSTB_Data_Enum("Déclaré")]
            Declare = 2,

            [XmlEnum("3"), CSTB_Data_Enum("Par défaut")]
            Defaut = 3,
        }

        /// <summary>
        /// This is the buffer-storage indicator for heating, held in Ind_Stockage.
        /// </summary>
        public enum E_Ind_Stockage_Ch
        {
            [XmlEnum("0"), CSTB_Data_Enum("Sans stockage tampon pour le chauffage")]
            Sans_stockage_tampon_chauffage = 0,

            [XmlEnum("1"), CSTB_Data_Enum("Avec stockage tampon pour le chauffage")]
            Avec_stockage_tampon_chauffage = 1,
        }

        /// <summary>
        /// This tells whether the heating buffer tank sits outside or inside the heated volume. It
        /// is held in Pos_stock_tampon.
        /// </summary>
        public enum E_Pos_stock_tampon
        {
            [XmlEnum("0"), CSTB_Data_Enum("Ballon de stockage situé hors volume chauffé")]
            Stockage_tampon_HVC = 0,

            [XmlEnum("1"), CSTB_Data_Enum("Ballon de stockage situé en volume chauffé")]
            Stockage_tampon_en_VC = 1,
        }

        /// <summary>
        /// This is the status of the UA loss coefficient. It is used only by Statut_UA.
        /// </summary>
        public enum E_Statut_UA
        {
            [XmlEnum("0"), CSTB_Data_Enum("Certifiée")]
            Certifiee = 0,

            [XmlEnum("1"), CSTB_Data_Enum("Justifiée")]
            Justifiee = 1,

            [XmlEnum("2"), CSTB_Data_Enum("Par défaut")]
            Par_defaut = 2,
        }

        /// <summary>
        /// Numbering starts at 1, so a new instance holds 0 here, and 0 has no XmlEnum mapping.
        /// Statut_Donnee_Ch should be set to 1 or 2 before the object is serialized.
        /// </summary>
        public enum E_Existe_Valeur_Certifiee_Mesuree
        {
            [XmlEnum("1"), CSTB_Data_Enum("Il existe des valeurs de performance certifiées ou mesurées")]
            Val_Perf_Certifiee_ou_Mesuree = 1,

            [XmlEnum("2"), CSTB_Data_Enum("Il n’existe aucune valeur certifiée ou mesurée")]
            Aucune_Val_Perf_Certifiee_ou_Mesuree = 2,
        }

        /// <summary>
        /// Each member adds one temperature to the previous set, so the numeric value equals the
        /// count of downstream temperatures listed. For example, value 3 lists 32.5, 42.5 and 51°C,
        /// and Sans_objet (0) lists none.
        /// </summary>
        public enum E_Temperatures_Aval_Ch
        {
            [XmlEnum("0"), CSTB_Data_Enum("Sans objet")]
            Sans_objet = 0,

            [XmlEnum("1"), CSTB_Data_Enum("32.5°C")]
            Trente_deux_et_demi_celsius = 1,

            [XmlEnum("2"), CSTB_Data_Enum("32.5°C, 42.5°C")]
            Trente_deux_et_demi_et_Quarante_deux_et_demi_celsius = 2,

            [XmlEnum("3"), CSTB_Data_Enum("32.5°C, 42.5°C, 51°C")]
            Trente_deux_et_demi_et_Quarante_deux_et_demi_et_Cinquante_un_celsius = 3,

            [XmlEnum("4"), CSTB_Data_Enum("23.5°C, 32.5°C, 42.5°C, 51°C")]
            Vingt_trois_et_demi_et_Trente_deux_et_demi_et_Quarante_deux_et_demi_et_Cinquante_un_celsius = 4,

            [XmlEnum("5"), CSTB_Data_Enum("23.5°C, 32.5°C, 42.5°C, 51°C, 60°C")]
            Vingt_trois_et_demi_et_Trente_deux_et_demi_et_Quarante_deux_et_demi_et_Cinquante_un_et_Soixante_celsius = 5,
        }

        /// <summary>
        /// Members grow the same way as in the downstream enum, so the value equals the number of
        /// upstream temperatures. For example, 5 covers -15, -7, 2, 7 and 20°C, and 7 reaches seven
        /// points up to 60°C.
        /// </summary>
        public enum E_Temperatures_Amont_Ch
        {
            [XmlEnum("0"), CSTB_Data_Enum("Sans objet")]
            Sans_objet = 0,

            [XmlEnum("1"), CSTB_Data_Enum("7°C")]
            Sept_celsius = 1,

            [XmlEnum("2"), CSTB_Data_Enum("-7°C, 7°C")]
            Moins_Sept_et_Sept_celsius = 2,

            [XmlEnum("3"), CSTB_Data_Enum("-7°C, 2°C, 7°C")]
            Moins_Sept_et_Deux_et_Sept_celsius = 3,

            [XmlEnum("4"), CSTB_Data_Enum("-7°C, 2°C, 7°C, 20°C")]
            Moins_Sept_et_Deux_et_Sept_et_Vingt_celsius = 4,

            [XmlEnum("5"), CSTB_Data_Enum("-15°C, -7°C, 2°C, 7°C, 20°C")]
            Moins_Quinze_et_Moins_Sept_et_Deux_et_Sept_et_Vingt_celsius = 5,

            [XmlEnum("6"), CSTB_Data_Enum("-15°C, -7°C, 2°C, 7°C, 20°c, 35°C")]
            Moins_Quinze_et_Moins_Sept_et_Deux_et_Sept_et_Vingt_et_Trente_cinq_celcius = 6,

            [XmlEnum("7"), CSTB_Data_Enum("-15°C, -7°C, 2°C, 7°C, 20°c, 35°C, 60°C")]
            Moins_Quinze_et_Moins_Sept_et_Deux_et_Sept_et_Vingt_et_Trente_cinq_et_Soixante_celcius = 7,
        }

        /// <summary>
        /// This sets how the source limits Theta_Max_Av_Ch and Theta_Min_Am_Ch stop the heat pump
        /// in heating mode. The choices are no limit, both limits at once, or either limit alone.
        /// </summary>
        public enum E_Lim_Theta
        {
            [XmlEnum("0"), CSTB_Data_Enum("Pas de limite des températures de sources")]
            Pas_de_limite = 0,

            [XmlEnum("1"), CSTB_Data_Enum("Arrêt sur les limites des deux températures de source simultanément")]
            Limite_Thetamax_et_Thetamin = 1,

            [XmlEnum("2"), CSTB_Data_Enum("Arrêt sur la limite de l'une ou l'autre température de source")]
            Limite_Thetamax_ou_Thetamin = 2,
        }

        /// <summary>
        /// Like E_Existe_Valeur_Certifiee_Mesuree, this has no member for 0.
        /// Fonctionnement_Compresseur_Ch needs an explicit value before serialization.
        /// </summary>
        public enum E_Fonctionnement_Compresseur
        {
            [XmlEnum("1"), CSTB_Data_Enum("Fonctionnement en mode continu du compresseur ou en cycle marche arrêt du compresseur")]
            Fonctionnement_mode_continu_compresseur = 1,

            [XmlEnum("2"), CSTB_Data_Enum("Fonctionnement en cycle marche arrêt du compresseur")]
            Fonctionnement_cycle_marche_arret_compresseur = 2,
        }

        /// <summary>
        /// Sans_objet (0) is the default for new instances. This enum is shared by
        /// Statut_Fonct_Part_Ch and Statut_Val_Pivot_Ch.
        /// </summary>
        public enum E_Valeur_Declaree_Defaut
        {
            [XmlEnum("0"), CSTB_Data_Enum("Sans objet")]
            Sans_objet = 0,

            [XmlEnum("1"), CSTB_Data_Enum("Valeur déclarée")]
            Valeur_Declaree = 1,

            [XmlEnum("2"), CSTB_Data_Enum("Valeur par défaut")]
            Valeur_Par_Defaut = 2,
        }

        /// <summary>
        /// The four emitter families run from 1 to 4 with no member for 0. A freshly built object
        /// therefore needs Typo_Emetteur_Ch assigned before it is written to XML.
        /// </summary>
        public enum E_Type_Emetteur
        {
            [XmlEnum("1"), CSTB_Data_Enum("Plancher et plafond chauffant ou rafraichissant intégrés au bâti d'inertie forte")]
            Plancher_et_plafond_chauffant_ou_rafraichissants_integres_au_bati_inertie_forte = 1,

            [XmlEnum("2"), CSTB_Data_Enum("Radiateurs, plafonds chauffants ou rafraichissants d'inertie moyenne")]
            Radiateurs_et_plafonds_chauffants_ou_rafraichissants_inertie_moyenne = 2,

            [XmlEnum("3"), CSTB_Data_Enum("Ventilo-convecteurs, plafonds chauffants ou rafraichissants d'inertie faible")]
            VCV_et_plafonds_chauffants_ou_rafraichissants_inertie_faible = 3,

            [XmlEnum("4"), CSTB_Data_Enum("Systèmes à air")]
            Systemes_a_air = 4,
        }

        #endregion

        #region Identification
        /// <summary>
        /// Index is persisted as a plain integer with no range checking here.
        /// </summary>
        [CSTB_Data_Property(Title = "Index")]
        public int Index { get; set; }

        /// <summary>
        /// Name is also put into the exception messages raised by Rdim and Id_Fl_Aval. A null Name
        /// simply yields an empty slot in that text.
        /// </summary>
        [CSTB_Data_Property(Title = "Nom")]
        public string Name { get; set; }
        #endregion

        #region RT Generateurs

        /// <summary>
        /// The getter always returns 1. The setter accepts only 1 and throws for anything else, so
        /// assigning 2 fails with a message naming this generator. Because of XmlIgnore, nothing is
        /// read from or written to XML.
        /// </summary>
        [XmlIgnore, CSTB_Data_Property(Title = "Nombre de générateurs identiques", Min = "1", Max = "1")]
        public int Rdim { get { return 1; } set { if (value != 1) throw new Exception(string.Format("Rdim doit avoir la valeur 1 dans {0}", this.Name)); } }


        /// <summary>
        /// The getter always returns Eau. The private setter compares the incoming value with that
        /// getter, so any value other than Eau throws, and only code inside this class can call it.
        /// </summary>
        [XmlIgnore, CSTB_Data_Property(Title = "Identificateur du fluide aval. Doit valoir Eau(1)", Min = "1", Max = "1")]
        public E_Id_Fluide Id_Fl_Aval { get { return E_Id_Fluide.Eau; } private set { if (value != this.Id_Fl_Aval) throw new Exception(string.Format("Id_Fl_Aval non valide dans {0}, voulu={1}", this.Name, this.Id_Fl_Aval)); } }

        /// <summary>
        /// This is derived from Type_Systeme on every read and has no setter. CET gives
        /// Production_ECS_Seule, and every other value (that is, PAC_DS) gives
        /// Production_ECS_et_Chauffage. The two results match the 3 and 4 named in the title.
        /// </summary>
        [XmlIgnore, CSTB_Data_Property(Title = "Fonction du générateur. Doit valoir ECS seule (3) ou Chauffage et ECS (4)", Min = "3", Max = "4")]
        public RT_Types_Fonctionnements_Generateur Id_Fou_Gen
        {
            get
            {
                // This ternary tests for CET only, so any future system type added to
                // E_Type_Systeme would be treated as combined hot water and heating.
                return (Type_Systeme == E_Type_Systeme.CET) ? RT_Types_Fonctionnements_Generateur.Production_ECS_Seule : RT_Types_Fonctionnements_Generateur.Production_ECS_et_Chauffage;
            }
        }

        /// <summary>
        /// Reads always return 1, and the empty setter discards any assigned value instead of
        /// rejecting it.
        /// </summary>
        [XmlIgnore, CSTB_Data_Property(Title = " Indice de priorité du générateur en ECS")]
        public int Idpriorite_Ecs { get { return 1; } set { } }

        /// <summary>
        /// Reads always return 1, and the setter ignores the assigned value, exactly as for
        /// Idpriorite_Ecs.
        /// </summary>
        [XmlIgnore, CSTB_Data_Property(Title = " Indice de priorité du générateur en chaufage")]
        public int Idpriorite_Ch { get { return 1; } set { } }



        /// <summary>
        /// This is a fixed 90.0 with no setter, and it is excluded from XML. It cannot be changed
        /// per instance.
        /// </summary>
        [XmlIgnore]
        public double Theta_max_av_IGen { get { return 90.0; } }

        /// <summary>
        /// Alpha is persisted in degrees using the convention in the title, where 0 faces south and
        /// angles increase toward the west. No range check is applied.
        /// </summary>
        [CSTB_Data_Property(Title = "Azimut (0° : Sud ; 90° : Ouest ; 180° : Nord ; 270° : Est)")]
        public double Alpha { get; set; }

        /// <summary>
        /// Beta is persisted in degrees, from 0 for horizontal to 90 for vertical. Values outside
        /// that span are stored as given.
        /// </summary>
        [CSTB_Data_Property(Title = "Inclinaison  de 0° ( horizontale vers le haut ) à  90° ( verticale)")]
        public double Beta { get; set; }

        /// <summary>
        /// Because of XmlIgnore, this member and the mask, orientation and regulator fields below
        /// are never restored from XML. After deserialization they remain null, 0 or false until
        /// assigned.
        /// </summary>
        [XmlIgnore]
        public Data_Masque_Collection Masque_Collection { get; set; }

        [XmlIgnore]
        public ICOMETH_Data_Masque_Collection COMETH_Masque_Collection { get; set; }


        [XmlIgnore]
        public int[] Id_Mas { get; set; }

        [XmlIgnore]
        public int Id_Ori { get; set; }

        [XmlIgnore]
        public bool Is_regulateur_temperature { get; set; }
        #endregion

        #region Extensions
        /// <summary>
        /// Type_Systeme is the only persisted input for Id_Fou_Gen, so changing it switches the
        /// generator between hot-water-only and combined operation.
        /// </summary>
        [CSTB_Data_Property(Title = "Type de système modélisé (0:CET; 1:PAC Double Service)", Min = "0", Max = "1")]
        public E_Type_Systeme Type_Systeme { get; set; }

        [CSTB_Data_Property(Title = "Statut du Taux en ECS (0:Certifié; 1:Justifié; 2:Par défaut)", Min = "0", Max = "2")]
        public E_Valeur_Certifie_Justifiee_Defaut Statut_Taux_Ecs { get; set; }

        /// <summary>
        /// This is a fraction between 0 and 1. A value of 0.05 means auxiliaries draw 5% of the
        /// total electrical power in hot-water mode.
        /// </summary>
        [CSTB_Data_Property(Title = "Part de la puissance électrique des auxiliaires dans la puissance électrique totale en ECS", Min = "0", Max = "1", Unit = "-")]
        public double Taux_Ecs { get; set; }

        /// <summary>
        /// The COP and absorbed power are the pivot point at +7/45°C. COP has no unit, while power
        /// is in kW.
        /// </summary>
        [CSTB_Data_Property(Title = "Valeur pivot du COP (à +7/45°C)", Min = "0", Max = "+infini", Unit = "-")]
        public double COP_pivot_Ecs { get; set; }

        [CSTB_Data_Property(Title = "Valeur pivot de la puissance absorbée (à +7/45°C)", Min = "0", Max = "+infini", Unit = "kW")]
        public double Pabs_pivot_Ecs { get; set; }

        [CSTB_Data_Property(Title = "Statut des performances en ECS (0:Certifié; 1:Justifié; 2:Déclaré; 3:Par défaut)", Min = "0", Max = "3")]
        public E_Statut_Performances Statut_Performances_Ecs { get; set; }

        [CSTB_Data_Property(Title = "Choix du type d'horloge (Horloge 1 : 10/21h hiver et 11/21h été ou Horloge 2 : 10/17h hiver et 11/17h été)", Min = "0", Max = "1")]
        public E_Horloge Type_horloge { get; set; }

        [CSTB_Data_Property(Title = "Indicateur d'existence d'un ballon de stockage tampon pour le chauffage (0:Sans stockage tampon; 1:Avec stockage tampon)", Min = "0", Max = "1")]
        public E_Ind_Stockage_Ch Ind_Stockage { get; set; }

        [CSTB_Data_Property(Title = "Position du ballon de stockage tampon (0 : Hors volume chauffé; 1 : En volume chauffé)", Min = "0", Max = "1")]
        public E_Pos_stock_tampon Pos_stock_tampon { get; set; }

        /// <summary>
        /// Volume is in litres. It is persisted independently of Ind_Stockage, so nothing here
        /// clears it when there is no buffer.
        /// </summary>
        [CSTB_Data_Property(Title = "Volume total du ballon de stockage tampon", Min = "0", Max = "+infini", Unit = "L")]
        public double Vtot { get; set; }

        [CSTB_Data_Property(Title = "Statut de la valeur UA (0:Certifiée; 1:Justifiée; 2:Par défaut)", Min = "0", Max = "2")]
        public E_Statut_UA Statut_UA { get; set; }

        /// <summary>
        /// UA is in W/K. For example, 2 W/K with a 30 K difference between tank and surroundings
        /// means 60 W of loss.
        /// </summary>
        [CSTB_Data_Property(Title = "Coefficient de pertes thermiques du stockage", Min = "0", Max = "+infini", Unit = "W/K")]
        public double UA { get; set; }

        [CSTB_Data_Property(Title = "Statut des données concernant l'existence de valeurs de performance certifiées ou mesurées en mode chauffage", Min = "1", Max = "2", Unit = "-")]
        public E_Existe_Valeur_Certifiee_Mesuree Statut_Donnee_Ch { get; set; }

        /// <summary>
        /// The heating matrices are stored as raw strings. This class does not parse or check their
        /// shape against Theta_Aval_Ch and Theta_Amont_Ch.
        /// </summary>
        [CSTB_Data_Property(Title = "Matrice des performances (COP) en mode chauffage", Min = "0", Max = "+infini", Unit = "-")]
        public string Performance_Ch { get; set; }

        [CSTB_Data_Property(Title = "Matrice des puissances électriques absorbées en mode chauffage", Min = "0", Max = "+infini", Unit = "kW")]
        public string Pabs_Ch { get; set; }

        /// <summary>
        /// According to the title, entries are 1 for certified and 2 for justified. Like the other
        /// matrices, the string is kept exactly as given.
        /// </summary>
        [CSTB_Data_Property(Title = "Matrice des indicateurs de certification (1) ou de justification (2) en mode chauffage", Min = "0", Max = "2", Unit = "-")]
        public string COR_Ch { get; set; }

        /// <summary>
        /// This selects which downstream temperature set applies. Its value doubles as the count of
        /// those temperatures, as traced in E_Temperatures_Aval_Ch.
        /// </summary>
        [CSTB_Data_Property(Title = "Valeurs des températures aval en mode chauffage", Min = "0", Max = "5", Unit = "-")]
        public E_Temperatures_Aval_Ch Theta_Aval_Ch { get; set; }

        [CSTB_Data_Property(Title = "Valeurs des températures amont en mode chauffage", Min = "0", Max = "7", Unit = "-")]
        public E_Temperatures_Amont_Ch Theta_Amont_Ch { get; set; }

        [CSTB_Data_Property(Title = "Statut du Taux en mode chauffage", Min = "0", Max = "2", Unit = "-")]
        public E_Valeur_Certifie_Justifiee_Defaut Statut_Taux_Ch { get; set; }

        /// <summary>
        /// Unlike Taux_Ecs, the declared upper bound here is open rather than 1. The value is
        /// stored without any check.
        /// </summary>
        [CSTB_Data_Property(Title = "Part de la puissance électrique des auxiliaires dans la puissance électrique totale", Min = "0", Max = "+infini", Unit = "-")]
        public double Taux_Ch { get; set; }

        /// <summary>
        /// This chooses how Theta_Max_Av_Ch and Theta_Min_Am_Ch, declared just below, combine to
        /// stop heating.
        /// </summary>
        [CSTB_Data_Property(Title = "Arrêt de la PAC dû aux limites des températures des sources en mode chauffage", Min = "0", Max = "2", Unit = "-")]
        public E_Lim_Theta Lim_Theta_Ch { get; set; }

        [CSTB_Data_Property(Title = "Température maximale aval au delà de laquelle la PAC ne peut plus fonctionner en mode chauffage", Min = "0", Max = "+infini", Unit = "°C")]
        public double Theta_Max_Av_Ch { get; set; }

        /// <summary>
        /// The lower bound is open, so negative upstream temperatures such as -20°C are valid
        /// inputs.
        /// </summary>
        [CSTB_Data_Property(Title = "Température minimale amont en-dessous de laquelle la PAC ne peut plus fonctionner en mode chauffage", Min = "-infini", Max = "+infini", Unit = "°C")]
        public double Theta_Min_Am_Ch { get; set; }

        [CSTB_Data_Property(Title = "Type de fonctionnement du compresseur en mode chauffage", Min = "1", Max = "2", Unit = "-")]
        public E_Fonctionnement_Compresseur Fonctionnement_Compresseur_Ch { get; set; }

        [CSTB_Data_Property(Title = "Statut de la définition des performances à charge partielle", Min = "0", Max = "2", Unit = "-")]
        public E_Valeur_Declaree_Defaut Statut_Fonct_Part_Ch { get; set; }

        [CSTB_Data_Property(Title = "Statuts des valeurs utilisées pour paramétrer le fonctionnement continu", Min = "0", Max = "2", Unit = "-")]
        public E_Valeur_Certifie_Justifiee_Defaut Statut_Fonctionnement_Continu_Ch { get; set; }

        /// <summary>
        /// LRcontmin_Ch is a load ratio between 0 and 1. For example, 0.3 means continuous
        /// operation down to 30% load.
        /// </summary>
        [CSTB_Data_Property(Title = "Taux minimal de charge en fonctionnement continu en mode chauffage", Min = "0", Max = "1", Unit = "-")]
        public double LRcontmin_Ch { get; set; }

        /// <summary>
        /// This is the performance correction applied at the LRcontmin_Ch load ratio, with a
        /// declared range of 0 to 2.
        /// </summary>
        [CSTB_Data_Property(Title = "Correction de performance en fonction de la charge à LRcontmin en mode chauffage", Min = "0", Max = "2", Unit = "-")]
        public double CCP_LRcontmin_Ch { get; set; }

        [CSTB_Data_Property(Title = "Typologie du système d'émission de chauffage", Min = "1", Max = "4", Unit = "-")]
        public E_Type_Emetteur Typo_Emetteur_Ch { get; set; }

        /// <summary>
        /// The declared pivot COP and power are meant for the case with no certified or justified
        /// performance. Their status is given by Statut_Val_Pivot_Ch.
        /// </summary>
        [CSTB_Data_Property(Title = "Valeur pivot déclarée de la performance (COP) en mode chauffage lorsqu’il n’y a pas de performance certifiée ou justifiée", Min = "0", Max = "+infini", Unit = "-")]
        public double Val_Cop_Ch { get; set; }

        [CSTB_Data_Property(Title = "Valeur pivot déclarée de la puissance électrique absorbée en mode chauffage lorsqu’il n’y a pas de performance certifiée ou justifiée", Min = "0", Max = "+infini", Unit = "kW")]
        public double Val_Pabs_Ch { get; set; }

        [CSTB_Data_Property(Title = "Statut de la valeur pivot en mode chauffage (1: Valeur déclarée, 2: Valeur par défaut)", Min = "0", Max = "2", Unit = "-")]
        public E_Valeur_Declaree_Defaut Statut_Val_Pivot_Ch { get; set; }

        /// <summary>
        /// This circulator power is in W, whereas the other electrical powers in this class are in
        /// kW. A value must be divided by 1000 before being combined with them.
        /// </summary>
        [CSTB_Data_Property(Title = "Puissance du circulateur pour le circuit primaire situé entre la PAC et le ballon tampon pour le chauffage", Min = "0", Max = "+infini", Unit = "W")]
        public double Pcircu_PAC_ball { get; set; }
        #endregion

    }
}
