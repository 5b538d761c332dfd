/*
 * Models an electric backup resistance for hot water: Run_Ecs caps the requested quantity at the
 * nominal resistance power read through pData, then stores the result as both supplied and
 * consumed. Data must hold a BRAROTO_Appoint_Thermodynamique_ECS_Data; otherwise pData is null and
 * Pmax_ecs throws.
 */
using System;
using System.Linq;

namespace BRAROTO_Appoint_Thermodynamique
{    
    class Generateur_Elec_Secours
    {
        public double Qfou;
        public double Qcons;
        RT2012.Extensions.ICOMETH_Data_Generateur _Data;
        public RT2012.Extensions.ICOMETH_Data_Generateur Data
        {
            get { return _Data; }
            set { _Data = value; }
        }

        // Body de Data en tant que BRAROTO_Appoint_Thermodynamique_ECS_Data
        protected BRAROTO_Appoint_Thermodynamique_ECS_Data pData { get { return Data as BRAROTO_Appoint_Thermodynamique_ECS_Data; } }

        //***********************************************************************
        // Calcul
        //***********************************************************************
        public double Pmax_ecs { get { return pData.P_nom_Resistance_Elec; } }

        public double Run_Ecs(double aQreq)
        {
            // With a nominal power of 3, a request of 5 gives 3 and a request of 2 gives 2.
            Qfou = Math.Min(Pmax_ecs, aQreq);
            Qcons = Qfou;
            return Qfou;
        }
    }
}
