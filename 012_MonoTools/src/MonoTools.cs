/*
 * Forwards status and time-step events from an RT_Facade to handlers that the embedding runtime
 * host implements, and rebuilds row-major two-dimensional double or int arrays from flat vectors.
 * Registration has to happen before the facade raises events for the host to receive them.
 */
using System;
using System.Runtime.CompilerServices;
using RT2012;
namespace MonoTools
{
    class MonoTools
    {
        /// <summary>
        /// Implemented by the runtime host rather than in managed code.
        /// </summary>
        [MethodImpl(MethodImplOptions.InternalCall)]
        internal extern static void ReceiveMessage(Object sender, String aMessage);
        [MethodImpl(MethodImplOptions.InternalCall)]
        internal extern static void ReceiveStep(Object sender, int aTSimul, int aDureeSimul);

        static void RegisterRT2012Events(Object facade)
        {

            // The as cast yields null for any other object type, so such input is silently ignored
            // instead of throwing.
            RT_Facade RTfacade = facade as RT_Facade;
            if (RTfacade != null)
            {
                RTfacade.ReceiveStatusMessage += new D_Receive_Status(ReceiveMessage);
                RTfacade.ReceiveTimeStep += new D_Receive_Timer(ReceiveStep);
            }

        }

        /// <summary>
        /// Creates a two dimensional array from a linear vector
        /// </summary>
        public static double[,] GetDoubleArray(int num_j, int num_i, double[] values)
        {
            try
            {
                double[,] ret = new double[num_j, num_i];
                for (int j = 0; j < num_j; j++)
                {
                    for (int i = 0; i < num_i; i++)
                    {
                        // Row-major: with num_i = 3, element [1,2] comes from values[1*3+2] =
                        // values[5]; a shorter vector throws IndexOutOfRangeException.
                        ret[j, i] = values[(j * num_i) + i];
                    }
                }
                return ret;
            }
            catch (Exception ex)
            {
                throw ex;
            }
        }

        public static int[,] GetIntArray(int num_j, int num_i, int[] values)
        {
            try
            {
                int[,] ret = new int[num_j, num_i];
                for (int j = 0; j < num_j; j++)
                {
                    for (int i = 0; i < num_i; i++)
                    {
                        // Same row-major mapping as GetDoubleArray, for int data.
                        ret[j, i] = values[(j * num_i) + i];
                    }
                }
                return ret;
            }
            catch (Exception ex)
            {
                throw ex;
            }
        }
    }
}
