/*
 * Builds the plugin's ribbon tab: it creates or reuses the aw tab, adds thirteen panels in display
 * order, loads every icon as a BitmapImage and fills the panels with pulldown, split, stacked and
 * toggle controls. Most controls go through Revit's UI API, but toggles and some split buttons are
 * built as Autodesk.Windows items and either appended to a panel's Source.Items or swapped into
 * the RibbonRowPanel a just-added stack produced, at a fixed index. References to the selection
 * toggles, play, pause, undo, redo and view toggles go into static fields that UpdateRibbonLayout
 * later updates, so this method has to run first. Each button's AvailabilityClassName names the
 * class Revit consults to enable or grey it out.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows.Media.Imaging;
using Autodesk.Revit.UI;
using Autodesk.Windows;

namespace teldavik
{
    public partial class Aw_Application : IExternalApplication
    {

        private void CreateRibbon(UIControlledApplication application, ref Result result)
        {
            // assemblyPath is the assembly argument of every button data below, from which Revit
            // loads each command class; it is computed by p.j from ImageLoaderSource.j(), the same
            // value every icon lookup receives.
            string assemblyPath = p.j(ImageLoaderSource.j());

            // create a var containing the name of your ribbon tab
            string tab = "";
            // Every CreateRibbonPanel call below uses this tab name, so all thirteen panels land
            // in one tab.
            tab = "aw";
            try
            {
                application.CreateRibbonTab(tab);
            }
            catch
            {
                // the tab already exists (another add-in or a reload made it): the panels go into it
            }
            // ribbonTab receives the Autodesk.Windows object for the tab, giving later code access
            // outside Revit's UI API; the lookup yields null when nothing matches.
            ribbonTab = ComponentManager.Ribbon.FindTab(tab);

            // create a ribbon panel
            Autodesk.Revit.UI.RibbonPanel ribbonPanel = application.CreateRibbonPanel(tab, aib.j());
            // Panels appear left to right in creation order; ribbonPanel2 and ribbonPanel6 are
            // also reached as Autodesk.Windows panels right below.
            Autodesk.Revit.UI.RibbonPanel ribbonPanel1 = application.CreateRibbonPanel(tab, us.j());
            Autodesk.Revit.UI.RibbonPanel ribbonPanel2 = application.CreateRibbonPanel(tab, ur.j());
            Autodesk.Revit.UI.RibbonPanel ribbonPanel3 = application.CreateRibbonPanel(tab, aid.j());
            Autodesk.Revit.UI.RibbonPanel ribbonPanel4 = application.CreateRibbonPanel(tab, aie.j());
            Autodesk.Revit.UI.RibbonPanel ribbonPanel5 = application.CreateRibbonPanel(tab, aif.j());
            Autodesk.Revit.UI.RibbonPanel ribbonPanel6 = application.CreateRibbonPanel(tab, aig.j());
            Autodesk.Revit.UI.RibbonPanel ribbonPanel7 = application.CreateRibbonPanel(tab, aih.j());
            Autodesk.Revit.UI.RibbonPanel ribbonPanel8 = application.CreateRibbonPanel(tab, aii.j());
            Autodesk.Revit.UI.RibbonPanel ribbonPanel9 = application.CreateRibbonPanel(tab, aij.j());
            Autodesk.Revit.UI.RibbonPanel ribbonPanel10 = application.CreateRibbonPanel(tab, aik.j());
            Autodesk.Revit.UI.RibbonPanel ribbonPanel11 = application.CreateRibbonPanel(tab, ail.j());
            Autodesk.Revit.UI.RibbonPanel ribbonPanel12 = application.CreateRibbonPanel(tab, aim.j());

            // The row swaps below take the last entries of these panels' Source.Items right after
            // stacking into ribbonPanel2 or ribbonPanel6, so they rely on each stack appearing
            // there as a RibbonRowPanel; when an entry is not one, the as-cast yields null and
            // that swap is skipped.
            Autodesk.Windows.RibbonPanel viewRibbonPanel = ain.j(ribbonPanel2);
            Autodesk.Windows.RibbonPanel shadowRibbonPanel = ain.j(ribbonPanel6);

            // UriSource is honoured only when set between BeginInit and EndInit, which is why
            // every image below repeats this three-step pattern; _aw_off_icon becomes the upload
            // entry's image.
            _aw_icon = new BitmapImage();
            _aw_icon.BeginInit();
            _aw_icon.UriSource = ImageLoader.j(ImageLoaderSource.j(), "\\aw-on-24.png");
            _aw_icon.EndInit();

            _aw_off_icon = new BitmapImage();
            _aw_off_icon.BeginInit();
            _aw_off_icon.UriSource = ImageLoader.j(ImageLoaderSource.j(), "\\aw-off-24.png");
            _aw_off_icon.EndInit();

            // pushButtonImage becomes the large image of the first pulldown entry and
            // pushButtonImage1 the pulldown's own image.
            BitmapImage pushButtonImage = new BitmapImage();
            pushButtonImage.BeginInit();
            pushButtonImage.UriSource = ImageLoader.j(ImageLoaderSource.j(), "\\small.thermal.aw.file.32.png");
            pushButtonImage.EndInit();

            BitmapImage pushButtonImage1 = new BitmapImage();
            pushButtonImage1.BeginInit();
            pushButtonImage1.UriSource = ImageLoader.j(ImageLoaderSource.j(), "\\small.thermal.aw.file_a.32.png");
            pushButtonImage1.EndInit();

            BitmapImage pushButtonImage2 = new BitmapImage();
            pushButtonImage2.BeginInit();
            pushButtonImage2.UriSource = ImageLoader.j(ImageLoaderSource.j(), "\\small.thermal.aw.folder.32.png");
            pushButtonImage2.EndInit();

            // Create a push button to trigger a command add it to the ribbon panel.
            PushButtonData OpenModelAccessibilityCheckButtonData = new PushButtonData("Sample_Button1",
                    aio.j(), assemblyPath, "Модель для энергетической\nоценки");
            OpenModelAccessibilityCheckButtonData.AvailabilityClassName = "Help";
            OpenModelAccessibilityCheckButtonData.LargeImage = pushButtonImage;
            PushButtonData OpenModelAccessibilityCheckButtonData1 = new PushButtonData("Sample_Button2",
                    aiq.j(), assemblyPath, "Метод линейной\nинтерполяции");
            OpenModelAccessibilityCheckButtonData1.AvailabilityClassName = "Help";
            PushButtonData OpenModelAccessibilityCheckButtonData2 = new PushButtonData("Sample_Button3",
                    air.j(), assemblyPath, "Метод узлового\nпрогноза");
            OpenModelAccessibilityCheckButtonData2.AvailabilityClassName = "Help";
            PushButtonData OpenModelAccessibilityCheckButtonData3 = new PushButtonData("Sample_Button4",
                    ais.j(), assemblyPath, "Параметры\nобласти");
            OpenModelAccessibilityCheckButtonData3.AvailabilityClassName = "Help";
            PushButtonData OpenModelAccessibilityCheckButtonData4 = new PushButtonData("Sample_Button5",
                    ait.j(), assemblyPath, "Инструкция\nпо методам\nрасчета энергопотребления");
            OpenModelAccessibilityCheckButtonData4.AvailabilityClassName = "Help";
            PushButtonData OpenModelAccessibilityCheckButtonData5 = new PushButtonData("Sample_Button6",
                    aiu.j(), assemblyPath, StringLookup.Lookup("", 62445));
            OpenModelAccessibilityCheckButtonData5.AvailabilityClassName = StringLookup.Lookup("", 59267);
            PushButtonData OpenModelAccessibilityCheckButtonData6 = new PushButtonData("Sample_Button7",
                    aiv.j(), assemblyPath, "Данные в формате TRAS:\nСкорректированная\nметодика определения\nрасчетных компонентов\nпар. сопр. теплопередаче");
            OpenModelAccessibilityCheckButtonData6.AvailabilityClassName = "Help";
            // Menu order is entry 5, a separator, entries 1 to 4, another separator, then entries
            // 0 and 6, so OpenModelAccessibilityCheckButtonData, though created first, is the
            // sixth item.
            PulldownButtonData pulldownButtonData = new PulldownButtonData("ШАБЛОНЫ", aiw.j());
            pulldownButtonData.Image = pushButtonImage1;
            // AddItem returns a general RibbonItem; the as-cast keeps the PulldownButton in
            // _about_data_pulldown_button so entries can be added to it.
            _about_data_pulldown_button = ribbonPanel.AddItem(pulldownButtonData) as PulldownButton;
            _about_data_pulldown_button.AddPushButton(OpenModelAccessibilityCheckButtonData5);
            _about_data_pulldown_button.AddSeparator();
            _about_data_pulldown_button.AddPushButton(OpenModelAccessibilityCheckButtonData1);
            _about_data_pulldown_button.AddPushButton(OpenModelAccessibilityCheckButtonData2);
            _about_data_pulldown_button.AddPushButton(OpenModelAccessibilityCheckButtonData3);
            _about_data_pulldown_button.AddPushButton(OpenModelAccessibilityCheckButtonData4);
            _about_data_pulldown_button.AddSeparator();
            _about_data_pulldown_button.AddPushButton(OpenModelAccessibilityCheckButtonData);
            _about_data_pulldown_button.AddPushButton(OpenModelAccessibilityCheckButtonData6);

            // Images for the project split button; pushButtonImage7 serves two entries, the import
            // entry and the second looked-up action.
            BitmapImage pushButtonImage3 = new BitmapImage();
            pushButtonImage3.BeginInit();
            pushButtonImage3.UriSource = ImageLoader.j(ImageLoaderSource.j(), "\\new.mini.16.ico");
            pushButtonImage3.EndInit();

            BitmapImage pushButtonImage4 = new BitmapImage();
            pushButtonImage4.BeginInit();
            pushButtonImage4.UriSource = ImageLoader.j(ImageLoaderSource.j(), "\\open.mini.16.png");
            pushButtonImage4.EndInit();

            BitmapImage pushButtonImage5 = new BitmapImage();
            pushButtonImage5.BeginInit();
            pushButtonImage5.UriSource = ImageLoader.j(ImageLoaderSource.j(), "\\n.new.24.png");
            pushButtonImage5.EndInit();

            BitmapImage pushButtonImage6 = new BitmapImage();
            pushButtonImage6.BeginInit();
            pushButtonImage6.UriSource = ImageLoader.j(ImageLoaderSource.j(), "\\open.mini.16.png");
            pushButtonImage6.EndInit();

            BitmapImage pushButtonImage7 = new BitmapImage();
            pushButtonImage7.BeginInit();
            pushButtonImage7.UriSource = ImageLoader.j(ImageLoaderSource.j(), "\\save.mini.{mode}.16.png");
            pushButtonImage7.EndInit();

            BitmapImage pushButtonImage8 = new BitmapImage();
            pushButtonImage8.BeginInit();
            pushButtonImage8.UriSource = ImageLoader.j(ImageLoaderSource.j(), "\\download.hover.32.png");
            pushButtonImage8.EndInit();

            // New project, quick download and the second looked-up action use ApplicationLocked;
            // export, upload and the first looked-up action use AccessibilityCheck; import uses
            // OpenModelAccessibilityCheck, so entries of one split button are enabled
            // independently.
            PushButtonData value1 = new PushButtonData("New_Project", aja.j(),
                                        assemblyPath, "Новый проет");
            value1.AvailabilityClassName = typeof(ApplicationLocked).FullName;
            value1.Image = pushButtonImage5;

            PushButtonData FileExportData = new PushButtonData("File_Export", ajb.j(),
                    assemblyPath, "Выгрузить в AW");
            FileExportData.AvailabilityClassName = typeof(AccessibilityCheck).FullName;
            FileExportData.Image = pushButtonImage3;
            PushButtonData UploadProject = new PushButtonData("Upload_Project", ajc.j(),
                    assemblyPath, "Выгрузить");
            UploadProject.AvailabilityClassName = typeof(AccessibilityCheck).FullName;
            UploadProject.Image = _aw_off_icon;
            PushButtonData projectActionData1 = new PushButtonData(StringLookup.Lookup("", 57657), ajd.j(),
                    assemblyPath, StringLookup.Lookup("", 63585));
            projectActionData1.AvailabilityClassName = typeof(AccessibilityCheck).FullName;
            projectActionData1.Image = pushButtonImage4;
            PushButtonData ImportProject = new PushButtonData("Import_Project", aje.j(),
                    assemblyPath, "Открыть проект\nиз AW");
            ImportProject.AvailabilityClassName = typeof(OpenModelAccessibilityCheck).FullName;
            ImportProject.Image = pushButtonImage7;
            PushButtonData DownloadProject = new PushButtonData("Download_Project", ajf.j(),
                    assemblyPath, "Быстро\nзагрузить");
            DownloadProject.AvailabilityClassName = typeof(ApplicationLocked).FullName;
            DownloadProject.Image = pushButtonImage6;
            PushButtonData projectActionData2 = new PushButtonData(StringLookup.Lookup("", 62671), ajg.j(),
                    assemblyPath, StringLookup.Lookup("", 60698));
            projectActionData2.AvailabilityClassName = typeof(ApplicationLocked).FullName;
            projectActionData2.Image = pushButtonImage7;
            // With IsSynchronizedWithCurrentItem true the top face follows the last entry used;
            // before any use it shows the first entry added, new project.
            SplitButtonData NewProjectSplitButtonData = new SplitButtonData("Открыть\nили создать\nпроект", "test");
            // The new, load and sync entries are kept in fields so other code can reach them after
            // setup; the remaining four are added without a kept reference.
            _aw_main_button = ribbonPanel1.AddItem(NewProjectSplitButtonData) as Autodesk.Revit.UI.SplitButton;
            _aw_new_button = _aw_main_button.AddPushButton(value1);
            _aw_load_button = _aw_main_button.AddPushButton(ImportProject);
            _aw_main_button.AddPushButton(DownloadProject);
            _aw_sync_button = _aw_main_button.AddPushButton(FileExportData);
            _aw_main_button.AddPushButton(UploadProject);
            _aw_main_button.AddPushButton(projectActionData1);
            _aw_main_button.AddPushButton(projectActionData2);
            _aw_main_button.IsSynchronizedWithCurrentItem = true;

            // o1 goes to the "_team_" button, pushButtonImage12 to the create-or-open button and
            // pushButtonImage13 to the "_profile_" button.
            BitmapImage o1 = new BitmapImage();
            o1.BeginInit();
            o1.UriSource = ImageLoader.j(ImageLoaderSource.j(), "\\user.plus.16.png");
            o1.EndInit();

            BitmapImage pushButtonImage12 = new BitmapImage();
            pushButtonImage12.BeginInit();
            pushButtonImage12.UriSource = ImageLoader.j(ImageLoaderSource.j(), "\\upgrade.16.png");
            pushButtonImage12.EndInit();

            BitmapImage pushButtonImage22 = new BitmapImage();
            pushButtonImage22.BeginInit();
            pushButtonImage22.UriSource = ImageLoader.j(ImageLoaderSource.j(), "\\person.16.png");
            pushButtonImage22.EndInit();

            // These three buttons form one vertical stack in ribbonPanel1; AddStackedItems takes
            // two or three items, and all three use ApplicationLocked availability.
            PushButtonData pushButton10 = new PushButtonData("new_project", ajj.j(),
                assemblyPath, "Create \n or Open a project");
            pushButton10.LargeImage = pushButtonImage12;
            pushButton10.AvailabilityClassName = typeof(ApplicationLocked).FullName;

            PushButtonData pushButton1 = new PushButtonData("_team_", ajk.j(),
           assemblyPath, "Manage User roles and assign Rooms and Windows");
            pushButton1.LargeImage = o1;
            pushButton1.AvailabilityClassName = typeof(ApplicationLocked).FullName;

            BitmapImage pushButtonImage13 = new BitmapImage();
            pushButtonImage13.BeginInit();
            pushButtonImage13.UriSource = ImageLoader.j(ImageLoaderSource.j(), "\\file.invisible.24.png");
            pushButtonImage13.EndInit();

            PushButtonData pushButton11 = new PushButtonData("_profile_", ajl.j(),
                assemblyPath, "Your professional information and your Client’s list");
            pushButton11.AvailabilityClassName = typeof(ApplicationLocked).FullName;
            pushButton11.LargeImage = pushButtonImage13;

            ribbonPanel1.AddStackedItems(pushButton10, pushButton1, pushButton11);

            // Revit's UI API places ToggleButtonData only inside a radio button group; here the
            // data instead goes through SelfHolder283.j and SelfHolder310.j, and the result, cast
            // to RibbonToggleButton, is appended straight to the view panel's item list.
            ToggleButtonData ToggleButtonData0 = new ToggleButtonData("Toggle visibility AW VIEW", ajm.j(),
            assemblyPath, "Show \\ hide AW VIEW");
            ToggleButtonData0.AvailabilityClassName = typeof(AccessibilityCheck).FullName;
            ToggleButtonData0.Image = pushButtonImage8;
            // _show_hide_AW_view is the toggle UpdateRibbonLayout checks or unchecks to mirror
            // whether the AW view is visible; a failed cast leaves it null.
            _show_hide_AW_view = SelfHolder310.j(SelfHolder283.j(ToggleButtonData0)) as RibbonToggleButton;
            viewRibbonPanel.Source.Items.Add(_show_hide_AW_view);

            BitmapImage pushButtonImage14 = new BitmapImage();
            pushButtonImage14.BeginInit();
            pushButtonImage14.UriSource = ImageLoader.j(ImageLoaderSource.j(), "\\recount.mini.16.png");
            pushButtonImage14.EndInit();

            BitmapImage pushButtonImage15 = new BitmapImage();
            pushButtonImage15.BeginInit();
            pushButtonImage15.UriSource = ImageLoader.j(ImageLoaderSource.j(), "\\room.mini.16.png");
            pushButtonImage15.EndInit();

            // Stacking these two creates the row panel looked up next; the second button's slot is
            // then given to a toggle.
            PushButtonData pushButton2 = new PushButtonData(StringLookup.Lookup("", 63081), ajo.j(),
                        assemblyPath, StringLookup.Lookup("", 59293));
            pushButton2.AvailabilityClassName = StringLookup.Lookup("", 59267);
            pushButton2.LargeImage = pushButtonImage14;
            PushButtonData pushButton3 = new PushButtonData("Room recount", ajp.j(),
                        assemblyPath, "Пересчет помещений");
            pushButton3.AvailabilityClassName = StringLookup.Lookup("", 59267);
            pushButton3.LargeImage = pushButtonImage15;

            ribbonPanel2.AddStackedItems(pushButton2, pushButton3);

            // The toggle reuses all four constructor arguments of pushButton3, so the swap below
            // changes the control type and availability class but not the command.
            ToggleButtonData ToggleButtonData1 = new ToggleButtonData("Room recount", ajp.j(),
                            assemblyPath, "Пересчет помещений");
            ToggleButtonData1.AvailabilityClassName = typeof(AccessibilityCheck).FullName;
            ToggleButtonData1.LargeImage = pushButtonImage15;

            // _show_hide_results_bar_button is the toggle UpdateRibbonLayout sets from
            // _show_results_bar; Standard size with horizontal orientation fits it into a stacked
            // row instead of a large slot.
            _show_hide_results_bar_button = SelfHolder310.j(SelfHolder283.j(ToggleButtonData1)) as RibbonToggleButton;
            _show_hide_results_bar_button.Size = RibbonItemSize.Standard;
            _show_hide_results_bar_button.Orientation = System.Windows.Controls.Orientation.Horizontal;

            // Right after the stack into ribbonPanel2, the last Source item is that stack's row;
            // in a two-item row the buttons sit at indices 0 and 2 with index 1 between them, so
            // removing and inserting at 2 replaces the second button in place.
            RibbonRowPanel rowPanel = viewRibbonPanel.Source.Items.ElementAt(viewRibbonPanel.Source.Items.Count - 1) as RibbonRowPanel;
            if (rowPanel != null)
            {
                rowPanel.Items.RemoveAt(2);
                rowPanel.Items.Insert(2, _show_hide_results_bar_button);
            }

            // Seven icons fill this list; the selection toggles take indices 1, 3, 5 and 6, e.g.
            // toggle 3 gets the seventh icon.
            _aw_btn_selection_icons_list = new List<BitmapImage>();

            BitmapImage iconImage0 = new BitmapImage();
            iconImage0.BeginInit();
            iconImage0.UriSource = ImageLoader.j(ImageLoaderSource.j(), " \\image.gif");
            iconImage0.EndInit();
            _aw_btn_selection_icons_list.Add(iconImage0);

            iconImage0 = new BitmapImage();
            iconImage0.BeginInit();
            iconImage0.UriSource = ImageLoader.j(ImageLoaderSource.j(), "\\topo.iso.24.png");
            iconImage0.EndInit();
            _aw_btn_selection_icons_list.Add(iconImage0);

            iconImage0 = new BitmapImage();
            iconImage0.BeginInit();
            iconImage0.UriSource = ImageLoader.j(ImageLoaderSource.j(), "\\997.10.layers.24.png");
            iconImage0.EndInit();
            _aw_btn_selection_icons_list.Add(iconImage0);

            iconImage0 = new BitmapImage();
            iconImage0.BeginInit();
            iconImage0.UriSource = ImageLoader.j(ImageLoaderSource.j(), "\\110.orientation.3D.24.png");
            iconImage0.EndInit();
            _aw_btn_selection_icons_list.Add(iconImage0);

            iconImage0 = new BitmapImage();
            iconImage0.BeginInit();
            iconImage0.UriSource = ImageLoader.j(ImageLoaderSource.j(), "\\cube.24.png");
            iconImage0.EndInit();
            _aw_btn_selection_icons_list.Add(iconImage0);

            iconImage0 = new BitmapImage();
            iconImage0.BeginInit();
            iconImage0.UriSource = ImageLoader.j(ImageLoaderSource.j(), "\\arrow.left.right.32.png");
            iconImage0.EndInit();
            _aw_btn_selection_icons_list.Add(iconImage0);

            iconImage0 = new BitmapImage();
            iconImage0.BeginInit();
            iconImage0.UriSource = ImageLoader.j(ImageLoaderSource.j(), "\\hand.open.hover.24.png");
            iconImage0.EndInit();
            _aw_btn_selection_icons_list.Add(iconImage0);

            // Each of these two stacks yields a row whose two buttons are then swapped for
            // selection toggles built from the same lookup keys and command arguments.
            ribbonPanel2.AddStackedItems(
                    new PushButtonData(StringLookup.Lookup("", 60258), ajx.j(), assemblyPath, StringLookup.Lookup("", 58839)),
                    new PushButtonData(StringLookup.Lookup("", 63109), ajy.j(), assemblyPath, StringLookup.Lookup("", 61271)));
            ribbonPanel2.AddStackedItems(
                    new PushButtonData(StringLookup.Lookup("", 62860), ajz.j(), assemblyPath, StringLookup.Lookup("", 62177)),
                    new PushButtonData(StringLookup.Lookup("", 59308), aka.j(), assemblyPath, StringLookup.Lookup("", 58801)));

            // selectionToggleData2 matches the second stack's second button and
            // selectionToggleData3 its first, which is why the second row is filled with list
            // indices 3 and 2.
            ToggleButtonData selectionToggleData0 = new ToggleButtonData(StringLookup.Lookup("", 60258), ajx.j(),
                        assemblyPath, StringLookup.Lookup("", 58839));
            ToggleButtonData selectionToggleData1 = new ToggleButtonData(StringLookup.Lookup("", 63109), ajy.j(),
                        assemblyPath, StringLookup.Lookup("", 61271));
            ToggleButtonData selectionToggleData2 = new ToggleButtonData(StringLookup.Lookup("", 59308), aka.j(),
                        assemblyPath, StringLookup.Lookup("", 58801));
            ToggleButtonData selectionToggleData3 = new ToggleButtonData(StringLookup.Lookup("", 62860), ajz.j(),
                        assemblyPath, StringLookup.Lookup("", 62177));

            // All four toggles use AccessibilityCheck, while the push buttons they replace have no
            // availability class set.
            selectionToggleData0.AvailabilityClassName = typeof(AccessibilityCheck).FullName;
            selectionToggleData1.AvailabilityClassName = typeof(AccessibilityCheck).FullName;
            selectionToggleData2.AvailabilityClassName = typeof(AccessibilityCheck).FullName;
            selectionToggleData3.AvailabilityClassName = typeof(AccessibilityCheck).FullName;

            // The index order here is what UpdateRibbonLayout relies on when it checks exactly one
            // toggle by selection mode; adding or reordering entries changes which mode lights
            // which button.
            _btn_aw_selection_list = new List<RibbonToggleButton>();

            _btn_aw_selection_list.Add(SelfHolder310.j(SelfHolder283.j(selectionToggleData0)) as RibbonToggleButton);
            _btn_aw_selection_list.Add(SelfHolder310.j(SelfHolder283.j(selectionToggleData1)) as RibbonToggleButton);
            _btn_aw_selection_list.Add(SelfHolder310.j(SelfHolder283.j(selectionToggleData2)) as RibbonToggleButton);
            _btn_aw_selection_list.Add(SelfHolder310.j(SelfHolder283.j(selectionToggleData3)) as RibbonToggleButton);

            _btn_aw_selection_list[0].Image = _aw_btn_selection_icons_list[1];
            _btn_aw_selection_list[1].Image = _aw_btn_selection_icons_list[3];
            _btn_aw_selection_list[2].Image = _aw_btn_selection_icons_list[5];
            _btn_aw_selection_list[3].Image = _aw_btn_selection_icons_list[6];

            // Each of the four toggles gets Standard size and horizontal orientation so it fits a
            // row of a stack.
            int i = 0;
            while (i < _btn_aw_selection_list.Count)
            {
                _btn_aw_selection_list[i].Size = RibbonItemSize.Standard;
                _btn_aw_selection_list[i].Orientation = System.Windows.Controls.Orientation.Horizontal;
                i++;
            }

            // After the two stacks, Count-2 is the first stack's row and Count-1 the second's: the
            // first row gets toggles 0 and 1 at positions 0 and 2, the second gets toggles 3 and
            // 2.
            RibbonRowPanel rowPanel1 = viewRibbonPanel.Source.Items.ElementAt(viewRibbonPanel.Source.Items.Count - 2) as RibbonRowPanel;
            if (rowPanel1 != null)
            {
                rowPanel1.Items.RemoveAt(0);
                rowPanel1.Items.Insert(0, _btn_aw_selection_list[0]);
                rowPanel1.Items.RemoveAt(2);
                rowPanel1.Items.Insert(2, _btn_aw_selection_list[1]);
            }

            RibbonRowPanel rowPanel2 = viewRibbonPanel.Source.Items.ElementAt(viewRibbonPanel.Source.Items.Count - 1) as RibbonRowPanel;
            if (rowPanel2 != null)
            {
                rowPanel2.Items.RemoveAt(0);
                rowPanel2.Items.Insert(0, _btn_aw_selection_list[3]);
                rowPanel2.Items.RemoveAt(2);
                rowPanel2.Items.Insert(2, _btn_aw_selection_list[2]);
            }

            // Section-box icons: iconImage2 for the section-box toggle, iconImage1 for the step
            // box, iconImage6 for the reverse toggle and iconImage3 to iconImage5 for the three
            // axis buttons.
            BitmapImage iconImage2 = new BitmapImage();
            iconImage2.BeginInit();
            iconImage2.UriSource = ImageLoader.j(ImageLoaderSource.j(), " \\line.width.24.png");
            iconImage2.EndInit();

            BitmapImage iconImage1 = new BitmapImage();
            iconImage1.BeginInit();
            iconImage1.UriSource = ImageLoader.j(ImageLoaderSource.j(), " \\2d.24.png");
            iconImage1.EndInit();

            BitmapImage iconImage3 = new BitmapImage();
            iconImage3.BeginInit();
            iconImage3.UriSource = ImageLoader.j(ImageLoaderSource.j(), " \\3d.24.png");
            iconImage3.EndInit();

            BitmapImage iconImage4 = new BitmapImage();
            iconImage4.BeginInit();
            iconImage4.UriSource = ImageLoader.j(ImageLoaderSource.j(), " \\3d.24.png");
            iconImage4.EndInit();

            BitmapImage iconImage5 = new BitmapImage();
            iconImage5.BeginInit();
            iconImage5.UriSource = ImageLoader.j(ImageLoaderSource.j(), " \\gtree.viewtop.24.png");
            iconImage5.EndInit();

            BitmapImage iconImage6 = new BitmapImage();
            iconImage6.BeginInit();
            iconImage6.UriSource = ImageLoader.j(ImageLoaderSource.j(), " \\viewregular.24.png");
            iconImage6.EndInit();

            // The separator ends the selection rows; items added after it form the section-box
            // group.
            ribbonPanel2.AddSeparator();

            // _section_box_toggle_button is appended as its own item rather than swapped into a
            // row, and View3DAvailability governs it.
            ToggleButtonData ToggleButtonData2 = new ToggleButtonData(StringLookup.Lookup("", 60148), akg.j(),
                assemblyPath, StringLookup.Lookup("", 61391));
            ToggleButtonData2.AvailabilityClassName = typeof(View3DAvailability).FullName;
            _section_box_toggle_button = SelfHolder310.j(SelfHolder283.j(ToggleButtonData2)) as RibbonToggleButton;
            _section_box_toggle_button.Image = iconImage2;
            _section_box_toggle_button.LargeImage = iconImage2;
            viewRibbonPanel.Source.Items.Add(_section_box_toggle_button);

            // _section_box_reverse uses View3DSectionBoxAvailability, like the three axis buttons,
            // and takes the first slot of the stack built next.
            ToggleButtonData ToggleButtonData3 = new ToggleButtonData(StringLookup.Lookup("", 59886),
                    aki.j(), assemblyPath, StringLookup.Lookup("", 57928));
            ToggleButtonData3.AvailabilityClassName = typeof(View3DSectionBoxAvailability).FullName;
            _section_box_reverse = SelfHolder310.j(SelfHolder283.j(ToggleButtonData3)) as RibbonToggleButton;
            _section_box_reverse.Image = iconImage6;
            _section_box_reverse.Size = RibbonItemSize.Standard;
            _section_box_reverse.Orientation = System.Windows.Controls.Orientation.Horizontal;

            // RibbonItems keeps stack order: [0] the first text box, [1] the step box, [2] the
            // axis split button; on screen [0] is replaced by the reverse toggle, while [1] and
            // [2] are configured through the Revit objects.
            IList<Autodesk.Revit.UI.RibbonItem> RibbonItems = ribbonPanel2.AddStackedItems(
                                new TextBoxData(StringLookup.Lookup("", 60321)),
                                new TextBoxData(StringLookup.Lookup("", 59362)),
                                new SplitButtonData(StringLookup.Lookup("", 61503), StringLookup.Lookup("", 61503)));

            RibbonRowPanel rowPanel11 = viewRibbonPanel.Source.Items.ElementAt(viewRibbonPanel.Source.Items.Count - 1) as RibbonRowPanel;
            if (rowPanel11 != null)
            {
                rowPanel11.Items.RemoveAt(0);
                rowPanel11.Items.Insert(0, _section_box_reverse);
            }

            _section_box_step = RibbonItems[1] as Autodesk.Revit.UI.TextBox;
            _section_box_step.Image = iconImage1;

            Autodesk.Revit.UI.TextBox textBox = _section_box_step;
            // The step box starts with akl.j()'s value, formatted with a looked-up format string.
            double sliderValue = akl.j();

            textBox.Value = sliderValue.ToString(StringLookup.Lookup("", 60822));
            _section_box_step.Width = 80;
            // EnterPressed fires when the user confirms with Enter, not on each keystroke, so
            // OnSectionBoxStepEntered sees complete entries.
            _section_box_step.EnterPressed += Handlers.Instance.OnSectionBoxStepEntered;

            _section_box_axis = RibbonItems[2] as Autodesk.Revit.UI.SplitButton;

            // The three axis buttons share one text key but differ in command, image and tooltip;
            // CurrentButton is set to GetItems()[2], so the third button, with iconImage5, is on
            // top at start.
            PushButtonData sectionBoxAxisData0 = new PushButtonData(StringLookup.Lookup("", 59217), akp.j(),
                assemblyPath, StringLookup.Lookup("", 59766));
            sectionBoxAxisData0.AvailabilityClassName = typeof(View3DSectionBoxAvailability).FullName;
            sectionBoxAxisData0.LargeImage = iconImage3;
            sectionBoxAxisData0.ToolTip = akq.j();
            PushButtonData sectionBoxAxisData1 = new PushButtonData(StringLookup.Lookup("", 59136), aks.j(),
                assemblyPath, StringLookup.Lookup("", 59766));
            sectionBoxAxisData1.AvailabilityClassName = typeof(View3DSectionBoxAvailability).FullName;
            sectionBoxAxisData1.LargeImage = iconImage4;
            sectionBoxAxisData1.ToolTip = akt.j();
            PushButtonData sectionBoxAxisData2 = new PushButtonData(StringLookup.Lookup("", 57810), aku.j(),
                assemblyPath, StringLookup.Lookup("", 59766));
            sectionBoxAxisData2.AvailabilityClassName = typeof(View3DSectionBoxAvailability).FullName;
            sectionBoxAxisData2.LargeImage = iconImage5;
            sectionBoxAxisData2.ToolTip = akv.j();
            _section_box_axis.AddPushButton(sectionBoxAxisData0);
            _section_box_axis.AddPushButton(sectionBoxAxisData1);
            _section_box_axis.AddPushButton(sectionBoxAxisData2);
            _section_box_axis.CurrentButton = _section_box_axis.GetItems()[2];

            // ribbonPanel3 holds only this button, whose text argument comes from the same aid.j()
            // call that named that panel.
            BitmapImage areaIcon = new BitmapImage();
            areaIcon.BeginInit();
            areaIcon.UriSource = ImageLoader.j(ImageLoaderSource.j(), StringLookup.Lookup("", 63724));
            areaIcon.EndInit();
            PushButtonData areaButtonData = new PushButtonData(StringLookup.Lookup("", 59533), aid.j(),
                assemblyPath, StringLookup.Lookup("", 63367));
            areaButtonData.AvailabilityClassName = typeof(AccessibilityCheck).FullName;
            areaButtonData.Image = areaIcon;
            ribbonPanel3.AddItem(areaButtonData);

            BitmapImage stackIcon0 = new BitmapImage();
            stackIcon0.BeginInit();
            stackIcon0.UriSource = ImageLoader.j(ImageLoaderSource.j(), StringLookup.Lookup("", 57678));
            stackIcon0.EndInit();
            BitmapImage stackIcon1 = new BitmapImage();
            stackIcon1.BeginInit();
            stackIcon1.UriSource = ImageLoader.j(ImageLoaderSource.j(), StringLookup.Lookup("", 61255));
            stackIcon1.EndInit();
            BitmapImage stackIcon2 = new BitmapImage();
            stackIcon2.BeginInit();
            stackIcon2.UriSource = ImageLoader.j(ImageLoaderSource.j(), StringLookup.Lookup("", 58494));
            stackIcon2.EndInit();

            // Three stacked buttons in ribbonPanel4 take stackIcon0 to stackIcon2 in order; the
            // third uses AccessibilityCheck while the first two use a looked-up class name.
            PushButtonData stackData0 = new PushButtonData(StringLookup.Lookup("", 57880), aky.j(),
                assemblyPath, StringLookup.Lookup("", 62972));
            stackData0.AvailabilityClassName = StringLookup.Lookup("", 59267);
            stackData0.LargeImage = stackIcon0;
            PushButtonData stackData1 = new PushButtonData(StringLookup.Lookup("", 60598), akz.j(),
                assemblyPath, StringLookup.Lookup("", 59679));
            stackData1.AvailabilityClassName = StringLookup.Lookup("", 59267);
            stackData1.LargeImage = stackIcon1;
            PushButtonData stackData2 = new PushButtonData(StringLookup.Lookup("", 61918), ala.j(),
                assemblyPath, StringLookup.Lookup("", 60309));
            stackData2.AvailabilityClassName = typeof(AccessibilityCheck).FullName;
            stackData2.LargeImage = stackIcon2;
            ribbonPanel4.AddStackedItems(stackData0, stackData1, stackData2);

            BitmapImage wallPanelIcon = new BitmapImage();
            wallPanelIcon.BeginInit();
            wallPanelIcon.UriSource = ImageLoader.j(ImageLoaderSource.j(), StringLookup.Lookup("", 59614));
            wallPanelIcon.EndInit();
            // Unlike most buttons here, availability and image are set on the returned PushButton
            // after AddItem rather than on the data.
            Autodesk.Revit.UI.PushButton wallPanelButton = ribbonPanel5.AddItem(new PushButtonData(StringLookup.Lookup("", 57731),
                alb.j(), assemblyPath, StringLookup.Lookup("", 57383))) as Autodesk.Revit.UI.PushButton;
            wallPanelButton.AvailabilityClassName = StringLookup.Lookup("", 59267);
            wallPanelButton.Image = wallPanelIcon;

            // wallIcon0 to wallIcon2 become the large images of wallData0 to wallData2, the top
            // entries of the three wall split buttons.
            BitmapImage wallIcon0 = new BitmapImage();
            wallIcon0.BeginInit();
            wallIcon0.UriSource = ImageLoader.j(ImageLoaderSource.j(), StringLookup.Lookup("", 62824));
            wallIcon0.EndInit();
            BitmapImage wallIcon1 = new BitmapImage();
            wallIcon1.BeginInit();
            wallIcon1.UriSource = ImageLoader.j(ImageLoaderSource.j(), StringLookup.Lookup("", 58801));
            wallIcon1.EndInit();
            BitmapImage wallIcon2 = new BitmapImage();
            wallIcon2.BeginInit();
            wallIcon2.UriSource = ImageLoader.j(ImageLoaderSource.j(), StringLookup.Lookup("", 63122));
            wallIcon2.EndInit();

            PushButtonData wallData0 = new PushButtonData(StringLookup.Lookup("", 62261), alc.j(),
                assemblyPath, StringLookup.Lookup("", 60347));
            wallData0.AvailabilityClassName = StringLookup.Lookup("", 59267);
            wallData0.LargeImage = wallIcon0;
            PushButtonData wallData1 = new PushButtonData(StringLookup.Lookup("", 62741), ald.j(),
                assemblyPath, StringLookup.Lookup("", 60510));
            wallData1.AvailabilityClassName = StringLookup.Lookup("", 59267);
            wallData1.LargeImage = wallIcon1;
            PushButtonData wallData2 = new PushButtonData(StringLookup.Lookup("", 58892), ale.j(),
                assemblyPath, StringLookup.Lookup("", 59216));
            wallData2.AvailabilityClassName = StringLookup.Lookup("", 59267);
            wallData2.LargeImage = wallIcon2;

            // The split data are stacked in the order 1, 2, 0, so wallItems[0] is wallSplitData1's
            // button, wallItems[1] wallSplitData2's and wallItems[2] wallSplitData0's; the
            // AddPushButton calls below go by that index.
            SplitButtonData wallSplitData0 = new SplitButtonData(StringLookup.Lookup("", 59098), StringLookup.Lookup("", 63242));
            SplitButtonData wallSplitData1 = new SplitButtonData(StringLookup.Lookup("", 61025), StringLookup.Lookup("", 62234));
            SplitButtonData wallSplitData2 = new SplitButtonData(StringLookup.Lookup("", 59129), StringLookup.Lookup("", 59344));
            IList<Autodesk.Revit.UI.RibbonItem> wallItems = ribbonPanel5.AddStackedItems(wallSplitData1, wallSplitData2, wallSplitData0);

            // The check entries of these split buttons use NotStandardAccessibilityCheck, so they
            // are enabled apart from the wall action on top.
            PushButtonData wallCheckData0 = new PushButtonData(StringLookup.Lookup("", 63195), alf.j(),
                assemblyPath, StringLookup.Lookup("", 57518));
            wallCheckData0.AvailabilityClassName = typeof(NotStandardAccessibilityCheck).FullName;
            PushButtonData wallCheckData1 = new PushButtonData(StringLookup.Lookup("", 57437), alg.j(),
                assemblyPath, StringLookup.Lookup("", 63395));
            wallCheckData1.AvailabilityClassName = typeof(NotStandardAccessibilityCheck).FullName;
            _wall_set_split_button = wallItems[0] as Autodesk.Revit.UI.SplitButton;
            _wall_set_split_button.AddPushButton(wallData0);
            _wall_set_split_button.AddPushButton(wallCheckData0);
            _wall_set_split_button.AddPushButton(wallCheckData1);
            // With IsSynchronizedWithCurrentItem false the top face stays the first entry added,
            // wallData0, instead of following the last entry used; the other wall and extra split
            // buttons behave the same.
            _wall_set_split_button.IsSynchronizedWithCurrentItem = false;

            PushButtonData wallCheckData2 = new PushButtonData(StringLookup.Lookup("", 63195), alf.j(),
                assemblyPath, StringLookup.Lookup("", 60805));
            wallCheckData2.AvailabilityClassName = typeof(NotStandardAccessibilityCheck).FullName;
            Autodesk.Revit.UI.SplitButton wallSplitButton1 = wallItems[1] as Autodesk.Revit.UI.SplitButton;
            wallSplitButton1.AddPushButton(wallData1);
            wallSplitButton1.AddPushButton(wallCheckData2);
            wallSplitButton1.IsSynchronizedWithCurrentItem = false;

            PushButtonData wallCheckData3 = new PushButtonData(StringLookup.Lookup("", 59725), alf.j(),
                assemblyPath, StringLookup.Lookup("", 59039));
            wallCheckData3.AvailabilityClassName = typeof(NotStandardAccessibilityCheck).FullName;
            PushButtonData wallCheckData4 = new PushButtonData(StringLookup.Lookup("", 62648), alg.j(),
                assemblyPath, StringLookup.Lookup("", 62895));
            wallCheckData4.AvailabilityClassName = typeof(NotStandardAccessibilityCheck).FullName;
            Autodesk.Revit.UI.SplitButton wallSplitButton2 = wallItems[2] as Autodesk.Revit.UI.SplitButton;
            wallSplitButton2.AddPushButton(wallData2);
            wallSplitButton2.AddPushButton(wallCheckData3);
            wallSplitButton2.AddPushButton(wallCheckData4);
            wallSplitButton2.IsSynchronizedWithCurrentItem = false;

            // extraIcon3 loads the same file as the templates pulldown image; each extra icon goes
            // to the extraData with the same number.
            BitmapImage extraIcon0 = new BitmapImage();
            extraIcon0.BeginInit();
            extraIcon0.UriSource = ImageLoader.j(ImageLoaderSource.j(), StringLookup.Lookup("", 63343));
            extraIcon0.EndInit();
            BitmapImage extraIcon1 = new BitmapImage();
            extraIcon1.BeginInit();
            extraIcon1.UriSource = ImageLoader.j(ImageLoaderSource.j(), StringLookup.Lookup("", 60578));
            extraIcon1.EndInit();
            BitmapImage extraIcon2 = new BitmapImage();
            extraIcon2.BeginInit();
            extraIcon2.UriSource = ImageLoader.j(ImageLoaderSource.j(), StringLookup.Lookup("", 59996));
            extraIcon2.EndInit();
            BitmapImage extraIcon3 = new BitmapImage();
            extraIcon3.BeginInit();
            extraIcon3.UriSource = ImageLoader.j(ImageLoaderSource.j(), "\\small.thermal.aw.file_a.32.png");
            extraIcon3.EndInit();

            PushButtonData extraData0 = new PushButtonData(StringLookup.Lookup("", 59497), alh.j(),
                assemblyPath, StringLookup.Lookup("", 60686));
            extraData0.AvailabilityClassName = StringLookup.Lookup("", 59267);
            extraData0.LargeImage = extraIcon0;
            PushButtonData extraData1 = new PushButtonData(StringLookup.Lookup("", 58381), ali.j(),
                assemblyPath, StringLookup.Lookup("", 62286));
            extraData1.AvailabilityClassName = StringLookup.Lookup("", 59267);
            extraData1.LargeImage = extraIcon1;
            PushButtonData extraData2 = new PushButtonData(StringLookup.Lookup("", 61742), alj.j(),
                assemblyPath, StringLookup.Lookup("", 59858));
            extraData2.AvailabilityClassName = typeof(AccessibilityCheck).FullName;
            extraData2.LargeImage = extraIcon2;
            PushButtonData extraData3 = new PushButtonData(StringLookup.Lookup("", 62038), alk.j(),
                assemblyPath, StringLookup.Lookup("", 57719));
            extraData3.AvailabilityClassName = typeof(AccessibilityCheck).FullName;
            extraData3.LargeImage = extraIcon3;
            SplitButtonData extraSplitData = new SplitButtonData(StringLookup.Lookup("", 60742), StringLookup.Lookup("", 61353));

            // extraItems keeps stack order: [0] the split button that receives extraData1 and a
            // check entry, [1] the AccessibilityCheck button extraData2.
            IList<Autodesk.Revit.UI.RibbonItem> extraItems = ribbonPanel5.AddStackedItems(extraSplitData, extraData2);
            PushButtonData extraCheckData = new PushButtonData(StringLookup.Lookup("", 58516), alf.j(),
                assemblyPath, StringLookup.Lookup("", 57447));
            extraCheckData.AvailabilityClassName = typeof(NotStandardAccessibilityCheck).FullName;
            Autodesk.Revit.UI.SplitButton extraSplitButton = extraItems[0] as Autodesk.Revit.UI.SplitButton;
            extraSplitButton.AddPushButton(extraData1);
            extraSplitButton.AddPushButton(extraCheckData);
            extraSplitButton.IsSynchronizedWithCurrentItem = false;
            // Items added after AddSlideOut go into the panel's slide-out area, opened from the
            // panel title; here that is the stack of extraData0 and extraData3.
            ribbonPanel5.AddSlideOut();
            ribbonPanel5.AddStackedItems(extraData0, extraData3);

            BitmapImage iconImage2111 = new BitmapImage();
            iconImage2111.BeginInit();
            iconImage2111.UriSource = ImageLoader.j(ImageLoaderSource.j(), "\\world.hand.wave.24.png");
            iconImage2111.EndInit();

            // shadowsSettingsIcon goes to the stacked settings button and stlIcon to the first STL
            // entry.
            BitmapImage shadowsSettingsIcon = new BitmapImage();
            shadowsSettingsIcon.BeginInit();
            shadowsSettingsIcon.UriSource = ImageLoader.j(ImageLoaderSource.j(), StringLookup.Lookup("", 62786));
            shadowsSettingsIcon.EndInit();

            BitmapImage stlIcon = new BitmapImage();
            stlIcon.BeginInit();
            stlIcon.UriSource = ImageLoader.j(ImageLoaderSource.j(), StringLookup.Lookup("", 62693));
            stlIcon.EndInit();

            // The solar imagery toggle is built as an Autodesk.Windows item and becomes the face
            // of solarSplitButton; UpdateRibbonLayout later sets its checked state from the AW
            // side.
            ToggleButtonData solarImageryData = new ToggleButtonData(StringLookup.Lookup("", 57631), all.j(),
                assemblyPath, StringLookup.Lookup("", 57988));
            solarImageryData.AvailabilityClassName = StringLookup.Lookup("", 59267);
            solarImageryData.Image = iconImage2111;
            _solar_imagery_button = SelfHolder310.j(SelfHolder283.j(solarImageryData)) as RibbonToggleButton;
            _solar_imagery_button.Orientation = System.Windows.Controls.Orientation.Vertical;

            PushButtonData Propertydata = new PushButtonData(StringLookup.Lookup("", 59123), alm.j(),
                assemblyPath, StringLookup.Lookup("", 60297));
            Propertydata.AvailabilityClassName = StringLookup.Lookup("", 59267);
            PushButtonData solarViewData0 = new PushButtonData(StringLookup.Lookup("", 61652), aln.j(),
                assemblyPath, StringLookup.Lookup("", 57876));
            solarViewData0.AvailabilityClassName = typeof(View3DNotStandardAvailability).FullName;
            PushButtonData solarViewData1 = new PushButtonData(StringLookup.Lookup("", 61620), alg.j(),
                assemblyPath, StringLookup.Lookup("", 63699));
            solarViewData1.AvailabilityClassName = typeof(View3DNotStandardAvailability).FullName;

            // solarSplitButton is assembled in Autodesk.Windows with four items; IsSplit gives it
            // a separate arrow part, and with synchronisation off Current stays the imagery
            // toggle.
            RibbonSplitButton solarSplitButton = new RibbonSplitButton();
            solarSplitButton.Items.Add(_solar_imagery_button);
            solarSplitButton.Items.Add(SelfHolder310.j(SelfHolder283.j(Propertydata)));
            solarSplitButton.Items.Add(SelfHolder310.j(SelfHolder283.j(solarViewData0)));
            solarSplitButton.Items.Add(SelfHolder310.j(SelfHolder283.j(solarViewData1)));
            solarSplitButton.Current = _solar_imagery_button;
            solarSplitButton.Size = RibbonItemSize.Large;
            solarSplitButton.IsSplit = true;
            solarSplitButton.Orientation = System.Windows.Controls.Orientation.Vertical;
            solarSplitButton.IsSynchronizedWithCurrentItem = false;
            // Appended before any Revit stack goes into ribbonPanel6, so it is that panel's first
            // item and the shadow stack becomes the last one.
            shadowRibbonPanel.Source.Items.Add(solarSplitButton);

            BitmapImage cursorIcon11 = new BitmapImage();
            cursorIcon11.BeginInit();
            cursorIcon11.UriSource = ImageLoader.j(ImageLoaderSource.j(), "\\iso.24.png");
            cursorIcon11.EndInit();

            // _shadows_button is the toggle UpdateRibbonLayout syncs; it is not added alone but
            // becomes the face of the split button put into the shadow stack's row.
            ToggleButtonData ToggleButtonDatum13ew13 = new ToggleButtonData(StringLookup.Lookup("", 59169),
                    als.j(), assemblyPath, StringLookup.Lookup("", 59330));
            ToggleButtonDatum13ew13.AvailabilityClassName = StringLookup.Lookup("", 59267);
            ToggleButtonDatum13ew13.LargeImage = cursorIcon11;
            _shadows_button = SelfHolder310.j(SelfHolder283.j(ToggleButtonDatum13ew13)) as RibbonToggleButton;

            PushButtonData value4 = new PushButtonData(StringLookup.Lookup("", 62464), alt.j(),
                    assemblyPath, StringLookup.Lookup("", 58056));
            value4.AvailabilityClassName = StringLookup.Lookup("", 59267);
            SplitButtonData shadowsSplitData = new SplitButtonData(StringLookup.Lookup("", 58150), StringLookup.Lookup("", 62464));

            PushButtonData stlData0 = new PushButtonData(StringLookup.Lookup("", 57358), alu.j(),
                assemblyPath, StringLookup.Lookup("", 59077));
            stlData0.LargeImage = stlIcon;
            stlData0.AvailabilityClassName = typeof(STLAccessibilityCheck).FullName;
            PushButtonData stlData1 = new PushButtonData(StringLookup.Lookup("", 58519), alv.j(),
                assemblyPath, StringLookup.Lookup("", 60876));
            stlData1.AvailabilityClassName = typeof(STLViewPremiumAccessibilityCheck).FullName;
            PushButtonData stlData2 = new PushButtonData(StringLookup.Lookup("", 61138), alg.j(),
                assemblyPath, StringLookup.Lookup("", 61379));
            stlData2.AvailabilityClassName = typeof(STLViewPremiumAccessibilityCheck).FullName;

            SplitButtonData stlSplitData = new SplitButtonData(StringLookup.Lookup("", 60603), StringLookup.Lookup("", 58621));
            PushButtonData shadowsSettingsData = new PushButtonData(StringLookup.Lookup("", 59638), alw.j(),
                assemblyPath, StringLookup.Lookup("", 61177));
            shadowsSettingsData.AvailabilityClassName = StringLookup.Lookup("", 59267);
            shadowsSettingsData.LargeImage = shadowsSettingsIcon;

            // shadowItems keeps stack order: [0] the shadows split button, [1] the STL split
            // button, [2] the settings button; [0] gets no entries, and its place is taken by
            // ShadowsSettingsButton below.
            IList<Autodesk.Revit.UI.RibbonItem> shadowItems = ribbonPanel6.AddStackedItems(shadowsSplitData, stlSplitData, shadowsSettingsData);
            RibbonRowPanel rowPanel12 = shadowRibbonPanel.Source.Items.ElementAt(shadowRibbonPanel.Source.Items.Count - 1) as RibbonRowPanel;
            if (rowPanel12 != null)
            {
                RibbonSplitButton ShadowsSettingsButton = new RibbonSplitButton();
                ShadowsSettingsButton.Items.Add(_shadows_button);
                ShadowsSettingsButton.Items.Add(SelfHolder310.j(SelfHolder283.j(value4)));
                ShadowsSettingsButton.Current = _shadows_button;
                ShadowsSettingsButton.Size = RibbonItemSize.Standard;
                ShadowsSettingsButton.IsSplit = true;
                ShadowsSettingsButton.Orientation = System.Windows.Controls.Orientation.Vertical;
                ShadowsSettingsButton.IsSynchronizedWithCurrentItem = false;

                // Index 0 of the row is the first stacked item, so the Revit split button there is
                // swapped for the Autodesk.Windows split button holding the shadows toggle and
                // value4.
                rowPanel12.Items.RemoveAt(0);
                rowPanel12.Items.Insert(0, ShadowsSettingsButton);
            }

            // The first STL entry uses STLAccessibilityCheck and the other two
            // STLViewPremiumAccessibilityCheck, so the second and third can be disabled while the
            // first stays enabled.
            Autodesk.Revit.UI.SplitButton stlSplitButton = shadowItems[1] as Autodesk.Revit.UI.SplitButton;
            stlSplitButton.AddPushButton(stlData0);
            stlSplitButton.AddPushButton(stlData1);
            stlSplitButton.AddPushButton(stlData2);
            stlSplitButton.IsSynchronizedWithCurrentItem = false;

            // Each calculation button has its own availability class, so each calculation is
            // enabled separately; they go into ribbonPanel7 in the order created here.
            BitmapImage re2020Icon = new BitmapImage();
            re2020Icon.BeginInit();
            re2020Icon.UriSource = ImageLoader.j(ImageLoaderSource.j(), StringLookup.Lookup("", 61071));
            re2020Icon.EndInit();
            PushButtonData re2020Data = new PushButtonData(StringLookup.Lookup("", 62946), aly.j(),
                assemblyPath, StringLookup.Lookup("", 62871));
            re2020Data.AvailabilityClassName = typeof(RE2020AccessibilityCheck).FullName;
            re2020Data.Image = re2020Icon;

            BitmapImage acv2020Icon = new BitmapImage();
            acv2020Icon.BeginInit();
            acv2020Icon.UriSource = ImageLoader.j(ImageLoaderSource.j(), StringLookup.Lookup("", 58323));
            acv2020Icon.EndInit();
            PushButtonData ACV2020Data = new PushButtonData(StringLookup.Lookup("", 61993), alz.j(),
                assemblyPath, StringLookup.Lookup("", 59166));
            ACV2020Data.AvailabilityClassName = typeof(ACV2020AccessibilityCheck).FullName;
            ACV2020Data.Image = acv2020Icon;

            BitmapImage rt2012Icon = new BitmapImage();
            rt2012Icon.BeginInit();
            rt2012Icon.UriSource = ImageLoader.j(ImageLoaderSource.j(), StringLookup.Lookup("", 63491));
            rt2012Icon.EndInit();
            PushButtonData RT2012Data = new PushButtonData(StringLookup.Lookup("", 61673), ama.j(),
                assemblyPath, StringLookup.Lookup("", 62596));
            RT2012Data.AvailabilityClassName = typeof(RT2012AccessibilityCheck).FullName;
            RT2012Data.Image = rt2012Icon;

            BitmapImage acvIcon = new BitmapImage();
            acvIcon.BeginInit();
            acvIcon.UriSource = ImageLoader.j(ImageLoaderSource.j(), StringLookup.Lookup("", 60943));
            acvIcon.EndInit();
            PushButtonData ACVData = new PushButtonData(StringLookup.Lookup("", 62797), amb.j(),
                assemblyPath, StringLookup.Lookup("", 59165));
            ACVData.AvailabilityClassName = typeof(ACVAccessibilityCheck).FullName;
            ACVData.Image = acvIcon;

            BitmapImage rtExIcon = new BitmapImage();
            rtExIcon.BeginInit();
            rtExIcon.UriSource = ImageLoader.j(ImageLoaderSource.j(), StringLookup.Lookup("", 57698));
            rtExIcon.EndInit();
            // RTExData is the only calculation button whose command argument is a looked-up string
            // rather than a .j() call.
            PushButtonData RTExData = new PushButtonData(StringLookup.Lookup("", 60871), StringLookup.Lookup("", 57892),
                assemblyPath, StringLookup.Lookup("", 63521));
            RTExData.AvailabilityClassName = typeof(RTExAccessibilityCheck).FullName;
            RTExData.Image = rtExIcon;

            BitmapImage en12831Icon = new BitmapImage();
            en12831Icon.BeginInit();
            en12831Icon.UriSource = ImageLoader.j(ImageLoaderSource.j(), StringLookup.Lookup("", 62273));
            en12831Icon.EndInit();
            PushButtonData EN12831Data = new PushButtonData(StringLookup.Lookup("", 57696), amc.j(),
                assemblyPath, StringLookup.Lookup("", 57686));
            EN12831Data.AvailabilityClassName = typeof(EN12831AccessibilityCheck).FullName;
            EN12831Data.Image = en12831Icon;

            BitmapImage stdEnergyPlusIcon = new BitmapImage();
            stdEnergyPlusIcon.BeginInit();
            stdEnergyPlusIcon.UriSource = ImageLoader.j(ImageLoaderSource.j(), StringLookup.Lookup("", 57792));
            stdEnergyPlusIcon.EndInit();
            PushButtonData STDEnergyPlusData = new PushButtonData("New_Project", amd.j(),
                assemblyPath, StringLookup.Lookup("", 63597));
            STDEnergyPlusData.AvailabilityClassName = typeof(STDEnergyPlusAccessibilityCheck).FullName;
            STDEnergyPlusData.Image = stdEnergyPlusIcon;

            ribbonPanel7.AddItem(re2020Data);
            ribbonPanel7.AddItem(ACV2020Data);
            ribbonPanel7.AddItem(RT2012Data);
            ribbonPanel7.AddItem(ACVData);
            ribbonPanel7.AddItem(RTExData);
            ribbonPanel7.AddItem(EN12831Data);
            ribbonPanel7.AddItem(STDEnergyPlusData);

            BitmapImage viewIcon0 = new BitmapImage();
            viewIcon0.BeginInit();
            viewIcon0.UriSource = ImageLoader.j(ImageLoaderSource.j(), StringLookup.Lookup("", 63089));
            viewIcon0.EndInit();
            BitmapImage viewIcon1 = new BitmapImage();
            viewIcon1.BeginInit();
            viewIcon1.UriSource = ImageLoader.j(ImageLoaderSource.j(), StringLookup.Lookup("", 59191));
            viewIcon1.EndInit();
            BitmapImage viewIcon2 = new BitmapImage();
            viewIcon2.BeginInit();
            viewIcon2.UriSource = ImageLoader.j(ImageLoaderSource.j(), StringLookup.Lookup("", 63409));
            viewIcon2.EndInit();

            // viewData0 and viewData1 each get their own looked-up availability class name and sit
            // as separate items in ribbonPanel8 before the view split button.
            PushButtonData viewData0 = new PushButtonData(StringLookup.Lookup("", 59439), ame.j(),
                assemblyPath, StringLookup.Lookup("", 58163));
            viewData0.AvailabilityClassName = StringLookup.Lookup("", 59267);
            viewData0.Image = viewIcon0;
            PushButtonData viewData1 = new PushButtonData(StringLookup.Lookup("", 60424), amf.j(),
                assemblyPath, StringLookup.Lookup("", 59734));
            viewData1.AvailabilityClassName = StringLookup.Lookup("", 63732);
            viewData1.Image = viewIcon1;
            ribbonPanel8.AddItem(viewData0);
            ribbonPanel8.AddItem(viewData1);

            PushButtonData ViewNotStandardAvailabilitybuttonData = new PushButtonData(StringLookup.Lookup("", 62322), amg.j(),
                assemblyPath, StringLookup.Lookup("", 60107));
            ViewNotStandardAvailabilitybuttonData.AvailabilityClassName = typeof(ViewNotStandardAvailability).FullName;
            ViewNotStandardAvailabilitybuttonData.Image = viewIcon2;
            ViewNotStandardAvailabilitybuttonData.ToolTip = amh.j();
            PushButtonData ViewNotStandardAvailabilitybuttonData1 = new PushButtonData(StringLookup.Lookup("", 60114), alg.j(),
                assemblyPath, StringLookup.Lookup("", 59676));
            ViewNotStandardAvailabilitybuttonData1.AvailabilityClassName = typeof(ViewNotStandardAvailability).FullName;
            // Synchronisation is off, so ViewNotStandardAvailabilitybuttonData stays on top; both
            // entries share ViewNotStandardAvailability.
            SplitButtonData viewSplitData = new SplitButtonData(StringLookup.Lookup("", 63501), StringLookup.Lookup("", 61160));
            Autodesk.Revit.UI.SplitButton viewSplitButton = ribbonPanel8.AddItem(viewSplitData) as Autodesk.Revit.UI.SplitButton;
            viewSplitButton.AddPushButton(ViewNotStandardAvailabilitybuttonData);
            viewSplitButton.AddPushButton(ViewNotStandardAvailabilitybuttonData1);
            viewSplitButton.IsSynchronizedWithCurrentItem = false;

            // ribbonPanel9 holds only the report button; as with the wall panel button,
            // availability and image are set after AddItem.
            Autodesk.Revit.UI.PushButton reportButton = ribbonPanel9.AddItem(new PushButtonData(StringLookup.Lookup("", 63631),
                ami.j(), assemblyPath, StringLookup.Lookup("", 63376))) as Autodesk.Revit.UI.PushButton;
            reportButton.AvailabilityClassName = StringLookup.Lookup("", 59267);
            BitmapImage reportIcon = new BitmapImage();
            reportIcon.BeginInit();
            reportIcon.UriSource = ImageLoader.j(ImageLoaderSource.j(), StringLookup.Lookup("", 62525));
            reportIcon.EndInit();
            reportButton.Image = reportIcon;

            // Play icon indices match UpdateRibbonLayout: 0 when real time is active and no
            // simulation runs, 1 while a simulation runs, 2 when neither; the button starts with
            // index 0.
            _aw_btn_play_icon = new BitmapImage[3];
            _aw_btn_play_icon[0] = new BitmapImage();
            _aw_btn_play_icon[0].BeginInit();
            _aw_btn_play_icon[0].UriSource = ImageLoader.j(ImageLoaderSource.j(), StringLookup.Lookup("", 59256));
            _aw_btn_play_icon[0].EndInit();

            _aw_btn_play_icon[1] = new BitmapImage();
            _aw_btn_play_icon[1].BeginInit();
            _aw_btn_play_icon[1].UriSource = ImageLoader.j(ImageLoaderSource.j(), StringLookup.Lookup("", 60297));
            _aw_btn_play_icon[1].EndInit();

            _aw_btn_play_icon[2] = new BitmapImage();
            _aw_btn_play_icon[2].BeginInit();
            _aw_btn_play_icon[2].UriSource = ImageLoader.j(ImageLoaderSource.j(), StringLookup.Lookup("", 59604));
            _aw_btn_play_icon[2].EndInit();

            // Pause icon 0 marks a running simulation and 1 an idle one; the pause button starts
            // at index 1.
            _aw_btn_pause_icon = new BitmapImage[2];

            _aw_btn_pause_icon[0] = new BitmapImage();
            _aw_btn_pause_icon[0].BeginInit();
            _aw_btn_pause_icon[0].UriSource = ImageLoader.j(ImageLoaderSource.j(), "\\file.ok.24.png");
            _aw_btn_pause_icon[0].EndInit();

            _aw_btn_pause_icon[1] = new BitmapImage();
            _aw_btn_pause_icon[1].BeginInit();
            _aw_btn_pause_icon[1].UriSource = ImageLoader.j(ImageLoaderSource.j(), "\\641.radio.off.24.png");
            _aw_btn_pause_icon[1].EndInit();

            // _btn_aw_play and _btn_aw_pause are kept in static fields so UpdateRibbonLayout can
            // swap their images; ribbonPanel10 holds only these two.
            _btn_aw_play = ribbonPanel10.AddItem(new PushButtonData(StringLookup.Lookup("", 58376), amj.j(),
                assemblyPath, StringLookup.Lookup("", 62943))) as Autodesk.Revit.UI.PushButton;
            _btn_aw_play.ToolTip = amk.j();
            _btn_aw_play.AvailabilityClassName = StringLookup.Lookup("", 59267);
            _btn_aw_play.Image = _aw_btn_play_icon[0];

            _btn_aw_pause = ribbonPanel10.AddItem(new PushButtonData(StringLookup.Lookup("", 62985), amm.j(),
                assemblyPath, StringLookup.Lookup("", 61101))) as Autodesk.Revit.UI.PushButton;
            _btn_aw_pause.ToolTip = amn.j();
            _btn_aw_pause.AvailabilityClassName = StringLookup.Lookup("", 59267);
            _btn_aw_pause.Image = _aw_btn_pause_icon[1];

            // Undo and redo icons follow one rule: 0 when the step is available, 1 when not; both
            // buttons start at index 1, before UpdateRibbonLayout has asked CanUndo or CanRedo.
            _aw_btn_undo_icon = new BitmapImage[2];
            _aw_btn_undo_icon[0] = new BitmapImage();
            _aw_btn_undo_icon[0].BeginInit();
            _aw_btn_undo_icon[0].UriSource = ImageLoader.j(ImageLoaderSource.j(), "\\swipe.left.hlt.24.png");
            _aw_btn_undo_icon[0].EndInit();

            _aw_btn_undo_icon[1] = new BitmapImage();
            _aw_btn_undo_icon[1].BeginInit();
            _aw_btn_undo_icon[1].UriSource = ImageLoader.j(ImageLoaderSource.j(), StringLookup.Lookup("", 61774));
            _aw_btn_undo_icon[1].EndInit();

            _aw_btn_redo_icon = new BitmapImage[2];
            _aw_btn_redo_icon[0] = new BitmapImage();
            _aw_btn_redo_icon[0].BeginInit();
            _aw_btn_redo_icon[0].UriSource = ImageLoader.j(ImageLoaderSource.j(), StringLookup.Lookup("", 57448));
            _aw_btn_redo_icon[0].EndInit();

            _aw_btn_redo_icon[1] = new BitmapImage();
            _aw_btn_redo_icon[1].BeginInit();
            _aw_btn_redo_icon[1].UriSource = ImageLoader.j(ImageLoaderSource.j(), StringLookup.Lookup("", 57941));
            _aw_btn_redo_icon[1].EndInit();

            // RibbonIdtems[0] is the undo button and [1] the redo button, in stacking order; both
            // go to static fields for UpdateRibbonLayout.
            IList<Autodesk.Revit.UI.RibbonItem> RibbonIdtems = ribbonPanel11.AddStackedItems(
                    new PushButtonData(StringLookup.Lookup("", 61471), amo.j(), assemblyPath, StringLookup.Lookup("", 62285)),
                    new PushButtonData(StringLookup.Lookup("", 58799), amp.j(), assemblyPath, StringLookup.Lookup("", 59852)));
            _btn_aw_undo = RibbonIdtems[0] as Autodesk.Revit.UI.PushButton;
            _btn_aw_undo.ToolTip = amq.j();
            _btn_aw_undo.AvailabilityClassName = StringLookup.Lookup("", 59267);
            _btn_aw_undo.LargeImage = _aw_btn_undo_icon[1];
            _btn_aw_redo = RibbonIdtems[1] as Autodesk.Revit.UI.PushButton;
            _btn_aw_redo.ToolTip = amr.j();
            _btn_aw_redo.AvailabilityClassName = StringLookup.Lookup("", 59267);
            _btn_aw_redo.LargeImage = _aw_btn_redo_icon[1];

            // Small and large file icons pair by number, e.g. fileIcon1 with fileLargeIcon1 on
            // fileData0.
            BitmapImage fileIcon0 = new BitmapImage();
            fileIcon0.BeginInit();
            fileIcon0.UriSource = ImageLoader.j(ImageLoaderSource.j(), "\\new.mini.16.ico");
            fileIcon0.EndInit();
            BitmapImage fileIcon1 = new BitmapImage();
            fileIcon1.BeginInit();
            fileIcon1.UriSource = ImageLoader.j(ImageLoaderSource.j(), "\\open.mini.16.png");
            fileIcon1.EndInit();
            BitmapImage fileIcon2 = new BitmapImage();
            fileIcon2.BeginInit();
            fileIcon2.UriSource = ImageLoader.j(ImageLoaderSource.j(), "\\small.thermal.aw.file_a.32.png");
            fileIcon2.EndInit();
            BitmapImage fileLargeIcon0 = new BitmapImage();
            fileLargeIcon0.BeginInit();
            fileLargeIcon0.UriSource = ImageLoader.j(ImageLoaderSource.j(), StringLookup.Lookup("", 63211));
            fileLargeIcon0.EndInit();
            BitmapImage fileLargeIcon1 = new BitmapImage();
            fileLargeIcon1.BeginInit();
            fileLargeIcon1.UriSource = ImageLoader.j(ImageLoaderSource.j(), StringLookup.Lookup("", 63022));
            fileLargeIcon1.EndInit();
            BitmapImage fileLargeIcon2 = new BitmapImage();
            fileLargeIcon2.BeginInit();
            fileLargeIcon2.UriSource = ImageLoader.j(ImageLoaderSource.j(), StringLookup.Lookup("", 63646));
            fileLargeIcon2.EndInit();

            // The file buttons set no AvailabilityClassName, unlike most other buttons in this
            // tab.
            Autodesk.Revit.UI.PushButton fileButton = ribbonPanel12.AddItem(new PushButtonData(StringLookup.Lookup("", 58859),
                ams.j(), assemblyPath, StringLookup.Lookup("", 62818))) as Autodesk.Revit.UI.PushButton;
            fileButton.Image = fileIcon0;
            fileButton.LargeImage = fileLargeIcon0;
            fileButton.ToolTip = amt.j();

            // fileData0 takes its text from DefaultFileNameProvider.j(); stacking the two entries
            // leaves ribbonPanel12 with one single button followed by a two-item stack.
            PushButtonData fileData0 = new PushButtonData(StringLookup.Lookup("", 60397), DefaultFileNameProvider.j(),
                assemblyPath, StringLookup.Lookup("", 60680));
            fileData0.Image = fileIcon1;
            fileData0.LargeImage = fileLargeIcon1;
            fileData0.ToolTip = amv.j();
            PushButtonData fileData1 = new PushButtonData(StringLookup.Lookup("", 58471), amw.j(),
                assemblyPath, StringLookup.Lookup("", 59737));
            fileData1.Image = fileIcon2;
            fileData1.LargeImage = fileLargeIcon2;
            fileData1.ToolTip = amx.j();
            ribbonPanel12.AddStackedItems(fileData0, fileData1);
        }
    }
}
