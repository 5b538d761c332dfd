// Stands in for the CAD host's add-in API: the UI side (add-in interfaces, UI application and document, external events, dockable panes, dialogs, selection).
using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows;
using Autodesk.Revit.DB;
using Autodesk.Revit.UI.Events;

namespace Autodesk.Revit.UI
{
    public enum Result { Failed = -1, Succeeded = 0, Cancelled = 1 }

    public interface IExternalApplication
    {
        Result OnStartup(UIControlledApplication application);
        Result OnShutdown(UIControlledApplication application);
    }

    public interface IExternalCommand
    {
        Result Execute(ExternalCommandData commandData, ref string message, ElementSet elements);
    }

    public interface IExternalCommandAvailability
    {
        bool IsCommandAvailable(UIApplication applicationData, CategorySet selectedCategories);
    }

    public interface IExternalEventHandler
    {
        void Execute(UIApplication app);
        string GetName();
    }

    public enum ExternalEventRequest { Accepted = 0, Pending = 1, Denied = -1 }

    /// <summary>An event an add-in raises from outside the API context; the host runs its handler when it is next idle.</summary>
    public class ExternalEvent : IDisposable
    {
        private readonly IExternalEventHandler _handler;
        internal bool Pending;
        internal bool Disposed;
        private ExternalEvent(IExternalEventHandler handler) { _handler = handler; }

        public static ExternalEvent Create(IExternalEventHandler handler)
        {
            var e = new ExternalEvent(handler ?? throw new Autodesk.Revit.Exceptions.ArgumentNullException(nameof(handler)));
            UIState.AllEvents.Add(e);
            return e;
        }


        public ExternalEventRequest Raise()
        {
            if (Disposed) return ExternalEventRequest.Denied;
            if (Pending) return ExternalEventRequest.Pending;
            Pending = true;
            return ExternalEventRequest.Accepted;
        }

        internal void Run(UIApplication app)
        {
            Pending = false;
            _handler.Execute(app);
        }

        public void Dispose() { Disposed = true; UIState.AllEvents.Remove(this); }
    }

    /// <summary>What the host keeps for its UI: ribbon, dockable panes, active document, UI events (one per application).</summary>
    internal class UIState
    {
        internal static readonly List<ExternalEvent> AllEvents = new List<ExternalEvent>();

        internal readonly Dictionary<string, List<RibbonPanel>> Tabs = new Dictionary<string, List<RibbonPanel>>();
        internal readonly Dictionary<Guid, DockablePane> Panes = new Dictionary<Guid, DockablePane>();
        internal UIDocument ActiveUIDocument;
        internal AddInId ActiveAddInId;
        internal EventHandler<IdlingEventArgs> Idling;
        internal EventHandler<ViewActivatedEventArgs> ViewActivated;
        internal EventHandler<ViewActivatingEventArgs> ViewActivating;
        internal EventHandler<DialogBoxShowingEventArgs> DialogBoxShowing;

        internal static UIState Of(Autodesk.Revit.ApplicationServices.Application app) => app.UI ?? (app.UI = new UIState());

        internal RibbonPanel CreatePanel(string tabName, string panelName)
        {
            if (!Tabs.TryGetValue(tabName, out var panels))
                throw new Autodesk.Revit.Exceptions.ArgumentException("The ribbon tab does not exist: " + tabName);
            if (panels.Any(p => p.Name == panelName))
                throw new Autodesk.Revit.Exceptions.ArgumentException("A panel of that name already exists on the tab: " + panelName);
            var panel = new RibbonPanel(panelName, tabName);
            panels.Add(panel);
            Autodesk.Windows.ComponentManager.Ribbon.FindTab(tabName)?.Panels.Add(panel.Win);
            return panel;
        }

        internal void CreateTab(string tabName)
        {
            if (string.IsNullOrEmpty(tabName)) throw new Autodesk.Revit.Exceptions.ArgumentException("The tab name is empty.");
            if (Tabs.ContainsKey(tabName)) throw new Autodesk.Revit.Exceptions.ArgumentException("A tab of that name already exists: " + tabName);
            if (Tabs.Count >= 20) throw new Autodesk.Revit.Exceptions.InvalidOperationException("No more custom tabs can be created.");
            Tabs[tabName] = new List<RibbonPanel>();
            Autodesk.Windows.ComponentManager.Ribbon.Tabs.Add(new Autodesk.Windows.RibbonTab { Id = tabName, Title = tabName });
        }

        internal void RegisterPane(DockablePaneId id, string title, IDockablePaneProvider provider)
        {
            if (Panes.ContainsKey(id.Guid)) throw new Autodesk.Revit.Exceptions.ArgumentException("A dockable pane with this id is already registered.");
            var data = new DockablePaneProviderData();
            provider.SetupDockablePane(data);
            Panes[id.Guid] = new DockablePane(id, title, data);
        }
    }

    public class UIControlledApplication
    {
        internal readonly Autodesk.Revit.ApplicationServices.Application App;
        internal UIState State => UIState.Of(App);

        internal UIControlledApplication(Autodesk.Revit.ApplicationServices.Application app) { App = app; ControlledApplication = new Autodesk.Revit.ApplicationServices.ControlledApplication(app); }

        public Autodesk.Revit.ApplicationServices.ControlledApplication ControlledApplication { get; }
        public AddInId ActiveAddInId => State.ActiveAddInId;

        public void CreateRibbonTab(string tabName) => State.CreateTab(tabName);
        public RibbonPanel CreateRibbonPanel(string tabName, string panelName) => State.CreatePanel(tabName, panelName);

        public void RegisterDockablePane(DockablePaneId id, string title, IDockablePaneProvider provider) => State.RegisterPane(id, title, provider);

        public event EventHandler<IdlingEventArgs> Idling { add => State.Idling += value; remove => State.Idling -= value; }
        public event EventHandler<ViewActivatedEventArgs> ViewActivated { add => State.ViewActivated += value; remove => State.ViewActivated -= value; }
        public event EventHandler<ViewActivatingEventArgs> ViewActivating { add => State.ViewActivating += value; remove => State.ViewActivating -= value; }
        public event EventHandler<DialogBoxShowingEventArgs> DialogBoxShowing { add => State.DialogBoxShowing += value; remove => State.DialogBoxShowing -= value; }
    }

    public class UIApplication : IDisposable
    {
        internal UIState State => UIState.Of(Application);

        public UIApplication(Autodesk.Revit.ApplicationServices.Application revitApp) { Application = revitApp ?? throw new Autodesk.Revit.Exceptions.ArgumentNullException(nameof(revitApp)); }

        public Autodesk.Revit.ApplicationServices.Application Application { get; }
        public UIDocument ActiveUIDocument => State.ActiveUIDocument != null && State.ActiveUIDocument.Document.IsValidObject ? State.ActiveUIDocument : null;

        public List<RibbonPanel> GetRibbonPanels(string tabName)
            => State.Tabs.TryGetValue(tabName, out var p) ? p.ToList() : throw new Autodesk.Revit.Exceptions.ArgumentException("The ribbon tab does not exist: " + tabName);

        public DockablePane GetDockablePane(DockablePaneId id) => State.Panes.TryGetValue(id.Guid, out var p) ? p : throw new Autodesk.Revit.Exceptions.InvalidOperationException("The dockable pane has not been registered.");

        /// <summary>Opens a model file and makes it the active document (its 3D view, else its first view, becomes active).</summary>
        public UIDocument OpenAndActivateDocument(string fileName)
        {
            var doc = Application.OpenDocumentFile(fileName);
            if (doc == null) return null;
            var uidoc = new UIDocument(doc);
            Activate(uidoc);
            return uidoc;
        }

        internal void Activate(UIDocument uidoc)
        {
            State.ActiveUIDocument = uidoc;
            var view = uidoc.Document.ActiveView
                       ?? new FilteredElementCollector(uidoc.Document).OfClass(typeof(View3D)).Cast<View>().FirstOrDefault(v => !v.IsTemplate)
                       ?? new FilteredElementCollector(uidoc.Document).OfClass(typeof(View)).Cast<View>().FirstOrDefault(v => !v.IsTemplate);
            if (view != null) uidoc.ActiveView = view;
        }

        public void Dispose() { }
    }

    public class UIDocument : IDisposable
    {
        public UIDocument(Document document) { Document = document ?? throw new Autodesk.Revit.Exceptions.ArgumentNullException(nameof(document)); Selection = new Autodesk.Revit.UI.Selection.Selection(this); }

        public Document Document { get; }
        public UIApplication Application => new UIApplication(Document.Application);
        public Autodesk.Revit.UI.Selection.Selection Selection { get; }

        /// <summary>Setting it raises ViewActivating then ViewActivated, as a user switching views would.</summary>
        public View ActiveView
        {
            get => Document.ActiveView;
            set
            {
                if (value == null) throw new Autodesk.Revit.Exceptions.ArgumentNullException("value");
                if (value.Document != Document || value.IsTemplate) throw new Autodesk.Revit.Exceptions.ArgumentException("The view cannot be activated.");
                var previous = Document.ActiveView;
                if (previous == value) return;
                var state = UIState.Of(Document.Application);
                state.ViewActivating?.Invoke(Application, new ViewActivatingEventArgs(Document, previous, value));
                Document.ActiveView = value;
                state.ViewActivated?.Invoke(Application, new ViewActivatedEventArgs(Document, previous, value));
            }
        }

        public void Dispose() { }
    }

    public class ExternalCommandData
    {
        internal ExternalCommandData(UIApplication application) { Application = application; }
        public UIApplication Application { get; }
    }

    // ---- dockable panes ----

    public class DockablePaneId
    {
        public DockablePaneId(Guid value) { Guid = value; }
        public Guid Guid { get; }
        public override bool Equals(object obj) => obj is DockablePaneId o && o.Guid == Guid;
        public override int GetHashCode() => Guid.GetHashCode();
    }

    public enum DockPosition { Bottom = 57, Tabbed = 58, Floating = 61 }

    public class DockablePaneState
    {
        public DockablePaneState() { }
        public DockPosition DockPosition { get; set; } = DockPosition.Tabbed;
    }

    public class DockablePaneProviderData
    {
        private object _frameworkElement;
        public DockablePaneProviderData() { }
        public FrameworkElement FrameworkElement { get => (FrameworkElement)_frameworkElement; set => _frameworkElement = value; }
        public DockablePaneState InitialState { get; set; } = new DockablePaneState();
        public bool VisibleByDefault { get; set; } = true;
    }

    public interface IDockablePaneProvider
    {
        void SetupDockablePane(DockablePaneProviderData data);
    }

    public class DockablePane
    {
        private bool _shown;
        /// <summary>
        /// The id and title are dropped, and only VisibleByDefault sets the starting state; Show
        /// and Hide just flip a flag, whereas Revit's pane keeps its id.
        /// </summary>
        internal DockablePane(DockablePaneId id, string title, DockablePaneProviderData data) { _shown = data.VisibleByDefault; }
        public bool IsShown() => _shown;
        public void Show() => _shown = true;
        public void Hide() => _shown = false;
    }

    // ---- dialogs ----

    [Flags]
    public enum TaskDialogCommonButtons { Ok = 1, Yes = 2, No = 4, Cancel = 8, Close = 32 }

    public enum TaskDialogResult { Ok = 1, Cancel = 2, Yes = 6, No = 7, Close = 8 }

    /// <summary>No window here: the host writes the dialog to its console, keeps it, and answers as a user who closes it would.</summary>
    public class TaskDialog
    {
        public TaskDialog(string title) { Title = title; }
        public string Title { get; set; }
        public string MainInstruction { get; set; }
        /// <summary>
        /// MainContent has no setter here, so it stays null and Show never adds it to the text,
        /// whereas Revit's TaskDialog lets it be set and shows it.
        /// </summary>
        public string MainContent { get; }
        public TaskDialogCommonButtons CommonButtons { get; set; } = TaskDialogCommonButtons.Close;

        public TaskDialogResult Show()
        {
            var text = Title + ": " + MainInstruction + (string.IsNullOrEmpty(MainContent) ? string.Empty : " " + MainContent);
            Console.WriteLine("[dialog] " + text);
            CadHost.HostSession.Current?.RecordDialog(text);
            // Revit returns the button the user presses; this instead picks by a fixed order of
            // Cancel, No, Close, Ok. So Yes | No gives No, Ok | Cancel gives Cancel, Ok alone
            // gives Ok, and Yes alone, which matches none of them, gives Close.
            if ((CommonButtons & TaskDialogCommonButtons.Cancel) != 0) return TaskDialogResult.Cancel;
            if ((CommonButtons & TaskDialogCommonButtons.No) != 0) return TaskDialogResult.No;
            if ((CommonButtons & TaskDialogCommonButtons.Close) != 0) return TaskDialogResult.Close;
            if ((CommonButtons & TaskDialogCommonButtons.Ok) != 0) return TaskDialogResult.Ok;
            return TaskDialogResult.Close;
        }

        public static TaskDialogResult Show(string title, string mainInstruction)
            => new TaskDialog(title) { MainInstruction = mainInstruction }.Show();

        public static TaskDialogResult Show(string title, string mainInstruction, TaskDialogCommonButtons buttons)
            => new TaskDialog(title) { MainInstruction = mainInstruction, CommonButtons = buttons }.Show();
    }
}

namespace Autodesk.Revit.UI.Events
{
    using Autodesk.Revit.DB.Events;

    public class IdlingEventArgs : RevitAPIEventArgs
    {
        internal IdlingEventArgs() { }
    }

    public class ViewActivatedEventArgs : RevitAPIPostEventArgs
    {
        /// <summary>
        /// The previous view is dropped, so these arguments have no PreviousActiveView, which
        /// Revit's ViewActivatedEventArgs provide.
        /// </summary>
        internal ViewActivatedEventArgs(Document document, View previous, View current) { Document = document; CurrentActiveView = current; }
        public Document Document { get; }
        public View CurrentActiveView { get; }
    }

    public class ViewActivatingEventArgs : RevitAPIPreEventArgs
    {
        /// <summary>
        /// The document is dropped here, unlike Revit's ViewActivatingEventArgs, which also give
        /// the document.
        /// </summary>
        internal ViewActivatingEventArgs(Document document, View current, View next) { CurrentActiveView = current; NewActiveView = next; }
        public View CurrentActiveView { get; }
        public View NewActiveView { get; }
    }

    public class DialogBoxShowingEventArgs : RevitAPIPreEventArgs
    {
        /// <summary>
        /// The dialog id is dropped, and there is no DialogId or OverrideResult, which Revit's
        /// arguments offer for reading the id and answering the dialog; here an answer can only go
        /// through the internal Result field.
        /// </summary>
        internal DialogBoxShowingEventArgs(string dialogId) { }
        internal int Result;
    }

    public class TextBoxEnterPressedEventArgs : RevitAPIEventArgs
    {
    }
}

namespace Autodesk.Revit.UI.Selection
{
    public enum ObjectType { Element = 1 }

    public interface ISelectionFilter
    {
        bool AllowElement(Element elem);
        bool AllowReference(Reference reference, XYZ position);
    }

    /// <summary>
    /// The current selection. No one picks on screen here: picking takes the elements already selected
    /// (that the filter allows); with none, the pick is cancelled as when a user presses Escape.
    /// </summary>
    public class Selection
    {
        private readonly UIDocument _owner;
        private List<ElementId> _ids => _owner.Document.SelectedIds;
        internal Selection(UIDocument owner) { _owner = owner; }

        public ICollection<ElementId> GetElementIds() => _ids.Where(i => _owner.Document.GetElement(i) != null).ToList();
        public void SetElementIds(ICollection<ElementId> elementIds) { _ids.Clear(); _ids.AddRange(elementIds); }

        public IList<Reference> PickObjects(ObjectType objectType) => PickObjects(objectType, null);

        /// <summary>
        /// objectType is ignored: each allowed element of the current selection becomes a
        /// whole-element Reference, and AllowReference is never called, whereas Revit lets the user
        /// pick faces, edges or points for other object types.
        /// </summary>
        public IList<Reference> PickObjects(ObjectType objectType, ISelectionFilter selectionFilter)
        {
            var picked = GetElementIds().Select(_owner.Document.GetElement)
                .Where(e => selectionFilter == null || selectionFilter.AllowElement(e))
                .Select(e => new Reference(e)).ToList();
            if (picked.Count == 0) throw new Autodesk.Revit.Exceptions.OperationCanceledException("The user cancelled the pick.");
            return picked;
        }

    }
}
