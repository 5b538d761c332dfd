/*
 * Pairs a data class, exported through MEF as the thermostat-tank regulation extension data, with
 * an engine class whose export metadata names that data type. The data holds the base management
 * type, which is XML-serialized, and two extension types that are not serialized and whose setters
 * always store RT_Th_Etendu. The engine receives that data through Data and reads the legal hour
 * from Heure_Legale. Init_OnNewHour clears the nightly state at hour 6. Zone_Recoit_Chaleur
 * decides for each zone whether base or backup heating runs. The backup decision for hours 1 to 4
 * compares the heat still needed with the heat the heat pump could deliver before hour 5.
 */
using System;
using System.ComponentModel.Composition;
using CSTB_Data;
using System.Xml.Serialization;

using RT2012.Extensions;
using RT2012.Extensions.Enums;
using RT2012.Extensions.Production_Stockage;

namespace T5_Lormevex_Gestion_Appoint_Nuit
{
    /// <summary>
    /// Classe des données
    /// </summary>
    [Export(typeof(IData_Gestion_Regulation_Thermostat_Ballon_Extension))]
    [XmlRootAttribute(ElementName = "T5_Lormevex_Gestion_Appoint_Nuit")]
    public class T5_Lormevex_Gestion_Appoint_Nuit_Data : Data_Object_Base, IData_Gestion_Regulation_Thermostat_Ballon_Extension
    {
        #region Field
        private RT_Gestion_Thermostat_Ballon m_Type_gestion;
        /// <summary>
        /// Both extension fields start at RT_Th_Etendu, and because their setters ignore the
        /// incoming value they never hold anything else.
        /// </summary>
        private RT_Gestion_Thermostat_Ballon_Extension m_Type_gestion_th_base = RT_Gestion_Thermostat_Ballon_Extension.RT_Th_Etendu;
        private RT_Gestion_Thermostat_Ballon_Extension m_Type_gestion_th_appoint = RT_Gestion_Thermostat_Ballon_Extension.RT_Th_Etendu; 
        #endregion

        #region IRT_Data_Gestion_Regulation_Thermostat_Ballon Membres

        /// <summary>
        /// Of the three management settings, only this one is written to XML; the other two are
        /// marked XmlIgnore.
        /// </summary>
        [CSTB_Data_Property(Title = "Type de gestion de la base", Value = "0", Unit = "-", Min = "0", Max = "1")]
        public RT_Gestion_Thermostat_Ballon Type_gestion_base
        {
            get { return this.m_Type_gestion; }
            set { this.m_Type_gestion = value; }
        }

        #endregion

        #region IData_Gestion_Regulation_Thermostat_Ballon_Extension Membres

        [XmlIgnore]
        public RT_Gestion_Thermostat_Ballon_Extension Type_gestion_th_base
        {
            get { return this.m_Type_gestion_th_base; }
            // The setter discards value, so reading the property after any assignment still
            // returns RT_Th_Etendu.
            set { this.m_Type_gestion_th_base = RT_Gestion_Thermostat_Ballon_Extension.RT_Th_Etendu; }
        }

        [XmlIgnore]
        public RT_Gestion_Thermostat_Ballon_Extension Type_gestion_th_appoint
        {
            get { return this.m_Type_gestion_th_appoint; }
            set { this.m_Type_gestion_th_appoint = RT_Gestion_Thermostat_Ballon_Extension.RT_Th_Etendu; }
        }
        #endregion

        #region Constructeurs
        /// <summary>
        /// Constructeur d'initialisation
        /// </summary>
        public T5_Lormevex_Gestion_Appoint_Nuit_Data()
        {
        }

        /// <summary>
        /// Destructeur
        /// </summary>
        ~T5_Lormevex_Gestion_Appoint_Nuit_Data()
        {
        }
        #endregion

        #region Methodes
        #endregion
    }

    /// <summary>
    /// Classe du MOTEUR
    /// </summary>
    [Export(typeof(IMoteur_Gestion_Regulation_Thermostat_Ballon_Extension))]
    [ExportMetadata("DataType", "T5_Lormevex_Gestion_Appoint_Nuit.T5_Lormevex_Gestion_Appoint_Nuit_Data")]
    internal class T5_Lormevex_Gestion_Appoint_Nuit : Moteur_Object_Base, IMoteur_Gestion_Regulation_Thermostat_Ballon_Extension
    {
        #region Field
        /// <summary>
        /// _Data is assigned only through Data; Calcul_de_f_p dereferences it, so Data must be set
        /// before that method is called.
        /// </summary>
        private T5_Lormevex_Gestion_Appoint_Nuit_Data _Data;
        //Variables internes
        public double Q_requis;
        /// <summary>
        /// These fields, together with Q_requis above, carry state between hourly calls: the heat
        /// needed, the heat pump output, the heat deliverable in the hours left, those hours, the
        /// backup latch and the flag showing the setpoint was reached.
        /// </summary>
        public double P_PAC;
        public double Q_disponible;
        public int Nh_restant;
        public bool b_Active_App;
        public bool b_Tcons_atteinte;
        #endregion

        #region Propriétés
        public RT2012.Extensions.Interfaces_Extension.Production_Stockage.Data.COMETH.ICOMETH_Data_Gestion_Regulation_Thermostat_Ballon Data
        {
            get { return _Data; }
            // The cast throws InvalidCastException for any other ICOMETH implementation; null
            // passes through unchanged.
            set { _Data = (T5_Lormevex_Gestion_Appoint_Nuit_Data)value; }
        }

        //********************************************************************************************************************************
        //Parametres connus
        [RT_SortieCalendrier(RT_Types_SortiesCalendrier.Heure_legale)]
        public ISortieMoteur<int> Heure_Legale
        { get; set; }
        #endregion

        #region Methodes
               
        #region Methodes spécifiques à la gestion d'appoint
        /// <summary>
        /// Initialisation du moteur
        /// </summary>
        public void Initialise()
        {

        }

        public void Init_OnNewHour(object sender, EventArgs e)
        {
            // The reset happens at hour 6, after the 1-to-4 backup window. Nh_restant is not
            // cleared because it is recomputed before each use.
            if (Heure_Legale.Valeur == 6)
            {
                P_PAC = 0;
                Q_requis = 0;
                Q_disponible = 0;
                b_Active_App = false;
                b_Tcons_atteinte = false;
            }
        }

        /// <summary>
        /// Terminaison du moteur
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        public void Termine(object sender, EventArgs e)
        {
        }

        /// <summary>
        /// Calcul du facteur de pondération pour thermostat étendu ou programmable
        /// </summary>
        /// <returns>Facteur de pondération (entre 0 ou 1)</returns>
        public int Calcul_de_f_p()
        {
            // Returns 1 at every hour for an extended thermostat and only for hours 0 to 4
            // otherwise; for example, a non-extended base at hour 7 gives 0.
            if (_Data.Type_gestion_base == RT_Gestion_Thermostat_Ballon.RT_Th_Etendu || Heure_Legale.Valeur < 5)
            { return 1; }
            else
            { return 0; }
        }

        public bool Zone_Recoit_Chaleur(int zone, bool IsBase, double theta_c, double Rho_Cp_Eau, double vp_tot, int z_reg, double delta_theta, double[] theta_z_prec, double[] theta_z_prec_h_2, double[] v_z, double[] p_e_z)
        {

            if (IsBase == true)
            {
                bool Is_Chauffe = false;
                // The zone heats only while it is below theta_c plus p_e_z expressed as a
                // temperature; with theta_c 55, p_e_z 1000, v_z 50 and Rho_Cp_Eau 1.16, the limit
                // is 55 + 1000/58, about 72.2.
                if (theta_z_prec[zone] < (theta_c + p_e_z[zone] / (v_z[zone] * Rho_Cp_Eau)))
                {
                    Is_Chauffe = IsZoneChauffe(vp_tot, theta_z_prec, z_reg, theta_c, delta_theta, theta_z_prec_h_2);
                }

                // At hour 0 the base is forced on, whatever the temperatures are.
                if (Heure_Legale.Valeur == 0)
                { Is_Chauffe = true; }

                return Is_Chauffe;
            }
            else
            {
                // Is_Active_Appoint reads indices 0 to 3 of the arrays, not the zone argument, so
                // the arrays need at least four entries.
                return Is_Active_Appoint(zone, theta_c, Rho_Cp_Eau, vp_tot, z_reg, delta_theta, theta_z_prec, theta_z_prec_h_2, v_z, p_e_z);
            }
            
        }

        private bool IsZoneChauffe(double vp_tot, double[] theta_z_prec, int z_reg, double theta_c, double delta_theta, double[] theta_z_prec_h_2)
        {
            bool Is_Chauffe = false;
            // A water draw (vp_tot above 0) starts heating, and so does a regulation-zone
            // temperature at or below theta_c - delta_theta. With theta_c 55 and delta 5, a
            // reading in the band [50, 54.999) heats only when theta_z_prec_h_2 is below
            // theta_z_prec.
            if (vp_tot > 0)
            {
                Is_Chauffe = true; 
            }
            else if (theta_z_prec[z_reg] <= theta_c - delta_theta)
            {
                Is_Chauffe = true;
            }
            else if (((theta_c - delta_theta <= theta_z_prec[z_reg]) && (theta_z_prec[z_reg] < theta_c -0.001)) && (theta_z_prec_h_2[z_reg] < theta_z_prec[z_reg]))
            {
                Is_Chauffe = true;
            }

            return Is_Chauffe;
            
        }

        private bool Is_Active_Appoint(int zone, double theta_c, double Rho_Cp_Eau, double vp_tot, int z_reg, double delta_theta, double[] theta_z_prec, double[] theta_z_prec_h_2, double[] v_z, double[] p_e_z)
        {
            // Outside legal hours 1 to 4 the method returns false and leaves all state untouched.
            if ((Heure_Legale.Valeur > 0) && (Heure_Legale.Valeur < 5))
            {
                // A draw turns the backup on directly, without updating Q_requis or the latch.
                if (vp_tot > 0)
                {
                    // Cas ou il y a un soutirage auquel on veut compenser la chaleur
                    return true;
                }
                else
                {
                    // Q_requis sums, over the four zones, the heat needed to bring each zone to
                    // theta_c; zones above the setpoint add negative terms that offset the others.
                    Q_requis = Rho_Cp_Eau * (v_z[0] * (theta_c - theta_z_prec[0])
                        + v_z[1] * (theta_c - theta_z_prec[1])
                        + v_z[2] * (theta_c - theta_z_prec[2])
                        + v_z[3] * (theta_c - theta_z_prec[3]));

                    // Once set, b_Tcons_atteinte stays true until the hour-6 reset, so the backup
                    // stays off for the rest of the night unless a draw occurs.
                    if (Q_requis < 0.01)
                    { b_Tcons_atteinte = true;  }
                    if (b_Tcons_atteinte == false)
                    {
                        // Nh_restant counts the hours left before 5: 4 at hour 1 and 1 at hour 4.
                        Nh_restant = 5 - Heure_Legale.Valeur;
                        // The heat pump output is estimated from the change between
                        // theta_z_prec_h_2 and theta_z_prec, weighted by each zone's v_z *
                        // Rho_Cp_Eau.
                        P_PAC = Rho_Cp_Eau * (v_z[0] * (theta_z_prec[0] - theta_z_prec_h_2[0])
                           + v_z[1] * (theta_z_prec[1] - theta_z_prec_h_2[1])
                           + v_z[2] * (theta_z_prec[2] - theta_z_prec_h_2[2])
                           + v_z[3] * (theta_z_prec[3] - theta_z_prec_h_2[3]));

                        Q_disponible = P_PAC * Nh_restant;

                        // The backup turns on when the deliverable heat falls short, stays on once
                        // latched, and turns on at hour 4 for any positive need. For example,
                        // P_PAC 2 at hour 3 gives Q_disponible 4, so a Q_requis of 5 activates it.
                        if ((Q_disponible < Q_requis)  |(b_Active_App == true)|(Heure_Legale.Valeur == 4 && Q_requis > 0))
                        {
                            b_Active_App = true;
                            return b_Active_App;
                        }
                        else
                        {
                            b_Active_App = false;
                            return b_Active_App;
                        }
                    }
                    else
                    {
                        b_Active_App = false;
                        return b_Active_App;
                    }
                }
            }
            return false;
        } 
        #endregion 
        #endregion

        #region Constructeurs
        /// <summary>
        /// Constructeur d'initialisation
        /// </summary>
        public T5_Lormevex_Gestion_Appoint_Nuit()
        {
        }
        #endregion

    }
}
