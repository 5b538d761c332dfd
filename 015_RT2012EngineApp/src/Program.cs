/*
 * Command-line runner that loads a project from an XML file, runs an RT_Facade computation on it,
 * prints progress and status messages to the console, and writes any exception text to an error
 * file. Main subscribes the two static handlers to the facade's events before the run. The
 * progress handler keeps the last percentage in a static field so a line is printed only when it
 * changes.
 */
using RT2012;
using System;
using System.IO;

namespace RT2012EngineApp

{
    class Program
    {
        private static int mPercentProgressed;

        private static void Increment_Progress_Bar(object Sender, int aTSimul, int aDuree)
        {
            int _previousPercent = mPercentProgressed;
            // Integer division gives whole percentages, e.g. aTSimul 87 with aDuree 8760 gives
            // 88*100/8760 = 1.
            mPercentProgressed = (aTSimul+1)*100/aDuree;
            if (mPercentProgressed != _previousPercent)
            {
                Console.WriteLine("Progress : " + mPercentProgressed.ToString()+"% ("+aTSimul.ToString()+","+aDuree.ToString()+")");
            }
        }
        private static void Write_RT2012_Status(object Sender, String aMessage)
        {
            Console.WriteLine(aMessage);
        }

        static void Main(string[] args)
        {
            // Arguments are the project file, an optional output path and an optional error file
            // path; any other count does nothing.
            if (args.Length==1 || args.Length == 2 || args.Length == 3)
            {
                if (File.Exists(args[0]))
                {
                    string pOuput = Path.GetTempPath();
                    if (args.Length >= 2)
                    {
                        pOuput = args[1];
                    }
                    string pOuputException = pOuput + "RT2012_computation_error.txt";
                    if(args.Length==3)
                    {
                        pOuputException = args[2];
                    }
                    // Removing the old error file means a file left after the run comes from this
                    // run.
                    if(File.Exists(pOuputException))
                    {
                        File.Delete(pOuputException);
                    }
                    RT_Facade lFacade = null;
                    lFacade = new RT_Facade("Extensions");
                    lFacade.OutputPath = pOuput;
                    lFacade.Is_AutoWriting_XMLFile = true;

                    // Handlers must be attached before Run_From_Project to receive its events.
                    lFacade.ReceiveTimeStep += Increment_Progress_Bar;
                    lFacade.ReceiveStatusMessage += Write_RT2012_Status;

                    try
                    {
                        RT_Data_Projet lProject = new RT_Data_Projet();
                        lProject.Load_From_XMLFile(args[0]);
                        lFacade.Run_From_Project(lProject);
                    }
                    catch (Exception e)
                    {
                        // If the error file already exists, it is kept and the exception goes to
                        // the console instead.
                        if (!File.Exists(pOuputException))
                        {
                            using (StreamWriter sw = File.CreateText(pOuputException))
                            {
                                sw.Write(e.ToString());
                            }
                        }
                        else
                        {
                            Console.WriteLine("Exception :" + e.ToString());
                        }
                    }
                }
                else
                {
                    Console.WriteLine("File " + args[0] + " not found on disk") ;
                }
            }
            
        }
    }
}
