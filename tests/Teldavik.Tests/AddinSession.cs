// Shared test harness of part 001: one session of the CAD host stand-in that loads the add-in from its manifest,
// starts it (OnStartup), opens a model, runs command classes by name (a button press), goes idle and shuts down,
// as the host does. One session at a time (the host stand-in and Aw_Application keep static state).
using System;
using System.IO;
using System.Linq;
using System.Reflection;
using Autodesk.Revit.DB;
using Autodesk.Revit.UI;
using AWLink;
using CadHost;
using NativeViewer;
using teldavik;

namespace Teldavik.Tests
{
    public sealed class AddinSession : IDisposable
    {
        private static string Dir => Path.GetDirectoryName(typeof(AddinSession).Assembly.Location);

        /// <summary>The add-in's manifest, shipped with 001 and copied next to its assembly.</summary>
        public static string ManifestPath => Path.Combine(Dir, "teldavik.addin");

        /// <summary>The host stand-in's sample model (stubs/CadHost/samples/house.model).</summary>
        public static string SampleModel => FindUp(Path.Combine("stubs", "CadHost", "samples", "house.model"));

        public HostSession Host { get; }
        public AddinManifest Manifest { get; }
        public Assembly Addin { get; }
        public Aw_Application App { get; }
        /// <summary>What OnStartup returned (null when the session was made with start: false).</summary>
        public Result? Started { get; private set; }
        private bool _shutDown;

        /// <summary>A new host process with the add-in loaded from its manifest and, unless start is false, started.</summary>
        public AddinSession(bool start = true)
        {
            Host = new HostSession();
            foreach (var command in AddinManifest.ReadCommands(ManifestPath))
                Host.ExternalCommands.Add(command);
            Manifest = AddinManifest.Read(ManifestPath).Single();
            Addin = Manifest.LoadAssembly();
            FreshStatics();
            App = (Aw_Application)Manifest.CreateApplication();
            if (start) Start();
        }

        public Result Start() => (Started = Host.Start(App, Manifest.AddInId)).Value;

        /// <summary>Opens a model file (default: the sample model) and makes it the active document.</summary>
        public UIDocument Open(string modelPath = null) => Host.Open(modelPath ?? SampleModel);

        public UIDocument ActiveUIDocument => Host.UIApplication.ActiveUIDocument;
        public Document Document => ActiveUIDocument?.Document;

        /// <summary>Runs a command class of the add-in by name ("SetRoomMode" or "teldavik.SetRoomMode").</summary>
        public Result Run(string commandClass) => Run(commandClass, out _);

        public Result Run(string commandClass, out string message) => Host.RunCommand(Addin, FullName(commandClass), out message);

        /// <summary>What an availability class of the add-in answers now ("AccessibilityCheck" or full name).</summary>
        public bool IsAvailable(string availabilityClass) => Host.IsAvailable(Addin, FullName(availabilityClass));

        /// <summary>The host goes idle: raised external events run, then Idling.</summary>
        public void Idle() => Host.Idle();

        /// <summary>The viewer stand-in behind the add-in's viewer link; null while no link exists (InitAW not run).</summary>
        public Viewer Viewer
        {
            get
            {
                var link = Aw_Application.AW_transfer_class;
                if (link == null) return null;
                // The link's block address, read by a small method of its own (Mono's reflection boxes pointer fields wrongly).
                var block = new System.Reflection.Emit.DynamicMethod("block", typeof(IntPtr), new[] { typeof(AWLinkClass) }, typeof(AWLinkClass), true);
                var il = block.GetILGenerator();
                il.Emit(System.Reflection.Emit.OpCodes.Ldarg_0);
                il.Emit(System.Reflection.Emit.OpCodes.Ldfld, typeof(AWLinkClass).GetField("p_webgl2", BindingFlags.NonPublic | BindingFlags.Instance));
                il.Emit(System.Reflection.Emit.OpCodes.Conv_U);
                il.Emit(System.Reflection.Emit.OpCodes.Ret);
                unsafe { return Exports.Find(((IntPtr)block.Invoke(null, new object[] { link })).ToPointer()); }
            }
        }

        public Result Shutdown()
        {
            _shutDown = true;
            return Host.Shutdown(App);
        }

        /// <summary>Ends the host process: shuts the add-in down if the test did not, and drops the viewer link with the process.</summary>
        public void Dispose()
        {
            try
            {
                if (!_shutDown && Started == Result.Succeeded) Shutdown();
            }
            finally
            {
                var link = Aw_Application.AW_transfer_class;
                Aw_Application.AW_transfer_class = null;
                link?.Dispose();
            }
        }

        /// <summary>A new process: the add-in application's static state as when its assembly was just loaded.</summary>
        private static void FreshStatics()
        {
            foreach (var f in typeof(Aw_Application).GetFields(BindingFlags.Static | BindingFlags.Public | BindingFlags.NonPublic).Where(f => !f.IsLiteral))
                f.SetValue(null, f.FieldType.IsValueType ? Activator.CreateInstance(f.FieldType) : null);
            typeof(Aw_Application).TypeInitializer?.Invoke(null, null);
        }

        private static string FullName(string className) => className.Contains('.') ? className : "teldavik." + className;

        private static string FindUp(string relative)
        {
            for (var d = new DirectoryInfo(Dir); d != null; d = d.Parent)
            {
                var p = Path.Combine(d.FullName, relative);
                if (File.Exists(p)) return p;
            }
            throw new FileNotFoundException(relative);
        }
    }
}
