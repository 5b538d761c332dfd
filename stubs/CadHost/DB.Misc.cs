// Stands in for the CAD host's add-in API: database events, rooms, spaces, structural types and the smaller DB namespaces.
using System;
using System.Collections.Generic;
using System.Linq;

namespace Autodesk.Revit.DB.Events
{
    public class RevitAPIEventArgs : EventArgs
    {
        public bool IsCancelled() => _cancelled;
        internal bool _cancelled;
    }

    /// <summary>
    /// Empty here, so a handler has no way to cancel an event; the host's pre-event arguments add
    /// Cancel and Cancellable for events that can be cancelled.
    /// </summary>
    public class RevitAPIPreEventArgs : RevitAPIEventArgs
    {
    }

    public class RevitAPIPostEventArgs : RevitAPIEventArgs { }

    public enum RevitAPIEventStatus { Succeeded = 0 }

    public enum UndoOperation { TransactionCommitted = 0, TransactionUndone = 1, TransactionRedone = 2 }

    public enum DocumentType { Project = 0 }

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
        public ICollection<ElementId> GetAddedElementIds(ElementFilter filter) => _added.Where(i => filter.PassesFilter(_document.GetElement(i))).ToList();
        public ICollection<ElementId> GetModifiedElementIds(ElementFilter filter) => _modified.Where(i => filter.PassesFilter(_document.GetElement(i))).ToList();
    }

    public class DocumentOpeningEventArgs : RevitAPIPreEventArgs
    {
        /// <summary>
        /// Both arguments are dropped, so no PathName or DocumentType is exposed, unlike the host's
        /// opening arguments.
        /// </summary>
        internal DocumentOpeningEventArgs(string pathName, DocumentType docType) { }
    }

    public class DocumentOpenedEventArgs : RevitAPIPostEventArgs
    {
        internal DocumentOpenedEventArgs(Document document, RevitAPIEventStatus status) { Document = document; }
        public Document Document { get; }
    }

    public class DocumentCreatedEventArgs : RevitAPIPostEventArgs
    {
        /// <summary>
        /// Never assigned in this stub, so it always reads null, while the host gives the newly
        /// created document.
        /// </summary>
        public Document Document { get; }
    }

    public class DocumentClosingEventArgs : RevitAPIPreEventArgs
    {
        internal DocumentClosingEventArgs(Document document) { Document = document; }
        public Document Document { get; }
    }

    public class DocumentSavingEventArgs : RevitAPIPreEventArgs
    {
        internal DocumentSavingEventArgs(Document document) { Document = document; }
        public Document Document { get; }
    }

    public class DocumentSavingAsEventArgs : RevitAPIPreEventArgs
    {
        internal DocumentSavingAsEventArgs(Document document, string pathName) { Document = document; PathName = pathName; }
        public Document Document { get; }
        public string PathName { get; }
    }

    public class ProgressChangedEventArgs : RevitAPIEventArgs
    {
        public int Position { get; }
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
    public enum StructuralType { NonStructural = 0 }
}

// The add-in names these namespaces in using directives and uses none of their types: each holds only a marker.
namespace Autodesk.Revit.DB.Plumbing { internal static class Marker { } }
namespace Autodesk.Revit.DB.Lighting { internal static class Marker { } }
namespace Autodesk.Revit.DB.ExternalService { internal static class Marker { } }
namespace Autodesk.Revit.DB.ExtensibleStorage { internal static class Marker { } }
