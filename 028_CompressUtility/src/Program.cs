/*
 * Zips a folder's contents into an archive or extracts an archive into a folder, as picked by the
 * first argument. Main checks the argument count and dispatches, and each helper checks that its
 * source exists, makes one ZipFile call, and prints either success or the exception message.
 */
using System;
using System.IO;
using System.IO.Compression;

namespace CompressUtility
{
    class Program
    {
        static void Main(string[] args)
        {
            // Anything other than exactly three arguments prints usage and returns; since Main
            // returns void, the exit code is zero on this and every other path.
            if (args.Length != 3)
            {
                Console.WriteLine("Usage: CompressUtility <compress|decompress> <source> <destination>");
                Console.WriteLine("Version: V1.0");
                return;
            }

            var operation = args[0];
            var source = args[1];
            var destination = args[2];

            try
            {
                // The match is ordinal and ignores case, so "COMPRESS" also selects compression.
                if (operation.Equals("compress", StringComparison.OrdinalIgnoreCase))
                {
                    CompressFolder(source, destination);
                }
                else if (operation.Equals("decompress", StringComparison.OrdinalIgnoreCase))
                {
                    DecompressFile(source, destination);
                }
                else
                {
                    Console.WriteLine("Invalid operation. Use 'compress' or 'decompress'.");
                }
            }
            catch (Exception ex)
            {
                Console.WriteLine("An error occurred: " + ex.Message);
            }
        }

        static void CompressFolder(string sourceFolder, string destinationZipFile)
        {
            if (!Directory.Exists(sourceFolder))
            {
                Console.WriteLine("The source folder '" + sourceFolder + "' does not exist.");
                return;
            }

            try
            {
                // With includeBaseDirectory false, entries are stored relative to the folder, so
                // sourceFolder/a.txt becomes entry a.txt. The call throws if the destination zip
                // already exists.
                ZipFile.CreateFromDirectory(sourceFolder, destinationZipFile, CompressionLevel.Optimal, false);
                Console.WriteLine("Folder '" + sourceFolder + "' has been successfully compressed to '" + destinationZipFile + "'.");
            }
            catch (Exception ex)
            {
                Console.WriteLine("An error occurred: " + ex.Message);
            }
        }

        static void DecompressFile(string sourceZipFile, string destinationFolder)
        {
            if (!File.Exists(sourceZipFile))
            {
                Console.WriteLine("The source zip file '" + sourceZipFile + "' does not exist.");
                return;
            }

            try
            {
                // This overload does not overwrite, so extraction throws when a file it would
                // write already exists.
                ZipFile.ExtractToDirectory(sourceZipFile, destinationFolder);
                Console.WriteLine("File '" + sourceZipFile + "' has been successfully decompressed to '" + destinationFolder + "'.");
            }
            catch (Exception ex)
            {
                Console.WriteLine("An error occurred: " + ex.Message);
            }
        }
    }
}
