// Stands in for the CAD host's add-in API: failure definitions and handling, dynamic model updaters.
using System;
using System.Collections.Generic;
using System.Linq;

namespace Autodesk.Revit.DB
{
    public enum FailureSeverity { Warning = 1 }

    public enum FailureProcessingResult { Continue = 0, ProceedWithRollBack = 1 }

    public class FailureDefinitionId
    {
        public FailureDefinitionId(Guid guid) { Guid = guid; }
        public Guid Guid { get; }
        public override bool Equals(object obj) => obj is FailureDefinitionId o && o.Guid == Guid;
        public override int GetHashCode() => Guid.GetHashCode();
    }

    public class FailureDefinition
    {
        internal static readonly Dictionary<Guid, FailureDefinition> Registry = new Dictionary<Guid, FailureDefinition>();
        /// <summary>
        /// The id and the message text are not kept in this stub; only the severity is.
        /// </summary>
        private FailureDefinition(FailureDefinitionId id, FailureSeverity severity, string messageString) { Severity = severity; }
        public FailureSeverity Severity { get; }

        public static FailureDefinition CreateFailureDefinition(FailureDefinitionId id, FailureSeverity severity, string messageString)
        {
            if (Registry.ContainsKey(id.Guid))
                throw new Autodesk.Revit.Exceptions.ArgumentException("A failure definition with this id is already registered.");
            var d = new FailureDefinition(id, severity, messageString);
            Registry[id.Guid] = d;
            return d;
        }
    }

    public class FailureMessage
    {
        public FailureMessage(FailureDefinitionId id) { FailureDefinitionId = id; }
        public FailureDefinitionId FailureDefinitionId { get; }
        /// <summary>
        /// This ignores the id and returns the message unchanged, whereas the host records the
        /// failing element on the message.
        /// </summary>
        public FailureMessage SetFailingElement(ElementId id) => this;
        public FailureSeverity GetSeverity()
            => FailureDefinition.Registry.TryGetValue(FailureDefinitionId.Guid, out var d) ? d.Severity : FailureSeverity.Warning;
    }

    public class FailureMessageKey
    {
        internal FailureMessageKey(int value) { }
    }

    public class FailureMessageAccessor
    {
        private readonly FailureMessage _message;
        internal FailureMessageAccessor(FailureMessage message) { _message = message; }
        public FailureSeverity GetSeverity() => _message.GetSeverity();
        internal FailureMessage Message => _message;
    }

    public class FailuresAccessor
    {
        private readonly Document _document;
        internal FailuresAccessor(Document document) { _document = document; }
        public IList<FailureMessageAccessor> GetFailureMessages() => _document.PostedFailures.Select(m => new FailureMessageAccessor(m)).ToList();
        public void DeleteWarning(FailureMessageAccessor failure) => _document.PostedFailures.Remove(failure.Message);
    }

    public interface IFailuresPreprocessor
    {
        FailureProcessingResult PreprocessFailures(FailuresAccessor failuresAccessor);
    }

    public class FailureHandlingOptions
    {
        internal IFailuresPreprocessor Preprocessor;
        internal FailureHandlingOptions() { }
        public FailureHandlingOptions SetFailuresPreprocessor(IFailuresPreprocessor preprocessor) { Preprocessor = preprocessor; return this; }
    }

    // ---- updaters ----

    public enum ChangePriority
    {
        Annotations = 0, Views, GridsLevelsReferencePlanes, FloorsRoofsStructuralWalls, Structure, InteriorWalls, FreeStandingComponents
    }

    public class UpdaterId
    {
        /// <summary>
        /// The add-in id is dropped, so equality rests on the updater GUID alone, and there is no
        /// GetAddInId as in the host.
        /// </summary>
        public UpdaterId(AddInId addInId, Guid updaterGuid) { Guid = updaterGuid; }
        public Guid Guid { get; }
        public override bool Equals(object obj) => obj is UpdaterId o && o.Guid == Guid;
        public override int GetHashCode() => Guid.GetHashCode();
    }

    public interface IUpdater
    {
        void Execute(UpdaterData data);
        string GetAdditionalInformation();
        ChangePriority GetChangePriority();
        UpdaterId GetUpdaterId();
        string GetUpdaterName();
    }

    public class UpdaterData
    {
        private readonly Document _document;
        private readonly List<ElementId> _modified;
        /// <summary>
        /// Added ids are dropped here, so there is no GetAddedElementIds as in the host.
        /// </summary>
        internal UpdaterData(Document document, List<ElementId> added, List<ElementId> modified)
        {
            _document = document; _modified = modified;
        }
        public Document GetDocument() => _document;
        public ICollection<ElementId> GetModifiedElementIds() => _modified.ToList();
    }

    /// <summary>Keeps the registered updaters and their triggers; runs them when a transaction commits.</summary>
    public class UpdaterRegistry
    {
        private class Entry
        {
            public IUpdater Updater;
            public bool Enabled = true;
            public readonly List<(ElementFilter filter, ChangeType change)> Triggers = new List<(ElementFilter, ChangeType)>();
        }

        private static readonly Dictionary<Guid, Entry> Entries = new Dictionary<Guid, Entry>();

        private static Entry Get(UpdaterId id)
            => Entries.TryGetValue(id.Guid, out var e) ? e : throw new Autodesk.Revit.Exceptions.ArgumentException("The updater is not registered.");

        public static void RegisterUpdater(IUpdater updater) => RegisterUpdater(updater, false);

        /// <summary>
        /// isOptional has no effect in this stub.
        /// </summary>
        public static void RegisterUpdater(IUpdater updater, bool isOptional)
        {
            var id = updater.GetUpdaterId();
            if (Entries.ContainsKey(id.Guid)) throw new Autodesk.Revit.Exceptions.ArgumentException("An updater with this id is already registered.");
            Entries[id.Guid] = new Entry { Updater = updater };
        }

        public static void AddTrigger(UpdaterId id, ElementFilter filter, ChangeType change) => Get(id).Triggers.Add((filter, change));
        public static void EnableUpdater(UpdaterId id) => Get(id).Enabled = true;
        public static void DisableUpdater(UpdaterId id) => Get(id).Enabled = false;

        internal static void Clear() => Entries.Clear();

        /// <summary>The updaters registered so far (for the stand-in's own inspection).</summary>
        internal static IList<IUpdater> Registered => Entries.Values.Select(e => e.Updater).ToList();

        internal static void RunUpdaters(Document doc)
        {
            foreach (var entry in Entries.Values.OrderBy(e => e.Updater.GetChangePriority()).ToList())
            {
                if (!entry.Enabled) continue;
                var added = new List<ElementId>(); var modified = new List<ElementId>(); var deleted = new List<ElementId>();
                foreach (var (filter, change) in entry.Triggers)
                {
                    if (change.Kind == 0 || change.Kind == 1)
                        foreach (var v in doc.Added)
                        {
                            var e = doc.GetElement(new ElementId(v));
                            if (e != null && filter.PassesFilter(e) && !added.Any(a => a.Value == v)) added.Add(e.Id);
                        }
                    if (change.Kind == 0 || change.Kind == 2)
                        foreach (var v in doc.DeletedIds) if (!deleted.Any(a => a.Value == v)) deleted.Add(new ElementId(v));
                    if (change.Kind == 0 || change.Kind == 3 || change.Kind == 4)
                        foreach (var kv in doc.Modified)
                        {
                            if (doc.Added.Contains(kv.Key)) continue;
                            var e = doc.GetElement(new ElementId(kv.Key));
                            if (e == null || !filter.PassesFilter(e)) continue;
                            if (change.Kind == 3 && !kv.Value.Contains(change.ParameterId.Value)) continue;
                            if (!modified.Any(a => a.Value == kv.Key)) modified.Add(e.Id);
                        }
                }
                // Deleted ids only decide whether Execute runs; UpdaterData gives no way to read
                // them, unlike the host's GetDeletedElementIds.
                if (added.Count + modified.Count + deleted.Count > 0)
                    entry.Updater.Execute(new UpdaterData(doc, added, modified));
            }
        }
    }
}
