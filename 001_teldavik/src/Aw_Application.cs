/*
 * Static helpers of a Revit external application that work on shared state such as
 * _current_document, parameterBindings, the ribbon button fields and the dev-UI flag.
 * UpdateInitializedParams writes queued values into type parameters inside one transaction, then
 * passes the list to Util.DeleteList. AddDevUI adds buttons to the "AW Dev" tab panels, and
 * UpdateSyncButton picks which button the main split button shows from the model state.
 * ResetModuleSharedParameters runs two reset passes against a temporary shared parameter file and
 * restores the application's own file path when a pass succeeds. DeleteSharedParameter removes one
 * SharedParameterElement with a given GUID.
 */
using System;
using System.IO;
using System.Collections.Generic;
using System.Reflection;
using System.Linq;
using System.Runtime.InteropServices;
using System.Windows.Media.Imaging;
using System.Drawing;
using Autodesk.Revit.Attributes;
using Autodesk.Revit.DB;
using Autodesk.Revit.DB.Events;
using Autodesk.Revit.UI;


namespace teldavik
{
public partial class Aw_Application : IExternalApplication
{
    //Update the Initialized Parameters
    public static void UpdateInitializedParams()
    {
        // Returns before opening a transaction when there is no document or nothing is queued.
        if (_current_document == null || parameterBindings.Count == 0)
        {
            return;
        }

        //We need to update the Initialized Parameters
        Parameter param = null;
        // These are reused as out targets on every iteration, so a failed parse never reaches
        // SetValue because of the break that follows it.
        double dvalue = 0;
        int ivalue = 0;

        // All writes share one transaction and commit together; if SetValue throws, the using
        // block disposes the uncommitted transaction and Revit rolls it back.
        using (Transaction trans = new Transaction(_current_document, "Update Initialized Parameters"))
        {
            trans.Start();

            for (int cnt = 0; cnt < parameterBindings.Count; cnt++)
            {
                PaneInfo aw_data_list = parameterBindings[cnt];

                // Entries whose type or parameter cannot be found are skipped without any message.
                Element ele = Util.GetTypeByName(_current_document, aw_data_list.Name);

                if (ele == null)
                {
                    continue;
                }

                // The entry's PaneGuid string is passed to LookupParameter as the parameter name.
                param = ele.LookupParameter(aw_data_list.PaneGuid);

                if (param == null)
                {
                    continue;
                }

                // Position chooses how Caption is stored. Left parses it as an int, Right as a
                // double using the current culture, and Floating writes the raw string. Any other
                // position writes nothing. Example: Caption "12.5" under Left fails int.TryParse
                // and is skipped, while under Right it sets 12.5.
                switch (aw_data_list.Position)
                {
                    case DockPosition.Left:
                        {
                            if (int.TryParse(aw_data_list.Caption, out ivalue) == false)
                            {
                                break;
                            }

                            Util.SetValue(param, ivalue);
                            break;
                        }
                    case DockPosition.Right:

                        if (double.TryParse(aw_data_list.Caption, out dvalue) == false)
                        {
                            break;
                        }

                        Util.SetValue(param, dvalue);
                        break;
                    case DockPosition.Floating:
                        Util.SetValue(param, aw_data_list.Caption);
                        break;
                    default:
                        break;
                }
            }

            // Commits only after every entry has been processed.
            trans.Commit();
        }


        // Runs after the commit for the whole list, skipped entries included.
        Util.DeleteList(parameterBindings);
    }

    //Refresh Ribbon Tab to activate button changes
    public static void RefreshRibbonTab()
    {
        // Does nothing until ribbonTab has been assigned.
        if (ribbonTab != null)
        {
            Util.RedesignRibbonPanel(ribbonTab.Panels);
        }
    }

    //AddInDev UI
    public static void AddDevUI(UIApplication application)
    {
        // The flag is set before any UI is built, so later calls return early even if this one
        // fails partway through.
        if (devUiAdded == true) return;

        devUiAdded = true;

        string icon_theme = AW_Ribbons.GetIconTheme(Util.GetAddinFolder());
        string dev_tab_name = "AW Dev";

        // Panels are matched by name; if two panels share a name the later one wins, and a panel
        // that is not found stays null so its section below is skipped.
        List<RibbonPanel> ribbon_panels = application.GetRibbonPanels(dev_tab_name);

        RibbonPanel dev_panel = null;
        RibbonPanel test_panel = null;

        foreach (RibbonPanel ribbon_panel in ribbon_panels)
        {
            if(ribbon_panel.Name.Equals(_Str.Dev()))
            {
                dev_panel = ribbon_panel;
            }
            else if(ribbon_panel.Name.Equals(_Str.Test()))
            {
                test_panel = ribbon_panel;
            }
        }

//About Pulldown Context Button           
        if (_about_data_pulldown_button != null)
        {
            // The separator keeps the new Check Data entry apart from the items already in the
            // about pulldown.
            PushButtonData push_button_data = Util.CreateRibbonPanelData("_about_data_pulldown_button_",
                                                                _Str.DataCheck(), icon_theme, "data_25.ico");
            
            push_button_data.ClassName = "This is a Check Data.";

            _about_data_pulldown_button.AddSeparator();
            _about_data_pulldown_button.AddPushButton(push_button_data);
        }

//Stacked buttons on the Dev panel
        if (dev_panel != null)
        {
            dev_panel.AddSeparator();

            // AddStackedItems returns the items in the order given, so indexes 0 to 2 match the
            // three button data objects. The "as" cast yields null for any item that is not a
            // PushButton.
            IList<RibbonItem> pulldown_buttons = dev_panel.AddStackedItems
            (
                Util.CreateRibbonPanelData("_btDVL_pullDown_button4_", _Str.Dvl(), icon_theme, "DVL_20.ico"),
                Util.CreateRibbonPanelData("_btDVLINE_pullDown_button5_", _Str.Dvline(), icon_theme, "DVLINE_20.ico"),
                Util.CreateRibbonPanelData("_btILB_pullDown_button6_", "Button3", icon_theme, "ILB_20.ico")
            );

            List<PushButton> push_buttons = new List<PushButton>();
            push_buttons.Add(pulldown_buttons[0] as PushButton);
            push_buttons.Add(pulldown_buttons[1] as PushButton);
            push_buttons.Add(pulldown_buttons[2] as PushButton);

            BitmapImage push_btn1_image = null;
            // BeginInit and EndInit bracket the UriSource assignment so the bitmap loads from that
            // path. The first two buttons both get AW.png, and the third keeps only the icon from
            // its button data.
            push_btn1_image = new BitmapImage();
            push_btn1_image.BeginInit();
            push_btn1_image.UriSource = Util.GetImageUri(Util.GetAddinFolder(), @"Images_revitDev\AW.png");
            push_btn1_image.EndInit();
            push_buttons[0].ToolTip = "Development command";
            push_buttons[0].Image = push_btn1_image;

            BitmapImage push_btn2_image = null;
            push_btn2_image = new BitmapImage();
            push_btn2_image.BeginInit();
            push_btn2_image.UriSource = Util.GetImageUri(Util.GetAddinFolder(), @"Images_revitDev\AW.png");
            push_btn2_image.EndInit();
            push_buttons[1].ToolTip = "Development command";
            push_buttons[1].Image = push_btn2_image;

            push_buttons[2].ToolTip = "Development command";
        }

        if (test_panel != null)
        {
            test_panel.AddSeparator();

            // Four test buttons are added as two stacks of two, and each one launches the same
            // AccessibilityCheck command class.
            PushButtonData test_button1 = Util.CreateRibbonPanelData("Accessibility\nCheck", "Accessibility\nCheck", icon_theme, "DVL_20.ico");
            test_button1.ClassName = typeof(AccessibilityCheck).FullName;

            PushButtonData test_button2 = Util.CreateRibbonPanelData("Accessibility\nCheck 2", "Accessibility\nCheck 2", icon_theme, "test2_20.ico");
            test_button2.ClassName = typeof(AccessibilityCheck).FullName;

            test_panel.AddStackedItems(test_button1, test_button2);

            PushButtonData test_button3 = Util.CreateRibbonPanelData("Accessibility\nCheck 3", "Accessibility\nCheck 3", icon_theme, "test3_20.ico");
            test_button3.ClassName = typeof(AccessibilityCheck).FullName;

            PushButtonData test_button4 = Util.CreateRibbonPanelData("Accessibility\nCheck 4", "Accessibility\nCheck 4", icon_theme, "test4_20.ico");
            test_button4.ClassName = typeof(AccessibilityCheck).FullName;

            test_panel.AddStackedItems(test_button3, test_button4);
        }
    }

    //Update the Sync Button according to Open Model State
    public static void UpdateSyncButton()
    {
        // Priority order: an open data model shows Sync, otherwise an available open model shows
        // Load, otherwise New is shown.
        if (Sync_Aw_Data_Event.IsDataModelOpen(_current_document) == true)
        {
            AW_Ribbons.UpdateAwSplitButtonItems(_aw_main_button, _aw_sync_button);
        }
        else if (_open_model_available == true)
        {
            AW_Ribbons.UpdateAwSplitButtonItems(_aw_main_button, _aw_load_button);
        }
        else
        {
            AW_Ribbons.UpdateAwSplitButtonItems(_aw_main_button, _aw_new_button);
        }
    }
    //Destroy all attached Module Shared Parameters
    public static void ResetModuleSharedParameters(Document doc)
    {
        DefinitionFile df = null;

        // The Txt suffix is added only if it is absent, and the Ilb suffix is always added, so the
        // final name always ends with Ilb's value.
        string file_name = AW_ParamKeyLib.GetFileName();

        if (file_name.Contains(_Str.Txt()) == false)
        {
            file_name += _Str.Txt();
        }

        file_name = file_name + _Str.Ilb();
        //Remove shared parameter definition file before doing any init operations

        if (File.Exists(file_name) == true)
        {
            // Any existing file is deleted and then recreated empty, so each pass starts from a
            // file with no definitions. File errors here are ignored.
            try
            {
                File.Delete(file_name);
            }
            catch (Exception)
            {
            }
        }

        try
        {
            // Dispose closes the stream returned by File.Create so that Revit can open the file
            // afterwards.
            File.Create(file_name).Dispose();
        }
        catch (Exception)
        {
        }


        Autodesk.Revit.ApplicationServices.Application app = doc.Application;

        Util.AddAdskSharedWarningAndErrorHandler(doc);

        // The user's shared parameter file path is kept so it can be put back after each pass.
        string original_shared_parameters_file = app.SharedParametersFilename;

        // The first pass runs the resets with true, and the second pass repeats them with false
        // after the file is recreated. Both passes always run in that order.
        Transaction trans = new Transaction(doc, "1");

        try
        {

            trans.Start();
            app.SharedParametersFilename = file_name;

            df = app.OpenSharedParameterFile();

            AW_ParamKeyLib.ResetTypeParameters(doc, df, true);
            AW_ParamKeyLib.ResetInstanceParameters(doc, df, true);

            app.SharedParametersFilename = original_shared_parameters_file;
            // The temporary file is deleted here, which is why it is created again before the
            // second pass.
            File.Delete(file_name);
            trans.Commit();
        }
        catch (Exception trans_e)
        {
            // On failure the original path is not restored, the transaction is aborted, and the
            // second pass still runs.
            _Str.Out(_Str.Net() + Util.GetExceptionMessage(trans_e));
            Util.ErrorMsg(_Str.Net2(), Util.GetExceptionMessage(trans_e));
            Util.AbortTransaction(trans);
        }

        try
        {
            File.Create(file_name).Dispose();
        }
        catch (Exception)
        {
        }

        Transaction trans2 = new Transaction(doc, "2");

        try
        {
            trans2.Start();

            app.SharedParametersFilename = file_name;

            df = app.OpenSharedParameterFile();

            AW_ParamKeyLib.ResetTypeParameters(doc, df, false);
            AW_ParamKeyLib.ResetInstanceParameters(doc, df, false);

            app.SharedParametersFilename = original_shared_parameters_file;
            File.Delete(file_name);

            trans2.Commit();
        }
        catch (Exception trans_e)
        {
            _Str.Out(_Str.Net() + Util.GetExceptionMessage(trans_e));
            Util.ErrorMsg(_Str.Net2(), Util.GetExceptionMessage(trans_e));
            Util.AbortTransaction(trans2);
        }
    }

    public static bool DeleteSharedParameter(Document doc, System.Guid elementGuid)
    {
        bool return_value = false;

        try
        {
            // Every element with the GUID is collected, but the loop deletes only the first one
            // and stops, so the result is true only when one was deleted. doc.Delete needs a
            // transaction the caller has already started; without one the exception is logged and
            // false is returned.
            List<SharedParameterElement> shared_parameter_elements =
                new FilteredElementCollector(doc)
                .OfClass(typeof(SharedParameterElement))
                .Cast<SharedParameterElement>()
                .Where(element => element.GuidValue == elementGuid)
                .ToList();

            foreach (SharedParameterElement shared_parameter_element in shared_parameter_elements)
            {
                doc.Delete(shared_parameter_element.Id);
                return_value = true;
                break;
            }
        }
        catch (Exception e)
        {
            _Str.Out(_Str.Net(_Str.Net_f) + Util.GetExceptionMessage(e));
            Util.ErrorMsg(_Str.Net2(_Str.Net2_f), Util.GetExceptionMessage(e));
        }

        return return_value;
    }
}
}
