/*
 * Enumerations of generator input choices: data status, emitter type, source temperature limits,
 * compressor mode, heat pump kind, and the upstream temperature sets for heating and hot water per
 * source kind. Every member has an XmlEnum attribute whose text is its numeric value, so XML
 * stores the number and renaming a member leaves stored data unchanged. Most members also carry a
 * CSTB_Data_Enum label. In each temperature-set enum the value equals the number of temperatures
 * in the label, and each set extends the one before it.
 */
using System.Xml.Serialization;
using CSTB_Data;

namespace LorleFen
{
	/// <summary>
	/// Zero means not applicable; 1 and 2 tell whether certified or measured performance values
	/// exist.
	/// </summary>
	public enum E_Existe_Valeur_Certifiee
	{
		[CSTB_Data_Enum("Sans objet")]
		[XmlEnum("0")]
		Sans_objet = 0,

		[CSTB_Data_Enum("Il existe des valeurs de performance certifiées ou mesurées")]
		[XmlEnum("1")]
		Val_Perf_Certifiee_ou_Mesuree = 1,

		[CSTB_Data_Enum("Il n’existe aucune valeur certifiée ou mesurée")]
		[XmlEnum("2")]
		Aucune_Val_Per_Certifiee_ou_Mesuree = 2
	}

	/// <summary>
	/// Emitters grouped by inertia from strong to weak, with air systems last.
	/// </summary>
	public enum E_Emetteur
	{
		[XmlEnum("0")]
		Sans_objet = 0,

		[CSTB_Data_Enum("Plancher et plafond chauffant ou rafraichissant intégrés au bâti d'inertie forte")]
		[XmlEnum("1")]
		Plancher_et_plafond_chauffant_ou_rafraichissant_integres_au_bati_inertie_forte = 1,

		[CSTB_Data_Enum("Radiateurs, plafonds chauffants ou rafraichissant d'inertie moyenne")]
		[XmlEnum("2")]
		Radiateurs_et_plafonds_chauffants_ou_rafraichissant_d_inertie_moyenne = 2,

		[CSTB_Data_Enum("Ventilo-convecteurs, plafonds chauffants ou rafraichissant d'inertie faible")]
		[XmlEnum("3")]
		VCV_plafonds_chauffants_ou_rafraichissant_d_inertie_faible = 3,

		[CSTB_Data_Enum("Systèmes à air")]
		[XmlEnum("4")]
		systemes_a_air = 4
	}

	/// <summary>
	/// Read in Generateur_Thermo_Elec_ECS.Run_Ecs. Value 1 stops only when both the upstream
	/// minimum and the downstream maximum are crossed, value 2 stops when either is, and 0 never
	/// stops on temperature.
	/// </summary>
	public enum E_Lim_T
	{
		[CSTB_Data_Enum("Pas de limite des températures de sources")]
		[XmlEnum("0")]
		Pas_de_limite = 0,

		[CSTB_Data_Enum("Arrêt sur les limites des deux température de source simultanément")]
		[XmlEnum("1")]
		Limite_sur_Tmax_et_Tmin = 1,

		[CSTB_Data_Enum("Arrêt sur la limite de l'une ou l'autre température de source")]
		[XmlEnum("2")]
		Limite_sur_Tmax_ou_Tmin = 2
	}

	/// <summary>
	/// The label of value 1 covers both continuous and on-off operation, while value 2 is on-off
	/// only.
	/// </summary>
	public enum E_Fonctionnement_Compresseur
	{
		[XmlEnum("0")]
		Sans_objet = 0,

		[CSTB_Data_Enum("Fonctionnement en mode continu du compresseur ou en cycle marche arrêt du compresseur")]
		[XmlEnum("1")]
		Fonctionnement_mode_continu_compresseur = 1,

		[CSTB_Data_Enum("Fonctionnement en cycle marche arrêt du compresseur")]
		[XmlEnum("2")]
		Fonctionnement_cycle_marche_arret_compresseur = 2
	}

	/// <summary>
	/// Chooses the matrix builder and COP limit in Generateur_Thermo_Elec_ECS. Sans_objet makes
	/// that initialisation throw, and the error text lists values 1 to 3.
	/// </summary>
	public enum E_Systeme_Thermodynamique_Double_Service
	{
		[XmlEnum("0")]
		Sans_objet = 0,

		[CSTB_Data_Enum("Pac air exterieur / eau")]
		[XmlEnum("1")]
		Pac_air_exterieur_eau = 1,

		[CSTB_Data_Enum("Pac eau de nappe / eau")]
		[XmlEnum("2")]
		Pac_eau_de_nappe_eau = 2,

		[CSTB_Data_Enum("Pac eau glycolee / eau")]
		[XmlEnum("3")]
		Pac_eau_glycolee_eau = 3
	}

	/// <summary>
	/// Outdoor air temperatures for heating; value 5 adds -15°C to the four temperatures of value
	/// 4.
	/// </summary>
	public enum E_Temperatures_Amont_Air_Eau_Ch
	{
		[XmlEnum("0")]
		Sans_objet = 0,

		[CSTB_Data_Enum("7°C")]
		[XmlEnum("1")]
		Sept_celsius = 1,

		[CSTB_Data_Enum("-7°C, 7°C")]
		[XmlEnum("2")]
		Moins_Sept_celsius_Sept_celsius = 2,

		[CSTB_Data_Enum("-7°C, 2°C, 7°C")]
		[XmlEnum("3")]
		Moins_Sept_celsius_Deux_celsius_Sept_celsius = 3,

		[CSTB_Data_Enum("-7°C, 2°C; 7°C, 20°C")]
		[XmlEnum("4")]
		Moins_Sept_celsius_Deux_celsius_Sept_celsius_Vingt_celsius = 4,

		[CSTB_Data_Enum("-15°C, -7°C, 2°C, 7°C, 20°C")]
		[XmlEnum("5")]
		Moins_Quinze_celsius_Moins_Sept_celsius_Deux_celsius_Sept_celsius_Vingt_celsius = 5,
	}

	/// <summary>
	/// Hot water air sets grow outward from 7°C and end with 35°C at value 5; the zero member is
	/// named Aucune.
	/// </summary>
	public enum E_Temperatures_Amont_Air_Eau_Ecs
	{
		[XmlEnum("0")]
		Aucune = 0,

		[CSTB_Data_Enum("7°C")]
		[XmlEnum("1")]
		Sept_celsius = 1,

		[CSTB_Data_Enum("7°C, 2°C")]
		[XmlEnum("2")]
		Sept_Deux_celsius = 2,

		[CSTB_Data_Enum("7°C, 2°C, 20°C")]
		[XmlEnum("3")]
		Sept_Deux_Vigt_Celsius = 3,

		[CSTB_Data_Enum("7°C, 2°C; 20°C, -7°C")]
		[XmlEnum("4")]
		Sept_Deux_Vingt_MoinsSept_Celsius = 4,

		[CSTB_Data_Enum("7°C, 2°C, 20°C, -7°C, 35°C")]
		[XmlEnum("5")]
		Sept_Deux_Vingt_MoinsSept_TrenteCinq_Celsius = 5
	}

	/// <summary>
	/// Groundwater temperatures in steps of 5°C, starting at 3.5°C.
	/// </summary>
	public enum E_Temperatures_Amont_Eau_De_Nappe_Eau_Ch
	{
		[XmlEnum("0")]
		Sans_objet = 0,

		[CSTB_Data_Enum("8.5°C")]
		[XmlEnum("1")]
		Huit_Point_Cinq_celsius = 1,

		[CSTB_Data_Enum("3.5°C, 8.5°C")]
		[XmlEnum("2")]
		Trois_Point_Cinq_Huit_Point_Cinq_celsius = 2,

		[CSTB_Data_Enum("3.5°C, 8.5°C, 13.5°C")]
		[XmlEnum("3")]
		Trois_Point_Cinq_Huit_Point_Cinq_Treize_Point_Cinq_celsius = 3,

		[CSTB_Data_Enum("3.5°C, 8.5°C, 13.5°C, 18.5°C")]
		[XmlEnum("4")]
		Trois_Point_Cinq_Huit_Point_Cinq_Treize_Point_Cinq_Dixhuit_Point_Cinq_celsius = 4
	}

	/// <summary>
	/// Same labels and codes as E_Temperatures_Amont_Eau_De_Nappe_Eau_Ch; the XML text depends only
	/// on the codes.
	/// </summary>
	public enum E_Temperatures_Amont_Eau_De_Nappe_Eau_Ecs
	{
		[XmlEnum("0")]
		Sans_objet = 0,

		[CSTB_Data_Enum("3.5°C")]
		[XmlEnum("1")]
		Huit_Point_Cinq_Celsius = 1,

		[CSTB_Data_Enum("3.5°C, 8.5°C")]
		[XmlEnum("2")]
		Huit_Point_Cinq_Trois_Point_Cinq_Celsius = 2,

		[CSTB_Data_Enum("3.5°C, 8.5°C, 13.5°C")]
		[XmlEnum("3")]
		Treize_Point_Cinq_Huit_Point_Cinq_Trois_Point_Cinq_Celsius = 3,

		[CSTB_Data_Enum("3.5°C, 8.5°C, 13.5°C, 18.5°C")]
		[XmlEnum("4")]
		DixHuit_Point_Cinq_Treize_Poit_Cinq_Huit_Point_Cinq_Trois_Point_Cinq_Celsius = 4
	}

	/// <summary>
	/// Glycol-water sets add -6.5°C at value 4 and 13.5°C at value 5, so the later points are not
	/// in ascending order.
	/// </summary>
	public enum E_Temperatures_Amont_Eau_Glycolee_Eau_Ch
	{
		[XmlEnum("0")]
		Sans_objet = 0,

		[CSTB_Data_Enum("-1.5°C")]
		[XmlEnum("1")]
		Moins_Un_Point_Cinq_Celsius = 1,

		[CSTB_Data_Enum("-1.5°C, 3.5°C")]
		[XmlEnum("2")]
		Moins_Un_Point_Cinq_Trois_Point_Cinq_Celsius = 2,

		[CSTB_Data_Enum("-1.5°C, 3.5°C,  8.5°C")]
		[XmlEnum("3")]
		Moins_Un_Point_Cinq_Trois_Point_Cinq_Huit_Point_Cinq_Celsius = 3,

		[CSTB_Data_Enum("-1.5°C, 3.5°C, 8.5°C, -6.5°C")]
		[XmlEnum("4")]
		Moins_Un_Point_Cinq_Trois_Point_Cinq_Huit_Point_Cinq_Moins_Six_Point_Cinq_Celsius = 4,

		[CSTB_Data_Enum("-1.5°C, 3.5°C, 8.5°C, -6.5°C, 13.5°C")]
		[XmlEnum("5")]
		Moins_Un_Point_Cinq_Trois_Point_Cinq_Huit_Point_Cinq_Moins_Six_Point_Cinq_Treize_Cinq_Celsius = 5,
	}

	/// <summary>
	/// Labels and codes match E_Temperatures_Amont_Eau_Glycolee_Eau_Ch value for value.
	/// </summary>
	public enum E_Temperatures_Amont_Eau_Glycolee_Eau_Ecs
	{
		[XmlEnum("0")]
		Sans_objet = 0,

		[CSTB_Data_Enum("-1.5°C")]
		[XmlEnum("1")]
		Moins_Un_Point_Cinq_Celsius = 1,

		[CSTB_Data_Enum("-1.5°C, 3.5°C")]
		[XmlEnum("2")]
		Moins_Un_Point_Cinq_Trois_Point_Cinq_Celsius = 2,

		[CSTB_Data_Enum("-1.5°C, 3.5°C,  8.5°C")]
		[XmlEnum("3")]
		Moins_Un_Point_Cinq_Trois_Point_Cinq_Huit_Point_Cinq_Celsius = 3,

		[CSTB_Data_Enum("-1.5°C, 3.5°C, 8.5°C, -6.5°C")]
		[XmlEnum("4")]
		Moins_Un_Point_Cinq_Trois_Point_Cinq_Huit_Point_Cinq_Moins_Six_Point_Cinq_Celsius = 4,

		[CSTB_Data_Enum("-1.5°C, 3.5°C, 8.5°C, -6.5°C, 13.5°C")]
		[XmlEnum("5")]
		Moins_Un_Point_Cinq_Trois_Point_Cinq_Huit_Point_Cinq_Moins_Six_Point_Cinq_Treize_Cinq_Celsius = 5
	}
}
