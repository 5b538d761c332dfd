// Stands in for the CAD host's add-in API: database events, rooms, spaces, structural types and the smaller DB namespaces.
using System;
using System.Collections.Generic;
using System.Linq;

namespace Autodesk.Revit.DB.Events
{
    public class RevitAPIEventArgs : EventArgs
    {
        public bool Cancellable { get; protected set; }
        public bool IsCancelled() => _cancelled;
        internal bool _cancelled;
    }

    public class RevitAPIPreEventArgs : RevitAPIEventArgs
    {
    }

    public class RevitAPIPostEventArgs : RevitAPIEventArgs { }

    public enum RevitAPIEventStatus { Failed = -1, Succeeded = 0, Cancelled = 1 }

    public enum UndoOperation { TransactionCommitted = 0, TransactionUndone = 1, TransactionRedone = 2, TransactionGroupRolledBack = 3, TransactionRolledBack = 4 }

    public enum DocumentType { Project = 0, Family = 1, Template = 2, Other = 3 }

    public class DocumentChangedEventArgs : RevitAPIEventArgs
    {
        private readonly Document _document;
        private readonly List<ElementId> _added, _modified;
        internal DocumentChangedEventArgs(Document document, List<ElementId> added, List<ElementId> modified, UndoOperation operation)
        {
            _document = document; _added = added; _modified = modified; Operation = operation;
        }
        public UndoOperation Operation { get; }
        public Document GetDocument() => _document;
        public ICollection<ElementId> GetAddedElementIds() => _added.ToList();
        public ICollection<ElementId> GetAddedElementIds(ElementFilter filter) => _added.Where(i => filter.PassesFilter(_document.GetElement(i))).ToList();
        public ICollection<ElementId> GetModifiedElementIds() => _modified.ToList();
        public ICollection<ElementId> GetModifiedElementIds(ElementFilter filter) => _modified.Where(i => filter.PassesFilter(_document.GetElement(i))).ToList();
    }

    public class DocumentOpeningEventArgs : RevitAPIPreEventArgs
    {
        internal DocumentOpeningEventArgs(string pathName, DocumentType docType) { PathName = pathName; DocumentType = docType; Cancellable = true; }
        public string PathName { get; }
        public DocumentType DocumentType { get; }
    }

    public class DocumentOpenedEventArgs : RevitAPIPostEventArgs
    {
        internal DocumentOpenedEventArgs(Document document, RevitAPIEventStatus status) { Document = document; Status = status; }
        public Document Document { get; }
        public RevitAPIEventStatus Status { get; }
    }

    public class DocumentCreatedEventArgs : RevitAPIPostEventArgs
    {
        internal DocumentCreatedEventArgs(Document document, RevitAPIEventStatus status) { Document = document; Status = status; }
        public Document Document { get; }
        public RevitAPIEventStatus Status { get; }
    }

    public class DocumentClosingEventArgs : RevitAPIPreEventArgs
    {
        internal DocumentClosingEventArgs(Document document) { Document = document; Cancellable = true; }
        public Document Document { get; }
    }

    public class DocumentSavingEventArgs : RevitAPIPreEventArgs
    {
        internal DocumentSavingEventArgs(Document document) { Document = document; Cancellable = true; }
        public Document Document { get; }
    }

    public class DocumentSavingAsEventArgs : RevitAPIPreEventArgs
    {
        internal DocumentSavingAsEventArgs(Document document, string pathName) { Document = document; PathName = pathName; Cancellable = true; }
        public Document Document { get; }
        public string PathName { get; }
    }

    public enum ProgressStage { Unchanged = 0, Started = 1, PositionChanged = 2, RangeChanged = 3, Finished = 4, CaptionChanged = 5, Aborted = 6 }

    public class ProgressChangedEventArgs : RevitAPIEventArgs
    {
        internal ProgressChangedEventArgs(string caption, ProgressStage stage, int position, int upperRange) { Caption = caption; Stage = stage; Position = position; UpperRange = upperRange; }
        public string Caption { get; }
        public ProgressStage Stage { get; }
        public int Position { get; }
        public int UpperRange { get; }
    }
}

namespace Autodesk.Revit.DB.Architecture
{
    public class Room : SpatialElement
    {
    }
}

namespace Autodesk.Revit.DB.Mechanical
{
    public class Space : SpatialElement
    {
        internal ElementId RoomId = ElementId.InvalidElementId;
        public Autodesk.Revit.DB.Architecture.Room Room => Document?.GetElement(RoomId) as Autodesk.Revit.DB.Architecture.Room;
    }
}

namespace Autodesk.Revit.DB.Structure
{
    public enum StructuralType { NonStructural = 0, Beam = 1, Brace = 2, Column = 3, Footing = 4, UnknownFraming = 5 }
}

namespace Autodesk.Revit.DB.Plumbing
{
    public class Pipe : Element { }
}

namespace Autodesk.Revit.DB.Lighting
{
    public class LightType { }
}

namespace Autodesk.Revit.DB.ExternalService
{
    public class ExternalServiceRegistry { }
}

namespace Autodesk.Revit.DB.ExtensibleStorage
{
    public class Schema { }
}
