/*
 * Links the Revit add-in to the native AW viewer through AWLinkClass. InitAW creates that object
 * once, hands it function pointers to static callbacks, and sets the feature flags that the
 * command availability checks read. The native side reports back through UpdateEvent, which queues
 * work for a later external event, and through UpdateSelection, which records the viewer's
 * selection under a lock. The remaining helpers build a temporary Qt configuration resource, find
 * ribbon panels, prepare the .aw file paths in a folder named after the Revit project, and save
 * the model there. The wrappers around native calls return an empty or false result when
 * AW_transfer_class is not set.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.Windows.Controls;
using Autodesk.Revit.Attributes;
using Autodesk.Revit.DB;
using Autodesk.Revit.DB.ExternalService;
using Autodesk.Revit.DB.Structure;
using Autodesk.Revit.UI;

using Autodesk.Windows;

using AWLink;

namespace teldavik;

public partial class Aw_Application : Autodesk.Revit.UI.IExternalApplication
{
    //------------------------------------------------------------------------------
    //                        CreateQtConfRccFile
    //------------------------------------------------------------------------------
    public static string CreateQtConfRccFile()
    {
        // Every generated file goes to the user's temp folder, which also becomes the working
        // directory of the helper process below.
        string app_datapath = System.IO.Path.GetTempPath();

        string qt_conf_txt_path = System.IO.Path.Combine(app_datapath, "qt_conf.txt");
        string qtconf_path = System.IO.Path.Combine(app_datapath, "qtconf");
        string qt_conf_path = System.IO.Path.Combine(app_datapath, "qt_conf.rcc");

        // The helper executable is expected beside the add-in, in dll_path.
        string qtconfguiprocess_file = System.IO.Path.Combine(dll_path, "qtguiprocess.exe");

        try
        {
            if (System.IO.File.Exists(qt_conf_txt_path))
            {
                System.IO.File.Delete(qt_conf_txt_path);
            }

            // Writes a [Paths] section whose only entry is the add-in's Qt5 folder with forward
            // slashes, e.g. C:\Add\Qt5 becomes C:/Add/Qt5.
            using (System.IO.StreamWriter txtwriter = System.IO.File.CreateText(qt_conf_txt_path))
            {
                txtwriter.WriteLine("[Paths]");

                string app_qt_path = System.IO.Path.Combine(dll_path, "Qt5");
                app_qt_path = app_qt_path.Replace("\\", "/");

                txtwriter.WriteLine("{0}", app_qt_path);
            }

            if (System.IO.File.Exists(qtconf_path))
            {
                System.IO.File.Delete(qtconf_path);
            }

            // A second file in the same folder holds only the executable name; it is not named in
            // the arguments below.
            using (System.IO.StreamWriter writer = System.IO.File.CreateText(qtconf_path))
            {
                writer.Write("TeldaVik.exe");
            }

            System.Diagnostics.Process proc = new System.Diagnostics.Process();

            proc.StartInfo.FileName = qtconfguiprocess_file;
            proc.StartInfo.WorkingDirectory = app_datapath;
            // --o names the .rcc output and --i names the text file written above; both paths are
            // quoted so spaces in the temp path survive.
            proc.StartInfo.Arguments = "qtguiprocess.exe -random --c -l --o \"" + qt_conf_path + "\" --i \"" + qt_conf_txt_path + "\"";
            proc.StartInfo.UseShellExecute = false;

            // Start returns without waiting for the helper to exit, so the .rcc file may not exist
            // yet when its path is returned; any failure up to here is only logged and the path is
            // still returned.
            proc.Start();
        }
        catch (Exception ex)
        {
            debug_output("Error creating qt_conf.rcc file! ", exception_message(ex));
        }

        // The returned path always uses forward slashes, whether or not the steps above succeeded.
        qt_conf_path = qt_conf_path.Replace("\\", "/");

        return qt_conf_path;
    }


    //------------------------------------------------------------------------------
    //                        GetPanel
    //------------------------------------------------------------------------------
    public static Autodesk.Windows.RibbonPanel GetPanel(string tabName, string panelName)
    {
        using IEnumerator<RibbonTab> tab = ComponentManager.Ribbon.Tabs.GetEnumerator();

        // Returns the first panel whose Source.Title equals panelName inside a tab whose Title
        // equals tabName exactly; if a matching tab has no such panel, later tabs with the same
        // title are still searched.
        while (tab.MoveNext())
        {
            RibbonTab currentTab = tab.Current;

            if (currentTab.Title == tabName)
            {
                using IEnumerator<Autodesk.Windows.RibbonPanel> panel = currentTab.Panels.GetEnumerator();
                while (panel.MoveNext())
                {
                    Autodesk.Windows.RibbonPanel curPanel = panel.Current;
                    if (curPanel.Source.Title == panelName)
                    {
                        return curPanel;
                    }
                }
            }
        }

        // null when no tab and panel pair matches, so callers must check before use.
        return null;
    }


    //------------------------------------------------------------------------------
    //                        InitAW
    //------------------------------------------------------------------------------
    public static bool InitAW(Autodesk.Revit.UI.UIDocument uidoc)
    {
        // The UI document is stored on every call, even when the link already exists and the
        // method returns false at the end.
        _current_uidoc = uidoc;

        // Any previously held document object is disposed on each call.
        if (_current_document is not null)
        {
            _current_document.Dispose();
        }

        // Native setup runs only while AW_transfer_class is null; ModelReset in UpdateAWEvent sets
        // it back to null, which lets a later call initialize again.
        if (AW_transfer_class is null)
        {
            AW_transfer_class = new AWLinkClass();

            IntPtr app_window_handle = AWMainWindow.GetWindowHandle(System.Diagnostics.Process.GetCurrentProcess().MainWindowHandle);

            // The delegates are kept in static fields because native code holds only the raw
            // function pointers made below; without a managed reference the garbage collector
            // could reclaim the delegates and the callbacks would fail.
            update_ribbon_delegate = new UpdateRibbonLayoutDelegate(UpdateRibbonLayout);
            _update_event_delegate = new UpdateEventDelegate(UpdateEvent);
            _update_selection_delegate = new UpdateSelectionDelegate(UpdateSelection);
            _update_node_parameter_delegate = new UpdateNodeParameterDelegate(UpdateNodeParameter);
            update_global_progress_bar_delegate = new UpdateGlobalProgressBarDelegate(UpdateGlobalProgressBar);

            IntPtr rl_pointer = System.Runtime.InteropServices.Marshal.GetFunctionPointerForDelegate<UpdateRibbonLayoutDelegate>(update_ribbon_delegate);
            IntPtr ue_pointer = System.Runtime.InteropServices.Marshal.GetFunctionPointerForDelegate<UpdateEventDelegate>(_update_event_delegate);
            IntPtr np_pointer = System.Runtime.InteropServices.Marshal.GetFunctionPointerForDelegate<UpdateNodeParameterDelegate>(_update_node_parameter_delegate);
            IntPtr us_pointer = System.Runtime.InteropServices.Marshal.GetFunctionPointerForDelegate<UpdateSelectionDelegate>(_update_selection_delegate);
            IntPtr gpb_pointer = System.Runtime.InteropServices.Marshal.GetFunctionPointerForDelegate<UpdateGlobalProgressBarDelegate>(update_global_progress_bar_delegate);

            // A zero return means native initialization failed; the object is dropped so the next
            // call retries from scratch.
            if (AW_transfer_class.InitAW(app_window_handle, dll_path, qtconf_rcc_file, rl_pointer, ue_pointer, np_pointer, us_pointer, gpb_pointer, app_datapath) is 0)
            {
                AW_transfer_class = null;
                return false;
            }

            InitAppData();

            // When InitArchICAD returns true, the five regional calculation flags are forced off
            // regardless of edition checks.
            if (AW_transfer_class.InitArchICAD())
            {
                _aw_re2020_available = false;
                _aw_rt2012_available = false;
                _aw_acv_available = false;
                _aw_acv2020_available = false;
                _aw_rtex_available = false;
            }
            else
            {
                // re2020 and rt2012 need their module plus premium or professional, while acv2020
                // and acv need premium without professional. For example, premium alone with the
                // re2020 module enables both re2020 and acv2020, but premium plus professional
                // enables re2020 alone.
                _aw_re2020_available = AW_transfer_class.CheckArch("re2020") && (AW_transfer_class.IsPremiumVersion() || AW_transfer_class.IsProfessionalVersion());
                _aw_acv2020_available = AW_transfer_class.CheckArch("re2020") && AW_transfer_class.IsPremiumVersion() && !AW_transfer_class.IsProfessionalVersion();
                _aw_rt2012_available = AW_transfer_class.CheckArch("rt2012") && (AW_transfer_class.IsPremiumVersion() || AW_transfer_class.IsProfessionalVersion());
                _aw_acv_available = AW_transfer_class.CheckArch("rt2012") && AW_transfer_class.IsPremiumVersion() && !AW_transfer_class.IsProfessionalVersion();
                _aw_rtex_available = true;
            }

            // These flags are set on both branches and are read by the command availability
            // classes.
            _aw_step_available = AW_transfer_class.CheckArch("step") && AW_transfer_class.IsPremiumVersion();
            _aw_stl_available = AW_transfer_class.CheckArch("stl");
            _aw_en12831_available = AW_transfer_class.CheckArch("en12831") && AW_transfer_class.IsPremiumVersion();
            _aw_premium_version = AW_transfer_class.IsPremiumVersion();
            _aw_pro_version = AW_transfer_class.IsProfessionalVersion();
            _aw_dev_version = AW_transfer_class.IsDev();

            // Visualisation starts here only outside development builds.
            if (!_aw_dev_version)
                InitVisualisation(doc_path(uidoc));

            return true;
        }

        // Reached when the link already existed, so a false result does not by itself mean
        // initialization failed.
        return false;
    }


    //------------------------------------------------------------------------------
    //                        GetDecodedFile
    //------------------------------------------------------------------------------
    public static string GetDecodedFile(string filePath)
    {
        // Without an established link the native call is skipped and an empty string is returned.
        if (AW_transfer_class is null)
        {
            Aw_Application.debug_output("AW is not established");
            return string.Empty;
        }

        string decoded_file_path = string.Empty;

        // The native side writes the result through the ref argument.
        Aw_Application.AW_transfer_class.GetDecodedFile(
            filePath,
            ref decoded_file_path);

        return decoded_file_path;
    }

    /// <summary>
    /// Fills the three ref arguments from the native side; when no link exists they are left as the
    /// caller passed them.
    /// </summary>
    public static void GetAppInfo(ref string version, ref string release, ref string appname)
    {
        if (AW_transfer_class is null)
        {
            Aw_Application.debug_output("AW is not established");
            return;
        }

        Aw_Application.AW_transfer_class.GetAppInfo(ref version, ref release, ref appname);
    }

    //------------------------------------------------------------------------------
    //                        GetAWFileName
    //------------------------------------------------------------------------------
    public static string GetAWFileName(Autodesk.Revit.DB.Document document, bool createAWDir = true, bool createBackup = true, bool deleteFileName = true, bool deleteVariants = true)
    {
        // Builds every path from the saved project location. For C:\P\House.rvt the folder is
        // C:\P\House, the returned .aw path is C:\P\House\House.aw, the backup is
        // C:\P\House\House.aw.bak and the variants folder is C:\P\House\House. An unsaved document
        // leaves all of them empty, so each file step below finds nothing and an empty string is
        // returned.
        string document_path = "";

        string aw_file_name = "";
        string AW_file = "";
        string filename = GetTitle(document);

        if (document.PathName.Length > 0)
        {
            string AWdir_name = System.IO.Path.Combine(System.IO.Path.GetDirectoryName(document.PathName), filename);
            string aw_name = filename + ".aw";

            if (createAWDir)
            {
                if (!System.IO.Directory.Exists(AWdir_name))
                {
                    try
                    {
                        System.IO.Directory.CreateDirectory(AWdir_name);
                    }
                    catch (Exception)
                    {
                        // If the folder cannot be created beside the project, a folder of the same
                        // name in the temp directory is used instead; a failure there propagates
                        // to the caller.
                        AWdir_name = System.IO.Path.Combine(System.IO.Path.GetTempPath(), filename);
                        System.IO.Directory.CreateDirectory(AWdir_name);
                    }
                }
            }

            document_path = System.IO.Path.Combine(AWdir_name, aw_name);
            AW_file = System.IO.Path.Combine(AWdir_name, filename);
            aw_file_name = document_path + ".bak";
        }

        if (createBackup)
        {
            // The old backup is removed first because File.Copy below does not overwrite an
            // existing target; if removal fails, the copy fails too and is only logged.
            if (System.IO.File.Exists(aw_file_name))
            {
                try
                {
                    System.IO.File.SetAttributes(aw_file_name, System.IO.FileAttributes.Normal);
                    System.IO.File.Delete(aw_file_name);
                }
                catch (Exception ex)
                {
                    debug_output("Could not delete " + exception_message(ex));
                }
            }
        }

        if (createBackup)
        {
            if (System.IO.File.Exists(document_path))
            {
                try
                {
                    System.IO.File.Copy(document_path, aw_file_name);
                }
                catch (Exception ex)
                {
                    debug_output("Could not move " + exception_message(ex));
                }
            }
        }

        // Runs after the backup copy, so the current .aw is kept as .bak before it is deleted.
        if (deleteFileName)
        {
            if (System.IO.File.Exists(document_path))
            {
                try
                {
                    System.IO.File.SetAttributes(document_path, System.IO.FileAttributes.Normal);
                    System.IO.File.Delete(document_path);
                }
                catch (Exception ex)
                {
                    debug_output("Could not delete " + exception_message(ex));
                }
            }
        }

        // Deletes every subfolder of the variants folder together with its contents, clearing
        // read-only attributes first because a recursive delete fails on read-only files; files
        // lying directly in the variants folder, and the folder itself, are kept.
        if (deleteVariants && System.IO.Directory.Exists(AW_file))
        {
            System.IO.DirectoryInfo[] name_AW_dirs = new System.IO.DirectoryInfo(AW_file).GetDirectories();

            for (int i = 0; i < name_AW_dirs.Length; i++)
            {
                try
                {
                    System.IO.FileInfo[] aw_files = name_AW_dirs[i].GetFiles();

                    for (int j = 0; j < aw_files.Length; j++)
                    {
                        aw_files[j].Attributes = System.IO.FileAttributes.Normal;
                    }

                    name_AW_dirs[i].Attributes = System.IO.FileAttributes.Normal;
                    name_AW_dirs[i].Delete(true);
                }
                catch (Exception ex)
                {
                    // A failure on one subfolder is logged and the loop moves on to the next.
                    debug_output("Error deleting view variants of " + exception_message(ex));
                }
            }
        }

        return document_path;
    }

    //------------------------------------------------------------------------------
    //                        UpdateEvent
    //------------------------------------------------------------------------------
    public static void UpdateEvent(string event_name, string event_data)
    {
        //invokes revit event

        _update_aw_events_handler.AddEventToUpdate(event_name, event_data);

        // The event is only queued here; Raise asks Revit to run the handler later, where the
        // queue is drained, so this callback itself makes no Revit API calls.
        _update_aw_events_event.Raise();
    }

    //------------------------------------------------------------------------------
    //                        UpdateSelection
    //------------------------------------------------------------------------------
    public static void UpdateSelection(string selection, bool add_selection)
    {
        // The lock guards the selection value and its add flag as a pair, since this runs as a
        // native callback.
        lock (_aw_selection_lock)
        {
            // The test reads the previous selection before it is overwritten: if the last value
            // was f3dmodelviewer, the new selection replaces the old one instead of being added to
            // it.
            if (_aw_selection == "f3dmodelviewer")
                _aw_add_selection = false;
            else
                _aw_add_selection = add_selection;

            _aw_selection = selection;
        }
    }

    //------------------------------------------------------------------------------
    //                        SaveAWModel
    //------------------------------------------------------------------------------
    public static bool SaveAWModel(Autodesk.Revit.DB.Document document, bool SaveAs)
    {
        if (AW_transfer_class is not null)
        {
            try
            {
                string model_path = "";
                string document_path = "";

                // The target comes from _model_path and _model_title, not from the document
                // parameter. For C:\P\House.rvt titled House it is C:\P\House\House.aw, matching
                // the layout GetAWFileName uses.
                if (_model_path.Length > 0)
                {
                    document_path = System.IO.Path.Combine(System.IO.Path.GetDirectoryName(_model_path), _model_title);

                    string filename = _model_title + ".aw";

                    model_path = System.IO.Path.Combine(document_path, filename);

                    if (!System.IO.Directory.Exists(document_path))
                    {
                        try
                        {
                            System.IO.Directory.CreateDirectory(document_path);
                        }
                        catch (Exception ex)
                        {
                            debug_output("Could not create directory " + exception_message(ex));
                            debug_output("SaveAWModel", exception_message(ex));
                            return false;
                        }
                    }
                }

                // With no recorded model path there is nothing to save.
                if (model_path.Length == 0)
                    return false;

                try
                {
                    // SaveAs selects SaveAsAWFile, otherwise SaveAWFile is used; both receive the
                    // same target path.
                    if (SaveAs) //save as
                        AW_transfer_class.SaveAsAWFile(model_path);
                    else
                        AW_transfer_class.SaveAWFile(model_path);
                }
                catch (Exception ex)
                {
                    debug_output("Could not save model " + exception_message(ex));
                    debug_output("SaveAWModel", exception_message(ex));
                    return false;
                }

                // Success is judged by the file existing afterwards; setting _open_model_available
                // then enables OpenModelAccessibilityCheck.
                if (System.IO.File.Exists(model_path))
                {
                    _open_model_available = true;
                    return true;
                }
            }
            catch (Exception ex)
            {
                debug_output("SaveAWModel" + exception_message(ex));
                debug_output("SaveAWModel", exception_message(ex));
            }
        }

        // Returned when there is no link, the save threw, or no file appeared.
        return false;
    }

    //------------------------------------------------------------------------------
    //                        GetTitle
    //------------------------------------------------------------------------------
    public static string GetTitle(Autodesk.Revit.DB.Document document)
    {
        string title = "";

        // A saved document gives its file name without extension. An unsaved one gives its Title
        // cut at the first .rvt, so Project1.rvt becomes Project1, and a title without .rvt is
        // kept whole.
        if (document.PathName.Length > 0)
        {
            title = System.IO.Path.GetFileNameWithoutExtension(document.PathName);
        }
        else
        {
            title = document.Title;

            if (title.Contains(".rvt"))
            {
                int i = title.IndexOf(".rvt");

                title = title.Substring(0, i);
            }
        }

        return title;
    }
}
