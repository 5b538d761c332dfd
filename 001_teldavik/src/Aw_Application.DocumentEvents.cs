/*
 * Handles Revit application events (closing, saving, save-as, progress, view activating and
 * activated, idling, dialog showing) for the AW model, using static state shared across the
 * handlers. The stored model path and title decide which document counts as the AW model. The
 * current document and UI document are captured when a view activates and cleared on close. A
 * pending selection string, guarded by one lock object, is written elsewhere, cleared on close and
 * applied on idle. Dialog showing sets a flag that makes the next idle resend the model, and a
 * location-changed flag makes idle compare the site coordinates.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using Autodesk.Revit.DB;
using Autodesk.Revit.DB.Analysis;
using Autodesk.Revit.DB.Events;
using Autodesk.Revit.UI;
using Autodesk.Revit.UI.Events;

namespace teldavik
{
    public partial class Aw_Application : IExternalApplication
    {
        #region Global Methods
        /// <summary>
        /// Add log message to AWTransferClass.
        /// </summary>
        public static void LogAWMessage(string message)
        {
            // Any exception from logging is swallowed so logging never interrupts the caller, and
            // nothing is logged while the transfer class is null.
            try
            {
                // Concatenating with a string turns a null message into an empty string before it
                // is passed on.
                if (AW_transfer_class != null) AW_transfer_class.LogMessage("" + message);
            }
            catch (Exception) { }
        }

        /// <summary>
        /// Check if the document is the AW model.
        /// This is determined based on document Title and Path,
        /// as well as on the global variables set when the documet is opened.
        /// </summary>
        public static bool IsAWValidDocument(Document document)
        {
            // A document qualifies when it is not a family document and either its full path
            // equals the stored model path or its title equals the stored model title. A stored
            // value that is null, empty or whitespace is skipped, so once both are cleared no
            // document matches. String.Equals here is ordinal and case-sensitive.
            if (document != null && !document.IsFamilyDocument && (
                (!String.IsNullOrWhiteSpace(_model_path) && document.PathName.Equals(_model_path)) ||
                (!String.IsNullOrWhiteSpace(_model_title) && document.Title.Equals(_model_title))
                )) return (true);

            return (false);
        }
        #endregion

        /// <summary>
        /// Event on document closing: unregister event listener, clear the selection, hide AW UI!
        /// </summary>
        public void application_DocumentClosing(object sender, DocumentClosingEventArgs args)
        {
            // Logging is initialized on every close, before the closing document is written to the
            // log, whether or not it is the AW model.
            aw_log.InitializeLogging();
            aw_log.LogMessage(args.Document);

            // The AW cleanup in this block runs only for a document the global check accepts;
            // other documents go straight to the current-document handling below.
            if (GlobalFunctions.aw_global_document_valid(args.Document))
            {
                AwFader.UIMenuServerState();

                // The listener, selection, cursor and temp file steps all need the transfer class
                // and are skipped together when it is null.
                if (AW_transfer_class != null)
                {
                    AwFader.UnregisterEventListener(AW_transfer_class);

                    // This is the same lock the idle handler holds while applying the pending
                    // selection, so clearing the string and flag cannot interleave with that work.
                    object aw_selection = _aw_selection_lock; bool lockTaken = false;
                    try {System.Threading.Monitor.Enter(aw_selection, ref lockTaken);
                        _aw_selection = ""; _aw_add_selection = false;
                    } finally {if (lockTaken) System.Threading.Monitor.Exit(aw_selection);}

                    AwFader.CloseAWCursor(AW_transfer_class);
                    // Marking the view hidden stops the view-activated handler from redisplaying
                    // the modeless dialogs.
                    _aw_view_visible = false;

                    //remove the temporary file of the document
                    string temp_file_name = args.Document.Title + "";
                    // The temp file path is the system temp folder combined with the document
                    // title; a failed delete is ignored so closing continues.
                    string temp_file = Path.Combine(Path.GetTempPath(), temp_file_name);
                    if (File.Exists(temp_file))
                    {
                        try
                        {
                            File.Delete(temp_file);
                        }
                        catch (Exception) { }
                    }
                }

                // With the path cleared here and the title cleared below, IsAWValidDocument
                // rejects every document until a new path or title is stored, for example by
                // save-as.
                _model_path = "";
                _open_model_available = false;
                // Analysis results held for this document are dropped as it closes.
                AnalysisResultData.CleanResultsData(args.Document);

                // Button 0 is enabled and buttons 1 to 3 disabled, so the list must hold at least
                // four entries or this throws.
                _btn_aw_selection_list[0].IsEnabled = true;
                _btn_aw_selection_list[1].IsEnabled = false;
                _btn_aw_selection_list[2].IsEnabled = false;
                _model_title = "";

                _btn_aw_selection_list[3].IsEnabled = false;
            }

            // When the active document is a project and the closing one is a family, the handler
            // returns early and keeps the current document, UI document and tab. Every other case,
            // including a null current document, clears them and hides the tab.
            if (_current_document != null)
            {
                if (!_current_document.IsFamilyDocument)
                {
                    if (args.Document.IsFamilyDocument)
                    {
                        return;
                    }
                }
            }
            _current_document = null;
            _current_uidoc = null;

            //disable AW tool Tab
            ribbonTab.IsVisible = false;
        }

        /// <summary>
        /// Event before document saving: saves the AW data of the document.
        /// </summary>
        public void application_DocumentSaving(object sender, DocumentSavingEventArgs args)
        {
            // AW data is saved only when the transfer class exists, but analysis results are saved
            // for every accepted document regardless.
            if (GlobalFunctions.aw_global_document_valid(args.Document))
            {
                if (AW_transfer_class != null)
                {
                    try
                    {
                        // A false result shows and logs the global log message, and exceptions are
                        // also shown and logged rather than rethrown, so Revit's own save still
                        // proceeds.
                        if (!SaveAWModel(args.Document, false))
                        {
                            GlobalFunctions.ShowErrorMessageBox("" + aw_data.aw_global_log_message());

                            aw_data.LogMessage("application_DocumentSaving.encodeData", aw_data.aw_global_log_message());
                        }
                    }
                    catch (Exception ex)
                    {
                        GlobalFunctions.ShowErrorMessageBox("" + ex.ToString());

                        aw_data.LogMessage("application_DocumentSaving.encodeData", ex.ToString());
                    }
                }
                // Results are written against the document's current path, unlike save-as, which
                // uses the target path.
                AnalysisResultData.SaveResults(args.Document, args.Document.PathName);
            }

            // Every saved document is logged, accepted or not.
            aw_data.LogMessage(args.Document, args.Document.PathName);

        }

        /// <summary>
        /// Event on progress change, refreshes the global progress bar with progress values from Revit
        /// </summary>
        public void application_ProgressChanged(object sender, ProgressChangedEventArgs args)
        {
            // Revit progress is forwarded only while the intercept flag is on, and the position is
            // passed through unchanged.
            if (_intercept_progress)
            {
                _global_progress_bar.aw_global_get_event();
                _global_progress_bar.set_Progressbar_Value(args.Position);
            }
        }

        /// <summary>
        /// Event before document save as: updates the model path and title and saves the AW data of the document.
        /// </summary>
        public void application_DocumentSavingAs(object sender, DocumentSavingAsEventArgs args)
        {
            if (GlobalFunctions.aw_global_document_valid(args.Document))
            {
                if (AW_transfer_class != null)
                {
                    try
                    {
                        // The path and title are updated before saving so IsAWValidDocument
                        // matches the new file; for a target of D:\m\Tower.rvt the stored title
                        // becomes Tower.
                        _model_path = args.PathName;
                        _model_title = System.IO.Path.GetFileNameWithoutExtension(args.PathName);

                        // The second argument is true here and false in the plain save handler,
                        // which is how the two saves differ in the call.
                        if (!SaveAWModel(args.Document, true))
                        {
                            GlobalFunctions.ShowErrorMessageBox("" + aw_data.aw_global_log_message());

                            aw_data.LogMessage("application_DocumentSavingAs.encodeData", aw_data.aw_global_log_message());
                        }
                    }
                    catch (Exception ex)
                    {
                        GlobalFunctions.ShowErrorMessageBox("" + ex.ToString());

                        aw_data.LogMessage("application_DocumentSavingAs.encodeData", ex.ToString());
                    }
                }
                // Results are saved under the save-as target path rather than the document's old
                // path.
                AnalysisResultData.SaveResults(args.Document, args.PathName);
            }

            aw_data.LogMessage(args.Document, args.PathName);

        }

        /// <summary>
        /// Shows the AW view from the Application, when the document is already opened
        /// </summary>
        public static void ShowAW()
        {
            // Nothing happens while the transfer class is null; the dialog is refreshed before it
            // is displayed.
            if (AW_transfer_class != null)
            {
                AwFader.RefreshAWDialog(AW_transfer_class);
                AwFader.DisplayModelessDialogs(AW_transfer_class, GlobalParameters.AwAutoMode);
            }
        }

        /// <summary>
        /// Runs on each View change.
        /// Set the AW view to Visible. 
        /// Set the Global level UI settings ON/OFF base on the case
        /// </summary>
        public void application_OnViewActivated(object sender, ViewActivatedEventArgs args)
        {
            if (GlobalFunctions.aw_global_document_valid(args.Document))
            {
                // Dialogs and coordinates are updated only when this check returns false; when it
                // returns true nothing is done.
                if (!GlobalFunctions.aw_global_ui_current_document(args.Document, args.CurrentActiveView.Document))
                {
                    // Dialogs are redisplayed only outside background mode and only while the AW
                    // view is marked visible, using the parameterless overload rather than the one
                    // ShowAW calls.
                    if (!GlobalParameters._backgroundMode)
                    {
                        if (_aw_view_visible)
                        {
                            if (AW_transfer_class != null)
                                AwFader.DisplayModelessDialogs();
                        }
                    }

                    AwFader.UpdateGlobalProjectCoordinates(AW_transfer_class);
                    AwFader.UpdateAWModelessDialog(true);
                }
            }
            else
            {
                // For a document the check rejects, the global UI is reset and the modeless dialog
                // is updated with both flags false.
                AwFader.OpenDocUIGlobalVisibility();
                AwFader.UIGlobalSettingsNone();

                AwFader.UpdateAWModelessDialog(false, false);
            }
        }

        /// <summary>
        /// Runs on each View change.
        /// Set the Global level UI settings ON/OFF base on the case
        /// </summary>
        public void application_OnViewActivating(object sender, ViewActivatingEventArgs args)
        {
            // get application or document
            _current_document = args.NewActiveView.Document;

            // In this handler the UI document is only filled while null, so later view changes
            // keep the earlier one until DocumentClosing clears it.
            if (_current_uidoc == null)
            {
                UIApplication uiapplication = new UIApplication(_current_document.Application);

                if (uiapplication != null)
                {
                    // The active UI document is taken only when the new UIApplication reports one.
                    if (uiapplication.ActiveUIDocument != null)
                    {
                        _current_uidoc = uiapplication.ActiveUIDocument;
                    }
                }
            }

            // The flag is reset on every activation and set again below only when the expected
            // file is found.
            _open_model_available = false;
            // Together with the family check further down, the tab ends up visible only when the
            // new view belongs to a family document.
            if (_current_document == null || !_current_document.IsFamilyDocument)
            {
                // disable AW tool Tab
                ribbonTab.IsVisible = false;
            }

            //check the already opened on file floating window
            if (_current_document.PathName.Length > 0)
            {
                // Unsaved documents have an empty path and skip this check; for D:\m\Tower.rvt
                // with title Tower, the folder checked is D:\m\Tower and the file is looked for
                // inside it, named from the title.
                string folder = Path.GetDirectoryName(_current_document.PathName);
                string title = _current_document.Title;
                string check_folder = Path.Combine(folder, title);
                string check_file = title + "";

                if (Directory.Exists(check_folder))
                {
                    if (System.IO.File.Exists(Path.Combine(check_folder, check_file)))
                    {
                        _open_model_available = true;
                    }
                }
            }

            // For a document the check rejects, the cursor is closed and recreated only when
            // UIMenuServerState returns false and the transfer class exists.
            if (!GlobalFunctions.aw_global_document_valid(args.NewActiveView.Document))
            {
                if (!AwFader.UIMenuServerState())
                {
                    if (AW_transfer_class != null)
                    {
                        AwFader.CloseAWCursor(AW_transfer_class);
                        AwFader.CreateCursor(AW_transfer_class);
                    }
                }
            }

            if (_current_document != null)
            {
                if (_current_document.IsFamilyDocument)
                {
                    ribbonTab.IsVisible = true;
                }
            }

            // The section box step is enabled only when its toggle is checked and the newly active
            // view is 3D.
            _section_box_step.Enabled = _section_box_toggle_button.IsChecked && args.NewActiveView is View3D;
        }

        /// <summary>
        /// On idle: sends the model when requested, clears the meteo parameter when the project location changed
        /// and applies the pending AW selection.
        /// </summary>
        public void application_OnIdling(object sender, IdlingEventArgs args)
        {
            // Runs on every idle, before any of the conditional steps below.
            AwFader.Idling();

            //Send model on idle, if requested.
            if (_intercept_idle)
            {
                // The flag is cleared before sending so a send that throws is not retried on every
                // idle; true selects the idle form of the response, while the dialog handler sends
                // with false.
                _intercept_idle = false;
                try
                {
                    if (AW_transfer_class != null)
                        AwPipeJSONClass.ResponseModel(AW_transfer_class, true);
                }
                catch (Exception ex)
                {
                    GlobalFunctions.ShowErrorMessageBox("" + ex.ToString());
                    aw_data.LogMessage("FeedbackClass.application_interceptResponse", ex.ToString());
                }
            }

            //Update latitude and longitude
            if (_project_location_changed)
            {
                // The flag stays set while there is no current document, so the check is retried
                // on later idles; once a document exists it is cleared even for family documents.
                if (_current_document != null)
                {
                    _project_location_changed = false;
                    if (!_current_document.IsFamilyDocument)
                    {
                        try
                        {
                            ProjectLocation projectLocation = AwFader.GetCurrentProjectLocation(_current_document);

                            if (projectLocation != null)
                            {
                                // CompareTo compares the doubles exactly, so any change in
                                // longitude or latitude clears the meteo parameter.
                                if (projectLocation.GetSiteLocation().Longitude.CompareTo(_project_location_longitude) != 0
                                || projectLocation.GetSiteLocation().Latitude.CompareTo(_project_location_latitude) != 0)
                                {
                                    Parameter param = AwDataExchange.FindParameterFromDocument(_current_document.ProjectInformation, _guid_meteo_info_parameter);
                                    if (param != null)
                                    {
                                        //start a new transaction to allow for undo
                                        Transaction transaction = new Transaction(_current_document, "Meteo Parameters");
                                        transaction.Start();

                                        try
                                        {
                                            //clear the parameter
                                            AwDataExchange.SetParameterFromDocument(param, "");
                                            transaction.Commit();
                                        }
                                        catch (Exception ex)
                                        {
                                            GlobalFunctions.ShowErrorMessageBox("" + ex.ToString());
                                            aw_data.LogMessage("FeedbackClass.application_interceptResponse", ex.ToString());

                                            transaction.RollBack();
                                        }
                                    }
                                    // The stored coordinates are updated even when the meteo
                                    // parameter is missing, so the same location is not compared
                                    // again.
                                    _project_location_longitude = projectLocation.GetSiteLocation().Longitude;
                                    _project_location_latitude = projectLocation.GetSiteLocation().Latitude;
                                }
                            }
                        }
                        catch (Exception ex)
                        {
                            GlobalFunctions.ShowErrorMessageBox("" + ex.ToString());
                            aw_data.LogMessage("FeedbackClass.application_interceptResponse", ex.ToString());
                        }
                    }
                }
            }

            //Update the global parameters
            AwFader.SetClimateParameters();
            // These global updates run on every idle, after the send and location steps.
            AwFader.SetSourceSelection();
            AwFader.UpdateAzureAW();

            // The lock is held for the whole selection step and shared with DocumentClosing, which
            // clears the same fields.
            object aw_selection = _aw_selection_lock; bool lockTaken = false;
            try
            {
                System.Threading.Monitor.Enter(aw_selection, ref lockTaken);

                // A non-empty request is always cleared below, whether it was applied or not, so a
                // request made while the document is rejected or no UI document exists is dropped.
                if (_aw_selection.Length > 0)
                {
                    if (GlobalFunctions.aw_global_document_valid(_current_document))
                    {
                        if (_current_uidoc != null)
                        {
                            // The selection starts from the current one and is emptied first
                            // unless the add flag is set.
                            ICollection<ElementId> select_ids = _current_uidoc.Selection.GetElementIds();
                            if (_aw_add_selection == false)
                                select_ids.Clear();

                            // A one-character request does no lookups but still reaches
                            // SetElementIds, so with the add flag false it simply empties the
                            // selection.
                            if (_aw_selection.Length > 1)
                            {
                                // Components are semicolon-separated identifiers; "a;b" gives two
                                // lookups, and a trailing semicolon adds an empty component that
                                // is also looked up.
                                string[] sel_components = _aw_selection.Split(new char[] { ';' });

                                if (sel_components.Length > 0)
                                {
                                    Element element = null;
                                    Parameter param_ref = null;
                                    // Generic model elements are collected once before the loop
                                    // and reused for each surface.
                                    List<Element> view_bin_list = new FilteredElementCollector(_current_document)
                                        .OfCategory(BuiltInCategory.OST_GenericModel).ToList();

                                    for (int i = 0; i < sel_components.Length; i++)
                                    {
                                        //find proxy from dataText
                                        element = AwDataExchange.FindElementFromDocument(_current_document, sel_components[i]);
                                        if (element != null)
                                        {
                                            //check if reference line
                                            if (element is DirectShape)
                                            {
                                                // Follows the reference chain, adding each
                                                // referenced element; it stops when the parameter is
                                                // missing or empty, when a referenced element is not
                                                // found, or after 101 steps. For A referencing B,
                                                // and B referencing C, this adds B and C, and A is
                                                // added below.
                                                Element reference_element = element;
                                                for (int depth = 100; depth >= 0; depth--)
                                                {
                                                    param_ref = AwDataExchange.FindParameterFromDocument(reference_element, _guid_generic_model_reference_uid_parameter);
                                                    if (param_ref == null || !param_ref.HasValue)
                                                        break;

                                                    reference_element = AwDataExchange.FindElementFromDocument(_current_document, AwDataExchange.GetParameterString(param_ref));
                                                    if (reference_element == null)
                                                        break;

                                                    select_ids.Add(reference_element.Id);
                                                }
                                            }
                                            else
                                            {
                                                // An energy analysis surface is replaced by the
                                                // generic model whose instance name matches,
                                                // searching from the end so the last match wins, or
                                                // else by the element with the surface's CAD object
                                                // unique id; other elements are kept as found.
                                                EnergyAnalysisSurface surface = element as EnergyAnalysisSurface;
                                                if (surface != null)
                                                {
                                                    string instance_name = GlobalFunctions.aw_global_get_instance_name(element);
                                                    element = null;

                                                    for (int j = view_bin_list.Count - 1; j >= 0; j--)
                                                    {
                                                        if (GlobalFunctions.aw_global_instance_name_equals(view_bin_list[j], instance_name))
                                                        {
                                                            element = view_bin_list[j];
                                                            break;
                                                        }
                                                    }

                                                    if (element == null)
                                                        element = AwDataExchange.FindElementFromDocument(_current_document, surface.CADObjectUniqueId);
                                                }
                                            }

                                            // The element is null here only when the surface
                                            // lookups found nothing.
                                            if (element != null)
                                            {
                                                select_ids.Add(element.Id);
                                            }
                                        }
                                        else
                                        {
                                            // An identifier missing from the host is searched in
                                            // each loaded link document; the first link that holds
                                            // it adds the link instance, not the element, and the
                                            // search stops.
                                            foreach (var item in new FilteredElementCollector(Aw_Application._current_document).OfClass(typeof(RevitLinkInstance)))
                                            {
                                                RevitLinkInstance link_instance = (RevitLinkInstance)item;
                                                Document link = link_instance.GetLinkDocument();

                                                if (link != null)
                                                {
                                                    if (new FilteredElementCollector(link).OfClass(typeof(DirectShape)) != null)
                                                    {
                                                        if (!link.IsFamilyDocument)
                                                        {
                                                            element = AwDataExchange.FindElementFromDocument(link, sel_components[i]);
                                                            if (element != null)
                                                            {
                                                                select_ids.Add(link_instance.Id);
                                                                break;
                                                            }
                                                        }
                                                    }
                                                }
                                            }
                                        }
                                    }
                                }
                            }

                            // The selection is set once, after every component has been processed.
                            _current_uidoc.Selection.SetElementIds(select_ids);
                            _aw_selection = "";
                            _aw_add_selection = false;
                        }
                    }
                    _aw_selection = "";
                    _aw_add_selection = false;
                }
            }
            finally
            {
                // The lock is released even if a lookup throws, and the exception still propagates
                // out of the handler.
                if (lockTaken) System.Threading.Monitor.Exit(aw_selection);
            }
        }

        /// <summary>
        /// When a Revit dialog shows, sends the model state and requests a resend on the next idle.
        /// </summary>
        public void application_OnAppDialogShowing(object sender, DialogBoxShowingEventArgs args)
        {
            // While the current document is accepted, each Revit dialog sends the model with false
            // and sets the flag so the next idle sends it again with true.
            if (GlobalFunctions.aw_global_document_valid(_current_document))
            {
                if (AW_transfer_class != null)
                {
                    AwPipeJSONClass.ResponseModel(AW_transfer_class, false);
                    _intercept_idle = true;
                }
            }
        }
    }
}
