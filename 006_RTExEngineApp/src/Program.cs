/*
 * Takes a project XML file from the first argument, loads it into a VELLATRO_PROJET and runs it.
 * Output goes to the path in the second argument, or to a fixed file in the temp directory.
 * Progress reports and the text that RUN returns are written to the console, and every failure
 * ends as a printed message.
 */
using System;

namespace RTExEngineApp
{
    class Program
    {
        /// <summary>
        /// Starts at -1 so that the first reported value, even 0, differs and gets printed.
        /// </summary>
        static short prev_progress = -1;

        static void progress_message(Int16 progress)
        {
            Int16 nprogress = progress;
            // Repeated values are skipped: reports of 5, 5, 6 print only 5 and 6.
            if (prev_progress != nprogress)
            {
                System.Console.Write("Progress : " + nprogress.ToString() + "\n");
                prev_progress = nprogress;
            }
        }

        static void Main(string[] args)
        {

            // Any other argument count, including none, prints a message and returns.
            if (args.Length == 1 || args.Length == 2)
            {
                if (System.IO.File.Exists(args[0]))
                {
                    string result;
                    if (args.Length == 2)
                    {
                        result = args[1];
                    }
                    else
                    {
                        // This default is used when no second argument is given.
                        result = System.IO.Path.GetTempPath() + @"Sorties_VELLATRO.xml";
                    }

                    try
                    {
                        VELLATRO.VELLATRO_PROJET vellaTro = new VELLATRO.VELLATRO_PROJET();
                        // The callback is registered before XMLLoad and RUN, so any progress those
                        // calls report reaches progress_message.
                        vellaTro.Register_ProgressEventAction(progress_message);
                        vellaTro.XMLLoad(args[0]);

                        // RUN returns "" on success, else the error or alert text.
                        System.Console.Write(vellaTro.RUN(result));
                    }
                    catch (System.Exception ex)
                    {
                        // Exceptions from construction, loading or running are printed, not
                        // rethrown, so Main still returns normally.
                        System.Console.WriteLine("Exception :" + ex.ToString());
                    }
                }
                else
                {
                    System.Console.WriteLine("Exception : File " + args[0] + " not found on disk !");
                    return;
                }
            }
            else
            {
                System.Console.WriteLine("Exception : No parameters found !");
                return;
            }
        }
    }
}
