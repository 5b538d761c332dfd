namespace RE2020EngineApp
{
    using RE2020;
    using System;
    using System.IO;

    /// <summary>
    /// Cette classe exécute une simulation thermique RE 2020 en mode console
    /// </summary>
    internal class Program
    {
        /// <summary>
        /// Variable représentant le pourcentage de progression acquise par le calcul
        /// </summary>
        private static int mPercentProgressed;

        /// <summary>
        /// Méthode de traitement de l'événement "ReceiveTimeStep" émis par Facade
        /// </summary>
        private static void Increment_Progress_Bar(object Sender, int aTSimul, int aDuree)
        {
            int previousProgress = Program.mPercentProgressed;
            // Integer division: with aDuree 8760 and aTSimul 87, this gives 8800 / 8760 = 1. The
            // last step, aDuree - 1, gives 100. An aDuree of zero throws.
            Program.mPercentProgressed = ((aTSimul + 1) * 100) / aDuree;
            // Printing only when the whole percentage changes caps the output near 101 lines,
            // however many steps there are.
            if (Program.mPercentProgressed != previousProgress)
            {
                Console.WriteLine("Progress : " + Program.mPercentProgressed.ToString() + "% (" + aTSimul.ToString() + "," + aDuree.ToString() + ")");
            }
        }

        /// <summary>
        /// Méthode de traitement de l'événement "ReceiveStatusMessage" émis par Facade
        /// </summary>
        private static void Write_RE2020_Status(object Sender, string aMessage)
        {
            Console.WriteLine(aMessage);
        }

        /// <summary>
        /// Méthode principale de la classe représentant le programme en lui-même
        /// </summary>
        private static void Main(string[] args)
        {
            // With any other number of arguments, the tool does nothing and prints nothing.
            if (args.Length == 1 || args.Length == 2 || args.Length == 3)
            {
                if (File.Exists(args[0]))
                {
                    RT_Facade fref = new RT_Facade("Extensions");
                    if (args.Length == 2 || args.Length == 3)
                    {
                        fref.OutputPath = args[1];
                    }
                    else
                    {
                        fref.OutputPath = Path.GetTempPath();
                    }

                    // No separator is added, so a path given as the second argument must end with
                    // one.
                    string RE2020_Error_Path = fref.OutputPath + "RE2020_computation_error.txt";
                    if (args.Length == 3)
                    {
                        RE2020_Error_Path = args[2];
                    }

                    // An old error file is removed so that a file found after the run can only
                    // come from this run.
                    if (File.Exists(RE2020_Error_Path))
                    {
                        File.Delete(RE2020_Error_Path);
                    }

                    // The handlers are attached before the run so that no step or status message
                    // is missed.
                    fref.ReceiveTimeStep += Increment_Progress_Bar;
                    fref.ReceiveStatusMessage += Write_RE2020_Status;

                    try
                    {
                        RT_Data_Projet Projet_Input_Data = new RT_Data_Projet();
                        Projet_Input_Data.Load_From_XMLFile(args[0]);
                        fref.Run_From_Project(Projet_Input_Data);
                    }
                    catch (Exception ex)
                    {
                        // If the file already exists here, it was written during this run, so it
                        // is kept and the exception goes to the console.
                        if (!File.Exists(RE2020_Error_Path))
                        {
                            using (StreamWriter sw = File.CreateText(RE2020_Error_Path))
                            {
                                sw.Write(ex.ToString());
                            }
                        }
                        else
                        {
                            Console.WriteLine("Exception :" + ex.ToString());
                        }
                    }
                }
                else
                {
                    Console.WriteLine("File " + args[0] + " not found on disk");
                }
            }
        }
    }
}
