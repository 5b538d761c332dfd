/*
 * Holds the settings of a generator that serves both heating (Ch) and Ecs. It is exported through
 * MEF as an IData_Source_Ballon_Base_Extension and serialized by XmlSerializer under a fixed root
 * element. Each performance, power and indicator matrix is a double[,] marked XmlIgnore, because
 * XmlSerializer cannot handle multidimensional arrays. A hidden string property paired with each
 * matrix converts it to and from text such as "1 2;3 4" whenever XML is written or read. Read-only
 * members such as Id_Fl_Amont and Theta_max_av_IGen recompute their result from the stored
 * settings on every read.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using CSTB_Data;
using RT2012.Extensions;
using System.ComponentModel.Composition;
using System.Xml.Serialization;
using System.Globalization;
using System.Linq;
using System.Text;



namespace BRAROTO_GenerateurThermodynamiqueDoubleService
{
    /// <summary>
    /// Settings come in parallel Ch and Ecs groups with matching members, so a change to one
    /// group's layout normally has a twin in the other group.
    /// </summary>
    [Export(typeof(IData_Source_Ballon_Base_Extension))]
    [XmlRoot("BRAROTO_GenerateurThermodynamiqueDoubleService")]
    public class BRAROTO_GenerateurThermodynamiqueDoubleService_Data:Data_Object_Base, IData_Source_Ballon_Base_Extension 
    {

        #region 
        /// <summary>
        /// Leaves every property at its default: matrices stay null and enums hold their zero value
        /// until assigned. Both matter for the DTO getters and for Id_Fl_Amont.
        /// </summary>
        public BRAROTO_GenerateurThermodynamiqueDoubleService_Data()
        { }

        ~BRAROTO_GenerateurThermodynamiqueDoubleService_Data()
        { }
        #endregion
    
        #region Data_Object_Base
         [CSTB_Data.CSTB_Data_Property(Title = "Nombre de générateurs identiques", Value = "1", Min = "1")]
        public int Rdim {get; set;}

   
        [CSTB_Data.CSTB_Data_Property(Title = "Indice de priorité en Chauffage", Value = "1", Min = "1")]
        public int Idpriorite_Ch
        { get; set; }

 
        [CSTB_Data.CSTB_Data_Property(Title = "Indice de priorité en Ecs", Value = "1", Min = "1")]
        public int Idpriorite_Ecs 
        { get; set; }

       [CSTB_Data.CSTB_Data_Link(Title = "Identifiant de la source amont", Link = "projet/generation/source_amont")]
        public int Id_Source_Amont 
        { get; set; }
        #endregion 

        #region Donnée propre au GT
        /// <summary>
        /// Read by Id_Fl_Amont, where its value selects the upstream fluid reported through the
        /// extension interface.
        /// </summary>
        [CSTB_Data.CSTB_Data_Property(Title = "Liste des systèmes themodynamiques en fonctionnement double service", Value = "1")]
        public E_Systeme_Thermodynamique_Double_Service Sys_Thermo_ds
        { get; set; }

        #region Group "Performances à pleine charge"
        [CSTB_Data.CSTB_Data_Group("Performances à pleine charge")]
        [CSTB_Data.CSTB_Data_Property(Title = "Statut des données concernant l'existance des valeurs de performance certifiées ou mesurées en Chauffage", Value = "1")]
        public E_Existe_Valeur_Certifiee Statut_Donnee_Ch
        { get; set; }

        [CSTB_Data.CSTB_Data_Property(Title = "Valeurs des températures aval pour la machine air/eau en fonctionnement chauffage", Value = "1")]
        public E_Temperatures_Aval_Air_Eau_Ch Theta_Aval_Air_Eau_Ch
        { get; set; }

        [CSTB_Data.CSTB_Data_Property(Title = "Valeurs des températures amont pour la machine air/eau en fonctionnement chauffage", Value = "1")]
        public E_Temperatures_Amont_Air_Eau_Ch Theta_Amont_Air_Eau_Ch
        { get; set; }

        [CSTB_Data.CSTB_Data_Property(Title = "Valeurs des températures aval pour la machine eau de nappe /eau en fonctionnement chauffage", Value = "1")]
        public E_Temperatures_Aval_Eau_De_Nappe_Eau_Ch Theta_Aval_Eau_De_Nappe_Eau_Ch
        { get; set; }

        [CSTB_Data.CSTB_Data_Property(Title = "Valeurs des températures amont pour la machine eau de nappe /eau   en fonctionnement chauffage", Value = "1")]
        public E_Temperatures_Amont_Eau_De_Nappe_Eau_Ch Theta_Amont_Eau_De_Nappe_Eau_Ch
        { get; set; }

        [CSTB_Data.CSTB_Data_Property(Title = "Valeurs des températures aval pour la machine eau glycolée/eau en fonctionnement chauffage", Value = "1")]
        public E_Temperatures_Aval_Eau_Glycolee_Eau_Ch Theta_Aval_Eau_Glycolee_Eau_Ch
        { get; set; }

        [CSTB_Data.CSTB_Data_Property(Title = "Valeurs des températures amont pour la machine eau glycolé/eau en fonctionnement chauffage", Value = "1")]
        public E_Temperatures_Amont_Eau_Glycolee_Eau_Ch Theta_Amont_Eau_Glycolee_Eau_Ch
        { get; set; }

        /// <summary>
        /// XmlSerializer skips this matrix; Performance_DTO_Ch carries its content in XML instead.
        /// </summary>
        [CSTB_Data.CSTB_Data_Matrix(IsColored=true)]
        [CSTB_Data.CSTB_Data_Property(Title="Matrice des performances (COP ou EER)", Value = "0", Min = "0")]
        [XmlIgnore]
        public double[,] Performance_Ch
        { get; set; }

        /// <summary>
        /// Serialization surrogate for Performance_Ch, hidden from property grids and IntelliSense
        /// and written under the element name Performance_Ch. The getter needs a non-null matrix
        /// with at least one row, or ConvertDouble2DArrayToString throws. The setter replaces the
        /// whole matrix with a newly parsed one, so its size follows the text rather than any
        /// earlier matrix.
        /// </summary>
        [Browsable(false)]
        [EditorBrowsable(EditorBrowsableState.Never)]
        [XmlElement("Performance_Ch")]
        public string Performance_DTO_Ch
        {
            get { return this.ConvertDouble2DArrayToString(this.Performance_Ch); }
            set { this.Performance_Ch = this.ConvertStringToDouble2DArray(value); }
        }
         

        [CSTB_Data.CSTB_Data_Matrix(IsColored = true)]
        [CSTB_Data.CSTB_Data_Property(Title = "Matrice des puissances absorbées à pleine charge en chauffage", Unit="kW", Value = "0", Min = "0")]
        [XmlIgnore]
        public double[,] Pabs_Ch
        { get; set; }

        /// <summary>
        /// Same surrogate pattern as Performance_DTO_Ch, applied to Pabs_Ch; the element keeps the
        /// matrix's own name.
        /// </summary>
        [Browsable(false)]
        [EditorBrowsable(EditorBrowsableState.Never)]
        [XmlElement("Pabs_Ch")]
        public string Pabs_DTO_Ch
        {
            get { return this.ConvertDouble2DArrayToString(this.Pabs_Ch); }
            set { this.Pabs_Ch = this.ConvertStringToDouble2DArray(value); }
        }


        [CSTB_Data.CSTB_Data_Matrix(IsColored = true)]
        [CSTB_Data.CSTB_Data_Property(Title = "Matrice des indiateurs de certification (1) ou de justification (2) en chauffage.", Value = "0", Min = "0", Max="2")]
        [XmlIgnore]
        public double[,] COR_Ch
        { get; set; }

        /// <summary>
        /// Same surrogate pattern for COR_Ch, whose 0, 1 or 2 flags travel as plain numbers in the
        /// same text format, e.g. "1 2;0 1".
        /// </summary>
        [Browsable(false)]
        [EditorBrowsable(EditorBrowsableState.Never)]
        [XmlElement("COR_Ch")]
        public string COR_DTO_Ch
        {
            get { return this.ConvertDouble2DArrayToString(this.COR_Ch); }
            set { this.COR_Ch = this.ConvertStringToDouble2DArray(value); }
        }

        [CSTB_Data.CSTB_Data_Property(Title = "Statut de la valeur pivot en chauffage, 1: valeur déclarée, 2: valeur par défaut", Value = "1")]
        public E_Valeur_Declaree_Defaut Statut_Val_Pivot_Ch
        { get; set; }

        [CSTB_Data.CSTB_Data_Property(Title = "Valeur pivot déclarée de la performance (COP ou EER) en chauffage des machines lorsqu’il n’y a pas de performance certifiée ou justifiée", Value = "0", Min = "0")]
        public double Val_Cop_Ch
        { get; set; }

        [CSTB_Data.CSTB_Data_Property(Title = "Valeur pivot déclarée de la puissance absorbée des machines en chauffage lorsqu’il n’y a pas de performance certifiée ou justifiée", Unit="kW", Value = "0", Min = "0")]
        public double Val_Pabs_Ch
        { get; set; }
        #endregion

        #region Group "Températures limites de fonctionnement"
        /// <summary>
        /// Only its zero or non-zero state is tested by the code in this class. A non-zero value
        /// lets Theta_Max_Av_Ch take part in the minimum computed by Theta_max_av_IGen.
        /// </summary>
        [CSTB_Data.CSTB_Data_Group("Températures limites de fonctionnement")]
        [CSTB_Data.CSTB_Data_Property(Title = "Arrêt de la machine dû aux limites des températures des sources en Chauffage", Value = "1")]
        public E_Lim_T Lim_Theta_Ch
        { get; set; }


        /// <summary>
        /// Ignored by Theta_max_av_IGen while Lim_Theta_Ch is zero; values above 100 never lower
        /// that result.
        /// </summary>
        [CSTB_Data.CSTB_Data_Property(Title = "Température maximale aval au delà de laquelle la machine ne peut plus fonctionner en Chauffage", Unit="°C", Value = "0", Min = "0")]
        public double Theta_Max_Av_Ch
        { get; set; }

        [CSTB_Data.CSTB_Data_Property(Title = "Température minimale amont en-dessous de laquelle la machine ne peut plus fonctionner en Chauffage", Unit="°C", Value = "0")]
        public double Theta_Min_Am_Ch
        { get; set; }
        #endregion

        #region Group "Performances à pleine charge" en ECS
        [CSTB_Data.CSTB_Data_Group("Performances à pleine charge")]
        [CSTB_Data.CSTB_Data_Property(Title = "Statut des données concernant l'existance des valeurs de performance certifiées ou mesurées en Ecs", Value = "1")]
        public E_Existe_Valeur_Certifiee Statut_Donnee_Ecs
        { get; set; }

        [CSTB_Data.CSTB_Data_Property(Title = "Valeurs des températures aval pour la machine air/eau en fonctionnement d'Ecs", Value = "1")]
        public E_Temperatures_Aval_Air_Eau_Ecs Theta_Aval_Air_Eau_Ecs
        { get; set; }

        [CSTB_Data.CSTB_Data_Property(Title = "Valeurs des températures amont pour la machine air /eau en fonctionnement d'Ecs", Value = "1")]
        public E_Temperatures_Amont_Air_Eau_Ecs Theta_Amont_Air_Eau_Ecs
        { get; set; }

        [CSTB_Data.CSTB_Data_Property(Title = "Valeurs des températures aval pour la machine eau de nappe/eau  en fonctionnement d'Ecs", Value = "1")]
        public E_Temperatures_Aval_Eau_De_Nappe_Eau_Ecs Theta_Aval_Eau_De_Nappe_Eau_Ecs
        { get; set; }


        [CSTB_Data.CSTB_Data_Property(Title = "Valeurs des températures amont pour la machine eau de nappe/eau  en fonctionnement d'Ecs", Value = "1")]
        public E_Temperatures_Amont_Eau_De_Nappe_Eau_Ecs Theta_Amont_Eau_De_Nappe_Eau_Ecs
        { get; set; }


        [CSTB_Data.CSTB_Data_Property(Title = "Valeurs des températures aval pour la machine eau glycolée/eau en fonctionnement Ecs", Value = "1")]
        public E_Temperatures_Aval_Eau_Glycolee_Eau_Ecs Theta_Aval_Eau_Glycolee_Eau_Ecs
        { get; set; }

        [CSTB_Data.CSTB_Data_Property(Title = "Valeurs des températures amont pour la machine eau glycolé/eau en fonctionnement Ecs", Value = "1")]
        public E_Temperatures_Amont_Eau_Glycolee_Eau_Ecs Theta_Amont_Eau_Glycolee_Eau_Ecs
        { get; set; }


        [CSTB_Data.CSTB_Data_Property(Title = "Matrice des performances (COP ou EER) en ECS", Value = "0", Min = "0")]
        [CSTB_Data.CSTB_Data_Matrix(IsColored = true)]
        [XmlIgnore]
        public double[,] Performance_Ecs
        { get; set; }

        /// <summary>
        /// Surrogate for Performance_Ecs with the same rules as Performance_DTO_Ch: the matrix must
        /// be set before the getter runs.
        /// </summary>
        [Browsable(false)]
        [EditorBrowsable(EditorBrowsableState.Never)]
        [XmlElement("Performance_Ecs")]
        public string Performance_DTO_Ecs
        {
            get { return this.ConvertDouble2DArrayToString(this.Performance_Ecs); }
            set { this.Performance_Ecs = this.ConvertStringToDouble2DArray(value); }
        }

        [CSTB_Data.CSTB_Data_Property(Title = "Matrice des puissances absorbées à pleine charge en Ecs", Unit="kW", Value = "0", Min = "0")]
        [CSTB_Data.CSTB_Data_Matrix(IsColored = true)]
        [XmlIgnore]
        public double[,] Pabs_Ecs
        { get; set; }

        /// <summary>
        /// Surrogate for Pabs_Ecs, using the same row and column text layout as the heating
        /// matrices.
        /// </summary>
        [Browsable(false)]
        [EditorBrowsable(EditorBrowsableState.Never)]
        [XmlElement("Pabs_Ecs")]
        public string Pabs_DTO_Ecs
        {
            get { return this.ConvertDouble2DArrayToString(this.Pabs_Ecs); }
            set { this.Pabs_Ecs = this.ConvertStringToDouble2DArray(value); }
        }

        [CSTB_Data.CSTB_Data_Property(Title = "Matrice des indiateurs de certification (1) ou de justification (2) en ecs.", Value = "0", Min = "0", Max = "2")]
        [CSTB_Data.CSTB_Data_Matrix(IsColored = true)]
        [XmlIgnore]
        public double[,] COR_Ecs
        { get; set; }

        /// <summary>
        /// Surrogate for COR_Ecs; the setter rebuilds the matrix from text, so a trailing ';' in
        /// the XML adds an all-zero row.
        /// </summary>
        [Browsable(false)]
        [EditorBrowsable(EditorBrowsableState.Never)]
        [XmlElement("COR_Ecs")]
        public string COR_DTO_Ecs
        {
            get { return this.ConvertDouble2DArrayToString(this.COR_Ecs); }
            set { this.COR_Ecs = this.ConvertStringToDouble2DArray(value); }
        }

        [CSTB_Data.CSTB_Data_Property(Title = "Statut de la valeur pivot en Ecs, 1: valeur déclarée, 2: valeur par défaut", Value = "1")]
        public E_Valeur_Declaree_Defaut Statut_Val_Pivot_Ecs
        { get; set; }

        [CSTB_Data.CSTB_Data_Property(Title = "Valeur pivot déclarée de la performance (COP ou EER) en ecs  des machines lorsqu’il n’y a pas de performance certifiée ou justifiée", Value = "0", Min = "0")]
        public double Val_Cop_Ecs
        { get; set; }

        [CSTB_Data.CSTB_Data_Property(Title = "Valeur pivot déclarée de la puissance absorbée des machines en ecs lorsqu’il n’y a pas de performance certifiée ou justifiée", Unit="kW", Value = "0", Min = "0")]
        public double Val_Pabs_Ecs
        { get; set; }
        #endregion

        #region Group "Températures limites de fonctionnement"en ECS
        /// <summary>
        /// Plays the same role for Ecs as Lim_Theta_Ch: when non-zero, Theta_Max_Av_Ecs enters the
        /// minimum in Theta_max_av_IGen.
        /// </summary>
        [CSTB_Data.CSTB_Data_Group("Températures limites de fonctionnement")]
        [CSTB_Data.CSTB_Data_Property(Title = "Arrêt de la machine dû aux limites des températures des sources en ecs", Value = "1")]
        public E_Lim_T Lim_Theta_Ecs
        { get; set; }


        [CSTB_Data.CSTB_Data_Property(Title = "Température maximale aval au delà de laquelle la machine ne peut plus fonctionner en Ecs", Unit="°C", Value = "0", Min = "0")]
        public double Theta_Max_Av_Ecs
        { get; set; }

        [CSTB_Data.CSTB_Data_Property(Title = "Température minimale amont en-dessous de laquelle la machine ne peut plus fonctionner en Ecs", Unit="°C", Value = "0")]
        public double Theta_Min_Am_Ecs
        { get; set; }
        #endregion

        #region Group "Fonctionnement à charge réelle"
        [CSTB_Data.CSTB_Data_Group("Fonctionnement à charge réelle")]
        [CSTB_Data.CSTB_Data_Property(Title = "Statut de la définition des performances à charge partielle", Value = "1")]
        public E_Valeur_Declaree_Defaut Statut_Fonct_Part_Ch
        { get; set; }

        [CSTB_Data.CSTB_Data_Property(Title = "Type de fonctionnement du compresseur", Value = "1")]
        public E_Fonctionnement_Compresseur Fonctionnement_Compresseur_Ch
        { get; set; }

        [CSTB_Data.CSTB_Data_Property(Title = "Statut des valeurs utilisées pour paramétrer le fonctionnement continu", Value = "1")]
        public E_Valeur_Certifie_Justifiee_Defaut Statut_Fonctionnement_Continu_Ch
        { get; set; }

        [CSTB_Data.CSTB_Data_Property(Title = "Taux minimal de charge en fonctionnement continu", Value = "0", Min = "0", Max = "1")]
        public double LRcontmin_Ch
        { get; set; }

        [CSTB_Data.CSTB_Data_Property(Title = "Correction performance en fonction de la charge à LRcontmin", Value = "0", Min = "0", Max = "2")]
        public double CCP_LRcontmin_Ch
        { get; set; }

        [CSTB_Data.CSTB_Data_Property(Title = "Statut du Taux en Chauffage", Value = "0")]
        public E_Valeur_Certifie_Justifiee_Defaut Statut_Taux_Ch
        { get; set; }

        [CSTB_Data.CSTB_Data_Property(Title = "Part de la puissance électrique des auxiliaires dans la puissance électrique totale en Chauffage", Value = "0", Min = "0", Max = "1")]
        public double Taux_Ch
        { get; set; }

        [CSTB_Data.CSTB_Data_Property(Title = "Typologies du système d'émission pour le chaffage", Value = "1")]
        public E_Emetteur Typo_Emetteur_Ch
        { get; set; }
        #endregion Group "Fonctionnement à charge réelle"

        #endregion Données spécifiques

        #region Data Source Ballon
        /// <summary>
        /// Get-only, so XmlSerializer does not write it; the downstream fluid is EAU regardless of
        /// the settings.
        /// </summary>
        public E_Id_Fluide Id_Fl_Aval
        { get { return E_Id_Fluide.EAU; } }

        /// <summary>
        /// Maps Sys_Thermo_ds to the upstream fluid, testing in order: Pac_air_exterieur_eau gives
        /// AIR, the enum's zero value gives NON_CONCERNE, and any other system gives EAU. Because
        /// the air test runs first, it takes precedence over the zero check.
        /// </summary>
        public RT_Id_Fl_Amont Id_Fl_Amont
        {
            get
            {
                if (Sys_Thermo_ds == E_Systeme_Thermodynamique_Double_Service.Pac_air_exterieur_eau)
                    return RT_Id_Fl_Amont.AIR;
                // Comparing with the literal 0 matches the enum's zero value, which is also what
                // an unassigned property holds.
                if (Sys_Thermo_ds == 0)
                    return RT_Id_Fl_Amont.NON_CONCERNE;
                return RT_Id_Fl_Amont.EAU;
            }
        }

        /// <summary>
        /// Plain storage with no data attribute and no surrogate; as a public read/write
        /// one-dimensional array, XmlSerializer can write it directly.
        /// </summary>
        public double[] Val_Temp_Aval
        {
            get;
            set;
        }

        /// <summary>
        /// Reports combined Chauffage_ECS operation regardless of the settings, and is not
        /// serialized because it has no setter.
        /// </summary>
        public RT_Types_Fonctionnements_Generateur Id_Fou_Gen
        {
            get { return RT_Types_Fonctionnements_Generateur.Chauffage_ECS; }
        }
        #endregion
        #region 
        #region Méthode data
        /// <summary>
        /// Writes each value with the invariant culture followed by one space, then drops the final
        /// space, so {1.5, 2} gives "1.5 2". Needs at least one element, because the Remove call
        /// assumes a trailing space exists.
        /// </summary>
        protected string ConvertDoubleArrayToString(double[] anArray)
        {
            StringBuilder mysbFile = new StringBuilder();
            for (int i = 0; i < anArray.Length; i++)
            {
                mysbFile.Append(anArray[i].ToString(System.Globalization.CultureInfo.InvariantCulture) + " ");
            }
            mysbFile = mysbFile.Remove(mysbFile.Length - 1, 1);
            return mysbFile.ToString();
        }
        /// <summary>
        /// Reverse of ConvertDoubleArrayToString. It splits on spaces and skips empty entries, so
        /// repeated spaces are harmless, which means "1,5  2" yields {1.5, 2}. An empty string
        /// gives an empty array, and a non-numeric token makes Double.Parse throw FormatException.
        /// </summary>
        protected double[] ConvertStringToDoubleArray(string anArray)
        {

            string[] liste = anArray.Split(new char[] { ' ' }, StringSplitOptions.RemoveEmptyEntries);
            double[] myDoubles = new double[liste.Length];
            int i = 0;
            foreach (string aa in liste)
            {
                // The comma must become a point before parsing: the invariant culture treats ','
                // as a group separator, so "1,5" would otherwise parse as 15.
                myDoubles[i] = Double.Parse(aa.Trim().Replace(",", "."), CultureInfo.InvariantCulture);
                i += 1;
            }
            return myDoubles;
        }
        /// <summary>
        /// Splits on ';' into rows and each row on spaces. The matrix gets one row per piece and as
        /// many columns as the longest row, and shorter rows keep 0 in their missing cells, so "1
        /// 2;3" gives [[1,2],[3,0]]. A trailing ';' adds an all-zero final row, because the empty
        /// piece still counts as a row.
        /// </summary>
        protected double[,] ConvertStringToDouble2DArray(string anArray)
        {

            string[] lines = anArray.Split(new char[] { ';' });
            List<string[]> columns = new List<string[]>();
            foreach (string line in lines)
            {
                columns.Add(line.Split(new char[] { ' ' }, StringSplitOptions.RemoveEmptyEntries));
            }

            // c counts rows and sizes the first dimension; r is the longest row's token count and
            // sizes the second. The loop below indexes [r1, c1] in that same row-then-column
            // order.
            int c = lines.Count();
            int r = columns.Select(column => column.Count()).Max();

            double[,] double2DArray = new double[c, r];

            int r1 = 0;
            foreach (string[] column in columns)
            {
                int c1 = 0;

                foreach (string item in column)
                {

                    // Same comma-to-point step as the one-dimensional parser, so "2,5" in a row is
                    // stored as 2.5.
                    double2DArray[r1, c1] = Double.Parse(item.Trim().Replace(",", "."), CultureInfo.InvariantCulture);
                    c1 += 1;

                }
                r1 += 1;
            }
            return double2DArray;
        }
        /// <summary>
        /// Writes the rows in order, each value followed by a space and each row closed by ';',
        /// then cuts the final two characters. For [[1,2],[3,4]] it builds "1 2 ;3 4 ;" and returns
        /// "1 2 ;3 4". ConvertStringToDouble2DArray reads that text back as the same 2 by 2 matrix.
        /// </summary>
        protected string ConvertDouble2DArrayToString(double[,] anArray)
        {
            StringBuilder mysbFile = new StringBuilder();
            for (int j = 0; j <= anArray.GetUpperBound(0); j++)
            {
                for (int i = 0; i <= anArray.GetUpperBound(1); i++)
                {
                    mysbFile.Append(anArray[j, i].ToString(System.Globalization.CultureInfo.InvariantCulture) + " ");
                }
                mysbFile.Append(";");

            }
            // With at least one row and one column, the last two characters are always the final "
            // ;"; zero rows leave nothing to cut, and Remove then throws.
            mysbFile = mysbFile.Remove(mysbFile.Length - 2, 2);

            return mysbFile.ToString();
        }
        /// <summary>
        /// Same splitting and zero-padding rules as ConvertStringToDouble2DArray, but Single.Parse
        /// rounds each value to float precision.
        /// </summary>
        protected float[,] ConvertStringToFloat2DArray(string anArray)
        {
            string[] lines = anArray.Split(new char[] { ';' });
            List<string[]> columns = new List<string[]>();
            foreach (string line in lines)
            {
                columns.Add(line.Split(new char[] { ' ' }, StringSplitOptions.RemoveEmptyEntries));
            }

            int c = lines.Count();
            int r = columns.Select(column => column.Count()).Max();

            float[,] float2DArray = new float[c, r];

            int r1 = 0;
            foreach (string[] column in columns)
            {
                int c1 = 0;

                foreach (string item in column)
                {

                    float2DArray[r1, c1] = Single.Parse(item.Trim().Replace(",", "."), CultureInfo.InvariantCulture);
                    c1 += 1;
                }
                r1 += 1;
            }
            return float2DArray;
        }
        /// <summary>
        /// Same text layout as ConvertDouble2DArrayToString, with the same need for at least one
        /// row before the final cut.
        /// </summary>
        protected string ConvertFloat2DArrayToString(float[,] anArray)
        {
            StringBuilder mysbFile = new StringBuilder();
            for (int j = 0; j <= anArray.GetUpperBound(0); j++)
            {
                for (int i = 0; i <= anArray.GetUpperBound(1); i++)
                {
                    mysbFile.Append(anArray[j, i].ToString(System.Globalization.CultureInfo.InvariantCulture) + " ");
                }
                mysbFile.Append(";");

            }
            mysbFile = mysbFile.Remove(mysbFile.Length - 2, 2);
           
            return mysbFile.ToString();
        }
        /// <summary>
        /// Same space-separated format as ConvertDoubleArrayToString for integers, and the same
        /// need for at least one element.
        /// </summary>
        protected string ConvertIntArrayToString(int[] anArray)
        {
            StringBuilder mysbFile = new StringBuilder();
            for (int i = 0; i < anArray.Length; i++)
            {
                mysbFile.Append(anArray[i].ToString(System.Globalization.CultureInfo.InvariantCulture) + " ");
            }
            mysbFile = mysbFile.Remove(mysbFile.Length - 1, 1);
            return mysbFile.ToString();
        }
        /// <summary>
        /// Unlike the double parsers, this replaces no commas. Int32.Parse accepts only whole
        /// numbers here, so a token such as "1,5" or "1.5" throws FormatException.
        /// </summary>
        protected int[] ConvertStringToIntArray(string anArray)
        {

            string[] liste = anArray.Split(new char[] { ' ' }, StringSplitOptions.RemoveEmptyEntries);
            int[] myDoubles = new int[liste.Length];
            int i = 0;
            foreach (string aa in liste)
            {
                myDoubles[i] = Int32.Parse(aa.Trim(), CultureInfo.InvariantCulture);
                i += 1;
            }
            return myDoubles;
        }
        /// <summary>
        /// Same row splitting and zero padding as ConvertStringToDouble2DArray, parsing each token
        /// with Int32.Parse and no comma replacement.
        /// </summary>
        protected int[,] ConvertStringToInt2DArray(string anArray)
        {

            string[] lines = anArray.Split(new char[] { ';' });
            List<string[]> columns = new List<string[]>();
            foreach (string line in lines)
            {
                columns.Add(line.Split(new char[] { ' ' }, StringSplitOptions.RemoveEmptyEntries));
            }

            int c = lines.Length;
            int r = columns.Select(column => column.Length).Max();

            int[,] int2DArray = new int[c, r];

            int r1 = 0;

            foreach (string[] column in columns)
            {
                int c1 = 0;

                foreach (string item in column)
                {
                    int2DArray[r1, c1] = Int32.Parse(item.Trim(), CultureInfo.InvariantCulture);
                    c1 += 1;

                }

                r1 += 1;
            }

            return int2DArray;
        }
        /// <summary>
        /// Same row-by-row layout as ConvertDouble2DArrayToString, so its output can be read back
        /// by ConvertStringToInt2DArray.
        /// </summary>
        protected string ConvertInt2DArrayToString(int[,] anArray)
        {
            StringBuilder mysbFile = new StringBuilder();
            for (int j = 0; j <= anArray.GetUpperBound(0); j++)
            {
                for (int i = 0; i <= anArray.GetUpperBound(1); i++)
                {
                    mysbFile.Append(anArray[j, i].ToString(System.Globalization.CultureInfo.InvariantCulture) + " ");
                }
                mysbFile.Append(";");

            }
            mysbFile = mysbFile.Remove(mysbFile.Length - 2, 2);

            return mysbFile.ToString();
        }
        #endregion
        /// <summary>
        /// Starts from a ceiling of 100 and lowers it to Theta_Max_Av_Ch and Theta_Max_Av_Ecs when
        /// the matching limit enum is non-zero. With both limits on at 55 and 65, the result is 55.
        /// With only Ecs on at 120, or with both off, it is 100. Computed on each read and
        /// get-only, so it is never stored.
        /// </summary>
        public double Theta_max_av_IGen
        {
            get
            {
                double val_theta_max_av = 100;
                // A zero Lim_Theta value means that mode's maximum is ignored, even if
                // Theta_Max_Av_Ch holds a number.
                if (Lim_Theta_Ch != 0)
                    val_theta_max_av = Math.Min(val_theta_max_av, Theta_Max_Av_Ch);
                if (Lim_Theta_Ecs != 0)
                    val_theta_max_av = Math.Min(val_theta_max_av, Theta_Max_Av_Ecs);
                return val_theta_max_av;
            }

        }
        #endregion
    }
}
