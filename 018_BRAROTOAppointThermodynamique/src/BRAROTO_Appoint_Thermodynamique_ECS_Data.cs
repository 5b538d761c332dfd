/*
 * Stores the settings of a thermodynamic generator that serves Ecs. XmlSerializer reads and writes
 * it under the root BRAROTO_Appoint_Thermodynamique_ECS, and MEF exports it as
 * IData_Source_Ballon_Appoint_Extension. Most members are field-backed properties tagged with
 * CSTB_Data attributes that carry titles, defaults and bounds, but the setters themselves enforce
 * none of those bounds. XmlSerializer skips the three performance matrices; hidden string
 * properties carry them instead through the Convert helpers, so a matrix is rebuilt when its XML
 * element is read and flattened when the object is written. A few read-only members derive values
 * from the stored settings, such as the upstream fluid from Sys_Thermo and the maximum downstream
 * temperature from the limit settings.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using System.Xml.Serialization;
using CSTB_Data;
using RT2012.Extensions;
using System.ComponentModel.Composition;
using RT2012.Extensions.PlugOut;
using System.ComponentModel;
namespace BRAROTO_Appoint_Thermodynamique
{
	/// <summary>
	/// The parameterless constructor lets both XmlSerializer and the MEF export create instances,
	/// with every field at its CLR default until set.
	/// </summary>
	[XmlRoot("BRAROTO_Appoint_Thermodynamique_ECS"), Export(typeof(IData_Source_Ballon_Appoint_Extension))]
public class BRAROTO_Appoint_Thermodynamique_ECS_Data: Data_Object_Base, IData_Source_Ballon_Appoint_Extension
{
	#region private attributes
	private int _rdim;
	private int _idpriorite;
	private int _isourceamont;
	private E_Presence_Resistance_Electrique _is_resistanceelec;
	private double _pnom_resistanceelec;
	private double _rat_faux;
	private E_Systeme_Thermodynamique_Double_Service _systheroforced;
	private E_Existe_Valeur_Certifiee _statut_donne_ecs;
	private E_Temperatures_Aval_Air_Eau_Ecs _theta_aval_aireau_ecs;
	private E_Temperatures_Amont_Air_Eau_Ecs _theta_amont_aireau_ecs;
	private E_Temperatures_Aval_Air_Eau_Ecs _theta_aval_air_extrait_eau_ecs;
	private E_Temperatures_Amont_Air_Extrait_Eau_Ecs _theta_amont_air_extrait_eau_ecs;
	private E_Temperatures_Aval_Air_Eau_Ecs _theta_aval_air_ambiant_eau_ecs;
	private E_Temperatures_Amont_Air_Ambiant_Eau_Ecs _theta_amont_air_ambiant_eau_ecs;
	private E_Temperatures_Aval_Eau_De_Nappe_Eau_Ecs _theta_aval_eau_de_nappe_eau_ecs;
	private E_Temperatures_Amont_Eau_De_Nappe_Eau_Ecs _theta_amont_eau_de_nappe_eau_ecs;
	private E_Temperatures_Aval_Eau_Glycolee_Eau_Ecs _theta_aval_eau_glycolee_eau_ecs;
	private E_Temperatures_Amont_Eau_Glycolee_Eau_Ecs _theta_amont_eau_glycolee_eau_ecs;
	private E_Temperatures_Aval_Sol_Eau_Ecs _theta_aval_sol_eau_ecs;
	private E_Temperatures_Amont_Sol_Eau_Ecs _theta_amont_sol_eau_ecs;
	/// <summary>
	/// These matrices stay null until they are assigned or read from XML; the DTO getters below
	/// need them set before the object is serialized.
	/// </summary>
	private double[,] _performance_ecs;
	private double[,] _pabs_ecs;
	private double[,] _cor_ecs;
	private E_Valeur_Declaree_Defaut _statut_val_pivot_ecs;
	private double _val_cop_ecs;
	private double _val_pabs_ecs;
	private E_Lim_T _lim_theta_ecs;
	private double _theta_max_av_ecs;
	private double _theta_min_am_ecs;
	private E_Valeur_Declaree_Defaut _statut_fonct_part;
	private E_Fonctionnement_Compresseur _fonctionnement_compresseur;
	private E_Valeur_Certifie_Justifiee_Defaut _statut_fonctionnement_continu;
	private double _lrcontmin;
	private double _ccp_lrcontmin;
	private E_Valeur_Certifie_Justifiee_Defaut _statut_taux;
	private double _taux; 
	/// <summary>
	/// Holds the downstream temperature values exposed by Val_Temp_Aval; unlike the matrices, it
	/// has no string DTO form.
	/// </summary>
	private double [] _theta_Aval;
	#endregion 

	#region public properties
	/// <summary>
	/// Read-only and XmlIgnore, so it always reports Ecs and nothing stored or deserialized can
	/// change it.
	/// </summary>
	[XmlIgnore]
	[CSTB_Data_Property(Title = "Services assurés par le générateur", Value = "0", Min = "4") ]
	public RT_Types_Fonctionnements_Generateur  Id_Fou_Gen
	{ 
		get { return RT_Types_Fonctionnements_Generateur.Ecs; }
	}
	/// <summary>
	/// The Min in the attribute is metadata only: the setter stores any int, including 0 or
	/// negative counts.
	/// </summary>
	[CSTB_Data_Property(Title = "Nombre de générateurs identiques", Value = "1", Min = "1") ]
	public int Rdim
	{
	    get {  return _rdim; }
	    set {  _rdim = value; }
	}
	[CSTB_Data_Property(Title = "Indice de priorité en Ecs", Value = "1", Min = "1") ]
	public int Idpriorite_Ecs
	{
	    get {  return _idpriorite; }
	    set {  _idpriorite = value; }
	}
	[CSTB_Data_Link(Title = "Identifiant de la source amont", Link = "projet/generation/source_amont") ]
	public int Id_Source_Amont
	{
	    get {  return _isourceamont; }
	    set {  _isourceamont = value; }
	}
	[CSTB_Data_Property(Title = "Présence et type de gestion de la résistance électrique d'appoint (3ème générateur)", Value = "0", Min = "0", Max = "2") ]
	public E_Presence_Resistance_Electrique Is_Resistance_Elec
	{
	    get {  return _is_resistanceelec; }
	    set {  _is_resistanceelec = value; }
	}
	[CSTB_Data_Property(Title = "Puissance nominale de la résistance électrique d'appoint", Value = "0", Unit = "W", Min = "0") ]
	public double P_nom_Resistance_Elec
	{
	    get {  return _pnom_resistanceelec; }
	    set {  _pnom_resistanceelec = value; }
	}
	/// <summary>
	/// The attribute gives a 0..1 range, but the setter stores any double unchanged, so range
	/// checks must happen wherever the value is entered or used.
	/// </summary>
	[CSTB_Data_Property(Title = "Ratio du f_aux de la résistance électrique sur le f_aux de l'appoint thermodynamique", Value = "0.5", Min = "0", Max = "1") ]
	public double Rat_faux
	{
	    get {  return _rat_faux; }
	    set {  _rat_faux = value; }
	}
	/// <summary>
	/// Id_Fl_Amont derives the upstream fluid from this value, so changing it also changes that
	/// derived property.
	/// </summary>
	[CSTB_Data_Property(Title = "Type de générateur thermodynamique", Value = "1", Min = "1", Max = "6") ]
	public E_Systeme_Thermodynamique_Double_Service Sys_Thermo
	{
	    get {  return _systheroforced; }
	    set {  _systheroforced = value; }
	}
	[CSTB_Data_Property(Title = "Statut des données concernant l'existance des valeurs de performance certifiées ou mesurées en Ecs", Value = "1") ]
	[CSTB_Data_Group("Performances à pleine charge")]
	public E_Existe_Valeur_Certifiee Statut_Donnee_Ecs
	{
	    get {  return _statut_donne_ecs; }
	    set {  _statut_donne_ecs = value; }
	}
	[CSTB_Data_Property(Title = "Valeurs des températures aval pour la machine air/eau en fonctionnement d'Ecs", Value = "1") ]
	public E_Temperatures_Aval_Air_Eau_Ecs Theta_Aval_Air_Eau_Ecs
	{
	    get {  return _theta_aval_aireau_ecs; }
	    set {  _theta_aval_aireau_ecs = value; }
	}
	[CSTB_Data_Property(Title = "Valeurs des températures amont pour la machine air /eau en fonctionnement d'Ecs", Value = "1") ]
	public E_Temperatures_Amont_Air_Eau_Ecs Theta_Amont_Air_Eau_Ecs
	{
	    get {  return _theta_amont_aireau_ecs; }
	    set {  _theta_amont_aireau_ecs = value; }
	}
	/// <summary>
	/// The air-extrait and air-ambiant downstream properties reuse the air/eau downstream enum
	/// type, while each upstream property has its own enum type.
	/// </summary>
	[CSTB_Data_Property(Title = "Valeurs des températures aval pour la machine air/eau en fonctionnement d'Ecs", Value = "1") ]
	public E_Temperatures_Aval_Air_Eau_Ecs Theta_Aval_Air_Extrait_Eau_Ecs
	{
	    get {  return _theta_aval_air_extrait_eau_ecs; }
	    set {  _theta_aval_air_extrait_eau_ecs = value; }
	}
	[CSTB_Data_Property(Title = "Valeurs des températures amont pour la machine air /eau en fonctionnement d'Ecs", Value = "1") ]
	public E_Temperatures_Amont_Air_Extrait_Eau_Ecs Theta_Amont_Air_Extrait_Eau_Ecs
	{
	    get {  return _theta_amont_air_extrait_eau_ecs; }
	    set {  _theta_amont_air_extrait_eau_ecs = value; }
	}
	[CSTB_Data_Property(Title = "Valeurs des températures aval pour la machine air/eau en fonctionnement d'Ecs", Value = "1") ]
	public E_Temperatures_Aval_Air_Eau_Ecs Theta_Aval_Air_Ambiant_Eau_Ecs
	{
	    get {  return _theta_aval_air_ambiant_eau_ecs; }
	    set {  _theta_aval_air_ambiant_eau_ecs = value; }
	}
	[CSTB_Data_Property(Title = "Valeurs des températures amont pour la machine air /eau en fonctionnement d'Ecs", Value = "1") ]
	public E_Temperatures_Amont_Air_Ambiant_Eau_Ecs Theta_Amont_Air_Ambiant_Eau_Ecs
	{
	    get {  return _theta_amont_air_ambiant_eau_ecs; }
	    set {  _theta_amont_air_ambiant_eau_ecs = value; }
	}
	[CSTB_Data_Property(Title = "Valeurs des températures aval pour la machine eau de nappe/eau  en fonctionnement d'Ecs", Value = "1") ]
	public E_Temperatures_Aval_Eau_De_Nappe_Eau_Ecs Theta_Aval_Eau_De_Nappe_Eau_Ecs
	{
	    get {  return _theta_aval_eau_de_nappe_eau_ecs; }
	    set {  _theta_aval_eau_de_nappe_eau_ecs = value; }
	}
	[CSTB_Data_Property(Title = "Valeurs des températures amont pour la machine eau de nappe/eau  en fonctionnement d'Ecs", Value = "1") ]
	public E_Temperatures_Amont_Eau_De_Nappe_Eau_Ecs Theta_Amont_Eau_De_Nappe_Eau_Ecs
	{
	    get {  return _theta_amont_eau_de_nappe_eau_ecs; }
	    set {  _theta_amont_eau_de_nappe_eau_ecs = value; }
	}
	[CSTB_Data_Property(Title = "Valeurs des températures aval pour la machine eau glycolée/eau en fonctionnement Ecs", Value = "1") ]
	public E_Temperatures_Aval_Eau_Glycolee_Eau_Ecs Theta_Aval_Eau_Glycolee_Eau_Ecs
	{
	    get {  return _theta_aval_eau_glycolee_eau_ecs; }
	    set {  _theta_aval_eau_glycolee_eau_ecs = value; }
	}
	[CSTB_Data_Property(Title = "Valeurs des températures amont pour la machine eau glycolé/eau en fonctionnement Ecs", Value = "1") ]
	public E_Temperatures_Amont_Eau_Glycolee_Eau_Ecs Theta_Amont_Eau_Glycolee_Eau_Ecs
	{
	    get {  return _theta_amont_eau_glycolee_eau_ecs; }
	    set {  _theta_amont_eau_glycolee_eau_ecs = value; }
	}
	[CSTB_Data_Property(Title = "Valeurs des températures aval", Value = "1") ]
	public E_Temperatures_Aval_Sol_Eau_Ecs Theta_Aval_Sol_Eau_Ecs
	{
	    get {  return _theta_aval_sol_eau_ecs; }
	    set {  _theta_aval_sol_eau_ecs = value; }
	}
	[CSTB_Data_Property(Title = "Valeurs des températures amont", Value = "1") ]
	public E_Temperatures_Amont_Sol_Eau_Ecs Theta_Amont_Sol_Eau_Ecs
	{
	    get {  return _theta_amont_sol_eau_ecs; }
	    set {  _theta_amont_sol_eau_ecs = value; }
	}
	/// <summary>
	/// XmlIgnore keeps XmlSerializer away from the rectangular array; the data is persisted through
	/// Performance_DTO_Ecs instead.
	/// </summary>
	[CSTB_Data_Matrix(IsColored = true) , XmlIgnore]
	[CSTB_Data_Property(Title = "Matrice des performances (COP ou EER) en ECS", Value = "0", Min = "0") ]
	public double[,] Performance_Ecs
	{
	    get {  return _performance_ecs; }
	    set {  _performance_ecs = value; }
	}
	/// <summary>
	/// XmlSerializer writes this string under the element name Performance_Ecs, and reading that
	/// element runs the setter, which parses it back into the matrix. Example: a 2x2 matrix {{3.1,
	/// 2.8}, {2.5, 2.2}} becomes "3.1 2.8 ;2.5 2.2", and parsing that string gives the same 2x2
	/// matrix back.
	/// </summary>
	[EditorBrowsable(EditorBrowsableState.Never) , XmlElement("Performance_Ecs") ,Browsable(false)]
	public string Performance_DTO_Ecs
	{ 
		get { return ConvertDouble2DArrayToString(Performance_Ecs); }
		set { Performance_Ecs = ConvertStringToDouble2DArray(value); }
	}
	[CSTB_Data_Matrix(IsColored = true) , XmlIgnore]
	[CSTB_Data_Property(Title = "Matrice des puissances absorbées à pleine charge en Ecs", Unit = "kW", Value = "0", Min = "0") ]
	public double[,] Pabs_Ecs
	{
	    get {  return _pabs_ecs; }
	    set {  _pabs_ecs = value; }
	}
	/// <summary>
	/// Same pattern as Performance_DTO_Ecs: a string under the element name Pabs_Ecs that
	/// round-trips the Pabs_Ecs matrix.
	/// </summary>
	[Browsable(false) , EditorBrowsable(EditorBrowsableState.Never) , XmlElement("Pabs_Ecs")]
	public string Pabs_DTO_Ecs
	{ 
		get { return ConvertDouble2DArrayToString(Pabs_Ecs); }
		set { Pabs_Ecs = ConvertStringToDouble2DArray(value); }
	}
	/// <summary>
	/// The indicators are stored as doubles in the same matrix format as the performance values, so
	/// they share the double conversion helpers.
	/// </summary>
	[CSTB_Data_Matrix(IsColored = true) , XmlIgnore]
	[CSTB_Data_Property(Title = "Matrice des indiateurs de certification (1) ou de justification (2) en ecs.", Value = "0", Min = "0", Max = "2") ]
	public double[,] COR_Ecs
	{
	    get {  return _cor_ecs; }
	    set {  _cor_ecs = value; }
	}
	/// <summary>
	/// Same pattern as Performance_DTO_Ecs, stored under the element name COR_Ecs.
	/// </summary>
	[EditorBrowsable(EditorBrowsableState.Never) ,Browsable(false) , XmlElement("COR_Ecs")]
	public string COR_DTO_Ecs
	{ 
		get { return ConvertDouble2DArrayToString(COR_Ecs); }
		set { COR_Ecs = ConvertStringToDouble2DArray(value); }
	}
	[CSTB_Data_Property(Title = "Statut de la valeur pivot en Ecs, 1: valeur déclarée, 2: valeur par défaut", Value = "1") ]
	public E_Valeur_Declaree_Defaut Statut_Val_Pivot_Ecs
	{
	    get {  return _statut_val_pivot_ecs; }
	    set {  _statut_val_pivot_ecs = value; }
	}
	[CSTB_Data_Property(Title = "Valeur pivot déclarée de la performance (COP ou EER) en ecs  des machines lorsqu’il n’y a pas de performance certifiée ou justifiée", Value = "0", Min = "0") ]
	public double Val_Cop_Ecs
	{
	    get {  return _val_cop_ecs; }
	    set {  _val_cop_ecs = value; }
	}
	[CSTB_Data_Property(Title = "Valeur pivot déclarée de la puissance absorbée des machines en ecs lorsqu’il n’y a pas de performance certifiée ou justifiée", Unit = "kW", Value = "0", Min = "0") ]
	public double Val_Pabs_Ecs
	{
	    get {  return _val_pabs_ecs; }
	    set {  _val_pabs_ecs = value; }
	}
	[CSTB_Data_Property(Title = "Arrêt de la machine dû aux limites des températures des sources en ecs", Value = "1") ]
	[CSTB_Data_Group("Températures limites de fonctionnement")]
	public E_Lim_T Lim_Theta_Ecs
	{
	    get {  return _lim_theta_ecs; }
	    set {  _lim_theta_ecs = value; }
	}
	/// <summary>
	/// Theta_max_av_IGen reads this only when Lim_Theta_Ecs is not Pas_de_limite. In that case a
	/// left-at-default value of 0 caps the result at 0.
	/// </summary>
	[CSTB_Data_Property(Title = "Température maximale aval au delà de laquelle la machine ne peut plus fonctionner en Ecs", Unit = "°C", Value = "0", Min = "0") ]
	public double Theta_Max_Av_Ecs
	{
	    get {  return _theta_max_av_ecs; }
	    set {  _theta_max_av_ecs = value; }
	}
	/// <summary>
	/// Unlike Theta_Max_Av_Ecs, the attribute sets no Min here, so negative temperatures carry no
	/// metadata bound.
	/// </summary>
	[CSTB_Data_Property(Title = "Température minimale amont en-dessous de laquelle la machine ne peut plus fonctionner en Ecs", Unit = "°C", Value = "0") ]
	public double Theta_Min_Am_Ecs
	{
	    get {  return _theta_min_am_ecs; }
	    set {  _theta_min_am_ecs = value; }
	}
	[CSTB_Data_Property(Title = "Statut de la définition des performances à charge partielle", Value = "1") ]
	[CSTB_Data_Group("Fonctionnement à charge réelle")]
	public E_Valeur_Declaree_Defaut Statut_Fonct_Part
	{
	    get {  return _statut_fonct_part; }
	    set {  _statut_fonct_part = value; }
	}
	[CSTB_Data_Property(Title = "Type de fonctionnement du compresseur", Value = "1") ]
	public E_Fonctionnement_Compresseur Fonctionnement_Compresseur
	{
	    get {  return _fonctionnement_compresseur; }
	    set {  _fonctionnement_compresseur = value; }
	}
	[CSTB_Data_Property(Title = "Statut des valeurs utilisées pour paramétrer le fonctionnement continu", Value = "1") ]
	public E_Valeur_Certifie_Justifiee_Defaut Statut_Fonctionnement_Continu
	{
	    get {  return _statut_fonctionnement_continu; }
	    set {  _statut_fonctionnement_continu = value; }
	}
	[CSTB_Data_Property(Title = "Taux minimal de charge en fonctionnement continu", Value = "0", Min = "0", Max = "1") ]
	public double LRcontmin
	{
	    get {  return _lrcontmin; }
	    set {  _lrcontmin = value; }
	}
	[CSTB_Data_Property(Title = "Correction performance en fonction de la charge à LRcontmin", Value = "0", Min = "0", Max = "2") ]
	public double CCP_LRcontmin
	{
	    get {  return _ccp_lrcontmin; }
	    set {  _ccp_lrcontmin = value; }
	}
	[CSTB_Data_Property(Title = "Statut du paramètre Taux (part de la puissance électrique de veille dans la puissance électrique totale)", Value = "0") ]
	public E_Valeur_Certifie_Justifiee_Defaut Statut_Taux
	{
	    get {  return _statut_taux; }
	    set {  _statut_taux = value; }
	}
	[CSTB_Data_Property(Title = "Part de la puissance électrique de veille sur la puissance électrique totale", Value = "0", Min = "0", Max = "1") ]
	public double Taux
	{
	    get {  return _taux; }
	    set {  _taux = value; }
	}
	#endregion 

	#region constructor, destructor
	/// <summary>
	/// Sets no values, so the Value defaults in the attributes are not applied by this class
	/// itself.
	/// </summary>
	public BRAROTO_Appoint_Thermodynamique_ECS_Data()
	{
	}
	/// <summary>
	/// Empty finalizer; the class holds only managed fields, so there is nothing for it to release.
	/// </summary>
	~BRAROTO_Appoint_Thermodynamique_ECS_Data()
	{
	}
	#endregion 
	#region Convert functions
	/// <summary>
	/// Joins the values with single spaces in invariant culture, so decimals always use a dot
	/// whatever the machine locale. Example: {1.5, 2} gives "1.5 2".
	/// </summary>
	protected string ConvertDoubleArrayToString(double[] anArray)
	{
		StringBuilder sb = new StringBuilder();
		for (int i = 0; i < anArray.Length; i++)
		{
			sb.Append(anArray[i].ToString(System.Globalization.CultureInfo.InvariantCulture) + " ");
		}
		// Drops the trailing space added after the last value. With an empty array the builder is
		// empty and Remove gets a negative index and throws, so callers must pass at least one
		// element.
		sb = sb.Remove(sb.Length - 1, 1);
		return sb.ToString();
	}
	/// <summary>
	/// Splits on spaces and discards empty entries, so repeated or trailing spaces do not create
	/// zero values. An empty string yields an empty array.
	/// </summary>
	protected double[] ConvertStringToDoubleArray(string anArray)
	{
		string[] strArray = anArray.Split(new[] { ' ' }, StringSplitOptions.RemoveEmptyEntries );
		double[] array = new double[strArray.Length];
		int i = 0;
		foreach (string j in strArray)
		{
			// Commas are turned into dots before the invariant parse, so "1,5" and "1.5" both give
			// 1.5; any other malformed token makes double.Parse throw FormatException.
			array[i] = double.Parse(j.Trim().Replace(",", "."), System.Globalization.CultureInfo.InvariantCulture);
			i++;
		}
		return array;
	}
	/// <summary>
	/// Parses rows separated by ';' and cells separated by spaces. This is the reading half of the
	/// DTO round-trip used by the three matrix properties.
	/// </summary>
	protected double[,] ConvertStringToDouble2DArray(string anArray)
	{
		string[] lines = anArray.Split(';');
		List<string[]> lstCells = new List<string[]>();
		foreach (string i in lines)
		{
			lstCells.Add(i.Split(new[] { ' ' }, StringSplitOptions.RemoveEmptyEntries));
		}
		// Width is the longest row, so a shorter row leaves its missing cells at 0. Example: "1 2
		// 3;4" gives {{1,2,3},{4,0,0}}.
		int max = lstCells.Select(column => column.Count()).Max();
		// The row count includes an empty line after a trailing ';': "1 2;" gives two rows, the
		// second all zeros. An empty string gives a 1x0 matrix.
		double[,] final = new double[lines.Count(), max];
		int j = 0;
		foreach (string[] column in lstCells)
		{
			int k = 0;
			foreach (string lstCell in column)
			{
				// Same comma-to-dot handling as the one-dimensional parser, applied to each cell.
				final[j, k] = double.Parse(lstCell.Trim().Replace(",", "."), System.Globalization.CultureInfo.InvariantCulture);
				k++;
			}
			j++;
		}
		return final;
	}
	/// <summary>
	/// Writes each cell followed by a space and closes each row with ';'. For {{1,2},{3,4}} the
	/// builder holds "1 2 ;3 4 ;" before trimming.
	/// </summary>
	protected string ConvertDouble2DArrayToString(double[,] anArray)
	{
		StringBuilder sb = new StringBuilder();
		// GetUpperBound on a null matrix throws, so a DTO getter fails if its matrix was never
		// set.
		for (int i = 0; i <= anArray.GetUpperBound(0); i++)
		{
			for (int j = 0; j <= anArray.GetUpperBound(1); j++)
			{
				sb.Append(anArray[i, j].ToString(System.Globalization.CultureInfo.InvariantCulture) + " ");
			}
			sb.Append(";");
		}
		// Removes the final space and ';' together, turning "1 2 ;3 4 ;" into "1 2 ;3 4". The kept
		// space before each inner ';' is harmless because the parser discards empty entries.
		sb = sb.Remove(sb.Length - 2, 2);
		return sb.ToString();
	}
	/// <summary>
	/// Float counterpart of ConvertStringToDouble2DArray, with the same zero padding, row counting
	/// and comma handling.
	/// </summary>
	protected float[,] ConvertStringToFloat2DArray(string anArray)
	{
		string[] lines = anArray.Split(';');
		List<string[]> lstCells = new List<string[]>();
		foreach (string i in lines)
		{
			lstCells.Add(i.Split(new[] { ' ' }, StringSplitOptions.RemoveEmptyEntries));
		}
		int max = lstCells.Select(column => column.Count()).Max();
		float[,] final = new float[lines.Count(), max];
		int j = 0;
		foreach (string[] column in lstCells)
		{
			int k = 0;
			foreach (string lstCell in column)
			{
				final[j, k] = float.Parse(lstCell.Trim().Replace(",", "."), System.Globalization.CultureInfo.InvariantCulture);
				k++;
			}
			j++;
		}
		return final;
	}
	/// <summary>
	/// Float counterpart of ConvertDouble2DArrayToString, using the same ' ' and ';' layout and the
	/// same final two-character trim.
	/// </summary>
	protected string ConvertFloat2DArrayToString(float[,] anArray)
	{
		StringBuilder sb = new StringBuilder();
		for (int i = 0; i <= anArray.GetUpperBound(0); i++)
		{
			for (int j = 0; j <= anArray.GetUpperBound(1); j++)
			{
				sb.Append(anArray[i, j].ToString(System.Globalization.CultureInfo.InvariantCulture) + " ");
			}
			sb.Append(";");
		}
		sb = sb.Remove(sb.Length - 2, 2);
		return sb.ToString();
	}
	/// <summary>
	/// Int counterpart of ConvertDoubleArrayToString; it needs at least one element for the
	/// trailing-space removal.
	/// </summary>
	protected string ConvertIntArrayToString(int[] anArray)
	{
		StringBuilder sb = new StringBuilder();
		for (int i = 0; i < anArray.Length; i++)
		{
			sb.Append(anArray[i].ToString(System.Globalization.CultureInfo.InvariantCulture) + " ");
		}
		sb = sb.Remove(sb.Length - 1, 1);
		return sb.ToString();
	}
	/// <summary>
	/// There is no comma replacement here, so a value such as "1,5" or "1.5" makes int.Parse throw
	/// FormatException rather than being truncated.
	/// </summary>
	protected int[] ConvertStringToIntArray(string anArray)
	{
		string[] strArray = anArray.Split(new[] { ' ' }, StringSplitOptions.RemoveEmptyEntries );
		int[] array = new int[strArray.Length];
		int i = 0;
		foreach (string j in strArray)
		{
			array[i] = int.Parse(j.Trim(), System.Globalization.CultureInfo.InvariantCulture);
			i++;
		}
		return array;
	}
	/// <summary>
	/// Int counterpart of the 2D parsers: its width is the longest row, short rows are padded with
	/// 0, and a trailing ';' adds a zero row.
	/// </summary>
	protected int[,] ConvertStringToInt2DArray(string anArray)
	{
		string[] lines = anArray.Split(';');
		List<string[]> lstCells = new List<string[]>();
		foreach (string i in lines)
		{
			lstCells.Add(i.Split(new[] { ' ' }, StringSplitOptions.RemoveEmptyEntries ));
		}
		int max = lstCells.Select(column => column.Length).Max();
		int[,] final = new int[lines.Length, max];
		int j = 0;
		foreach (string[] column in lstCells)
		{
			int k = 0;
			foreach (string lstCell in column)
			{
				final[j, k] = int.Parse(lstCell.Trim(), System.Globalization.CultureInfo.InvariantCulture);
				k++;
			}
			j++;
		}
		return final;
	}
	/// <summary>
	/// Int counterpart of ConvertDouble2DArrayToString, with the same layout and trim.
	/// </summary>
	protected string ConvertInt2DArrayToString(int[,] anArray)
	{
		StringBuilder sb = new StringBuilder();
		for (int i = 0; i <= anArray.GetUpperBound(0); i++)
		{
			for (int j = 0; j <= anArray.GetUpperBound(1); j++)
			{
				sb.Append(anArray[i, j].ToString(System.Globalization.CultureInfo.InvariantCulture) + " ");
			}
			sb.Append(";");
		}
		sb = sb.Remove(sb.Length - 2, 2);
		return sb.ToString();
	}
	#endregion 

	#region Properties
	/// <summary>
	/// Fixed downstream fluid: the generator always heats water for Ecs, regardless of Sys_Thermo.
	/// </summary>
	public E_Id_Fluide Id_Fl_Aval
{
   get { return E_Id_Fluide.Eau_Pour_Ecs; }
}

/// <summary>
/// Read-only and derived on each call, so it never goes out of step with Sys_Thermo and
/// XmlSerializer does not store it.
/// </summary>
public RT_Id_Fl_Amont Id_Fl_Amont
{
   get { 
       // Each of the three air variants maps to Air, Sans_objet maps to Sans_Distinction and
       // Pac_sol_eau maps to Sol. Any other value, including one outside the declared enum
       // members, falls through to Eau.
       if (Sys_Thermo == E_Systeme_Thermodynamique_Double_Service.Pac_air_exterieur_eau
        || Sys_Thermo == E_Systeme_Thermodynamique_Double_Service.Pac_air_extrait_eau
        || Sys_Thermo == E_Systeme_Thermodynamique_Double_Service.Pac_air_ambiant_eau)
           return RT_Id_Fl_Amont.Air;
       else if (Sys_Thermo == E_Systeme_Thermodynamique_Double_Service.Sans_objet)
           return RT_Id_Fl_Amont.Sans_Distinction;
       else if (Sys_Thermo == E_Systeme_Thermodynamique_Double_Service.Pac_sol_eau)
           return RT_Id_Fl_Amont.Sol;
       else
           return RT_Id_Fl_Amont.Eau;
   }
}

/// <summary>
/// This plain array has no XmlIgnore and no string DTO, so XmlSerializer writes it as an ordinary
/// array element.
/// </summary>
public double[] Val_Temp_Aval
{
   get { return _theta_Aval; }
   set { _theta_Aval = value; }
}

#endregion 


    #region ICOMETH_Data_Generateur Membres
    /// <summary>
    /// Starts from a ceiling of 100 °C and lowers it to the declared maximum only when a limit
    /// applies.
    /// </summary>
    public double Theta_max_av_IGen
    {
        get
        {
            double _Theta_max_av_Igen = 100;
            // Example: with a limit set and Theta_Max_Av_Ecs = 65 the result is 65, while a value
            // of 120 still gives 100. With Pas_de_limite the declared value is ignored and 100 is
            // returned.
            if (Lim_Theta_Ecs != E_Lim_T.Pas_de_limite) _Theta_max_av_Igen = Math.Min(_Theta_max_av_Igen, Theta_Max_Av_Ecs);
            return _Theta_max_av_Igen;
        }
    }
    #endregion
}
}
