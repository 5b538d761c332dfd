/*
 * Runs CompressUtility's Main in-process with console output captured, then checks what it prints
 * and the zip files and folders it leaves. Each test works in its own temp folder. A small tree of
 * three files, one of them in a subfolder, is the data compressed and restored.
 */
using System;
using System.IO;
using System.IO.Compression;
using System.Linq;
using System.Reflection;
using Xunit;

namespace CompressUtility.Tests
{
    public class ProgramTests
    {
        // Runs the program's own Main as a user's command line would, and returns what it printed.
        static string Run(params string[] args)
        {
            // Main is looked up as a non-public static method, so reflection reaches it without
            // the program exposing it.
            var main = Assembly.Load("CompressUtility").GetType("CompressUtility.Program")
                .GetMethod("Main", BindingFlags.Static | BindingFlags.NonPublic);
            var old = Console.Out;
            var sw = new StringWriter();
            Console.SetOut(sw);
            // The finally puts the real console back even when Main throws, so a failure cannot
            // leave later tests writing into this StringWriter.
            try { main.Invoke(null, new object[] { args }); }
            finally { Console.SetOut(old); }
            return sw.ToString();
        }

        static string NewDir()
        {
            var d = Path.Combine(Path.GetTempPath(), "cu_" + Guid.NewGuid().ToString("N"));
            Directory.CreateDirectory(d);
            return d;
        }

        static string MakeSource(string root)
        {
            var src = Path.Combine(root, "src");
            Directory.CreateDirectory(Path.Combine(src, "sub"));
            File.WriteAllText(Path.Combine(src, "a.txt"), "alpha");
            File.WriteAllText(Path.Combine(src, "b.txt"), "beta");
            File.WriteAllText(Path.Combine(src, "sub", "c.txt"), "gamma");
            return src;
        }

        [Fact]
        public void Compress_MakesZipWithEntriesRelativeToFolder()
        {
            var root = NewDir();
            var zip = Path.Combine(root, "out.zip");
            var output = Run("compress", MakeSource(root), zip);

            Assert.Contains("successfully compressed", output);
            using (var archive = ZipFile.OpenRead(zip))
            {
                // Separators are normalized so entry names compare the same whichever separator
                // the archive used; sorting removes any dependence on entry order.
                var names = archive.Entries.Select(e => e.FullName.Replace('\\', '/')).OrderBy(n => n).ToArray();
                // Entry names are relative to the source folder and do not include the folder's
                // own name.
                Assert.Equal(new[] { "a.txt", "b.txt", "sub/c.txt" }, names);
            }
        }

        [Fact]
        public void Decompress_RestoresFilesAndContents()
        {
            var root = NewDir();
            var zip = Path.Combine(root, "out.zip");
            // The operation is given in upper case, so this also checks that it is matched
            // regardless of case.
            Run("COMPRESS", MakeSource(root), zip);
            var dest = Path.Combine(root, "restored");

            var output = Run("decompress", zip, dest);

            Assert.Contains("successfully decompressed", output);
            Assert.Equal("alpha", File.ReadAllText(Path.Combine(dest, "a.txt")));
            Assert.Equal("beta", File.ReadAllText(Path.Combine(dest, "b.txt")));
            Assert.Equal("gamma", File.ReadAllText(Path.Combine(dest, "sub", "c.txt")));
        }

        [Fact]
        public void Mistakes_PrintTheirMessages()
        {
            var root = NewDir();
            // With only two arguments the program prints its usage and version instead of acting.
            var usage = Run("compress", root);
            Assert.Contains("Usage: CompressUtility", usage);
            Assert.Contains("Version: V1.0", usage);

            Assert.Contains("Invalid operation", Run("zip", root, Path.Combine(root, "x.zip")));

            var missing = Path.Combine(root, "nowhere");
            // The message names the exact missing path.
            Assert.Contains("The source folder '" + missing + "' does not exist.", Run("compress", missing, Path.Combine(root, "y.zip")));
            Assert.Contains("The source zip file '" + missing + "' does not exist.", Run("decompress", missing, root));

            // An existing destination zip is reported by the helper's own catch.
            var zip = Path.Combine(root, "z.zip");
            File.WriteAllText(zip, "taken");
            Assert.Contains("An error occurred:", Run("compress", MakeSource(root), zip));
        }
    }
}
