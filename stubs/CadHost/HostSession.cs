// Stands in for the CAD host's add-in API: the host's own side of a session (start an add-in, open a model,
// press a button, go idle, shut down), which the real host does through its UI.
using System;
using System.Collections.Generic;
using System.Linq;
using System.Reflection;
using Autodesk.Revit.DB;
using Autodesk.Revit.UI;
using Autodesk.Revit.UI.Events;
using RvtApplication = Autodesk.Revit.ApplicationServices.Application;

namespace CadHost
{
    public class HostSession
    {
        /// <summary>Reads a model file into a new document (the host's model reader).</summary>
        public static Action<Document, string> ModelReader { get; } = ModelFile.Read;

        public static HostSession Current { get; private set; }

        private readonly List<string> _dialogs = new List<string>();

        public HostSession() : this(Autodesk.Revit.ApplicationServices.LanguageType.English_USA) { }

        /// <summary>A host starting: what a process of the host keeps (registered failures, updaters, external events, ribbon) starts empty.</summary>
        public HostSession(Autodesk.Revit.ApplicationServices.LanguageType language)
        {
            FailureDefinition.Registry.Clear();
            UpdaterRegistry.Clear();
            UIState.AllEvents.Clear();
            Autodesk.Windows.ComponentManager.Ribbon = new Autodesk.Windows.RibbonControl();
            Application = new RvtApplication { Language = language };
            UIControlledApplication = new UIControlledApplication(Application);
            UIApplication = new UIApplication(Application);
            Current = this;
        }

        public RvtApplication Application { get; }
        public UIControlledApplication UIControlledApplication { get; }
        public UIApplication UIApplication { get; }
        public IReadOnlyList<string> Dialogs => _dialogs;
        public IList<IUpdater> Updaters => UpdaterRegistry.Registered;

        /// <summary>Commands the add-in manifests list (the host's external tools): class name → availability class.</summary>
        public IDictionary<string, string> ExternalCommands { get; } = new Dictionary<string, string>();

        /// <summary>The message of a command the host did not run because its availability class answered false.</summary>
        public const string NotAvailable = "not available";

        internal void RecordDialog(string text) => _dialogs.Add(text);

        /// <summary>Starts an add-in application as the host does after reading its manifest.</summary>
        public Result Start(IExternalApplication application, Guid addInId)
        {
            UIState.Of(Application).ActiveAddInId = new AddInId(addInId);
            return application.OnStartup(UIControlledApplication);
        }

        /// <summary>The host exits: it closes the open documents, then shuts the add-in down.</summary>
        public Result Shutdown(IExternalApplication application)
        {
            foreach (var d in Application.Documents.Cast<Document>().ToList()) d.Close(false);
            return application.OnShutdown(UIControlledApplication);
        }

        public UIDocument Open(string modelPath) => UIApplication.OpenAndActivateDocument(modelPath);



        /// <summary>
        /// Asks an availability class (as named by a button) whether its command may run now.
        /// </summary>
        public bool IsAvailable(Assembly assembly, string availabilityClassName)
        {
            if (string.IsNullOrEmpty(availabilityClassName)) return UIApplication.ActiveUIDocument != null;
            var type = assembly.GetType(availabilityClassName, false);
            if (type == null || !typeof(IExternalCommandAvailability).IsAssignableFrom(type)) return false;
            var check = (IExternalCommandAvailability)Activator.CreateInstance(type);
            var categories = new CategorySet();
            var uidoc = UIApplication.ActiveUIDocument;
            if (uidoc != null)
                foreach (var id in uidoc.Selection.GetElementIds())
                {
                    var c = uidoc.Document.GetElement(id)?.Category;
                    if (c != null) categories.Insert(c);
                }
            return check.IsCommandAvailable(UIApplication, categories);
        }

        /// <summary>
        /// The availability class of a command class: that of the ribbon button naming the class, else that of its
        /// manifest entry; false when neither names the class (the add-in's buttons name theirs by hidden strings).
        /// </summary>
        private bool TryGetAvailability(string className, out string availabilityClassName)
        {
            var button = UIState.Of(Application).Tabs.Values.SelectMany(panels => panels).SelectMany(panel => panel.Items)
                .SelectMany(item => item is PulldownButton pulldown ? pulldown.Items.Cast<RibbonItem>() : new[] { item })
                .OfType<PushButton>().FirstOrDefault(b => b.ClassName == className);
            if (button != null)
            {
                availabilityClassName = button.AvailabilityClassName;
                return true;
            }
            return ExternalCommands.TryGetValue(className, out availabilityClassName);
        }

        /// <summary>
        /// Runs an external command class by name, as a button press does: a button whose availability class answers
        /// false is greyed and can't be pressed (Cancelled, NotAvailable); else the command gets the UI application,
        /// a message it may fill and the elements it may mark; an exception it lets through fails the command.
        /// </summary>
        public Result RunCommand(Assembly assembly, string className, out string message)
        {
            message = string.Empty;
            var type = assembly.GetType(className, false);
            if (type == null || !typeof(IExternalCommand).IsAssignableFrom(type))
            {
                message = "No external command class of that name: " + className;
                return Result.Failed;
            }
            if (TryGetAvailability(className, out var availability) && !IsAvailable(assembly, availability))
            {
                message = NotAvailable;
                return Result.Cancelled;
            }
            var command = (IExternalCommand)Activator.CreateInstance(type);
            var data = new ExternalCommandData(UIApplication);
            var elements = new ElementSet();
            // The user at the host answers each WinForms dialog the command shows with its default (Enter).
            System.Windows.Forms.Application.Idle += AnswerDialogs;
            try
            {
                var r = command.Execute(data, ref message, elements);
                if (r == Result.Failed && !string.IsNullOrEmpty(message)) RecordDialog("Error: " + message);
                return r;
            }
            catch (Autodesk.Revit.Exceptions.OperationCanceledException)
            {
                return Result.Cancelled;
            }
            catch (Exception ex)
            {
                message = ex.Message;
                RecordDialog("Error: " + ex.GetType().Name + ": " + ex.Message);
                return Result.Failed;
            }
            finally
            {
                System.Windows.Forms.Application.Idle -= AnswerDialogs;
            }
        }

        private static void AnswerDialogs(object sender, EventArgs e)
        {
            foreach (var form in System.Windows.Forms.Application.OpenForms.Cast<System.Windows.Forms.Form>().Where(f => f.Modal).ToList())
                if (form.AcceptButton != null) form.AcceptButton.PerformClick();
                else form.DialogResult = System.Windows.Forms.DialogResult.OK;
        }

        /// <summary>The host goes idle: pending external events run, then Idling is raised.</summary>
        public void Idle()
        {
            foreach (var e in ExternalEvent_Pending()) e.Run(UIApplication);
            UIState.Of(Application).Idling?.Invoke(UIApplication, new IdlingEventArgs());
        }

        private static List<ExternalEvent> ExternalEvent_Pending() => UIState.AllEvents.Where(e => e.Pending && !e.Disposed).ToList();


        /// <summary>How many handlers an application or UI event has (DocumentOpened, Idling, ViewActivated...).</summary>
        public int HandlerCount(string eventName)
        {
            var ui = UIState.Of(Application);
            Delegate d;
            switch (eventName)
            {
                case "Idling": d = ui.Idling; break;
                case "ViewActivated": d = ui.ViewActivated; break;
                case "ViewActivating": d = ui.ViewActivating; break;
                case "DialogBoxShowing": d = ui.DialogBoxShowing; break;
                default: d = Application.Handlers(eventName); break;
            }
            return d?.GetInvocationList().Length ?? 0;
        }

        /// <summary>The host shows a dialog box: handlers of DialogBoxShowing may answer it.</summary>
        public int ShowDialogBox(string dialogId)
        {
            var e = new DialogBoxShowingEventArgs(dialogId);
            UIState.Of(Application).DialogBoxShowing?.Invoke(UIApplication, e);
            return e.Result;
        }

        /// <summary>The host shows a dialog box, then goes idle; the user answers the dialogs the add-in shows
        /// meanwhile with their defaults (Enter).</summary>
        public int ShowDialogBoxThenIdle(string dialogId)
        {
            System.Windows.Forms.Application.Idle += AnswerDialogs;
            try
            {
                int result = ShowDialogBox(dialogId);
                Idle();
                return result;
            }
            finally
            {
                System.Windows.Forms.Application.Idle -= AnswerDialogs;
            }
        }


        public IList<RibbonPanel> Panels(string tabName)
            => UIState.Of(Application).Tabs.TryGetValue(tabName, out var p) ? p.ToList() : new List<RibbonPanel>();

        public IList<string> Tabs => UIState.Of(Application).Tabs.Keys.ToList();
    }
}
