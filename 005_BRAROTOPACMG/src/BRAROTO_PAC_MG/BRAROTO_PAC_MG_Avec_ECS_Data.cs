/*
 * Describes a multi-stage heat pump with an indirect hot-water (ECS) tank, and builds its
 * hot-water efficiency matrices. The class is exported through MEF as a tank source extension and
 * serialised to XML; the two-dimensional efficiency arrays go through string DTO properties
 * because they are excluded from XML. The production engine's Initialise calls
 * Create_Matrice_Eff_ECS_ch and then Create_Matrice_Eff_ECS_fr once. Each call returns fresh
 * temperature grids and a full matrix through its ref arguments. The matrix is built from
 * certified catalogue values weighted by a COR matrix, or from a single pivot value, and its
 * remaining zero cells are then filled from neighbouring cells.
 */
using System;
using System.ComponentModel;
using System.Linq;
using System.Xml;
using System.Xml.Serialization;
using System.ComponentModel.Composition;
using RT2012.Extensions;
using RT2012.Extensions.Enums;
using CSTB_Data;
using ELTAZA;

namespace BRAROTO_PAC_MG
{
    /// <summary>
    /// Données spécifiques d'une pompe à chaleur multi-gradins avec ballon ECS
    /// </summary>
    [Export(typeof(IData_Source_Ballon_Base_Extension))]
    [XmlRoot("BRAROTO_PAC_MG_Avec_ECS")]
    public class BRAROTO_PAC_MG_Avec_ECS_Data : BRAROTO_PAC_MG_Sans_ECS_Data, IData_Source_Ballon_Base_Extension
    {
        #region Constructeur par défaut

        #region Constructeur par défaut
        /// <summary>
        /// Constructeur par défaut.
        /// </summary>
        public BRAROTO_PAC_MG_Avec_ECS_Data()
            : base()
        {
        }

        /// <summary>
        /// Empty finalizer: it releases nothing and has no effect on the object's state.
        /// </summary>
        ~BRAROTO_PAC_MG_Avec_ECS_Data()
        {
        }



        #endregion //Constructeur par défaut

        #endregion //Constructeur par défaut

        #region RT_Service_ECS Membres

        /// <summary>
        /// Identification à partir de la liste fixée (Idp_Gen_Type)
        /// </summary>
        public RT2012.Extensions.RT_Types_Fonctionnements_Generateur Id_Fou_Gen
        {
            // Constant operating type; with no setter, XmlSerializer does not write it.
            get { return RT2012.Extensions.RT_Types_Fonctionnements_Generateur.Production_Chauffage_Froid_ECS; }
        }

        /// <summary>
        /// Indice de priorité de selection du (des) système(s) affecté(s) à la production indirecte d'ECS
        /// </summary>
        [CSTB_Data_Property(Title = "Indice de priorité en Ecs", Value = "1", Min = "1")]
        [XmlIgnore]
        public int Idpriorite_Ecs
        {
            // Always 1; the attribute's Value matches, and XmlIgnore keeps it out of the saved
            // file.
            get { return 1; }
        }

        /// <summary>
        /// Température maximale de production indirecte d'Ecs pouvant être atteinte par le système (température de sortie)
        /// </summary>
        [CSTB_Data_Property(Title = "Température maximale de production indirecte ECS (température de sortie moteur)", Value = "55,0", Min = "0")]
        [XmlIgnore]
        public double Taval_ecs_nom
        {
            // Fixed at 55; Limitation_Ech divides by Tecs_max minus this value, so with the shown
            // constants the divisor is 20.
            get { return 55.0; }
        }

        /// <summary>
        /// température de sortie La température de sortie maximale de l'eau chaude dont le déclenchement du réchauffage électrique est indépendant.		
        /// </summary>
        [XmlIgnore]
        [CSTB_Data_Property(Title = "Température maximale de production indirecte ECS (température de sortie moteur)", Value = "75,0", Min = "0")]
        public double Tecs_max
        {
            // Fixed at 75; Limitation_Ech returns 0 once the tank is above 75 - 5 = 70, e.g. 65
            // gives min(1, 10/20) = 0.5.
            get { return 75.0; }
        }

        #region Production indirecte d'ECS

        /// <summary>
        /// Puissance nominale absorbée par la pompe de charge de la production indirecte d'ECS
        /// </summary>
        [CSTB_Data_Property(Title = "Puissance nominale absorbée par la pompe de charge de la production indirecte d'ECS", Unit = "W", Value = "50,0", Min = "0")]
        [CSTB_Data_Group("Production indirecte d'ECS")]
        public double Ppompe_ECS { get; set; }

        /// <summary>
        /// Statut_Prod_ECS_ch
        /// </summary>
        [CSTB_Data_Property(Title = "Statut relatif à l'efficacité de production ECS indirecte en mode chauffage (Eff_ECS)", Min = "0", Max = "1", Value = "0")]
        public E_Statut_ECS_Indirecte Statut_Prod_ECS_ch { get; set; }



        /// <summary>
        /// Eff_ECS_Ch 
        /// </summary>
        [XmlIgnore]
        [CSTB_Data_Property(Title = "Matrice des efficacités de production d'ECS indirecte en mode chauffage", Unit = "-", Value = "0", Min = "0", Max = "1")]
        [CSTB_Data_Matrix(IsColored = true)]
        public double[,] Eff_ECS_Ch { get; set; }

        /// <summary>
        /// Obsolete. Pour une utilisation de la serialization/deserialization par le Factory WPF.
        /// </summary>
        [Browsable(false)]
        [EditorBrowsable(EditorBrowsableState.Never)]
        [XmlElement("Eff_ECS_Ch")]
        public string Eff_ECS_Ch_DTO
        {
            // XmlSerializer cannot handle multidimensional arrays, so the matrix is written as a
            // string under the element name Eff_ECS_Ch.
            get { return Outils_Data.InstancePartagee.ConvertDouble2DArrayToString(this.Eff_ECS_Ch); }
            // On load the string is parsed back into the XmlIgnore'd matrix, replacing whatever it
            // held.
            set { this.Eff_ECS_Ch = Outils_Data.InstancePartagee.ConvertStringToDouble2DArray(value); }
        }

        /// <summary>
        /// Statut_Eff_ECS_pivot_ch
        /// </summary>
        [CSTB_Data_Property(Title = "Statut de la valeur pivot Eff_ECS_pivot en chauffage", Value = "1")]
        public RT_Valeur_Declaree_Defaut Statut_Eff_ECS_pivot_ch { get; set; }

        /// <summary>
        /// Eff_ECS_pivot 
        /// </summary>
        [CSTB_Data_Property(Title = "Valeur pivot d'efficacité de production d'ECS indirecte en mode chauffage lorsqu'il n'y a pas de performance certifiée ou justifiée", Value = "0", Min = "0", Max = "1")]
        public double Eff_ECS_pivot_ch { get; set; }

        /// <summary>
        /// Statut_Prod_ECS_fr 
        /// </summary>
        [CSTB_Data_Property(Title = "Statut relatif à l'efficacité de production ECS indirecte en mode froid (Eff_ECS)", Min = "0", Max = "1", Value = "0")]
        public E_Statut_ECS_Indirecte Statut_Prod_ECS_fr { get; set; }

        /// <summary>
        /// Eff_ECS_Fr 
        /// </summary>
        [XmlIgnore]
        [CSTB_Data_Property(Title = "Matrice des efficacités de production d'ECS indirecte en mode refroidissement", Unit = "-", Value = "0", Min = "0", Max = "1")]
        [CSTB_Data_Matrix(IsColored = true)]
        public double[,] Eff_ECS_Fr { get; set; }

        /// <summary>
        /// Obsolete. Pour une utilisation de la serialization/deserialization par le Factory WPF.
        /// </summary>
        [EditorBrowsable(EditorBrowsableState.Never)]
        [Browsable(false)]
        [XmlElement("Eff_ECS_Fr")]
        public string Eff_ECS_Fr_DTO
        {
            // Same string round trip as Eff_ECS_Ch_DTO, for the cooling matrix.
            get { return Outils_Data.InstancePartagee.ConvertDouble2DArrayToString(this.Eff_ECS_Fr); }
            set { this.Eff_ECS_Fr = Outils_Data.InstancePartagee.ConvertStringToDouble2DArray(value); }
        }

        /// <summary>
        /// Statut_Eff_ECS_pivot_fr 
        /// </summary>
        [CSTB_Data_Property(Title = "Statut de la valeur pivot Eff_ECS_pivot en mode refroidissement", Value = "1")]
        public RT_Valeur_Declaree_Defaut Statut_Eff_ECS_pivot_fr { get; set; }

        /// <summary>
        /// Eff_ECS_pivot 
        /// </summary>
        [CSTB_Data_Property(Title = "Valeur pivot d'efficacité de production d'ECS indirecte en mode refroidissement lorsqu'il n'y a pas de performance certifiée ou justifiée", Value = "0", Min = "0", Max = "1")]
        public double Eff_ECS_pivot_fr { get; set; }
        #endregion //Production indirecte d'ECS

        #endregion //RT_Service_ECS Membres


        #region Méthodes

        /// <summary>
        /// Builds the 5x5 heating matrix, with rows for downstream and columns for upstream
        /// temperatures. Val_Temp_Amont, Val_Temp_Aval and Matrice_Eff_ECS are always replaced by
        /// new arrays, so the caller's previous arrays are discarded. If Statut_Donnee matches
        /// neither status, the matrix stays all zero.
        /// </summary>
        public void Create_Matrice_Eff_ECS_ch(string Name,
            int Statut_Donnee,
            int Statut_Eff_ECS_Pivot,
            double Eff_ECS_pivot,
            double Eff_ECS_util_max,
            double[,] Val_Eff_ECS,
            double[,] COR,
            ref double[] Val_Temp_Amont,
            ref double[] Val_Temp_Aval,
            ref double[,] Matrice_Eff_ECS,
            int lChoix_Temps_Aval,
            int lChoix_Temps_Amont,
            double aTheta_am_moteur_seul)
        {
            // Pivot cell [3,3] matches downstream 20 and upstream 7 in the grids set below.
            int lI = 3;
            int lj = 3;
            // The three upstream slopes are 0, so any zero cell in columns 0, 1 and 2 stays 0
            // after the fill steps below.
            double lPente_Amont__Faible = 0;
            double lPente_Amont__Moyen = 0;
            double lPente_Amont__Elevee = 0;
            // The downstream slopes are 1, so derived cells in column 3 and column 4 become copies
            // of the pivot and of column 3.
            double lPente_Aval_Faible = 1;
            double lPente_Aval_Moyen = 1;
            double lPente_Aval_Elevee = 1;
            double lPente_Aval_TresFaible = 1;
            double lPente_Aval_TresElevee = 1;

            // Writes through ref into the caller's field; the caller keeps these arrays for its
            // later interpolation.
            Val_Temp_Amont = new double[] { -15, -7, 2, 7, 20 };
            Val_Temp_Aval = new double[] { 5, 10, 15, 20, 25 };

            int lNb_Temp_Amont = Val_Temp_Amont.Length;
            int lNb_Temp_Aval = Val_Temp_Aval.Length;

            // A new array is all zeros, and the fill steps treat 0 as "not yet set".
            Matrice_Eff_ECS = new double[lNb_Temp_Aval, lNb_Temp_Amont];

            // The size is checked before the pivot is read, so a smaller catalogue matrix fails
            // with this message rather than an index error.
            if (Statut_Donnee == (int)E_Statut_ECS_Indirecte.Certifie_Ou_Justifie)
            {
                //Valeurs catalogue
                if (Val_Eff_ECS.GetLength(0) != lNb_Temp_Aval)
                {
                    throw new System.Exception("La matrice des performances doit avoir " + lNb_Temp_Aval + " lignes pour cette machine. ");
                }
                if (Val_Eff_ECS.GetLength(1) != lNb_Temp_Amont)
                {
                    throw new System.Exception("La matrice des performances doit avoir " + lNb_Temp_Amont + " colonnes pour cette machine. ");
                }
            }

            // A zero pivot is rejected because every derived cell is computed from it.
            if (Statut_Donnee == (int)E_Statut_ECS_Indirecte.Certifie_Ou_Justifie)
            {
                //Valeurs catalogue
                if (Val_Eff_ECS[lI, lj] == 0)
                {
                    throw new System.Exception("Générateur: " + Name + ", La valeur 'pivot' de la matrice Eff_ECS est nulle");
                }
                // Fetches the grids named by the two choice codes; the check below compares them
                // with the fixed grids.
                double[] lVal_Theta_Aval = Outils_Prepro_Generateur.InstancePartagee.extractTemps_Aval_Air_Exterieur_Air_Recycle(lChoix_Temps_Aval);
                double[] lVal_Theta_Amont = Outils_Prepro_Generateur.InstancePartagee.extractTemps_Amont_Air_Exterieur_Air_Recycle(lChoix_Temps_Amont);
                // If the helper reports a failure, the error says that some cells outside the
                // required ones are not zero.
                if (!Outils_Prepro_Generateur.InstancePartagee.checkValeursDefauts(Val_Eff_ECS, Val_Temp_Aval, Val_Temp_Amont, lVal_Theta_Aval, lVal_Theta_Amont))
                {
                    throw new System.Exception("Générateur: " + Name + ", certaines valeurs de la matrice Eff_ECS en dehors de celles nécessaires ne sont pas nulles");
                }

                //On modifie si nécessaire l'intervale réel mesuré pour la température amont, pour rendre compte de la stratification du ballon 
                // lors de l'arrêt de la machine 
                Val_Temp_Amont[1] = aTheta_am_moteur_seul;

                // COR is walked by its own size and indexes Val_Eff_ECS and the result with the
                // same indices, so COR must not be larger than 5x5.
                for (int i = 0; i < COR.GetLength(0); i++)
                {
                    for (int j = 0; j < COR.GetLength(1); j++)
                    {
                        if (COR[i, j] == 1.0)
                        {
                            // A certified cell (1) is copied as is.
                            Matrice_Eff_ECS[i, j] = Val_Eff_ECS[i, j];
                        }
                        else if (COR[i, j] == 2.0)
                        {
                            // A justified cell (2) is reduced by 10%, e.g. 0.12 becomes 0.108.
                            Matrice_Eff_ECS[i, j] = Val_Eff_ECS[i, j] * 0.9;
                        }
                        else if (COR[i, j] != 1.0)
                        {
                            // Any other COR value, including 0, aborts the build, so every COR
                            // cell must hold 1 or 2.
                            throw new System.Exception("La matrice COR admet seulement 1 (certifié) ou 2 (justifié) comme choix possible." );
                        }
                    }
                }
            }
            else if (Statut_Donnee == (int)E_Statut_ECS_Indirecte.Declare_Ou_Defaut)
            {
                // Without a catalogue only the pivot cell is set; the fill steps derive the rest.
                if (Statut_Eff_ECS_Pivot == (int)RT_Valeur_Declaree_Defaut.Donnee_Declaree)
                {
                    if (Eff_ECS_pivot == 0)
                    {
                        throw new System.Exception("Générateur: " + Name + ", La valeur 'pivot' de la matrice Eff_ECS est nulle");
                    }
                    // The declared pivot is cut to 80% and capped, e.g. pivot 0.25 with cap 0.15
                    // gives min(0.2, 0.15) = 0.15.
                    Matrice_Eff_ECS[lI, lj] = Math.Min(0.8 * Eff_ECS_pivot, Eff_ECS_util_max);
                }
                else
                {
                    // With no declared pivot, 80% of the cap is used, e.g. 0.8 × 0.15 = 0.12 with
                    // the engine's heating cap.
                    Matrice_Eff_ECS[lI, lj] = 0.8 * Eff_ECS_util_max;
                }
            }


            #region Calcul du reste des valeurs pour une température amont de 7°C
            // Only zero cells of column 3 are filled, so certified values are kept.
            if (Matrice_Eff_ECS[0, 3] == 0)
            {
                Matrice_Eff_ECS[0, 3] = Matrice_Eff_ECS[lI, lj] * lPente_Aval_TresElevee;
            }
            if (Matrice_Eff_ECS[1, 3] == 0)
            {
                Matrice_Eff_ECS[1, 3] = Matrice_Eff_ECS[lI, lj] * lPente_Aval_TresFaible;
            }
            if (Matrice_Eff_ECS[2, 3] == 0)
            {
                Matrice_Eff_ECS[2, 3] = Matrice_Eff_ECS[lI, lj] * lPente_Aval_Moyen;
            }
            if (Matrice_Eff_ECS[4, 3] == 0)
            {
                Matrice_Eff_ECS[4, 3] = Matrice_Eff_ECS[lI, lj] * lPente_Aval_Elevee;
            }
            #endregion //Calcul du reste des valeurs pour une température amont de 7°C

            #region Calcul du reste des valeurs pour les autres températures amont
            // Columns 1 and 2 are derived from column 3, and column 0 from column 1. With the 0
            // slopes, zero cells in columns 0 to 2 stay 0 and column 4 copies column 3.
            for (int lk = 0; lk < lNb_Temp_Aval; lk++)
            {
                if (Matrice_Eff_ECS[lk, 1] == 0)
                {
                    Matrice_Eff_ECS[lk, 1] = Matrice_Eff_ECS[lk, 3] * lPente_Amont__Moyen;
                }
                if (Matrice_Eff_ECS[lk, 2] == 0)
                {
                    Matrice_Eff_ECS[lk, 2] = Matrice_Eff_ECS[lk, 3] * lPente_Amont__Elevee;
                }
                if (Matrice_Eff_ECS[lk, 4] == 0)
                {
                    Matrice_Eff_ECS[lk, 4] = Matrice_Eff_ECS[lk, 3] * lPente_Aval_Faible;
                }
                if (Matrice_Eff_ECS[lk, 0] == 0)
                {
                    // Runs after column 1 in the same row, so it uses the value just set there.
                    Matrice_Eff_ECS[lk, 0] = Matrice_Eff_ECS[lk, 1] * lPente_Amont__Faible;
                }
            }
            #endregion //Calcul du reste des valeurs pour les autres températures amont

        }

        /// <summary>
        /// Cooling counterpart of Create_Matrice_Eff_ECS_ch with a 4x5 matrix. Its upstream grid is
        /// not adjusted, and all slopes are 1, so every zero cell ends up equal to a value taken
        /// from column 3.
        /// </summary>
        public void Create_Matrice_Eff_ECS_fr(string Name,
            int Statut_Donnee,
            int Statut_Eff_ECS_Pivot,
            double Eff_ECS_pivot,
            double Eff_ECS_util_max,
            double[,] Val_Eff_ECS,
            double[,] COR,
            ref double[] Val_Temp_Amont,
            ref double[] Val_Temp_Aval,
            ref double[,] Matrice_Eff_ECS,
            int lChoix_Temps_Aval,
            int lChoix_Temps_Amont)
        {

            // Pivot cell [1,3] matches downstream 27 and upstream 35 in the grids set below.
            int lI = 1;
            int lj = 3;
            // All slopes are 1, so derived cells are plain copies; for example a default pivot of
            // 0.8 × 0.5 = 0.4 fills the whole matrix with 0.4.
            double lPente_Aval_Faible = 1;
            double lPente_Aval_Moyen = 1;
            double lPente_Aval_Elevee = 1;
            double lPente_Amont__Faible = 1;
            double lPente_Amont__Moyen = 1;
            double lPente_Amont__Elevee = 1;
            double lPente_Amont__TresElevee = 1;


            // Five upstream values give five columns, and the four downstream values give four
            // rows.
            Val_Temp_Amont = new double[] { 5, 15, 25, 35, 45 };
            Val_Temp_Aval = new double[] { 22, 27, 32, 37 };


            int lNb_Temp_Amont = Val_Temp_Amont.Length;
            int lNb_Temp_Aval = Val_Temp_Aval.Length;

            Matrice_Eff_ECS = new double[lNb_Temp_Aval, lNb_Temp_Amont];

            // The size is checked before the pivot [1,3] is read, so the error names the expected
            // size instead of failing on the index.
            if (Statut_Donnee == (int)E_Statut_ECS_Indirecte.Certifie_Ou_Justifie)
            {
                //Valeurs catalogue
                if (Val_Eff_ECS.GetLength(0) != lNb_Temp_Aval)
                {
                    throw new System.Exception("La matrice des performances doit avoir " + lNb_Temp_Aval + " lignes pour cette machine. ");
                }
                if (Val_Eff_ECS.GetLength(1) != lNb_Temp_Amont)
                {
                    throw new System.Exception("La matrice des performances doit avoir " + lNb_Temp_Amont + " colonnes pour cette machine. ");
                }
            }

            if (Statut_Donnee == (int)E_Statut_ECS_Indirecte.Certifie_Ou_Justifie)
            {
                //Valeurs catalogue
                if (Val_Eff_ECS[lI, lj] == 0)
                {
                    throw new System.Exception("Générateur: " + Name + ", La valeur 'pivot' de la matrice Eff_ECS est nulle");
                }
                // Uses the cooling variants of the grid lookups; the check below compares them
                // with the fixed cooling grids.
                double[] lVal_Theta_Aval = Outils_Prepro_Generateur.InstancePartagee.extractTemps_Aval_Air_Exterieur_Air_Recycle_Fr(lChoix_Temps_Aval);
                double[] lVal_Theta_Amont = Outils_Prepro_Generateur.InstancePartagee.extractTemps_Amont_Air_Exterieur_Air_Recycle_Fr(lChoix_Temps_Amont);
                if (!Outils_Prepro_Generateur.InstancePartagee.checkValeursDefauts(Val_Eff_ECS, Val_Temp_Aval, Val_Temp_Amont, lVal_Theta_Aval, lVal_Theta_Amont))
                {
                    throw new System.Exception("Générateur: " + Name + ", certaines valeurs de la matrice Eff_ECS en dehors de celles nécessaires ne sont pas nulles");
                }

                // Same rules as in heating: 1 copies the cell, 2 applies 0.9, and anything else
                // throws.
                for (int i = 0; i < COR.GetLength(0); i++)
                {
                    for (int j = 0; j < COR.GetLength(1); j++)
                    {
                        if (COR[i, j] == 1.0)
                        {
                            Matrice_Eff_ECS[i, j] = Val_Eff_ECS[i, j];
                        }
                        else if (COR[i, j] == 2.0)
                        {
                            Matrice_Eff_ECS[i, j] = Val_Eff_ECS[i, j] * 0.9;
                        }
                        else if (COR[i, j] != 1.0)
                        {
                            throw new System.Exception("La matrice COR admet seulement 1 (certifié) ou 2 (justifié) comme choix possible.");
                        }
                    }
                }
            }
            else if (Statut_Donnee == (int)E_Statut_ECS_Indirecte.Declare_Ou_Defaut)
            {
                // Declared pivots are reduced to 80% and capped at Eff_ECS_util_max; with no
                // declaration, 80% of the cap is used.
                if (Statut_Eff_ECS_Pivot == (int)RT_Valeur_Declaree_Defaut.Donnee_Declaree)
                {
                    if (Eff_ECS_pivot == 0)
                    {
                        throw new System.Exception("Générateur: " + Name + ", La valeur 'pivot' de la matrice Eff_ECS est nulle");
                    }
                    Matrice_Eff_ECS[lI, lj] = Math.Min(0.8 * Eff_ECS_pivot, Eff_ECS_util_max);
                }
                else
                {
                    Matrice_Eff_ECS[lI, lj] = 0.8 * Eff_ECS_util_max;
                }
            }


            #region Calcul du reste des valeurs pour une température amont de 35°C
            // Row 1 is the pivot row and needs no fill; only rows 0, 2 and 3 of column 3 are
            // derived.
            if (Matrice_Eff_ECS[0, 3] == 0)
            {
                Matrice_Eff_ECS[0, 3] = Matrice_Eff_ECS[lI, lj] * lPente_Aval_Faible;
            }
            if (Matrice_Eff_ECS[2, 3] == 0)
            {
                Matrice_Eff_ECS[2, 3] = Matrice_Eff_ECS[lI, lj] * lPente_Aval_Moyen;
            }
            if (Matrice_Eff_ECS[3, 3] == 0)
            {
                Matrice_Eff_ECS[3, 3] = Matrice_Eff_ECS[lI, lj] * lPente_Aval_Elevee;
            }
            #endregion //Calcul du reste des valeurs pour une température amont de 35°C

            #region Calcul du reste des valeurs pour les autres températures amont
            // Each row's zero cells in columns 1, 2 and 4 take the value of column 3 in that row.
            for (int lk = 0; lk < lNb_Temp_Aval; lk++)
            {
                // Column 1 is filled before column 0 because column 0 is derived from column 1.
                if (Matrice_Eff_ECS[lk, 1] == 0)
                {
                    Matrice_Eff_ECS[lk, 1] = Matrice_Eff_ECS[lk, 3] * lPente_Amont__Moyen;
                }
                if (Matrice_Eff_ECS[lk, 2] == 0)
                {
                    Matrice_Eff_ECS[lk, 2] = Matrice_Eff_ECS[lk, 3] * lPente_Amont__Elevee;
                }
                if (Matrice_Eff_ECS[lk, 4] == 0)
                {
                    Matrice_Eff_ECS[lk, 4] = Matrice_Eff_ECS[lk, 3] * lPente_Amont__TresElevee;
                }
                if (Matrice_Eff_ECS[lk, 0] == 0)
                {
                    Matrice_Eff_ECS[lk, 0] = Matrice_Eff_ECS[lk, 1] * lPente_Amont__Faible;
                }
            }
            #endregion //Calcul du reste des valeurs pour les autres températures amont

        }
        #endregion

    }
}
