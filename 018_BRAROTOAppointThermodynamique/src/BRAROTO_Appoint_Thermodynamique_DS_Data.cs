/*
 * Holds the heating-side inputs of a thermodynamic backup generator, on top of the hot-water data
 * it inherits: the heating priority index, the certified-value and pivot-value statuses, the
 * upstream and downstream temperature choices for each source type, the temperature limits and the
 * emitter type. The three heating matrices are kept as double[,] and excluded from XML. String
 * properties carry them through serialization, using the conversion helpers below. That string
 * format puts a ';' between rows and spaces between values, and always uses invariant culture.
 * Theta_max_av_IGen merges the heating and hot-water temperature limits into one maximum
 * downstream temperature.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using System.Xml.Serialization;
using System.Globalization;
using ITT = RT2012.Extensions.PlugOut.IData_Source_Ballon_Appoint_Extension;
using System.ComponentModel.Composition;
using RT2012.Extensions;
using System.Dynamic;
using System.ComponentModel;
using CSTB_Data;

namespace BRAROTO_Appoint_Thermodynamique
{
    /// <summary>
    /// MEF exports the class under the aliased extension interface, so a composition container can
    /// discover it without a direct reference. XmlRoot fixes the element name used when the data is
    /// serialized.
    /// </summary>
    [Export(typeof(ITT))]
    [XmlRoot("BRAROTO_Appoint_Thermodynamique_DS")]
    public class BRAROTO_Appoint_Thermodynamique_DS_Data : BRAROTO_Appoint_Thermodynamique_ECS_Data, IData_Service_Chauffage
    {
        /// <summary>
        /// The getter has no setter and always returns EcsetCh, so the generator is always reported
        /// as serving both hot water and heating. XmlIgnore keeps it out of saved files.
        /// </summary>
        [XmlIgnore]
        [CSTB_Data_PropertyAttribute(Title = "Services assurés par le générateur", Value = "0", Min = "4")]
        public RT_Types_Fonctionnements_Generateur Id_Fou_Gen
        {
            get
            {
                RT_Types_Fonctionnements_Generateur f = RT_Types_Fonctionnements_Generateur.EcsetCh;
                return f;
            }
        }

        int ip;
        [CSTB_Data_PropertyAttribute(Title = "Indice de priorité en Chauffage", Value = "1", Min = "1")]
        public Int32 Idpriorite_Ch { get { return ip; } set { ip = value; } }
        E_Existe_Valeur_Certifiee seva;

        [CSTB_Data_PropertyAttribute(Title = "Statut des données concernant l'existance des valeurs de performance certifiées ou mesurées en Chauffage", Value = "1")]
        [CSTB_Data_GroupAttribute("Performances à pleine charge")]
        public E_Existe_Valeur_Certifiee Statut_Donnee_Ch { get { return seva; } set { seva = value; } }

        E_Temperatures_Aval_Air_Eau_Ch tcairth;
        [CSTB_Data_PropertyAttribute(Title = "Valeurs des températures aval pour la machine air/eau en fonctionnement chauffage", Value = "1")]
        public E_Temperatures_Aval_Air_Eau_Ch Theta_Aval_Air_Eau_Ch { get { return tcairth; } set { tcairth = value; } }

        E_Temperatures_Amont_Air_Eau_Ch tcairth_bis;
        [CSTB_Data_PropertyAttribute(Title = "Valeurs des températures amont pour la machine air/eau en fonctionnement chauffage", Value = "1")]
        public E_Temperatures_Amont_Air_Eau_Ch Theta_Amont_Air_Eau_Ch { get { return tcairth_bis; } set { tcairth_bis = value; } }

        E_Temperatures_Aval_Eau_De_Nappe_Eau_Ch tcenth;
        [CSTB_Data_PropertyAttribute(Title = "Valeurs des températures aval pour la machine eau de nappe /eau en fonctionnement chauffage", Value = "1")]
        public E_Temperatures_Aval_Eau_De_Nappe_Eau_Ch Theta_Aval_Eau_De_Nappe_Eau_Ch { get { return tcenth; } set { tcenth = value; } }

        E_Temperatures_Amont_Eau_De_Nappe_Eau_Ch tcenth_bis;
        [CSTB_Data_PropertyAttribute(Title = "Valeurs des températures amont pour la machine eau de nappe /eau   en fonctionnement chauffage", Value = "1")]
        public E_Temperatures_Amont_Eau_De_Nappe_Eau_Ch Theta_Amont_Eau_De_Nappe_Eau_Ch { get { return tcenth_bis; } set { tcenth_bis = value; } }

        E_Temperatures_Aval_Eau_Glycolee_Eau_Ch tceauglych;
        [CSTB_Data_PropertyAttribute(Title = "Valeurs des températures aval pour la machine eau glycolée/eau en fonctionnement chauffage", Value = "1")]
        public E_Temperatures_Aval_Eau_Glycolee_Eau_Ch Theta_Aval_Eau_Glycolee_Eau_Ch { get { return tceauglych; } set { tceauglych = value; } }

        E_Temperatures_Amont_Eau_Glycolee_Eau_Ch tceauglych_bis;
        [CSTB_Data_PropertyAttribute(Title = "Valeurs des températures amont pour la machine eau glycolé/eau en fonctionnement chauffage", Value = "1")]
        public E_Temperatures_Amont_Eau_Glycolee_Eau_Ch Theta_Amont_Eau_Glycolee_Eau_Ch { get { return tceauglych_bis; } set { tceauglych_bis = value; } }

        E_Temperatures_Amont_Sol_Eau_Ch tobamth;
        [CSTB_Data_PropertyAttribute(Title = "Valeurs des températures amont", Value = "1")]
        public E_Temperatures_Amont_Sol_Eau_Ch Theta_Amont_Sol_Eau_Ch { get { return tobamth; } set { tobamth = value; } }

        E_Temperatures_Aval_Sol_Eau_Ch tobavth;
        [CSTB_Data_PropertyAttribute(Title = "Valeurs des températures aval", Value = "1")]
        public E_Temperatures_Aval_Sol_Eau_Ch Theta_Aval_Sol_Eau_Ch { get { return tobavth; } set { tobavth = value; } }

        /// <summary>
        /// XmlSerializer cannot write multidimensional arrays, so this matrix is marked XmlIgnore
        /// and reaches XML only through Performance_DTO_Ch.
        /// </summary>
        double [,] pntch;
        [CSTB_Data_PropertyAttribute(Title = "Matrice des performances (COP ou EER)", Value = "0", Min = "0")]
        [CSTB_Data_MatrixAttribute(IsColored = true)]
        [XmlIgnore]
        public double[,] Performance_Ch { get { return pntch; } set { pntch = value; } }

        /// <summary>
        /// This hidden string property is what XmlSerializer actually reads and writes for the
        /// matrix. For example, {{1,2},{3,4}} is written as "1 2 ;3 4" and parsed back to the same
        /// 2x2 array. Writing needs Performance_Ch to be non-null, because the converter indexes
        /// into the array.
        /// </summary>
        [XmlElement("Performance_Ch")]
        [EditorBrowsable(EditorBrowsableState.Never)]
        [Browsable(false)]
        public string Performance_DTO_Ch // Variable reference pour la matrice
        {
            get { return ConvertDouble2DArrayToString(Performance_Ch); }
            set { Performance_Ch = ConvertStringToDouble2DArray(value); }
        }

        double [,] pchch;
        [CSTB_Data_PropertyAttribute(Title = "Matrice des puissances absorbées à pleine charge en chauffage", Unit = "kW", Value = "0", Min = "0")]
        [CSTB_Data_MatrixAttribute(IsColored = true)]
        [XmlIgnore]
        public double[,] Pabs_Ch { get { return pchch; } set { pchch = value; } }

        /// <summary>
        /// Uses the same row and space text format as Performance_DTO_Ch, so the absorbed-power
        /// matrix makes the same round trip.
        /// </summary>
        [XmlElement("Pabs_Ch")]
        [EditorBrowsable(EditorBrowsableState.Never)]
        [Browsable(false)]
        public string Pabs_DTO_Ch // Variable reference pour la matrice
        {
            get { return ConvertDouble2DArrayToString(Pabs_Ch); }
            set { Pabs_Ch = ConvertStringToDouble2DArray(value); }
        }

        /// <summary>
        /// The Min and Max in the attribute are not checked by this setter or by the string parser,
        /// so any parsed double is stored.
        /// </summary>
        double[,] tdhe;
        [CSTB_Data_PropertyAttribute(Title = "Matrice des indiateurs de certification (1) ou de justification (2) en chauffage.", Value = "0", Min = "0", Max = "2")]
        [CSTB_Data_MatrixAttribute(IsColored = true)]
        [XmlIgnore]
        public double[,] COR_Ch { get { return tdhe; } set { tdhe = value; } }

        [XmlElement("COR_Ch")]
        [EditorBrowsable(EditorBrowsableState.Never)]
        [Browsable(false)]
        public string COR_DTO_Ch // Variable reference pour la matrice
        {
            get { return ConvertDouble2DArrayToString(COR_Ch); }
            set { COR_Ch = ConvertStringToDouble2DArray(value); }
        }

        E_Valeur_Declaree_Defaut tde;
        [CSTB_Data_PropertyAttribute(Title = "Statut de la valeur pivot en chauffage, 1: valeur déclarée, 2: valeur par défaut", Value = "1")]
        public E_Valeur_Declaree_Defaut Statut_Val_Pivot_Ch { get { return tde; } set { tde = value; } }

        double pttpv;
        [CSTB_Data_PropertyAttribute(Title = "Valeur pivot déclarée de la performance (COP ou EER) en chauffage des machines lorsqu’il n’y a pas de performance certifiée ou justifiée", Value = "0", Min = "0")]
        public double Val_Cop_Ch { get { return pttpv; } set { pttpv = value; } }

        double tdpab;
        [CSTB_Data_PropertyAttribute(Title = "Valeur pivot déclarée de la puissance absorbée des machines en chauffage lorsqu’il n’y a pas de performance certifiée ou justifiée", Unit = "kW", Value = "0", Min = "0")]
        public double Val_Pabs_Ch { get { return tdpab; } set { tdpab = value; } }

        /// <summary>
        /// In this class the value is only compared with Pas_de_limite, to decide whether
        /// Theta_Max_Av_Ch takes part in Theta_max_av_IGen.
        /// </summary>
        E_Lim_T pqlt;
        [CSTB_Data_GroupAttribute("Températures limites de fonctionnement")]
        [CSTB_Data_PropertyAttribute(Title = "Arrêt de la machine dû aux limites des températures des sources en Chauffage", Value = "1")]
        public E_Lim_T Lim_Theta_Ch { get { return pqlt; } set { pqlt = value; } }

        double pqtma;
        [CSTB_Data_PropertyAttribute(Title = "Température maximale aval au delà de laquelle la machine ne peut plus fonctionner en Chauffage", Unit = "°C", Value = "0", Min = "0")]
        public double Theta_Max_Av_Ch { get { return pqtma; } set { pqtma = value; } }

        double pqtmi;
        [CSTB_Data_PropertyAttribute(Title = "Température minimale amont en-dessous de laquelle la machine ne peut plus fonctionner en Chauffage", Unit = "°C", Value = "0")]
        public double Theta_Min_Am_Ch { get { return pqtmi; } set { pqtmi = value; } }

        E_Emetteur tloyy;
        [CSTB_Data_PropertyAttribute(Title = "Typologies du système d'émission pour le chaffage", Value = "1")]
        public E_Emetteur Typo_Emetteur_Ch { get { return tloyy; } set { tloyy = value; } }

        /// <summary>
        /// Joins the values with single spaces and no trailing space, so {1.5, 2} becomes "1.5 2",
        /// the format ConvertStringToDoubleArray reads.
        /// </summary>
        protected string ConvertDoubleArrayToString(double[] anArray)
        {
            StringBuilder sb = new StringBuilder();

            for (int i = 0; i < anArray.Length; i++)
            {
                sb.Append(anArray[i].ToString(CultureInfo.InvariantCulture) + " ");
            }
            // Drops the space added after the last value.
            sb = sb.Remove(sb.Length - 1, 1);
            return sb.ToString();
        }

        protected double[] ConvertStringToDoubleArray(string anArray)
        {
            double[] res;
            // Runs of spaces are treated as one separator. A comma is not a separator but a
            // decimal mark, so "1,5  2" yields {1.5, 2}.
            string[] column = anArray.Split(new char[] { ' ' }, StringSplitOptions.RemoveEmptyEntries);
            res = new double[column.Length];
            int r = 0;
            foreach (var number in column)
            {
                // Replacing ',' with '.' lets values typed with a French decimal comma parse under
                // invariant culture.
                res[r] = Double.Parse(number.Trim().Replace(",", "."), CultureInfo.InvariantCulture);
                r++;
            }

            return res;
        }

        protected double[,] ConvertStringToDouble2DArray(string anArray)
        {
            // Each ';' starts a new row. A trailing ';' or an empty segment therefore becomes a
            // row that stays all zeros, and an empty input gives a 1x0 array.
            string[] rows = anArray.Split(';');
            List<string[]> array = new List<string[]>();
            foreach (var row in rows)
            {
                array.Add(row.Split(new char[] { ' ' }, StringSplitOptions.RemoveEmptyEntries));
            }

            // The width is the longest row, and shorter rows are padded with zeros. For example,
            // "1 2;3" gives {{1,2},{3,0}}.
            int maxColCount = array.Select(column => column.Count()).Max();
            double[,] res = new double[rows.Count(), maxColCount];

            int r = 0;
            foreach (string[] column in array)
            {
                int sr = 0;
                foreach (string number in column)
                {
                    // Rows fill from column 0 upward, in the order they appear in the text.
                    res[r, sr] = Double.Parse(number.Trim().Replace(",", "."), CultureInfo.InvariantCulture);
                    sr++;
                }
                r++;
            }
            return res;
        }

        protected string ConvertDouble2DArrayToString(double[,] anArray)
        {
            StringBuilder sb = new StringBuilder();

            // GetUpperBound with <= visits every row and column of a zero-based array. Each row
            // ends with a space and then ';', so {{1,2},{3,4}} builds "1 2 ;3 4 ;".
            for (int i = 0; i <= anArray.GetUpperBound(0); i++)
            {
                for (int j = 0; j <= anArray.GetUpperBound(1); j++)
                {
                    sb.Append(anArray[i, j].ToString(CultureInfo.InvariantCulture) + " ");
                }
                sb.Append(";");
            }
            // Removes the final " ;" so that the last row carries no separator and the text
            // matches what ConvertStringToDouble2DArray splits.
            sb = sb.Remove(sb.Length - 2, 2);
            return sb.ToString();
        }

        /// <summary>
        /// Reads the same text format as ConvertStringToDouble2DArray, including zero padding and
        /// the comma-to-dot replacement, but stores float values.
        /// </summary>
        protected float[,] ConvertStringToFloat2DArray(string anArray)
        {
            string[] rows = anArray.Split(';');
            List<string[]> array = new List<string[]>();
            foreach (var row in rows)
            {
                array.Add(row.Split(new char[] { ' ' }, StringSplitOptions.RemoveEmptyEntries));
            }

            int maxColCount = array.Select(column => column.Count()).Max();
            float[,] res = new float[rows.Count(), maxColCount];

            int r = 0;
            foreach (string[] column in array)
            {
                int sr = 0;
                foreach (string number in column)
                {
                    res[r, sr] = float.Parse(number.Trim().Replace(",", "."), CultureInfo.InvariantCulture);
                    sr++;
                }
                r++;
            }
            return res;
        }

        /// <summary>
        /// Writes the same row and space format as the double version, using float values.
        /// </summary>
        protected string ConvertFloat2DArrayToString(float[,] anArray)
        {
            StringBuilder sb = new StringBuilder();

            for (int i = 0; i <= anArray.GetUpperBound(0); i++)
            {
                for (int j = 0; j <= anArray.GetUpperBound(1); j++)
                {
                    sb.Append(anArray[i, j].ToString(CultureInfo.InvariantCulture) + " ");
                }
                sb.Append(";");
            }
            sb = sb.Remove(sb.Length - 2, 2);
            return sb.ToString();
        }

        protected string ConvertIntArrayToString(int[] anArray)
        {
            StringBuilder sb = new StringBuilder();

            for (int i = 0; i < anArray.Length; i++)
            {
                sb.Append(anArray[i].ToString(CultureInfo.InvariantCulture) + " ");
            }
            sb = sb.Remove(sb.Length - 1, 1);
            return sb.ToString();
        }

        /// <summary>
        /// Unlike the double and float parsers, this one does not replace commas, so a token such
        /// as "1,5" makes int.Parse throw FormatException.
        /// </summary>
        protected int[] ConvertStringToIntArray(string anArray)
        {
            int[] res;
            string[] column = anArray.Split(new char[] { ' ' }, StringSplitOptions.RemoveEmptyEntries);
            res = new int[column.Length];
            int r = 0;
            foreach (var number in column)
            {
                res[r] = int.Parse(number.Trim(), CultureInfo.InvariantCulture);
                r++;
            }

            return res;
        }

        /// <summary>
        /// Uses the same layout rules as ConvertStringToDouble2DArray: ';' separates rows, short
        /// rows are padded with zeros, and commas are not rewritten.
        /// </summary>
        protected int[,] ConvertStringToInt2DArray(string anArray)
        {
            string[] rows = anArray.Split(';');
            List<string[]> array = new List<string[]>();
            foreach (var row in rows)
            {
                array.Add(row.Split(new char[] { ' ' }, StringSplitOptions.RemoveEmptyEntries));
            }

            int maxColCount = array.Select(column => column.Length).Max();
            int[,] res = new int[rows.Length, maxColCount];

            int r = 0;
            foreach (string[] column in array)
            {
                int sr = 0;
                foreach (string number in column)
                {
                    res[r, sr] = int.Parse(number.Trim(), CultureInfo.InvariantCulture);
                    sr++;
                }
                r++;
            }
            return res;
        }

        /// <summary>
        /// Produces "a b ;c d" text for integer matrices, mirroring the double version.
        /// </summary>
        protected string ConvertInt2DArrayToString(int[,] anArray)
        {
            StringBuilder sb = new StringBuilder();

            for (int i = 0; i <= anArray.GetUpperBound(0); i++)
            {
                for (int j = 0; j <= anArray.GetUpperBound(1); j++)
                {
                    sb.Append(anArray[i, j].ToString(CultureInfo.InvariantCulture) + " ");
                }
                sb.Append(";");
            }
            sb = sb.Remove(sb.Length - 2, 2);
            return sb.ToString();
        }


        /// <summary>
        /// Renvoie la T° opérationnelle maxi avale du générateur.
        /// </summary>
        public double Theta_max_av_IGen
        {
            // Starts from a ceiling of 100 and lowers it by each limit whose status is not
            // Pas_de_limite. For example, an active heating limit of 55 with no hot-water limit
            // gives 55. With both limits active at 55 and 60 it gives 55, and with neither active
            // it stays 100.
            get
            {
                double res = 100;
                if (Lim_Theta_Ch != E_Lim_T.Pas_de_limite) res = Math.Min(res, Theta_Max_Av_Ch);
                if (Lim_Theta_Ecs != E_Lim_T.Pas_de_limite) res = Math.Min(res, Theta_Max_Av_Ecs);
                return res;
            }
        }
    }
}
