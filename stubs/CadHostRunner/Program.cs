// Stands in for the CAD host program: what a user does at the host to load an add-in and use it, from a console.
// CadHostRunner <manifest.addin> [model file] [command class | dialog ...]
// Reads the manifest, creates the application object, calls OnStartup, opens the model (format: stubs/CadHost/ModelFile.cs),
// runs each command class by name as its ribbon button would (not at all when its availability class answers false; the
// host goes idle after each), at each step "dialog" shows a host dialog box and goes idle, then calls OnShutdown.
using System;
using System.Linq;
using Autodesk.Revit.UI;
using CadHost;

namespace CadHostRunner
{
    internal static class Program
    {
        private static int Main(string[] args)
        {
            if (args.Length < 1)
            {
                Console.Error.WriteLine("usage: CadHostRunner <manifest.addin> [model file] [command class | dialog ...]");
                return 2;
            }
            var manifest = AddinManifest.Read(args[0]).FirstOrDefault();
            if (manifest == null)
            {
                Console.Error.WriteLine("The manifest lists no application add-in: " + args[0]);
                return 2;
            }

            var host = new HostSession();
            foreach (var command in AddinManifest.ReadCommands(args[0]))
                host.ExternalCommands.Add(command);
            var assembly = manifest.LoadAssembly();
            var application = manifest.CreateApplication();
            var started = host.Start(application, manifest.AddInId);
            Console.WriteLine("OnStartup " + manifest.FullClassName + ": " + started);
            foreach (var tab in host.Tabs)
                Console.WriteLine("  tab " + tab + ": " + host.Panels(tab).Count + " panels, " + host.Panels(tab).Sum(p => p.GetItems().Count) + " items");
            int failures = started == Result.Succeeded ? 0 : 1;

            if (started == Result.Succeeded && args.Length > 1)
            {
                var uidoc = host.Open(args[1]);
                Console.WriteLine("Opened " + args[1] + ": " + (uidoc?.Document.Title ?? "(nothing)"));
                host.Idle();
                foreach (var command in args.Skip(2))
                {
                    if (command == "dialog")
                    {
                        host.ShowDialogBoxThenIdle("TaskDialog_Save_File");
                        Console.WriteLine("Host dialog box shown, then idle");
                        continue;
                    }
                    var className = command.Contains('.') ? command : manifest.FullClassName.Substring(0, manifest.FullClassName.LastIndexOf('.') + 1) + command;
                    var result = host.RunCommand(assembly, className, out var message);
                    host.Idle();
                    if (message == HostSession.NotAvailable)
                        Console.WriteLine("Command " + className + ": not available");
                    else
                        Console.WriteLine("Command " + className + ": " + result + (string.IsNullOrEmpty(message) ? "" : " (" + message + ")"));
                    if (result == Result.Failed) failures++;
                }
            }

            if (started == Result.Succeeded)
                Console.WriteLine("OnShutdown: " + host.Shutdown(application));
            foreach (var dialog in host.Dialogs)
                Console.WriteLine("Dialog: " + dialog);
            return failures == 0 ? 0 : 1;
        }
    }
}
