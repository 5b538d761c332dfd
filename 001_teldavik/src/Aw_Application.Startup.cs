/*
 * Startup half of a Revit external application: OnStartup finds the install folder, prepends it
 * and its resources folder to an environment variable, registers two warning failure definitions,
 * subscribes to document events, may switch the thread culture, loads an icon, sets a thread
 * keyboard hook, and builds the ribbon and two dockable panes. When a document is opened or
 * created and _is_cancel_open_document does not reject it, one transaction fills empty zone flags
 * on spatial elements and another binds five hidden material shared parameters through a temporary
 * shared parameter file. Static fields (_icon, the parameter GUIDs, the failure ids) are shared
 * across the partial class. OnStartup must set _guid_material_category_parameter before any
 * document event reaches UpdateSharedParams. ShowMessage and AskMessage are static modal WinForms
 * dialogs that use _icon.
 */
using Autodesk.Revit.Attributes;
using Autodesk.Revit.DB;
using Autodesk.Revit.DB.Events;
using Autodesk.Revit.UI;
using AWLink;
using InterLinkRevit;
using Microsoft.Win32;
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.Drawing;
using System.Globalization;
using System.IO;
using System.Reflection;
using System.Runtime.InteropServices;
using System.Threading;
using System.Windows.Forms;
using WinForms = System.Windows.Forms;
using Form = System.Windows.Forms.Form;
using Panel = System.Windows.Forms.Panel;
using Label = System.Windows.Forms.Label;

namespace teldavik
{
    public partial class Aw_Application : IExternalApplication
    {
        /// <summary>
        /// Refreshes shared state first: the site latitude and longitude, _current_document, and
        /// _open_model_available, which is cleared here and set again only by the file check below.
        /// For each spatial element whose zone type parameter exists but has no value, the unheated
        /// and regular surface parameters are set to 0. Elements whose zone type already has a
        /// value are left alone.
        /// </summary>
        private void UpdateRoomParameters(Autodesk.Revit.DB.Document doc)
        {
            _project_location_latitude = doc.ActiveProjectLocation.GetSiteLocation().Latitude;
            _project_location_longitude = doc.ActiveProjectLocation.GetSiteLocation().Longitude;
            _current_document = doc;
            _open_model_available = false;

            // SpatialElement is the Revit base class of rooms, spaces and areas, so all three are
            // collected.
            ICollection<Autodesk.Revit.DB.ElementId> elements = new FilteredElementCollector(doc).WherePasses(new ElementClassFilter(typeof(Autodesk.Revit.DB.SpatialElement))).ToElementIds();
            if (elements.Count > 0)
            {
                // A transaction is opened only when there is at least one element, so a document
                // with no spatial elements is never modified here.
                Transaction transaction = new Transaction(doc, StringLookup.Lookup("", 59426));
                try
                {
                    transaction.Start();
                    foreach (Autodesk.Revit.DB.ElementId elementId in elements)
                    {
                        Autodesk.Revit.DB.Parameter param = null;
                        if (!(doc.GetElement(elementId) is Autodesk.Revit.DB.SpatialElement spatialElement))
                        {
                            continue;
                        }

                        param = spatialElement.get_Parameter(Aw_Application._guid_zone_type_room_parameter);
                        if (param != null)
                        {
                            // Only an element whose zone type was never set gets its two flags set
                            // to 0. A missing flag parameter is skipped rather than treated as an
                            // error.
                            if (!param.HasValue)
                            {
                                param = spatialElement.get_Parameter(Aw_Application._guid_unheated_space_room_parameter);
                                if (param != null)
                                {
                                    param.Set(0);
                                }
                                param = spatialElement.get_Parameter(Aw_Application._guid_regular_surface_room_parameter);
                                if (param != null)
                                {
                                    param.Set(0);
                                }
                            }
                        }
                    }
                }
                catch (Exception ex)
                {
                    transaction.RollBack();
                    TaskDialog.Show("Check parameters of the room", ex.ToString());
                }
                finally
                {
                    // Commits only on the success path. After RollBack in the catch the status is
                    // no longer Started, so a failing loop leaves the document unchanged.
                    if (transaction.GetStatus() == TransactionStatus.Started)
                    {
                        transaction.Commit();
                    }
                }
            }

            // A document that has never been saved has an empty PathName, so _open_model_available
            // stays false and no default 3D step runs.
            if (doc.PathName.Length <= 0)
            {
                return;
            }
            string path = Path.GetDirectoryName(doc.PathName);
            string title = doc.Title;
            // For a document saved as C:\Projects\House.rvt with title House, templateName is
            // C:\Projects\House. The model file is looked for inside that folder as House followed
            // by the looked-up suffix.
            string templateName = Path.Combine(path, title);
            string modelFileName = title + StringLookup.Lookup("", 63639);
            if (File.Exists(Path.Combine(templateName, modelFileName)))
            {
                _open_model_available = true;
            }
            // Runs for every saved document, whether or not the model file was found.
            doc.CreateDefault3d(templateName, false);
        }

        /// <summary>
        /// Reports failure through the ref result rather than by throwing. OnStartup stops at once
        /// on anything but Succeeded. A null install location fails without showing a dialog, while
        /// an exception shows one.
        /// </summary>
        private void ResolveResourcePaths(ref Result result)
        {
            try
            {
                string location = "";
                object installLocation = GetInstallLocation();
                if (installLocation == null)
                {
                    result = Result.Failed;
                    return;
                }
                location = installLocation.ToString();
                // The suffix is ensured at the end before the directory part is taken. Stored
                // locations with and without it therefore yield the same dll_path.
                if (!location.EndsWith(StringLookup.Lookup("", 60050)))
                {
                    location = location + StringLookup.Lookup("", 60050);
                }
                dll_path = Path.GetDirectoryName(location);
                string resourcesPath = Path.Combine(dll_path, StringLookup.Lookup("", 61951));
                string environmentPath = Environment.GetEnvironmentVariable(StringLookup.Lookup("", 61365));
                // Prepends dll_path and the resources folder to the variable's current value,
                // joined by the looked-up separator. string.Concat treats an unset (null) variable
                // as empty. SetEnvironmentVariable without a target changes only the current
                // process.
                environmentPath = string.Concat(new string[] { dll_path, StringLookup.Lookup("", 62282), resourcesPath, StringLookup.Lookup("", 62282), environmentPath });
                Environment.SetEnvironmentVariable(StringLookup.Lookup("", 61365), environmentPath);
                qtconf_rcc_file = GetQtConfRccFile();
            }
            catch (Exception ex)
            {
                result = Result.Failed;
                Console.WriteLine(StringLookup.Lookup("", 63078) + ex.Message);
                TaskDialog.Show(StringLookup.Lookup("", 57364), ex.Message);
            }
        }

        /// <summary>
        /// Steps run in a fixed order. A path failure returns before anything is registered. A
        /// failure-definition error marks the result Failed but startup continues. An
        /// event-subscription error returns Failed at once, skipping culture, icon, hook, ribbon
        /// and panes.
        /// </summary>
        public Result OnStartup(UIControlledApplication application)
        {
            Result result = Result.Succeeded;
            this.ResolveResourcePaths(ref result);
            if (result != Result.Succeeded)
            {
                return result;
            }
            try
            {
                // The material category GUID is kept in a static field for UpdateSharedParams. The
                // local docconf_customParameters_interiorWallUnload becomes the interior wall
                // warning id, and the local _guid_insulation_category_parameter becomes the
                // invalid thermal properties id.
                Aw_Application._guid_material_category_parameter = new System.Guid(StringLookup.Lookup("\0\0\0\0ྀĈ࿀ĉ࿀ࡀĊྀကđ࿀ࡀڀ߀ċ࿀ĉကڀ࿀ࡀ࿀ڀ࿀đ࿀࿀", 63255));
                System.Guid docconf_customParameters_interiorWallUnload = new System.Guid(StringLookup.Lookup("\0\0\0\0ࡀĈༀĉༀᣀĊࡀကࡀࣀဋࣀဠဂ", 59706));
                System.Guid _guid_insulation_category_parameter = new System.Guid(StringLookup.Lookup("\0\0\0\0ࡀीࡀहࡀငࡀطࡀउࡀಀܠ", 62239));
                Aw_Application._id_interior_wall_warning = new FailureDefinitionId(docconf_customParameters_interiorWallUnload);
                Aw_Application._id_material_invalid_thermal_properties = new FailureDefinitionId(_guid_insulation_category_parameter);
                // Revit accepts CreateFailureDefinition only while the application is starting up,
                // which is why both warnings are registered here.
                FailureDefinition.CreateFailureDefinition(Aw_Application._id_material_invalid_thermal_properties, FailureSeverity.Warning, Properties.Resources.MaterialInvalidThermalPropertiesMessage);
                FailureDefinition.CreateFailureDefinition(Aw_Application._id_interior_wall_warning, FailureSeverity.Warning, Properties.Resources.InteriorWallWarningMessage);
            }
            catch (Exception ex)
            {
                TaskDialog.Show("Register DocConf Error", ex.Message);
                result = Result.Failed;
            }

            try
            {
                application.ControlledApplication.DocumentOpening += new System.EventHandler<Autodesk.Revit.DB.Events.DocumentOpeningEventArgs>(this.application_DocumentOpening);
                application.ControlledApplication.DocumentOpened += new System.EventHandler<Autodesk.Revit.DB.Events.DocumentOpenedEventArgs>(this.application_DocumentOpened);
                application.ControlledApplication.DocumentCreated += new System.EventHandler<Autodesk.Revit.DB.Events.DocumentCreatedEventArgs>(this.application_DocumentCreated);
            }
            catch (Exception)
            {
                return Result.Failed;
            }

            var language = application.ControlledApplication.Language;
            // Only a French Revit session changes the culture of the current thread. If the
            // looked-up culture name is rejected, the thread keeps its existing culture.
            if (language.Equals(Autodesk.Revit.ApplicationServices.LanguageType.French))
            {
                try
                {
                    Thread.CurrentThread.CurrentCulture = new CultureInfo(StringLookup.Lookup("", 59197));
                    Thread.CurrentThread.CurrentUICulture = new CultureInfo(StringLookup.Lookup("", 59197));
                }
                catch (CultureNotFoundException) { }
                catch (ArgumentException) { }
            }

            var icon = (Bitmap)System.Drawing.Image.FromStream(Assembly.GetExecutingAssembly().GetManifestResourceStream(StringLookup.Lookup("", 60521)));
            // _icon is cleared before it is rebuilt from the bitmap's handle. ShowMessage and
            // AskMessage assign it to their forms.
            _icon = null;
            if (icon != null)
            {
                _icon = Icon.FromHandle(icon.GetHicon());
            }

            // A system without the Win32 hook API sets no hook.
            try
            {
                this.InstallKeyboardHook();
            }
            catch (DllNotFoundException) { }
            catch (EntryPointNotFoundException) { }

            // InitializePlugin and CreateRibbonPanel receive the same result by ref and may
            // downgrade it. The panes below are still created, and that final value is what Revit
            // receives.
            this.InitializePlugin(application, ref result);

            this.CreateRibbonPanel(application, ref result);

            // Fixed GUIDs give the two dockable panes the same ids in every session. They are
            // stored before AWBar.Create and AWMainWindow.Create run.
            _aw_bar_guid = new DockablePaneId(new System.Guid("3c7adc25-56d9-4bcc-b14f-bcf3d72f2084"));
            _aw_main_window_guid = new DockablePaneId(new System.Guid("897dbe4e-759f-4680-b357-68a110abe5ae"));
            AWBar.Create(application);
            AWMainWindow.Create(application);

            return result;
        }

        /// <summary>
        /// Always reports Succeeded, even when no hook could be stopped.
        /// </summary>
        public Result OnShutdown(UIControlledApplication application)
        {
            Result result = Result.Succeeded;
            // A system without the Win32 hook API has no hook to remove.
            try
            {
                this.StopMouseHook();
            }
            catch (DllNotFoundException) { }
            catch (EntryPointNotFoundException) { }
            return result;
        }

        public void CreateRibbonPanel(UIControlledApplication application, ref Result result)
        {
            CreateRibbon(application, ref result);
        }

        /// <summary>
        /// Fires before the document exists, so only view images are refreshed and no document work
        /// happens here.
        /// </summary>
        public void application_DocumentOpening(object sender, DocumentOpeningEventArgs args)
        {
            WindowsProvider.UpdateViewImages();
        }

        /// <summary>
        /// Opened documents get the same two transactions as created ones, room flags first and
        /// shared parameters second, plus the buttons for results from an existing folder.
        /// </summary>
        public void application_DocumentOpened(object sender, DocumentOpenedEventArgs args)
        {
            if (_is_cancel_open_document(args.Document))
            {
                return;
            }
            this.UpdateRoomParameters(args.Document);
            this.CreateSharedParameters(args.Document);
            add_buttons_showing_results_from_aw_existing_folder();
        }

        public void application_DocumentCreated(object sender, DocumentCreatedEventArgs args)
        {
            if (_is_cancel_open_document(args.Document))
            {
                return;
            }
            this.UpdateRoomParameters(args.Document);
            this.CreateSharedParameters(args.Document);
        }

        /// <summary>
        /// Must run inside an open transaction on doc. It creates the group "Fentelin" in parafile
        /// and five hidden, non-user-modifiable definitions with fixed GUIDs, all bound as instance
        /// parameters to the Materials category. An unbound definition is inserted. A bound one is
        /// unbound and its SharedParameterElement deleted only when remove is true. With remove
        /// false, existing bindings are left untouched.
        /// </summary>
        public static void UpdateSharedParams(Autodesk.Revit.DB.Document doc, DefinitionFile parafile, bool remove)
        {
            Autodesk.Revit.ApplicationServices.Application application = doc.Application;
            BindingMap parameterBindings = doc.ParameterBindings;

            Category category = doc.Settings.Categories.get_Item(BuiltInCategory.OST_Materials);
            CategorySet categorySet = application.Create.NewCategorySet();
            categorySet.Insert(category);
            // One instance binding on the Materials category is shared by all five parameters.
            InstanceBinding instanceBinding_material_category = application.Create.NewInstanceBinding(categorySet);
            DefinitionGroup definitionGroup = parafile.Groups.Create("Fentelin");

            //Material category parameter (an index: every reader and writer takes it as an integer)
            ExternalDefinitionCreationOptions option = new ExternalDefinitionCreationOptions(
                "Category", SpecTypeId.Int.Integer);
            // The fixed GUID is what ties this definition to the same parameter in every document.
            // The remove branch finds the element to delete by this GUID.
            option.GUID = Aw_Application._guid_material_category_parameter;
            option.UserModifiable = false;
            option.Visible = false;
            Definition definition1 = definitionGroup.Definitions.Create(option);

            if (!parameterBindings.Contains(definition1))
            {
                // GroupTypeId.General places the parameter in the General group of the properties
                // palette.
                parameterBindings.Insert(definition1, instanceBinding_material_category, GroupTypeId.General);
            }
            else if (remove)
            {
                parameterBindings.Remove(definition1);
                doc.Delete(SharedParameterElement.Lookup(doc, option.GUID).Id);
            }

            //Insulation material
            ExternalDefinitionCreationOptions option1 = new ExternalDefinitionCreationOptions(
                "isRT12InsulationMaterial",
                Autodesk.Revit.DB.SpecTypeId.Boolean.YesNo);
            // Yes/No parameter, stored by Revit as an integer 0 or 1.
            option1.GUID = Aw_Application._guid_is_rt12_insulation_material_parameter;
            option1.UserModifiable = false;
            option1.Visible = false;
            Definition definition2 = definitionGroup.Definitions.Create(option1);

            if (!parameterBindings.Contains(definition2))
            {
                parameterBindings.Insert(definition2, instanceBinding_material_category, GroupTypeId.General);
            }
            else if (remove)
            {
                parameterBindings.Remove(definition2);
                doc.Delete(SharedParameterElement.Lookup(doc, option1.GUID).Id);
            }

            ExternalDefinitionCreationOptions option2 = new ExternalDefinitionCreationOptions(
                "textureMaterial",
                SpecTypeId.String.Text);
            // Text parameter holding a string per material.
            option2.GUID = Aw_Application._guid_texture_material_parameter;
            option2.UserModifiable = false;
            option2.Visible = false;
            Definition definition3 = definitionGroup.Definitions.Create(option2);

            if (!parameterBindings.Contains(definition3))
            {
                parameterBindings.Insert(definition3, instanceBinding_material_category, GroupTypeId.General);
            }
            else if (remove)
            {
                parameterBindings.Remove(definition3);
                doc.Delete(SharedParameterElement.Lookup(doc, option2.GUID).Id);
            }

            ExternalDefinitionCreationOptions option3 = new ExternalDefinitionCreationOptions(
                "isHomogeneousMaterial",
                Autodesk.Revit.DB.SpecTypeId.Boolean.YesNo);
            // Second Yes/No flag, bound exactly like the insulation flag.
            option3.GUID = Aw_Application._guid_homogeneous_material_parameter;
            option3.UserModifiable = false;
            option3.Visible = false;
            Definition definition4 = definitionGroup.Definitions.Create(option3);

            if (!parameterBindings.Contains(definition4))
            {
                parameterBindings.Insert(definition4, instanceBinding_material_category, GroupTypeId.General);
            }
            else if (remove)
            {
                parameterBindings.Remove(definition4);
                doc.Delete(SharedParameterElement.Lookup(doc, option3.GUID).Id);
            }

            ExternalDefinitionCreationOptions option4 = new ExternalDefinitionCreationOptions(
                "thicknessMaterial",
                SpecTypeId.Length);
            // Length parameters hold Revit internal units (feet), so a 200 mm thickness is stored
            // as about 0.656.
            option4.GUID = Aw_Application._guid_thickness_material_parameter;
            option4.UserModifiable = false;
            option4.Visible = false;
            Definition definition5 = definitionGroup.Definitions.Create(option4);

            if (!parameterBindings.Contains(definition5))
            {
                parameterBindings.Insert(definition5, instanceBinding_material_category, GroupTypeId.General);
            }
            else if (remove)
            {
                parameterBindings.Remove(definition5);
                doc.Delete(SharedParameterElement.Lookup(doc, option4.GUID).Id);
            }
        }

        /// <summary>
        /// Revit reads shared definitions only from the application-wide SharedParametersFilename.
        /// This method points it at a fresh temp file, opens that file, binds the parameters with
        /// remove false, then restores the user's file name and deletes the temp file. All of this
        /// runs inside one transaction, because binding changes the document.
        /// </summary>
        public void CreateSharedParameters(Autodesk.Revit.DB.Document doc)
        {
            Transaction transaction = new Transaction(doc, StringLookup.Lookup("/\0\0ྀख/ྀڠ/", 58487));
            try
            {
                transaction.Start();
                string file = Path.GetTempPath();
                // Makes sure the temp directory ends with the looked-up suffix before the
                // file-name part is appended.
                if (!file.EndsWith(StringLookup.Lookup("\u008c\u0090\u008a\u008e\u0090\u008a\u008e", 58041)))
                {
                    file = file + StringLookup.Lookup("\u008c\u0090\u008a\u008e\u0090\u008a\u008e", 58041);
                }
                file = file + StringLookup.Lookup("\u008c๐\u008a\u008eⰐ\u008a\u008eᣐ\u008a᱐ႠᥐႠᥐㅐ࿐ࡐတ\u0e50\u008a\u008e᱐ㅐ\u008a\u008eⰐᣐ\u008aዐႠᥐㅐ࿐ࡐါᢐႠ᱐ၰග\u008a\u008eᣐႠᥐࡐᥐႠᥐㅐ࿐ResShLibrary.txtɐ\u008c༠", 61179);
                // An existing temp file is deleted and recreated empty, so UpdateSharedParams
                // always starts from a definition file with no groups. Errors in this cleanup are
                // ignored.
                if (System.IO.File.Exists(file))
                {
                    try
                    {
                        System.IO.File.Delete(file);
                    }
                    catch (Exception) { }
                }
                try
                {
                    System.IO.FileStream file1 = System.IO.File.Create(file);
                    file1.Close();
                }
                catch (Exception) { }
                Autodesk.Revit.ApplicationServices.Application application = doc.Application;
                BindingMap bindingMap = doc.ParameterBindings;
                string text = application.SharedParametersFilename;
                application.SharedParametersFilename = file;
                DefinitionFile definitionFile = application.OpenSharedParameterFile();
                Aw_Application.UpdateSharedParams(doc, definitionFile, false);
                // Restores the user's shared parameter file so their own setting is unchanged
                // after the call.
                application.SharedParametersFilename = text;
                System.IO.File.Delete(file);
            }
            catch (Exception ex)
            {
                // RollBack discards any bindings already inserted. The finally block then sees a
                // non-Started status and does not commit.
                transaction.RollBack();
                TaskDialog.Show("Preferences settings files", ex.ToString());
            }
            finally
            {
                if (transaction.GetStatus() == TransactionStatus.Started)
                {
                    transaction.Commit();
                }
            }
        }

        /// <summary>
        /// Shows a modal box with one OK button. The label wraps at 350 pixels wide because its
        /// MaximumSize height of 0 means unlimited.
        /// </summary>
        public static void ShowMessage(string message)
        {
            var form = new Form();
            var tableLayoutPanel = new TableLayoutPanel();
            var messageLebel = new Label();

            #region configure the Form

            form.Text = StringLookup.Lookup("", 60355);
            form.MaximizeBox = false;
            form.MinimizeBox = false;
            form.ShowInTaskbar = false;
            form.FormBorderStyle = FormBorderStyle.FixedSingle;
            form.StartPosition = FormStartPosition.CenterScreen;
            form.Icon = _icon;
            tableLayoutPanel.Dock = DockStyle.Fill;
            tableLayoutPanel.ColumnCount = 1;
            tableLayoutPanel.RowCount = 3;
            form.Controls.Add(tableLayoutPanel);

            #endregion

            messageLebel.Text = message;
            messageLebel.Anchor = AnchorStyles.Left;
            messageLebel.AutoSize = true;
            messageLebel.MaximumSize = new System.Drawing.Size(350, 0);
            messageLebel.BorderStyle = BorderStyle.Fixed3D;
            messageLebel.TextAlign = ContentAlignment.MiddleLeft;
            // Forces an auto-size layout so the label's Size below reflects the wrapped text
            // height.
            messageLebel.PerformLayout();
            messageLebel.Padding = new Padding(10);
            tableLayoutPanel.Controls.Add(messageLebel);

            Button buttonOk = new Button();
            buttonOk.Dock = DockStyle.Right;
            buttonOk.Text = StringLookup.Lookup("", 61525);
            buttonOk.DialogResult = DialogResult.OK;
            form.AcceptButton = buttonOk;
            tableLayoutPanel.Controls.Add(buttonOk);

            // A tall message sizes the form to fit. For example, a 100 px label plus a 23 px
            // button plus 80 gives a 400 x 203 form. A shorter message gets a fixed 350 x 60 label
            // in a 400 x 175 form.
            if (messageLebel.Size.Height >= 60)
            {
                int height = messageLebel.Size.Height + buttonOk.Size.Height + 80;
                form.Size = new System.Drawing.Size(400, height);
            }
            else
            {
                messageLebel.AutoSize = false;
                messageLebel.Size = new System.Drawing.Size(350, 60);
                form.Size = new System.Drawing.Size(400, 175);
            }

            form.ShowDialog();
        }

        /// <summary>
        /// Returns true only when the OK or Yes button closes the form. Cancel, No, Escape or
        /// closing the window all return false. isYesNo switches the button captions between
        /// Russian Yes/No and OK/Cancel.
        /// </summary>
        public static bool AskMessage(string message, bool isYesNo = false)
        {
            var form = new Form();
            var tableLayoutPanel = new TableLayoutPanel();
            var messageLebel = new Label();

            #region configure the Form

            form.Text = StringLookup.Lookup("GIRu/́ࠄ࣠ࢀКްର顨੾եٻŒ傮䙎䆠唜㔾徐恚족畠ะಮᝬআಾឨŒ崐䍬煠愚歬ಠȠ惚粬樚怠汾嶰ෆૐଊข̀勮ᝬ்ಾȈ澾사䏂⤦တേՄẀ缮甠廖", 63056);
            form.MaximizeBox = false;
            form.MinimizeBox = false;
            form.ShowInTaskbar = false;
            form.FormBorderStyle = FormBorderStyle.FixedSingle;
            form.StartPosition = FormStartPosition.CenterScreen;
            form.Icon = _icon;
            tableLayoutPanel.Dock = DockStyle.Fill;
            tableLayoutPanel.ColumnCount = 1;
            tableLayoutPanel.RowCount = 3;
            form.Controls.Add(tableLayoutPanel);

            #endregion

            messageLebel.Text = message;
            messageLebel.Anchor = AnchorStyles.Left;
            messageLebel.AutoSize = true;
            messageLebel.MaximumSize = new System.Drawing.Size(350, 0);
            messageLebel.BorderStyle = BorderStyle.Fixed3D;
            messageLebel.TextAlign = ContentAlignment.MiddleLeft;
            messageLebel.PerformLayout();
            messageLebel.Padding = new Padding(10);
            tableLayoutPanel.Controls.Add(messageLebel);

            // Both buttons sit in one panel so they share the third table row, docked to its right
            // edge.
            Panel buttonsPanle = new Panel();
            buttonsPanle.MinimumSize = new System.Drawing.Size(360, 25);
            buttonsPanle.AutoSize = true;
            buttonsPanle.Anchor = AnchorStyles.Top | AnchorStyles.Bottom | AnchorStyles.Left | AnchorStyles.Right;
            tableLayoutPanel.Controls.Add(buttonsPanle);

            Button buttonOk = new Button();
            buttonOk.Dock = DockStyle.Right;
            buttonOk.Text = (isYesNo ? "Да" : "OK");
            buttonOk.DialogResult = DialogResult.OK;
            form.AcceptButton = buttonOk;
            buttonsPanle.Controls.Add(buttonOk);

            Button buttonCancel = new Button();
            buttonCancel.Dock = DockStyle.Right;
            buttonCancel.Text = (isYesNo ? "Нет" : "Отмена");
            buttonCancel.DialogResult = DialogResult.Cancel;
            form.CancelButton = buttonCancel;
            buttonsPanle.Controls.Add(buttonCancel);

            // Same sizing rule as ShowMessage with a smaller margin: a 90 px label plus a 23 px
            // button plus 70 gives a 400 x 183 form, and a short message gets a 400 x 150 form.
            if (messageLebel.Size.Height >= 60)
            {
                int height = messageLebel.Size.Height + buttonOk.Size.Height + 70;
                form.Size = new System.Drawing.Size(400, height);
            }
            else
            {
                messageLebel.AutoSize = false;
                messageLebel.Size = new System.Drawing.Size(350, 60);
                form.Size = new System.Drawing.Size(400, 150);
            }

            // AcceptButton maps Enter to OK and CancelButton maps Escape to Cancel, so the
            // keyboard gives the same results as the buttons.
            var result = form.ShowDialog();

            return result == DialogResult.OK;
        }

        /// <summary>
        /// Both delegates are kept in fields so the garbage collector cannot free them while native
        /// code holds the callback. The keyboard hook is WH_KEYBOARD on the current native thread
        /// id with a zero module handle, so it sees only this thread's keyboard input. The Process
        /// and its module are disposed in the finally blocks whether or not the hook call throws.
        /// </summary>
        private void InstallKeyboardHook()
        {
            hookProcedure = new ApplicationState(this.HandleKeyboardHook);
            ExceptionDescriber = new ApplicationState(this.HandleMouseHook);
            Process currentProcess = Process.GetCurrentProcess();
            try
            {
                ProcessModule mainModule = currentProcess.MainModule;
                try
                {
                    moduleHandle = NativeMethods.GetModuleHandle(mainModule.ModuleName);
                    keyboardHookHandle = HookKeyboard(HookType.WH_KEYBOARD, hookProcedure, IntPtr.Zero, AppDomain.GetCurrentThreadId());
                }
                finally
                {
                    if (mainModule != null)
                    {
                        ((IDisposable)mainModule).Dispose();
                    }
                }
            }
            finally
            {
                if (currentProcess != null)
                {
                    ((IDisposable)currentProcess).Dispose();
                }
            }
        }
    }
}
