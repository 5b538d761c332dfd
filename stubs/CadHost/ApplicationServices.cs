// Stands in for the CAD host's add-in API: the application objects, item creation, attributes and host exceptions.
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using Autodesk.Revit.DB;
using Autodesk.Revit.DB.Events;

namespace Autodesk.Revit.ApplicationServices
{
    public enum LanguageType { English_USA = 0, French = 3 }


    /// <summary>The host application: documents, shared parameter file, events.</summary>
    public class Application : IDisposable
    {
        private readonly List<Document> _documents = new List<Document>();

        internal Autodesk.Revit.UI.UIState UI;

        internal Application() { Create = new Autodesk.Revit.Creation.Application(); }

        public Autodesk.Revit.Creation.Application Create { get; }
        public string SharedParametersFilename { get; set; } = string.Empty;
        public double ShortCurveTolerance => 1.0 / 256.0;
        /// <summary>
        /// Fixed at "2024" in this stub, unlike Revit, which reports the version of the running
        /// host.
        /// </summary>
        public string VersionNumber => "2024";
        public LanguageType Language { get; internal set; } = LanguageType.English_USA;
        public string RecordingJournalFilename { get; } = string.Empty;
        public DocumentSet Documents { get { var s = new DocumentSet(); foreach (var d in _documents) s.Insert(d); return s; } }

        public DefinitionFile OpenSharedParameterFile() => DefinitionFile.Open(SharedParametersFilename);

        public event EventHandler<DocumentChangedEventArgs> DocumentChanged;
        public event EventHandler<DocumentClosingEventArgs> DocumentClosing;
        public event EventHandler<DocumentCreatedEventArgs> DocumentCreated;
        public event EventHandler<DocumentOpenedEventArgs> DocumentOpened;
        public event EventHandler<DocumentOpeningEventArgs> DocumentOpening;
        public event EventHandler<DocumentSavingAsEventArgs> DocumentSavingAs;
        public event EventHandler<DocumentSavingEventArgs> DocumentSaving;
        public event EventHandler<ProgressChangedEventArgs> ProgressChanged;


        /// <summary>Opens a model file through the reader the host session has (see CadHost.HostSession.ModelReader).</summary>
        public Document OpenDocumentFile(string fileName)
        {
            var opening = new DocumentOpeningEventArgs(fileName, DocumentType.Project);
            DocumentOpening?.Invoke(this, opening);
            if (opening.IsCancelled()) return null;
            if (!File.Exists(fileName)) throw new Autodesk.Revit.Exceptions.FileNotFoundException("The model file does not exist: " + fileName);
            var doc = new Document(this, Path.GetFullPath(fileName), null);
            doc.Loading = true; // reading a file is no change of the model: no updaters, no change event
            // The model is read only through CadHost.HostSession.ModelReader; with none set, the
            // document stays empty in this stub, unlike Revit, which loads the file's contents.
            try { CadHost.HostSession.ModelReader?.Invoke(doc, fileName); }
            finally { doc.Loading = false; }
            _documents.Add(doc);
            DocumentOpened?.Invoke(this, new DocumentOpenedEventArgs(doc, RevitAPIEventStatus.Succeeded));
            return doc;
        }

        internal void CloseDocument(Document doc)
        {
            DocumentClosing?.Invoke(this, new DocumentClosingEventArgs(doc));
            _documents.Remove(doc);
        }

        internal bool SaveDocument(Document doc, string pathName)
        {
            if (pathName == null)
            {
                var e = new DocumentSavingEventArgs(doc);
                DocumentSaving?.Invoke(this, e);
                if (e.IsCancelled()) return false;
            }
            else
            {
                var e = new DocumentSavingAsEventArgs(doc, pathName);
                DocumentSavingAs?.Invoke(this, e);
                if (e.IsCancelled()) return false;
                doc.PathName = pathName;
                doc.Title = Path.GetFileNameWithoutExtension(pathName);
            }
            return true;
        }

        internal Delegate Handlers(string eventName)
        {
            switch (eventName)
            {
                case nameof(DocumentChanged): return DocumentChanged;
                case nameof(DocumentClosing): return DocumentClosing;
                case nameof(DocumentCreated): return DocumentCreated;
                case nameof(DocumentOpened): return DocumentOpened;
                case nameof(DocumentOpening): return DocumentOpening;
                case nameof(DocumentSavingAs): return DocumentSavingAs;
                case nameof(DocumentSaving): return DocumentSaving;
                case nameof(ProgressChanged): return ProgressChanged;
            }
            return null;
        }

        internal void RaiseDocumentChanged(DocumentChangedEventArgs e) => DocumentChanged?.Invoke(this, e);

        public void Dispose() { }
    }

    /// <summary>The application as given to an add-in's start-up: its events are the application's.</summary>
    public class ControlledApplication
    {
        internal readonly Application App;
        internal ControlledApplication(Application app) { App = app; }

        public LanguageType Language => App.Language;

        public event EventHandler<DocumentChangedEventArgs> DocumentChanged { add => App.DocumentChanged += value; remove => App.DocumentChanged -= value; }
        public event EventHandler<DocumentClosingEventArgs> DocumentClosing { add => App.DocumentClosing += value; remove => App.DocumentClosing -= value; }
        public event EventHandler<DocumentCreatedEventArgs> DocumentCreated { add => App.DocumentCreated += value; remove => App.DocumentCreated -= value; }
        public event EventHandler<DocumentOpenedEventArgs> DocumentOpened { add => App.DocumentOpened += value; remove => App.DocumentOpened -= value; }
        public event EventHandler<DocumentOpeningEventArgs> DocumentOpening { add => App.DocumentOpening += value; remove => App.DocumentOpening -= value; }
        public event EventHandler<DocumentSavingAsEventArgs> DocumentSavingAs { add => App.DocumentSavingAs += value; remove => App.DocumentSavingAs -= value; }
        public event EventHandler<DocumentSavingEventArgs> DocumentSaving { add => App.DocumentSaving += value; remove => App.DocumentSaving -= value; }
        public event EventHandler<ProgressChangedEventArgs> ProgressChanged { add => App.ProgressChanged += value; remove => App.ProgressChanged -= value; }
    }
}

namespace Autodesk.Revit.DB
{
    public class DocumentSet : APIObject, System.Collections.IEnumerable
    {
        private readonly List<Document> _items = new List<Document>();
        public bool Insert(Document item) { if (_items.Contains(item)) return false; _items.Add(item); return true; }
        public System.Collections.IEnumerator GetEnumerator() => _items.GetEnumerator();
    }

}

namespace Autodesk.Revit.Creation
{
    public class Application
    {
        internal Application() { }
        public CategorySet NewCategorySet() => new CategorySet();
        public InstanceBinding NewInstanceBinding(CategorySet categorySet) => new InstanceBinding(categorySet);
        public Options NewGeometryOptions() => new Options();
    }

    public class ItemFactoryBase
    {
        internal readonly Autodesk.Revit.DB.Document Doc;
        internal ItemFactoryBase(Autodesk.Revit.DB.Document document) { Doc = document; }

        /// <summary>
        /// This stub ignores curve and sketchPlane and adds a bare element named Model Lines,
        /// unlike Revit, which builds the model curve from the given curve on the sketch plane.
        /// </summary>
        public ModelCurve NewModelCurve(Curve curve, SketchPlane sketchPlane)
            => Doc.AddElement(new ModelCurve { Name = "Model Lines", Category = Doc.Settings.Categories.get_Item(BuiltInCategory.OST_Lines) });
    }

    public class FamilyItemFactory : ItemFactoryBase
    {
        internal FamilyItemFactory(Autodesk.Revit.DB.Document document) : base(document) { }
    }

    public class Document : ItemFactoryBase
    {
        internal Document(Autodesk.Revit.DB.Document document) : base(document) { }

        /// <summary>
        /// structuralType is never used in this stub, unlike Revit, which applies it to the new
        /// instance.
        /// </summary>
        private FamilyInstance Place(FamilySymbol symbol, Location location, Level level, Autodesk.Revit.DB.Structure.StructuralType structuralType, Element host)
        {
            if (symbol == null) throw new Autodesk.Revit.Exceptions.ArgumentNullException(nameof(symbol));
            if (!symbol.IsActive) throw new Autodesk.Revit.Exceptions.ArgumentException("The symbol is not active.");
            var fi = Doc.AddElement(new FamilyInstance
            {
                Name = symbol.Name, Category = symbol.Category, TypeId = symbol.Id,
                LevelId = level?.Id ?? host?.LevelId ?? ElementId.InvalidElementId, HostId = host?.Id ?? ElementId.InvalidElementId
            });
            location.Owner = fi;
            fi.Location = location;
            if (level != null) fi.BuiltIn(BuiltInParameter.INSTANCE_REFERENCE_LEVEL_PARAM, StorageType.ElementId).Set(level.Id);
            var z = (location as LocationPoint)?.Point.Z ?? 0.0;
            fi.BuiltIn(BuiltInParameter.INSTANCE_ELEVATION_PARAM, StorageType.Double).Set(z - (level?.Elevation ?? 0.0));
            return fi;
        }

        public FamilyInstance NewFamilyInstance(XYZ location, FamilySymbol symbol, Level level, Autodesk.Revit.DB.Structure.StructuralType structuralType)
            => Place(symbol, new LocationPoint(location), level, structuralType, null);

        public FamilyInstance NewFamilyInstance(Curve curve, FamilySymbol symbol, Level level, Autodesk.Revit.DB.Structure.StructuralType structuralType)
            => Place(symbol, new LocationCurve(curve), level, structuralType, null);

        /// <summary>A face-based instance: placed on the face the reference names, at the location, along the direction.</summary>
        public FamilyInstance NewFamilyInstance(Reference reference, XYZ location, XYZ referenceDirection, FamilySymbol symbol)
        {
            var host = Doc.GetElement(reference) ?? throw new Autodesk.Revit.Exceptions.ArgumentException("The reference names no element of this document.");
            var lp = new LocationPoint(location) { Rotation = Math.Atan2(referenceDirection.Y, referenceDirection.X) };
            return Place(symbol, lp, null, Autodesk.Revit.DB.Structure.StructuralType.NonStructural, host);
        }
    }
}

namespace Autodesk.Revit.Attributes
{
    public enum TransactionMode { Manual = 1 }

    [AttributeUsage(AttributeTargets.Class)]
    public class TransactionAttribute : Attribute
    {
        /// <summary>
        /// The mode is dropped in this stub, unlike Revit, whose attribute keeps it in its Mode
        /// property.
        /// </summary>
        public TransactionAttribute(TransactionMode mode) { }
    }

}

namespace Autodesk.Revit.Exceptions
{
    public class ApplicationException : System.ApplicationException
    {
        public ApplicationException(string message) : base(message) { }
    }

    public class InvalidOperationException : ApplicationException
    {
        public InvalidOperationException(string message) : base(message) { }
    }

    public class OperationCanceledException : ApplicationException
    {
        public OperationCanceledException(string message) : base(message) { }
    }

    public class ArgumentException : ApplicationException
    {
        public ArgumentException(string message) : base(message) { }
        /// <summary>
        /// paramName is dropped in this stub, unlike Revit, whose ArgumentException keeps it in
        /// ParamName.
        /// </summary>
        public ArgumentException(string message, string paramName) : base(message) { }
    }

    public class ArgumentNullException : ArgumentException
    {
        public ArgumentNullException(string paramName) : base("A non-optional argument was null.", paramName) { }
    }

    public class ArgumentOutOfRangeException : ArgumentException
    {
        public ArgumentOutOfRangeException(string paramName) : base("The argument is out of range.", paramName) { }
    }

    public class ArgumentsInconsistentException : ArgumentException
    {
        public ArgumentsInconsistentException(string message) : base(message) { }
    }

    public class ModificationOutsideTransactionException : InvalidOperationException
    {
        public ModificationOutsideTransactionException(string message) : base(message) { }
    }

    public class FileNotFoundException : ApplicationException
    {
        public FileNotFoundException(string message) : base(message) { }
    }

}
