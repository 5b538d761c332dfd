/*
 * Runs one RT calculation from the command line. An optional leading "maestromode" argument is
 * removed first, and the remaining -project, -writeData and -outputFolder options are parsed by
 * Arguments over defaults of projet.xml, writing enabled, and the executable's folder. The project
 * XML is loaded into an RT_Data_Projet and run through RT_Facade, with status messages echoed to
 * the console. Any exception is caught, and Main returns 0 whether or not the run succeeds.
 */
using System;
using System.IO;
using System.Linq;
using System.Reflection;
using RE2020;
using RE2020_Console.CommandLine.Utility;
#pragma warning disable 8632

namespace RE2020_Console
{
    internal class Program
    {
        /// <summary>
        /// Set only by the first argument; it decides whether a caught error is shown and the
        /// console waits before exiting.
        /// </summary>
        private static bool maestroMode = false;
        public static int Main(string[] args)
        { 
            Console.Title = "RT Console";
            Console.BackgroundColor = ConsoleColor.Black;
            Console.ForegroundColor = ConsoleColor.DarkGreen;

            // The flag is matched case-insensitively and stripped before parsing, so "MaestroMode
            // -project a.xml" leaves only "-project a.xml" for Arguments.
            if ((args.Length > 0) && (args[0].ToLower() == "maestromode"))
            {
                maestroMode = true;
                args = args.Skip(1).ToArray();
            }

            // Relative paths such as the default projet.xml are resolved against the executable's
            // folder, not the folder the shell was started in.
            Environment.CurrentDirectory = Path.GetDirectoryName(Assembly.GetAssembly(typeof(Program)).Location);

            try
            {
                string _projectFileName;
                bool _writeData;
                string _outputFolder;

                _projectFileName = "projet.xml";
                _writeData = true;
                _outputFolder = Path.GetDirectoryName(Assembly.GetAssembly(typeof(Program)).Location);

                var commandLine = new Arguments(args);

                // With no arguments, the defaults assigned above are used unchanged.
                if (args.Length == 0)
                {
                    Console.WriteLine("How to use :");
                    Console.WriteLine("RTConsole.exe -project \"projet.xml\" -writeData \"true\" -outputFolder \"resultats\" :");

                    Console.WriteLine("Running with default parmeters");
                    Console.WriteLine("ProjectPath : projet.xml");
                    Console.WriteLine("writeData : false");
                }
                else
                {
                    Console.WriteLine("Running with parmeters :\n");

                    if (commandLine["project"] != null)
                    {
                        Console.WriteLine("project path : " + commandLine["project"]);
                        _projectFileName = commandLine["project"];
                    }
                    else
                    {
                        Console.WriteLine("project not defined !");
                    }

                    if (commandLine["writeData"] != null)
                    {
                        Console.WriteLine("writeData : " + commandLine["writeData"]);
                        // bool.TryParse accepts only "true" or "false" in any letter case and sets
                        // _writeData to false otherwise, so "-writeData yes" turns writing off. A
                        // bare "-writeData" gets the value "true" from Arguments.
                        bool.TryParse(commandLine["writeData"], out _writeData);
                    }
                    else
                    {
                        Console.WriteLine("writeData not defined : false will be used !");
                    }

                    // The output folder is read only when writing is on; otherwise it keeps the
                    // executable's folder.
                    if (_writeData) 
                    {
                        if (commandLine["outputFolder"] != null)
                        {
                            Console.WriteLine("outputFolder : " + commandLine["outputFolder"]);
                            _outputFolder = commandLine["outputFolder"];
                        }
                        else
                        {
                            Console.WriteLine("outputFolder not defined !");
                            _outputFolder = Directory.GetCurrentDirectory();
                            Console.WriteLine("Inputs will be stored in current directory : " + _outputFolder);                        
                        }                       
                    }
                }                

                // GetFullPath resolves relative paths against the current directory set earlier.
                Console.WriteLine("Input file : " + Path.GetFullPath(_projectFileName) + "\n");
                Console.WriteLine("Output folder : " + Path.GetFullPath(_outputFolder) + "\n");
                Console.WriteLine("Write XML input & output : " + _writeData + "\n");

                Console.WriteLine("Creating the RT project");
                RT_Facade rt = new RT_Facade("Extensions")
                {
                    OutputPath = _outputFolder
                };

                RT_Data_Projet theProjet = new RT_Data_Projet();

                Console.WriteLine("Feeding the RT project with the following XML : " + _projectFileName);
                Console.WriteLine("Loading " + _projectFileName);
                theProjet.Load_From_XMLFile(_projectFileName);

                Console.WriteLine("Starting the RT calculation");
                rt = new RT_Facade("Extensions");
                rt.OutputPath = _outputFolder;
                // The handler is attached before the run so that every status message raised
                // during it reaches the console. The input and output XML are written as
                // -writeData asks.
                rt.Is_AutoWriting_XMLFile = _writeData;
                rt.ReceiveStatusMessage += Write_RE2020_Status;
                rt.Run_From_Project(theProjet);

                Console.WriteLine("Calculation done !");
                theProjet = null;
            }
            catch(Exception e)
            {
                // Outside maestro mode the exception is silently dropped, and the process still
                // exits with 0.
                if (maestroMode) 
                {
                    Console.WriteLine("Error : " + e.Message);
                    Console.WriteLine("\r\nPress any key to exit");
                    Console.ReadLine();
                }
            }
            return 0;
        }

        /// <summary>
        /// The signature matches the ReceiveStatusMessage event, and each message is printed on its
        /// own line.
        /// </summary>
        private static void Write_RE2020_Status(object Sender, string aMessage)
        {
            Console.WriteLine(aMessage);
        }
    }
}
