// Added: the add-in's helper classes that its files call and nobody defines: start-up of the viewer link from the
// commands, document/element look-ups, viewer-window state, ribbon helpers. Behaviour from their callers and names.
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Windows.Media.Imaging;
using Autodesk.Revit.DB;
using Autodesk.Revit.UI;
using AWLink;

namespace teldavik
{
    /// <summary>The commands' start: the viewer link is created for the active document when it does not exist.</summary>
    public static class CommandBootstrap
    {
        /// <summary>
        /// The link is created at most once: only while AW_transfer_class is null and a document is
        /// given. Later calls do nothing, and a null uidoc leaves the link unset.
        /// </summary>
        public static void Initialize(UIDocument uidoc)
        {
            if (Aw_Application.AW_transfer_class == null && uidoc != null)
                Aw_Application.InitAW(uidoc);
        }

        /// <summary>
        /// Initialization is tried first, so the very first call already returns true when InitAW
        /// succeeds.
        /// </summary>
        public static bool Is_booted(UIDocument uidoc)
        {
            Initialize(uidoc);
            return Aw_Application.AW_transfer_class != null;
        }
    }

    public static class Utility
    {
        public static void Init(UIDocument uidoc) => CommandBootstrap.Initialize(uidoc);
    }

    public static class ApplicationHelper
    {
        /// <summary>
        /// A null application gives a null document, so nothing is created and the result reflects
        /// only an earlier start.
        /// </summary>
        public static bool Is_booted(UIApplication application) => CommandBootstrap.Is_booted(application == null ? null : application.ActiveUIDocument);
    }

    public static partial class GlobalFunctions
    {
        /// <summary>A project document (not a family) that is open.</summary>
        public static bool aw_global_document_valid(Document document)
        {
            // Rejects null documents and family documents.
            return document != null && !document.IsFamilyDocument;
        }

        /// <summary>True when the view's document is the document of the event.</summary>
        public static bool aw_global_ui_current_document(Document document, Document view_document)
        {
            // Both documents must be non-null; Document.Equals decides whether they are the same
            // document.
            return document != null && view_document != null && document.Equals(view_document);
        }

        public static string aw_global_get_instance_name(Element element)
        {
            // A null element yields an empty string, not null.
            return element == null ? string.Empty : element.Name;
        }

        public static bool aw_global_instance_name_equals(Element element, string name)
        {
            // Comparison is exact and case-sensitive, and a null element never matches.
            return element != null && element.Name == name;
        }
    }

    /// <summary>
    /// Process-wide static flags read and written by the rest of the add-in.
    /// </summary>
    public static class GlobalParameters
    {
        /// <summary>The viewer's dialogs follow the active view automatically.</summary>
        public static bool AwAutoMode = true;

        /// <summary>No user interface is shown (batch run).</summary>
        public static bool _backgroundMode = false;
    }

    /// <summary>Finds elements and parameters of a document from the ids the viewer sends.</summary>
    public static class AwDataExchange
    {
        /// <summary>
        /// The id is first tried as a UniqueId string. If that finds nothing and the text is
        /// numeric, it is tried as an ElementId, e.g. "12345" becomes new ElementId(12345).
        /// </summary>
        public static Element FindElementFromDocument(Document document, string id)
        {
            if (document == null || string.IsNullOrEmpty(id))
                return null;
            Element element = document.GetElement(id);
            if (element == null && long.TryParse(id, out long value))
                element = document.GetElement(new ElementId(value));
            return element;
        }

        public static Parameter FindParameterFromDocument(Element element, Guid guid)
        {
            // Looks up a shared parameter by its GUID, and a null element gives null.
            return element == null ? null : element.get_Parameter(guid);
        }

        public static string GetParameterString(Parameter parameter)
        {
            // A null parameter or a parameter without a string value both give an empty string.
            return parameter == null ? string.Empty : parameter.AsString() ?? string.Empty;
        }

        public static void SetParameterFromDocument(Parameter parameter, string value)
        {
            // Null and read-only parameters are skipped without error. Revit requires an open
            // transaction for Set.
            if (parameter != null && !parameter.IsReadOnly)
                parameter.Set(value);
        }
    }

    /// <summary>The viewer's windows and dialogs as the host's view changes.</summary>
    public static class AwFader
    {
        /// <summary>
        /// Reads the shared flag that OpenDocUIGlobalVisibility and UIGlobalSettingsNone write.
        /// </summary>
        public static bool UIMenuServerState() => Aw_Application._aw_menus_visible;

        public static void UnregisterEventListener(AWLinkClass link)
        {
            link.CloseEdition();
        }

        public static void CloseAWCursor(AWLinkClass link)
        {
            link.SetAWEnabled(false);
        }

        public static void CreateCursor(AWLinkClass link)
        {
            link.SetAWEnabled(true);
        }

        public static void RefreshAWDialog(AWLinkClass link)
        {
            link.ShowAW();
        }

        public static void DisplayModelessDialogs(AWLinkClass link, bool auto_mode)
        {
            // Only in auto mode are the children shown; otherwise they are left as they are.
            if (auto_mode)
                link.ShowChildren();
        }

        public static void DisplayModelessDialogs()
        {
            // Does nothing while no link exists.
            Aw_Application.AW_transfer_class?.ShowChildren();
        }

        public static void UpdateAWModelessDialog(bool visible, bool menus = true)
        {
            AWLinkClass link = Aw_Application.AW_transfer_class;
            if (link == null)
                return;
            // Children visibility and menus are set separately; menus defaults to true, so the
            // one-argument call shows the menus.
            if (visible) link.ShowChildren(); else link.HideChildren();
            link.ToggleMenus(menus);
        }

        public static void UpdateGlobalProjectCoordinates(AWLinkClass link)
        {
            // Only marks the project location as changed, and only while a current document
            // exists; the link is not used.
            if (Aw_Application._current_document != null)
                Aw_Application._project_location_changed = true;
        }

        public static void OpenDocUIGlobalVisibility()
        {
            Aw_Application._aw_menus_visible = true;
        }

        public static void UIGlobalSettingsNone()
        {
            Aw_Application._aw_menus_visible = false;
        }

        public static ProjectLocation GetCurrentProjectLocation(Document document)
        {
            return document == null ? null : document.ActiveProjectLocation;
        }

        public static void Idling()
        {
        }

        public static void SetClimateParameters()
        {
        }

        public static void SetSourceSelection()
        {
        }

        public static void UpdateAzureAW()
        {
        }
    }

    /// <summary>Hands the model to the viewer.</summary>
    public static class AwPipeJSONClass
    {
        /// <summary>
        /// Full: the open model is translated into the viewer's node tree (aw_translator.translate_full_context), each
        /// node's values are handed to the viewer through the link, keyed by the element's unique id where the node
        /// carries one (else by the node's id), the tree is written, node after node as the viewer's XML, to the
        /// document's temporary file (%TEMP%/title, removed on closing), and the document becomes the viewer's model.
        /// State: only the model state is signalled.
        /// </summary>
        public static bool ResponseModel(AWLinkClass link, bool full)
        {
            Document document = Aw_Application._current_document;
            if (link == null || document == null)
                return false;
            Log.Write("model sent to the viewer (" + (full ? "full" : "state") + ")");
            // A state request logs and returns true without sending anything.
            if (!full)
                return true;
            aw_node tree = new aw_translator().translate_full_context(document.Application, document, true, new List<string>(), new System.Diagnostics.Stopwatch(), "", true);
            if (tree == null)
                return false;
            // fill_ids numbers the nodes from 0 through the shared counter, giving each node an Id
            // to fall back on as its key.
            int id = 0;
            tree.fill_ids(ref id);
            List<aw_node> nodes = new List<aw_node>();
            tree.flatten(nodes);
            // The parameter name is looked up once, before the loop.
            string unique_id = StringLookup.Lookup("", 63124);
            // Nodes without a type are skipped.
            foreach (aw_node node in nodes.Where(n => !string.IsNullOrEmpty(n._type)))
            {
                // The key is the value of the unique-id parameter when present, otherwise the
                // node's number as text, e.g. "17".
                string key = node._parameters.FirstOrDefault(p => p._name == unique_id)?._value ?? node.Id.ToString();
                // Parameters with a null value are not sent.
                foreach (aw_parameter p in node._parameters.Where(p => p._value != null))
                    link.WriteParameterByNodeUniqueId(node._type, p._name, p._value, key);
            }
            // The file is overwritten on each full send, one XML string per line.
            File.WriteAllText(Path.Combine(Path.GetTempPath(), document.Title + ""), string.Join(Environment.NewLine, nodes.Select(n => n.write_to_xml_string())));
            // The path and title recorded here are what IsDataModelOpen compares against.
            Aw_Application._model_path = document.PathName;
            Aw_Application._model_title = document.Title;
            return true;
        }
    }

    public static class Sync_Aw_Data_Event
    {
        /// <summary>True when the document is the model open in the viewer.</summary>
        public static bool IsDataModelOpen(Document document)
        {
            // The link must exist and both path and title must match. An unsaved document has an
            // empty PathName, so then the title alone tells documents apart.
            return document != null && Aw_Application.AW_transfer_class != null
                && document.PathName == Aw_Application._model_path && document.Title == Aw_Application._model_title;
        }
    }

    public static class ViewController
    {
        public static void SetVisible(bool visible) => AWMainWindow.SetVisible(visible);
    }

    public static class ResultsBarController
    {
        public static void SetState(bool visible, bool reset)
        {
            // The flag is stored first, the ribbon toggle is synced when present, and then the bar
            // itself is shown or hidden with the reset passed on.
            Aw_Application._show_results_bar = visible;
            if (Aw_Application._show_hide_results_bar_button != null)
                Aw_Application._show_hide_results_bar_button.IsChecked = visible;
            AWBar.SetVisible(visible, reset);
        }
    }

    public static class Aw_Toolbar
    {
        public static void UpdateSelectedElements(AWLinkClass link)
        {
            // Refreshes the ribbon layout; the link argument is not used.
            Aw_Application.UpdateRibbonLayout();
        }
    }

    public static class Visualisation_core
    {
        public static class CoreVisualisation
        {
            public static string TemplateName;
            public static string TemplatePath;

            /// <summary>
            /// Stores the name and path in shared static fields; the link argument is not used.
            /// </summary>
            public static void setTemplatePath(AWLinkClass link, string name, string path)
            {
                TemplateName = name;
                TemplatePath = path;
            }
        }
    }

    public static class WindowsProvider
    {
        public static void UpdateViewImages()
        {
        }
    }

    public static class SectionBoxUpdateListener
    {
        /// <summary>The section box copied from the last 3D view, pasted into the next one.</summary>
        public static class Copypaste
        {
            /// <summary>
            /// One box shared by all views until the next Update.
            /// </summary>
            public static BoundingBoxXYZ Box;

            public static void Update(BoundingBoxXYZ box)
            {
                Box = box;
            }
        }

        public static void _switcher(View3D view)
        {
            // Pastes only when a box was copied and the target view already has its section box
            // active. Setting it needs an open transaction.
            if (Copypaste.Box != null && view.IsSectionBoxActive)
                view.SetSectionBox(Copypaste.Box);
        }
    }

    public static class SolarLib
    {
        public static void aw_link_icon(BitmapImage play, BitmapImage pause) => Aw_Application.UpdatePlayPauseIcons(play, pause);

        public static Transaction aw_transaction(Document document, string name)
        {
            // Returns an already started transaction, so the caller must commit it or roll it
            // back, e.g. through Util.AbortTransaction.
            Transaction transaction = new Transaction(document, name);
            transaction.Start();
            return transaction;
        }
    }

    /// <summary>Ribbon helpers of the development panel and of the main split button.</summary>
    public static class AW_Ribbons
    {
        public static string GetIconTheme(string folder) => Path.Combine(folder, "Icons");

        public static void UpdateAwSplitButtonItems(SplitButton split, PushButton current)
        {
            if (split != null && current != null)
                split.CurrentButton = current;
        }
    }

    public static class Util
    {
        public static string GetAddinFolder() => Path.GetDirectoryName(typeof(Util).Assembly.Location);

        /// <summary>
        /// Backslashes become the platform separator before combining. The folder must be absolute
        /// for the Uri to be built.
        /// </summary>
        public static Uri GetImageUri(string folder, string file) => new Uri(Path.Combine(folder, file.Replace('\\', Path.DirectorySeparatorChar)));

        public static PushButtonData CreateRibbonPanelData(string name, string text, string icon_folder, string icon)
        {
            // The command class name equals the button name, so the button runs the class of that
            // full name in this assembly.
            PushButtonData data = new PushButtonData(name, text, typeof(Util).Assembly.Location, name);
            string path = Path.Combine(icon_folder, icon);
            // A missing icon file leaves the button without an image instead of failing.
            if (File.Exists(path))
                data.Image = new BitmapImage(new Uri(path));
            return data;
        }

        public static string GetExceptionMessage(Exception ex) => ex == null ? string.Empty : ex.Message;

        public static void ErrorMsg(string title, string message) => ErrorReporter.Report(title + Environment.NewLine + message);

        public static void AbortTransaction(Transaction transaction)
        {
            // Rolls back only a transaction that has started and not ended, so a null, committed
            // or rolled-back transaction is left alone.
            if (transaction != null && transaction.HasStarted() && !transaction.HasEnded())
                transaction.RollBack();
        }

        public static void AddAdskSharedWarningAndErrorHandler(Document document)
        {
        }

        public static Element GetTypeByName(Document document, string name)
        {
            // Returns the first element type across all categories whose name matches exactly, or
            // null.
            return new FilteredElementCollector(document).WhereElementIsElementType().FirstOrDefault(e => e.Name == name);
        }

        /// <summary>
        /// Each overload calls Parameter.Set, which needs an open transaction.
        /// </summary>
        public static void SetValue(Parameter parameter, int value) => parameter.Set(value);
        public static void SetValue(Parameter parameter, double value) => parameter.Set(value);
        public static void SetValue(Parameter parameter, string value) => parameter.Set(value);

        /// <summary>
        /// Empties the same list object that the caller holds.
        /// </summary>
        public static void DeleteList<T>(List<T> list) => list.Clear();

        public static void RedesignRibbonPanel(IEnumerable<Autodesk.Windows.RibbonPanel> panels)
        {
        }
    }

    /// <summary>The module shared parameters: their temporary definition file and their reset.</summary>
    public static class AW_ParamKeyLib
    {
        /// <summary>
        /// A fixed file name in the temporary folder, shared by every call.
        /// </summary>
        public static string GetFileName() => Path.Combine(Path.GetTempPath(), "AW_ParamKeyLib");

        /// <summary>
        /// Type and instance parameters go through the same reset.
        /// </summary>
        public static void ResetTypeParameters(Document doc, DefinitionFile file, bool remove) => Reset(doc, file, remove);

        public static void ResetInstanceParameters(Document doc, DefinitionFile file, bool remove) => Reset(doc, file, remove);

        /// <summary>Removes the bindings of the definitions of the (temporary) file.</summary>
        private static void Reset(Document doc, DefinitionFile file, bool remove)
        {
            // Nothing happens unless removal is asked for and a file is given.
            if (!remove || file == null)
                return;
            // Unbinds every definition of every group from the document, which requires an open
            // transaction.
            foreach (DefinitionGroup group in file.Groups)
                foreach (Definition definition in group.Definitions)
                    doc.ParameterBindings.Remove(definition);
        }
    }

    /// <summary>The text box of the section-box step on the ribbon.</summary>
    public class Handlers
    {
        /// <summary>
        /// A single shared instance whose step persists between text-box entries.
        /// </summary>
        public static readonly Handlers Instance = new Handlers();

        public double SectionBoxStep = 1.0;

        public void OnSectionBoxStepEntered(object sender, Autodesk.Revit.UI.Events.TextBoxEnterPressedEventArgs args)
        {
            // Parsed with the invariant culture and NumberStyles.Any, so "0.5" gives 0.5 and
            // "1,000" gives 1000. Text that does not parse leaves the previous step.
            if (sender is Autodesk.Revit.UI.TextBox box && double.TryParse(box.Value as string, System.Globalization.NumberStyles.Any, System.Globalization.CultureInfo.InvariantCulture, out double step))
                SectionBoxStep = step;
        }
    }
}
