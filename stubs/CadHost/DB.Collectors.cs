// Stands in for the CAD host's add-in API: element filters and the filtered element collector.
using System;
using System.Collections;
using System.Collections.Generic;
using System.Linq;

namespace Autodesk.Revit.DB
{
    /// <summary>
    /// Each filter tests one element, and the base class applies inversion. The collector runs all
    /// its filters over every element of the document, narrows the result to one view if a view is
    /// given, adds the elements of its unions and orders the result by id.
    /// </summary>
    public abstract class ElementFilter : APIObject
    {
        public bool Inverted { get; protected set; }
        public bool PassesFilter(Element element) => Passes(element) != Inverted;
        internal abstract bool Passes(Element element);
    }

    public abstract class ElementQuickFilter : ElementFilter { }
    public abstract class ElementSlowFilter : ElementFilter { }
    public abstract class ElementLogicalFilter : ElementFilter { }

    public class ElementClassFilter : ElementQuickFilter
    {
        private readonly Type _type;
        public ElementClassFilter(Type type) : this(type, false) { }
        public ElementClassFilter(Type type, bool inverted) { _type = type; Inverted = inverted; }
        internal override bool Passes(Element element) => element != null && _type.IsInstanceOfType(element);
    }

    public class ElementCategoryFilter : ElementQuickFilter
    {
        private readonly ElementId _categoryId;
        public ElementCategoryFilter(BuiltInCategory category) : this(new ElementId(category), false) { }
        public ElementCategoryFilter(ElementId categoryId, bool inverted) { _categoryId = categoryId; Inverted = inverted; }
        internal override bool Passes(Element element) => element?.Category != null && element.Category.Id == _categoryId;
    }

    public class ElementMulticlassFilter : ElementQuickFilter
    {
        private readonly List<Type> _types;
        public ElementMulticlassFilter(IList<Type> types) : this(types, false) { }
        public ElementMulticlassFilter(IList<Type> types, bool inverted) { _types = types.ToList(); Inverted = inverted; }
        internal override bool Passes(Element element) => element != null && _types.Any(t => t.IsInstanceOfType(element));
    }

    public class ElementIsElementTypeFilter : ElementQuickFilter
    {
        public ElementIsElementTypeFilter(bool inverted) { Inverted = inverted; }
        internal override bool Passes(Element element) => element is ElementType;
    }

    public class FamilyInstanceFilter : ElementSlowFilter
    {
        private readonly ElementId _symbolId;
        public FamilyInstanceFilter(Document document, ElementId familySymbolId) { _symbolId = familySymbolId; }
        internal override bool Passes(Element element) => element is FamilyInstance fi && fi.GetTypeId() == _symbolId;
    }

    public class LogicalOrFilter : ElementLogicalFilter
    {
        private readonly List<ElementFilter> _filters;
        public LogicalOrFilter(IList<ElementFilter> filters) { _filters = filters.ToList(); }
        internal override bool Passes(Element element) => _filters.Any(f => f.PassesFilter(element));
    }

    public class FilteredElementCollector : IEnumerable<Element>, IDisposable
    {
        private readonly Document _document;
        private readonly ElementId _viewId;
        private readonly List<ElementFilter> _filters = new List<ElementFilter>();
        private readonly List<FilteredElementCollector> _unions = new List<FilteredElementCollector>();

        public FilteredElementCollector(Document document)
        {
            _document = document ?? throw new Autodesk.Revit.Exceptions.ArgumentNullException(nameof(document));
        }

        public FilteredElementCollector(Document document, ElementId viewId) : this(document)
        {
            if (!(document.GetElement(viewId) is View))
                throw new Autodesk.Revit.Exceptions.ArgumentException("viewId is not a view of this document.");
            _viewId = viewId;
        }

        public FilteredElementCollector OfClass(Type type) { _filters.Add(new ElementClassFilter(type)); return this; }
        public FilteredElementCollector OfCategory(BuiltInCategory category) { _filters.Add(new ElementCategoryFilter(category)); return this; }
        public FilteredElementCollector WhereElementIsNotElementType() { _filters.Add(new ElementIsElementTypeFilter(true)); return this; }
        public FilteredElementCollector WhereElementIsElementType() { _filters.Add(new ElementIsElementTypeFilter(false)); return this; }
        public FilteredElementCollector WherePasses(ElementFilter filter) { _filters.Add(filter); return this; }
        public FilteredElementCollector UnionWith(FilteredElementCollector other) { _unions.Add(other); return this; }

        /// <summary>
        /// Running with no filter yields every element in this stub; the host API instead throws
        /// when elements are taken from a collector with no filter applied.
        /// </summary>
        private IEnumerable<Element> Run()
        {
            var view = _viewId == null ? null : _document.GetElement(_viewId) as View;
            IEnumerable<Element> items = _document.AllElements.Where(e => _filters.All(f => f.PassesFilter(e)));
            if (view != null)
                items = items.Where(e => !(e is ElementType) && (e.OwnerViewId == ElementId.InvalidElementId || e.OwnerViewId == view.Id)
                                         && !e.IsHidden(view) && (e.Category == null || e.Category.get_Visible(view)));
            var result = items.ToList();
            foreach (var u in _unions)
                foreach (var e in u.Run())
                    if (!result.Contains(e)) result.Add(e);
            return result.OrderBy(e => e.Id.Value);
        }

        public IList<Element> ToElements() => Run().ToList();
        public ICollection<ElementId> ToElementIds() => Run().Select(e => e.Id).ToList();
        public IEnumerator<Element> GetEnumerator() => Run().GetEnumerator();
        IEnumerator IEnumerable.GetEnumerator() => GetEnumerator();
        public void Dispose() { }
    }
}
