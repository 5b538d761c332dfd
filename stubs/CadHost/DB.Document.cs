// Stands in for the CAD host's add-in API: the document (an in-memory model) and its transactions.
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using Autodesk.Revit.DB.Analysis;
using Autodesk.Revit.DB.Events;

namespace Autodesk.Revit.DB
{
    public class Document : IDisposable
    {
        private readonly Dictionary<long, Element> _elements = new Dictionary<long, Element>();
        private long _nextId = 100000;
        internal Transaction OpenTransaction;
        internal readonly List<Action> UndoLog = new List<Action>();
        internal readonly HashSet<long> Added = new HashSet<long>();
        internal readonly Dictionary<long, HashSet<long>> Modified = new Dictionary<long, HashSet<long>>();
        internal readonly HashSet<long> DeletedIds = new HashSet<long>();
        internal readonly List<ElementId> SelectedIds = new List<ElementId>();
        internal readonly List<FailureMessage> PostedFailures = new List<FailureMessage>();
        internal readonly Dictionary<long, SpatialFieldManager> FieldManagers = new Dictionary<long, SpatialFieldManager>();
        private bool _closed;

        /// <summary>A new empty project document of the host (categories, default view types, project information, location).</summary>
        internal Document(Autodesk.Revit.ApplicationServices.Application application, string pathName, string title)
        {
            Application = application;
            PathName = pathName ?? string.Empty;
            Title = title ?? (string.IsNullOrEmpty(pathName) ? "Project1" : Path.GetFileNameWithoutExtension(pathName));
            Settings = new Settings(this);
            ParameterBindings = new BindingMap(this);
            Create = new Autodesk.Revit.Creation.Document(this);
            FamilyCreate = new Autodesk.Revit.Creation.FamilyItemFactory(this);
            Phases = new PhaseArray();

            var phase = AddElement(new Phase { Name = "New Construction" });
            Phases.Items.Add(phase);
            ProjectInformation = AddElement(new ProjectInfo { Name = "Project Information", Category = Settings.Categories.get_Item(BuiltInCategory.OST_ProjectInformation) });
            var site = AddElement(new SiteLocation { Name = "Internal" });
            ActiveProjectLocation = AddElement(new ProjectLocation { Name = "Internal", Site = site });
            AddElement(new EnergyDataSettings { Name = "Energy Settings" });
            AddElement(new AreaVolumeSettings { Name = "Area and Volume Computations" });
            AddElement(new ViewFamilyType { Name = "3D View", ViewFamily = ViewFamily.ThreeDimensional });
            AddElement(new ViewFamilyType { Name = "Schedule", ViewFamily = ViewFamily.Schedule });
            AddElement(new ViewFamilyType { Name = "Floor Plan", ViewFamily = ViewFamily.FloorPlan });
            AddElement(new TextNoteType { Name = "Text" });
            ProjectInformation.BuiltIn(BuiltInParameter.PROJECT_NUMBER, StorageType.String);
            ProjectInformation.BuiltIn(BuiltInParameter.PROJECT_ADDRESS, StorageType.String);
            ProjectInformation.BuiltIn(BuiltInParameter.PROJECT_BUILDING_NAME, StorageType.String);
            Ready = true;
        }

        /// <summary>Set once the new document is laid out; from then on changes need an open transaction.</summary>
        internal bool Ready;
        /// <summary>Set while the host reads a model file into the document.</summary>
        internal bool Loading;

        internal void CheckModifiable()
        {
            if (Ready && !Loading && OpenTransaction == null)
                throw new Autodesk.Revit.Exceptions.ModificationOutsideTransactionException("Attempt to modify the model outside of a transaction.");
        }

        public Autodesk.Revit.ApplicationServices.Application Application { get; }
        public Autodesk.Revit.Creation.Document Create { get; }
        public Autodesk.Revit.Creation.FamilyItemFactory FamilyCreate { get; }
        public BindingMap ParameterBindings { get; }
        public Settings Settings { get; }
        public PhaseArray Phases { get; }
        public ProjectInfo ProjectInformation { get; }
        public ProjectLocation ActiveProjectLocation { get; internal set; }
        public string PathName { get; internal set; }
        public string Title { get; internal set; }
        public string DisplayName => Title;
        /// <summary>
        /// Both flags are always false in this stub, so every document acts as a writable project;
        /// Revit sets IsFamilyDocument for family documents and IsReadOnly for documents opened
        /// read-only.
        /// </summary>
        public bool IsFamilyDocument { get; }
        public bool IsReadOnly { get; }
        public bool IsValidObject => !_closed;
        public View ActiveView { get; internal set; }

        internal IEnumerable<Element> AllElements => _elements.Values.Where(e => !e.Deleted).ToList();

        public Element GetElement(ElementId id)
        {
            if (id == null || !_elements.TryGetValue(id.Value, out var e) || e.Deleted) return null;
            return e;
        }

        public Element GetElement(string uniqueId) => AllElements.FirstOrDefault(e => e.UniqueId == uniqueId);

        public Element GetElement(Reference reference) => reference == null ? null : GetElement(reference.ElementId);

        public ICollection<ElementId> Delete(ElementId elementId)
        {
            var e = GetElement(elementId);
            if (e == null) throw new Autodesk.Revit.Exceptions.ArgumentException("The element does not exist in the document.");
            var gone = new List<ElementId>();
            DeleteOne(e, gone);
            return gone;
        }

        public ICollection<ElementId> Delete(ICollection<ElementId> elementIds)
        {
            var gone = new List<ElementId>();
            foreach (var id in elementIds.ToList())
            {
                var e = GetElement(id);
                if (e != null) DeleteOne(e, gone);
            }
            return gone;
        }

        private void DeleteOne(Element e, List<ElementId> gone)
        {
            CheckModifiable();
            if (e.Deleted) return;
            e.Deleted = true;
            gone.Add(e.Id);
            DeletedIds.Add(e.Id.Value);
            UndoLog.Add(() => { e.Deleted = false; DeletedIds.Remove(e.Id.Value); });
            // Dependants go with their host: instances of a deleted type, sub-components of a deleted instance.
            foreach (var d in AllElements.Where(x => x.TypeId == e.Id || (x is FamilyInstance fi && fi.SuperComponentId == e.Id)).ToList())
                DeleteOne(d, gone);
            if (e is Family fam)
                foreach (var s in fam.SymbolIds.Select(GetElement).Where(s => s != null).ToList()) DeleteOne(s, gone);
        }

        /// <summary>
        /// Does nothing in this stub; Revit regenerates the model here so that geometry and
        /// dependent values reflect the changes made so far in the transaction.
        /// </summary>
        public void Regenerate() { }

        public FailureMessageKey PostFailure(FailureMessage failure)
        {
            PostedFailures.Add(failure);
            return new FailureMessageKey(PostedFailures.Count);
        }

        /// <summary>
        /// Loads one type of a family file: the family is named after the file, the type is created when the file exists.
        /// A type already loaded is not loaded again (false, no symbol), as the host does.
        /// </summary>
        public bool LoadFamilySymbol(string filename, string name, out FamilySymbol symbol)
        {
            symbol = null;
            if (string.IsNullOrEmpty(filename) || string.IsNullOrEmpty(name))
                throw new Autodesk.Revit.Exceptions.ArgumentException("Thrown when filename or name is null or empty.");
            CheckModifiable();
            var familyName = Path.GetFileNameWithoutExtension(filename);
            var family = AllElements.OfType<Family>().FirstOrDefault(f => f.Name == familyName);
            if (family != null && family.SymbolIds.Select(GetElement).OfType<FamilySymbol>().Any(s => s.Name == name)) return false;
            // This stub only checks that the file exists and never reads it, so any existing file
            // yields a type with the requested name; Revit loads the type's definition from the
            // family file and returns false when the file has no such type.
            if (!File.Exists(filename)) return false;
            if (family == null)
                family = AddElement(new Family { Name = familyName, Category = Settings.Categories.get_Item(BuiltInCategory.OST_GenericModel) });
            symbol = AddElement(new FamilySymbol { Name = name, Family = family, Category = family.Category });
            family.SymbolIds.Add(symbol.Id);
            return true;
        }

        public void Save() { if (string.IsNullOrEmpty(PathName)) throw new Autodesk.Revit.Exceptions.InvalidOperationException("The document has never been saved."); Application.SaveDocument(this, null); }

        /// <summary>
        /// This stub ignores saveModified and never saves; Revit saves a modified document before
        /// closing it when the argument is true.
        /// </summary>
        public bool Close(bool saveModified)
        {
            if (_closed) return false;
            Application.CloseDocument(this);
            _closed = true;
            return true;
        }

        public void Dispose() { }

        // ---- the host's own bookkeeping ----

        internal T AddElement<T>(T element) where T : Element
        {
            CheckModifiable();
            element.AddBuiltIns(this);
            element.Document = this;
            element.Id = new ElementId(_nextId++);
            if (element.Category == null) element.Category = Settings?.DefaultCategoryFor(element);
            _elements[element.Id.Value] = element;
            if (OpenTransaction != null)
            {
                Added.Add(element.Id.Value);
                UndoLog.Add(() => { element.Deleted = true; Added.Remove(element.Id.Value); });
            }
            return element;
        }

        internal void RecordModified(Element element, ElementId parameterId)
        {
            if (element.Document != this || element.Id == ElementId.InvalidElementId) return;
            if (!Modified.TryGetValue(element.Id.Value, out var set)) Modified[element.Id.Value] = set = new HashSet<long>();
            if (parameterId != null) set.Add(parameterId.Value);
        }

        /// <summary>Gives the element the parameters that the document's bindings attach to its category.</summary>
        internal void MaterializeBoundParameters(Element element)
        {
            if (element.Category == null) return;
            foreach (var entry in ParameterBindings.Entries)
            {
                if (!(entry.Value is ElementBinding binding) || !binding.Categories.Contains(element.Category)) continue;
                bool forTypes = binding is TypeBinding;
                if (forTypes != (element is ElementType)) continue;
                var def = entry.Key;
                if (element.OwnParameters.Any(p => p.Definition == def || (def is ExternalDefinition ed && p.IsShared && p.GUID == ed.GUID))) continue;
                element.AddParameter(def, ParameterBindings.IdOf(def));
            }
        }

        internal void BeginTransaction(Transaction t)
        {
            OpenTransaction = t;
            UndoLog.Clear(); Added.Clear(); Modified.Clear(); DeletedIds.Clear();
        }

        internal void EndTransaction(bool commit)
        {
            var t = OpenTransaction;
            if (!commit)
            {
                for (int i = UndoLog.Count - 1; i >= 0; i--) UndoLog[i]();
                OpenTransaction = null;
                UndoLog.Clear(); Added.Clear(); Modified.Clear(); DeletedIds.Clear();
                return;
            }
            UpdaterRegistry.RunUpdaters(this);
            var added = Added.Select(v => new ElementId(v)).ToList();
            var modified = Modified.Keys.Where(v => !Added.Contains(v) && !DeletedIds.Contains(v)).Select(v => new ElementId(v)).ToList();
            var deleted = DeletedIds.Where(v => !Added.Contains(v)).Select(v => new ElementId(v)).ToList();
            OpenTransaction = null;
            UndoLog.Clear(); Added.Clear(); Modified.Clear(); DeletedIds.Clear();
            Application.RaiseDocumentChanged(new DocumentChangedEventArgs(this, added, modified, UndoOperation.TransactionCommitted));
        }
    }

    public enum TransactionStatus { Uninitialized, Started, RolledBack, Committed, Pending, Error }

    public class Transaction : IDisposable
    {
        private readonly Document _document;
        private string _name;
        private TransactionStatus _status = TransactionStatus.Uninitialized;
        private FailureHandlingOptions _options = new FailureHandlingOptions();

        public Transaction(Document document) : this(document, null) { }
        public Transaction(Document document, string name)
        {
            _document = document ?? throw new Autodesk.Revit.Exceptions.ArgumentNullException(nameof(document));
            if (name != null && name.Length == 0) throw new Autodesk.Revit.Exceptions.ArgumentException("The name argument is an empty string.", nameof(name));
            _name = name;
        }

        public TransactionStatus GetStatus() => _status;
        public bool HasStarted() => _status == TransactionStatus.Started;
        public bool HasEnded() => _status == TransactionStatus.Committed || _status == TransactionStatus.RolledBack;
        public FailureHandlingOptions GetFailureHandlingOptions() => _options;
        public void SetFailureHandlingOptions(FailureHandlingOptions options) => _options = options ?? new FailureHandlingOptions();

        public TransactionStatus Start(string name)
        {
            if (name == null) throw new Autodesk.Revit.Exceptions.ArgumentNullException(nameof(name));
            if (name.Length == 0) throw new Autodesk.Revit.Exceptions.ArgumentException("The name argument is an empty string.", nameof(name));
            _name = name;
            return Start();
        }

        public TransactionStatus Start()
        {
            if (string.IsNullOrEmpty(_name))
                throw new Autodesk.Revit.Exceptions.InvalidOperationException("A transaction needs a name to start.");
            if (_status == TransactionStatus.Started || _document.OpenTransaction != null)
                throw new Autodesk.Revit.Exceptions.InvalidOperationException("A transaction is already open in this document.");
            if (_document.IsReadOnly) return _status = TransactionStatus.Error;
            _document.BeginTransaction(this);
            return _status = TransactionStatus.Started;
        }

        public TransactionStatus Commit()
        {
            if (_status != TransactionStatus.Started)
                throw new Autodesk.Revit.Exceptions.InvalidOperationException("The transaction has not been started.");
            if (_options.Preprocessor != null && _document.PostedFailures.Count > 0)
            {
                var accessor = new FailuresAccessor(_document);
                var r = _options.Preprocessor.PreprocessFailures(accessor);
                if (r == FailureProcessingResult.ProceedWithRollBack)
                {
                    _document.PostedFailures.Clear();
                    _document.EndTransaction(false);
                    return _status = TransactionStatus.RolledBack;
                }
            }
            _document.PostedFailures.Clear();
            _document.EndTransaction(true);
            return _status = TransactionStatus.Committed;
        }

        public TransactionStatus RollBack()
        {
            if (_status != TransactionStatus.Started)
                throw new Autodesk.Revit.Exceptions.InvalidOperationException("The transaction has not been started.");
            _document.EndTransaction(false);
            return _status = TransactionStatus.RolledBack;
        }

        public void Dispose()
        {
            if (_status == TransactionStatus.Started) RollBack();
        }
    }

    public class SubTransaction : IDisposable
    {
        private readonly Document _document;
        private TransactionStatus _status = TransactionStatus.Uninitialized;
        private int _mark;
        public SubTransaction(Document document) { _document = document; }
        public TransactionStatus Start()
        {
            if (_document.OpenTransaction == null)
                throw new Autodesk.Revit.Exceptions.InvalidOperationException("A sub-transaction needs an open transaction.");
            _mark = _document.UndoLog.Count;
            return _status = TransactionStatus.Started;
        }
        public TransactionStatus Commit() => _status = TransactionStatus.Committed;
        public TransactionStatus RollBack()
        {
            for (int i = _document.UndoLog.Count - 1; i >= _mark; i--) { _document.UndoLog[i](); _document.UndoLog.RemoveAt(i); }
            return _status = TransactionStatus.RolledBack;
        }
        public void Dispose() { if (_status == TransactionStatus.Started) RollBack(); }
    }

    public class Settings : APIObject
    {
        internal Settings(Document document) { Categories = new Categories(document); }
        public Categories Categories { get; }

        internal Category DefaultCategoryFor(Element e)
        {
            BuiltInCategory c;
            switch (e)
            {
                case Autodesk.Revit.DB.Architecture.Room _: c = BuiltInCategory.OST_Rooms; break;
                case Autodesk.Revit.DB.Mechanical.Space _: c = BuiltInCategory.OST_MEPSpaces; break;
                case Wall _: c = BuiltInCategory.OST_Walls; break;
                case WallType _: c = BuiltInCategory.OST_Walls; break;
                case Floor _: case FloorType _: c = BuiltInCategory.OST_Floors; break;
                case RoofBase _: case RoofType _: c = BuiltInCategory.OST_Roofs; break;
                case Ceiling _: case CeilingType _: c = BuiltInCategory.OST_Ceilings; break;
                case Material _: c = BuiltInCategory.OST_Materials; break;
                case View _: c = BuiltInCategory.OST_Views; break;
                case EnergyAnalysisSurface _: c = BuiltInCategory.OST_AnalyticSurfaces; break;
                case EnergyAnalysisSpace _: c = BuiltInCategory.OST_AnalyticSpaces; break;
                case EnergyAnalysisOpening _: c = BuiltInCategory.OST_AnalyticSurfaces; break;
                default: return null;
            }
            return Categories.get_Item(c);
        }
    }
}
