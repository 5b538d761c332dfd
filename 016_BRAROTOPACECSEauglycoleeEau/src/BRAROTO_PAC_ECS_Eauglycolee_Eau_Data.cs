/*
 * Defines an input record for one generator: a read-write base with a name and an index, a
 * read-only counterpart, and a data class exported through MEF as
 * IData_Source_Ballon_Base_Extension and serialized to XML under a fixed root element. Scalar
 * inputs are auto-properties whose attributes carry titles, defaults and bounds. The three
 * matrices are kept out of XML and carried by string properties instead. Writing flattens each
 * matrix into rows of space-separated invariant-culture numbers joined by ';', and reading splits
 * that string back into a rectangular array.
 */
using RT2012.Extensions;
using CSTB_Data;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using System.Xml;
using System.Xml.Serialization;
using System.ComponentModel.Composition;
using System.ComponentModel;
using System.Globalization;
namespace BRAROTO_PAC_ECS_Eauglycolee_Eau
{
    /// <summary>
    /// Public base giving a settable Name and Index over protected fields, so derived data objects
    /// can be edited and deserialized.
    /// </summary>
    public abstract class Data_Object_Base
    {
        protected int m_Id;
        protected string m_Name;

        [CSTB_Data_PropertyAttribute(Title = "Nom de l'objet")]
        public string Name
        {
            get { return m_Name; }
            set { m_Name = value; }
        }

        /// <summary>
        /// Index reads and writes m_Id; there is no separate index field.
        /// </summary>
        public int Index
        {
            get { return m_Id; }
            set { m_Id = value; }
        }
    }
}
namespace BRAROTO_PAC_ECS_Eauglycolee_Eau
{
    /// <summary>
    /// Internal counterpart with read-only Index and Name, so only derived classes can assign m_Id
    /// and m_Name.
    /// </summary>
    abstract class Moteur_Object_Base
    {
        protected int m_Id;
        protected string m_Name;

        public int Index
        {
            get { return m_Id; }
        }

        public string Name
        {
            get { return m_Name; }
        }
    }
}
namespace BRAROTO_PAC_ECS_Eauglycolee_Eau
{
    /// <summary>
    /// The XML root name and the MEF export contract are fixed here, so renaming the class changes
    /// neither the XML root element nor the export.
    /// </summary>
    [XmlRootAttribute("BRAROTO_PAC_ECS_Eauglycolee_Eau")]
    [Export(typeof(IData_Source_Ballon_Base_Extension))]
    public class BRAROTO_PAC_ECS_Eauglycolee_Eau_Data
        : Data_Object_Base, IData_Source_Ballon_Base_Extension
    {
        #region Variables (paramètres) d'entrée

        /*variables dans section Systeme*/
        #region Système

        [CSTB_Data_PropertyAttribute(Title = "Nombre de générateurs identiques", Value = "1", Min = "1")]
        public int Rdim { get; set; }

        [CSTB_Data_PropertyAttribute(Title = "Indice de priorité en Ecs", Value = "1", Min = "1")]
        public int Idpriorite_Ecs { get; set; }

        /// <summary>
        /// The link attribute ties this integer to another object in the project by path; the code
        /// here stores only the id.
        /// </summary>
        [CSTB_Data_LinkAttribute(Title = "Identifiant de la source amont", Link = "projet/generation/source_amont")]
        public int Id_Source_Amont { get; set; }

        #endregion

        /*variables dans section Ecs_Systeme_A Pleine_Charge*/
        #region Performances à Pleine Charge
        [CSTB_Data_GroupAttribute("Performances à pleine charge")]
        [CSTB_Data_PropertyAttribute(Title = "Statut des données concernant l'existance des valeurs de performance certifiées ou mesurées", Value = "1")]
        public E_Existe_Valeur_Certifiee Statut_Donnee { get; set; }

        [CSTB_Data_PropertyAttribute(Title = "Valeurs des températures aval pour la machine eau glycolée/eau en fonctionnement ecs", Value = "1")]
        public E_Temperatures_Aval_Eau_Glycolee_Eau_ECS Theta_Aval_Eau_Glycolee_Eau { get; set; }

        [CSTB_Data_PropertyAttribute(Title = "Valeurs des températures amont pour la machine eau glycolé/eau en fonctionnement ecs", Value = "1")]
        public E_Temperatures_Amont_Eau_Glycolee_Eau_ECS Theta_Amont_Eau_Glycolee_Eau { get; set; }

        /// <summary>
        /// XmlSerializer cannot handle multidimensional arrays, so the matrix is ignored and
        /// written through Performance_DTO.
        /// </summary>
        [XmlIgnore]
        [CSTB_Data_PropertyAttribute(Title = "Matrice des performances (COP ou EER)", Value = "0", Min = "0")]
        [CSTB_Data_MatrixAttribute(IsColored = true)]
        public double[,] Performance { get; set; }

        /// <summary>
        /// Hidden from property grids and IntelliSense; it exists only as the XML element named
        /// Performance.
        /// </summary>
        [XmlElement("Performance")]
        [Browsable(false)]
        [EditorBrowsable(EditorBrowsableState.Never)]
        public string Performance_DTO
        {
            // Serializing reads the current matrix, so Performance must be non-null with at least
            // one row and one column, or the conversion throws.
            get { return ConvertDouble2DArrayToString(Performance); }
            // Deserializing replaces the whole matrix with a newly parsed array; its size comes
            // from the text, not from any previous value.
            set { Performance = ConvertStringToDouble2DArray(value); }
        }

        [XmlIgnore]
        [CSTB_Data_PropertyAttribute(Title = "Matrice des puissances absorbées à pleine charge", Unit = "kW", Value = "0", Min = "0")]
        [CSTB_Data_MatrixAttribute(IsColored = true)]
        public double[,] Pabs { get; set; }

        /// <summary>
        /// Same string round trip as Performance_DTO, applied to the Pabs matrix.
        /// </summary>
        [XmlElement("Pabs")]
        [Browsable(false)]
        [EditorBrowsable(EditorBrowsableState.Never)]
        public string Pabs_DTO
        {
            get { return ConvertDouble2DArrayToString(Pabs); }
            set { Pabs = ConvertStringToDouble2DArray(value); }
        }

        [XmlIgnore]
        [CSTB_Data_PropertyAttribute(Title = "Matrice des indiateurs de certification (1) ou de justification (2).", Value = "0", Min = "0", Max = "2")]
        [CSTB_Data_MatrixAttribute(IsColored = true)]
        public double[,] COR { get; set; }

        /// <summary>
        /// Same round trip for COR; the 0 to 2 range is attribute metadata and is not checked by
        /// the parser.
        /// </summary>
        [XmlElement("COR")]
        [Browsable(false)]
        [EditorBrowsable(EditorBrowsableState.Never)]
        public string COR_DTO
        {
            get { return ConvertDouble2DArrayToString(COR); }
            set { COR = ConvertStringToDouble2DArray(value); }
        }

        [CSTB_Data_PropertyAttribute(Title = "Statut de la valeur pivot, 1: valeur déclarée, 2: valeur par défaut", Value = "1")]
        public E_Valeur_Declaree_Defaut Statut_Val_Pivot { get; set; }

        [CSTB_Data_PropertyAttribute(Title = "Valeur pivot déclarée de la performance (COP ou EER)  des machines lorsqu’il n’y a pas de performance certifiée ou justifiée", Value = "0", Min = "0")]
        public double Val_Cop { get; set; }

        [CSTB_Data_PropertyAttribute(Title = "Valeur pivot déclarée de la puissance absorbée des machines lorsqu’il n’y a pas de performance certifiée ou justifiée", Unit = "kW", Value = "0", Min = "0")]
        public double Val_Pabs { get; set; }

        #endregion
        /*variables dans section Ecs_Systeme_Limites_T*/
        #region Limites en Température de l'Eau Glycolée
        [CSTB_Data_GroupAttribute("Températures limites de fonctionnement")]
        [CSTB_Data_PropertyAttribute(Title = "Arrêt de la machine dû aux limites des températures des sources", Value = "1")]
        public E_Lim_T Lim_Theta { get; set; }

        [CSTB_Data_PropertyAttribute(Title = "Température maximale aval au delà de laquelle la machine ne peut plus fonctionner", Unit = "°C", Value = "0", Min = "0")]
        public double Theta_Max_Av { get; set; }

        [CSTB_Data_PropertyAttribute(Title = "Température minimale amont en-dessous de laquelle la machine ne peut plus fonctionner", Unit = "°C", Value = "0")]
        public double Theta_Min_Am { get; set; }

        /// <summary>
        /// A fixed value computed on each read and marked XmlIgnore, so it never appears in the
        /// file.
        /// </summary>
        [XmlIgnore]
        public RT_Id_Fl_Amont Id_Fl_Amont { get { return RT_Id_Fl_Amont.Fl_Eau_Glycole; } }

        /// <summary>
        /// A new two-element array is built on every read, so a caller that changes it does not
        /// affect later reads.
        /// </summary>
        [XmlIgnore]
        public Int32[] PositionValeurPivot { get { return new Int32[] { 4, 1 }; } }
        #endregion
        /*variables dans section Fonctionnement de service ECS*/

        #region Fonctionnement à charge réelle

        [CSTB_Data_GroupAttribute("Fonctionnement à charge réelle")]
        [CSTB_Data_PropertyAttribute(Title = "Statut de la définition des performances à charge partielle", Value = "1")]
        public E_Valeur_Declaree_Defaut Statut_Fonct_Part { get; set; }

        [CSTB_Data_PropertyAttribute(Title = "Type de fonctionnement du compresseur", Value = "1")]
        public E_Fonctionnement_Compresseur Fonctionnement_Compresseur { get; set; }

        [CSTB_Data_PropertyAttribute(Title = "Statut des valeurs utilisées pour paramétrer le fonctionnement continu", Value = "1")]
        public E_Valeur_Certifie_Justifiee_Defaut Statut_Fonctionnement_Continu { get; set; }

        [CSTB_Data_PropertyAttribute(Title = "Taux minimal de charge en fonctionnement continu", Value = "0", Min = "0", Max = "1")]
        public double LRcontmin { get; set; }

        [CSTB_Data_PropertyAttribute(Title = "Correction performance en fonction de la charge à LRcontmin", Value = "0", Min = "0", Max = "2")]
        public double CCP_LRcontmin { get; set; }

        [CSTB_Data_PropertyAttribute(Title = "Statut du Taux", Value = "0")]
        public E_Valeur_Certifie_Justifiee_Defaut Statut_Taux { get; set; }

        [CSTB_Data_PropertyAttribute(Title = "Part de la puissance électrique des auxiliaires dans la puissance électrique totale", Value = "0", Min = "0", Max = "1")]
        public double Taux { get; set; }
        #endregion
        #endregion


        /// <summary>
        /// Read-only with a constant value; XmlSerializer writes only public read-write properties,
        /// so this is not serialized.
        /// </summary>
        public E_Id_Fluide Id_Fl_Aval
        {
            get
            {
                return E_Id_Fluide.EAU;
            }
        }

        /// <summary>
        /// Constant, like Id_Fl_Aval; every instance reports the same mode.
        /// </summary>
        public RT_Types_Fonctionnements_Generateur Id_Fou_Gen
        {
            get
            {
                return RT_Types_Fonctionnements_Generateur.ECS;
            }
        }

        /// <summary>
        /// Joins the values with single spaces, e.g. {1.5, 2} gives "1.5 2 ", then the trailing
        /// space is removed to give "1.5 2".
        /// </summary>
        protected String ConvertDoubleArrayToString(Double[] anArray)
        {
            StringBuilder sb = new StringBuilder();
            for (Int32 Index = 0; Index < anArray.Length; Index++)
            {
                sb.Append(anArray[Index].ToString(CultureInfo.InvariantCulture) + " ");
            }
            // On an empty array the builder is empty and Remove(-1, 1) throws
            // ArgumentOutOfRangeException.
            sb = sb.Remove(sb.Length - 1, 1);
            return sb.ToString();
        }

        protected Double[] ConvertStringToDoubleArray(String anArray)
        {
            // RemoveEmptyEntries makes repeated or edge spaces harmless, e.g. " 1  2 " yields two
            // items.
            String[] Splited = anArray.Split(new Char[] { ' ' }, StringSplitOptions.RemoveEmptyEntries);
            Double[] Data = new Double[Splited.Length];
            Int32 Index = 0;
            foreach (var Item in Splited)
            {
                // Commas become dots before invariant parsing, so "1,5" and "1.5" both read as
                // 1.5; thousands separators are therefore not supported.
                Data[Index] = Double.Parse(Item.Trim().Replace(",", "."), CultureInfo.InvariantCulture);
                Index++;
            }
            return Data;
        }

        /// <summary>
        /// Inverse of ConvertDouble2DArrayToString: ';' separates rows and spaces separate columns.
        /// </summary>
        protected Double[,] ConvertStringToDouble2DArray(String anArray)
        {
            // Empty entries are kept, so a trailing ';' adds an extra row, which stays all zeros.
            String[] Splited = anArray.Split(new Char[] { ';' });
            List<String[]> Splited2 = new List<String[]>();
            foreach (String item in Splited)
            {
                Splited2.Add(item.Split(new Char[] { ' ' }, StringSplitOptions.RemoveEmptyEntries));
            }
            // Despite its name, LineNumber is the column count, taken from the longest row so that
            // ragged input still fits.
            Int32 LineNumber = (from String[] column in Splited2 select column.Count()).Max();
            // Example: "1 2 ;3" gives rows [1,2] and [3], a 2x2 array whose [1,1] stays 0.
            Double[,] Data = new Double[Splited.Count(), LineNumber];
            Int32 j = 0;
            foreach (var item in Splited2)
            {
                Int32 i = 0;
                foreach (var item2 in item)
                {
                    // Values are placed from column 0, so shorter rows are padded with zeros on
                    // the right.
                    Data[j, i] = Double.Parse(item2.Trim().Replace(",", "."), CultureInfo.InvariantCulture);
                    i++;
                }
                j++;
            }
            return Data;
        }


        /// <summary>
        /// Example: {{1,2},{3,4}} builds "1 2 ;3 4 ;", and dropping the last two characters gives
        /// "1 2 ;3 4", which ConvertStringToDouble2DArray reads back unchanged.
        /// </summary>
        protected String ConvertDouble2DArrayToString(Double[,] anArray)
        {
            StringBuilder str = new StringBuilder();
            for (Int32 i = 0; i <= anArray.GetUpperBound(0); i++)
            {
                for (Int32 j = 0; j <= anArray.GetUpperBound(1); j++)
                {
                    str.Append(anArray[i, j].ToString(CultureInfo.InvariantCulture) + " ");
                }
                // Each row ends with ';' right after its last value's trailing space, which is why
                // exactly two characters are removed at the end.
                str.Append(";");
            }
            // With zero rows or zero columns the builder holds fewer than two characters, and
            // Remove throws.
            str = str.Remove(str.Length - 2, 2);
            return str.ToString();
        }



        /// <summary>
        /// Single-precision twin of ConvertStringToDouble2DArray, with the same row, padding and
        /// comma rules.
        /// </summary>
        protected Single[,] ConvertStringToFloat2DArray(String anArray)
        {
            String[] Splited = anArray.Split(new Char[] { ';' });
            List<String[]> Splited2 = new List<String[]>();
            foreach (String item in Splited)
            {
                Splited2.Add(item.Split(new Char[] { ' ' }, StringSplitOptions.RemoveEmptyEntries));
            }
            Int32 LineNumber = (from String[] column in Splited2 select column.Count()).Max();
            Single[,] Data = new Single[Splited.Count(), LineNumber];
            Int32 j = 0;
            foreach (String[] item in Splited2)
            {
                Int32 i = 0;
                foreach (String item2 in item)
                {
                    Data[j, i] = Single.Parse(item2.Trim().Replace(",", "."), CultureInfo.InvariantCulture);
                    i++;
                }
                j++;
            }
            return Data;
        }

        /// <summary>
        /// Single-precision twin of ConvertDouble2DArrayToString; the output format is identical
        /// apart from float rounding.
        /// </summary>
        protected String ConvertFloat2DArrayToString(Single[,] anArray)
        {
            StringBuilder str = new StringBuilder();
            for (Int32 i = 0; i <= anArray.GetUpperBound(0); i++)
            {
                for (Int32 j = 0; j <= anArray.GetUpperBound(1); j++)
                {
                    str.Append(anArray[i, j].ToString(CultureInfo.InvariantCulture) + " ");
                }
                str.Append(";");
            }
            str = str.Remove(str.Length - 2, 2);
            return str.ToString();
        }

        /// <summary>
        /// Same space-joined format as ConvertDoubleArrayToString, and it throws the same way on an
        /// empty array.
        /// </summary>
        protected String ConvertIntArrayToString(Int32[] anArray)
        {
            StringBuilder sb = new StringBuilder();
            for (Int32 Index = 0; Index < anArray.Length; Index++)
            {
                sb.Append(anArray[Index].ToString(CultureInfo.InvariantCulture) + " ");
            }
            sb = sb.Remove(sb.Length - 1, 1);
            return sb.ToString();
        }

        /// <summary>
        /// Integer version of ConvertStringToDoubleArray.
        /// </summary>
        protected int[] ConvertStringToIntArray(String anArray)
        {
            String[] Splited = anArray.Split(new Char[] { ' ' }, StringSplitOptions.RemoveEmptyEntries);
            int[] Data = new int[Splited.Length];
            Int32 Index = 0;
            foreach (var Item in Splited)
            {
                // No comma replacement is done here, and Int32.Parse rejects decimals, so "1.0" or
                // "1,0" throws FormatException.
                Data[Index] = Int32.Parse(Item.Trim(), CultureInfo.InvariantCulture);
                Index++;
            }
            return Data;
        }

        /// <summary>
        /// Integer version of the 2D parser: ragged rows are zero-padded, and a trailing ';' adds a
        /// zero row.
        /// </summary>
        protected int[,] ConvertStringToInt2DArray(String anArray)
        {
            String[] Splited = anArray.Split(new Char[] { ';' });
            List<String[]> Splited2 = new List<String[]>();
            foreach (String item in Splited)
            {
                Splited2.Add(item.Split(new Char[] { ' ' }, StringSplitOptions.RemoveEmptyEntries));
            }
            // Length is used instead of Count(), but the value is the same longest-row width.
            Int32 LineNumber = (from String[] column in Splited2 select column.Length).Max();
            Int32[,] Data = new Int32[Splited.Length, LineNumber];
            Int32 j = 0;
            foreach (var item in Splited2)
            {
                Int32 i = 0;
                foreach (var item2 in item)
                {
                    Data[j, i] = Int32.Parse(item2.Trim(), CultureInfo.InvariantCulture);
                    i++;
                }
                j++;
            }
            return Data;
        }

        /// <summary>
        /// Integer twin of ConvertDouble2DArrayToString, producing the same "a b ;c d" layout.
        /// </summary>
        protected String ConvertInt2DArrayToString(Int32[,] anArray)
        {
            StringBuilder str = new StringBuilder();
            for (Int32 i = 0; i <= anArray.GetUpperBound(0); i++)
            {
                for (Int32 j = 0; j <= anArray.GetUpperBound(1); j++)
                {
                    str.Append(anArray[i, j].ToString(CultureInfo.InvariantCulture) + " ");
                }
                str.Append(";");
            }
            str = str.Remove(str.Length - 2, 2);
            return str.ToString();
        }
    }
}
