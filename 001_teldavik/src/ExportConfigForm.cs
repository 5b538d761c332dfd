/*
 * Shows a modal dialog that sets what an export from the current Revit document includes, and
 * afterwards answers queries about those settings. Setup has to run before Config. It fills the
 * energy-analysis category, 3D view and phase lists and builds one checkbox per model category
 * found among the given elements. The unchecked state of those checkboxes is restored from a
 * semicolon-separated Project Information parameter. Config shows the dialog and, on OK, writes
 * the unchecked categories back into that parameter inside a transaction. The checkbox handlers
 * enable or disable dependent controls, and the energy-analysis handlers write the export category
 * into the document's EnergyDataSettings at once; the Is… and Get… methods read control state,
 * with m_view3D caching the resolved export view.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows.Forms;
using System.IO;
using Autodesk.Revit.DB;
using Autodesk.Revit.DB.Analysis;

namespace teldavik
{
    /// <summary>
    /// Export target configuration dialog.
    /// 出力対象設定のダイアログです。
    /// </summary>
    public partial class ExportConfigForm : System.Windows.Forms.Form
    {
        /// <summary>
        /// Document given to Setup; ExportView and both energy-settings handlers read it, so they
        /// need Setup to have run first.
        /// </summary>
        Document m_doc = null;
        /// <summary>
        /// Cached result of ExportView. It is null when view export is off or no non-template 3D
        /// view matches the combo text, and each view-related handler recomputes it.
        /// </summary>
        View3D m_view3D = null;
        private System.ComponentModel.IContainer components = null;
        private System.Windows.Forms.GroupBox groupBox_Options;
        private System.Windows.Forms.CheckBox checkBox_IncludeExportedWindows;
        private System.Windows.Forms.CheckBox checkBox_ExportDetailModel;
        private System.Windows.Forms.GroupBox groupBox_ExportTargets;
        private System.Windows.Forms.Button button_OK;
        private System.Windows.Forms.PictureBox pictureBox1;
        private System.Windows.Forms.TableLayoutPanel tableLayoutPanel2;
        private System.Windows.Forms.TableLayoutPanel tableLayoutPanel3;
        private System.Windows.Forms.ComboBox comboBox_EADMCategory;
        private System.Windows.Forms.Label label_EADMCategory;
        private System.Windows.Forms.CheckBox checkBox_WallTypeNameExport;
        private System.Windows.Forms.Label label4;
        private System.Windows.Forms.ComboBox comboBox_Phase;
        private System.Windows.Forms.CheckBox checkBox_CurrentPhase;
        private System.Windows.Forms.CheckBox checkBox_ExportView3D;
        private System.Windows.Forms.Label label1;
        private System.Windows.Forms.ComboBox comboBox_view3D;
        private System.Windows.Forms.CheckBox checkBox_enabledPhase;
        private System.Windows.Forms.TableLayoutPanel tableLayoutPanel5;
        private System.Windows.Forms.TableLayoutPanel tableLayoutPanel4;
        private System.Windows.Forms.CheckBox checkBox_RoomNamesExport;
        /// <summary>
        /// Maps each category shown in the dialog to its checkbox. Setup rebuilds it and Config and
        /// IsExported read it; a category missing from it is reported by IsExported as exported and
        /// not managed.
        /// </summary>
        Dictionary<BuiltInCategory, CheckBox> m_dict_cb_category = new Dictionary<BuiltInCategory, CheckBox>();
        List<View3D> m_list_3d = new List<View3D>();

        /// <summary>
        /// Constructor
        /// コンストラクタ
        /// </summary>
        public ExportConfigForm()
        {
            // Creates the controls and attaches the designer's event handlers, so it must come
            // before any control is touched below.
            InitializeComponent();

            // Initialize language text
            this.Text = Aw_Language.Lang("Export Settings");
            // The designer's placeholder texts are replaced by localized strings, which
            // Aw_Language.Lang looks up by their English key.
            groupBox_Options.Text = Aw_Language.Lang("Export Options");
            checkBox_WallTypeNameExport.Text = Aw_Language.Lang("Export Wall Types (Translate Op. Temp. to Space Type)");
            checkBox_RoomNamesExport.Text = Aw_Language.Lang("Export Room Names");
            checkBox_CurrentPhase.Text = Aw_Language.Lang("Use Current Phase");
            checkBox_enabledPhase.Text = Aw_Language.Lang("Export Phase");
            checkBox_ExportView3D.Text = Aw_Language.Lang("Export View");
            label1.Text = Aw_Language.Lang("View");
            checkBox_ExportDetailModel.Text = Aw_Language.Lang("Export Energy Analysis Detail Model");
            checkBox_ExportDetailModel.Visible = true;
            checkBox_IncludeExportedWindows.Text = Aw_Language.Lang("Include Shared Windows");
            label_EADMCategory.Text = Aw_Language.Lang("Energy Analysis Detail Model Category");
            label4.Text = "Phase";
            groupBox_ExportTargets.Text = Aw_Language.Lang("Export Export Targets");

            // Load logo image
            Stream s = typeof(ExportConfigForm).Assembly
                .GetManifestResourceStream("teldavik.app_resources.logo.png");
            // The stream is not closed here; Image.FromStream needs the stream to stay open for as
            // long as the image is used.
            pictureBox1.Image = System.Drawing.Image.FromStream(s);

            // The application icon is applied only when one has been loaded; otherwise the form
            // keeps its default icon.
            if (Aw_Application._icon != null)
            {
                this.Icon = Aw_Application._icon;
            }

            m_view3D = null;
        }

        /// <summary>
        /// Display the configuration dialog and return the user's choice.
        /// 設定ダイアログを表示し、OKが押されたら、結果をReturnする。
        /// </summary>
        /// <returns>true/false</returns>
        public bool Config()
        {
            // ShowDialog blocks until the dialog closes. The OK button carries DialogResult.OK and
            // is the AcceptButton, so Enter also confirms, while closing the window yields a
            // non-OK result that stores nothing.
            System.Windows.Forms.DialogResult dr = this.ShowDialog();
            if (dr == System.Windows.Forms.DialogResult.OK)
            {
                // Store the categories excluded from export in the document
                // ドキュメント毎の出力対象外カテゴリを保存
                Parameter param = Aw_Application._current_document.ProjectInformation.get_Parameter(Aw_Application._guid_ignored_categories_parameter);
                // Collects the integer values of the unchecked categories, joined by ';' with no
                // trailing separator. Two unchecked categories give "a;b"; when every box is
                // checked the string stays empty, which clears the stored list.
                string category_list = "";
                if (param != null)
                {
                    foreach (KeyValuePair<BuiltInCategory, CheckBox> kv in m_dict_cb_category)
                    {
                        if (kv.Value.Checked == false)
                        {
                            // The separator goes only before the second and later entries, which
                            // keeps the string parseable by Setup's Split(';').
                            if (category_list.Length > 0)
                            {
                                category_list += ";";
                            }
                            category_list += (int)kv.Key;
                        }
                    }

                    // Parameter.Set changes the document, so it needs an open transaction. This
                    // path uses Aw_Application._current_document, not m_doc.
                    Transaction trans = new Transaction(Aw_Application._current_document, "Export Target Categories");
                    trans.Start();

                    try
                    {
                        param.Set(category_list);

                        trans.Commit();
                    }
                    catch (Exception e)
                    {
                        // On failure the message is shown and the transaction rolled back, so the
                        // previously stored list stays unchanged; the return value still reflects
                        // the OK button.
                        Autodesk.Revit.UI.TaskDialog.Show("Configuration error", e.Message);
                        trans.RollBack();
                    }
                }
            }
            return (dr == System.Windows.Forms.DialogResult.OK);
        }

        /// <summary>
        /// Initialize the dialog.
        /// 初期化
        /// </summary>
        /// <param name="doc">document</param>
        /// <param name="element_list">Elements in document</param>
        public void Setup(Document doc, IList<Element> element_list)
        {
            // Kept for ExportView and the energy-settings handlers, which run later without a
            // document argument.
            m_doc = doc;

            // Categories selectable as the basis of the energy analysis model
            Autodesk.Revit.DB.Category cat_rooms = Autodesk.Revit.DB.Category.GetCategory(doc, BuiltInCategory.OST_Rooms);
            Autodesk.Revit.DB.Category cat_spaces = Autodesk.Revit.DB.Category.GetCategory(doc, BuiltInCategory.OST_MEPSpaces);
            FilteredElementCollector collector_3d = new FilteredElementCollector(doc).OfClass(typeof(View3D));
            EnergyDataSettings eds = EnergyDataSettings.GetFromDocument(doc);
            // Keeps the current category selection across repeated Setup calls; on the first call
            // nothing is selected (-1), so index 0 is used.
            int index = comboBox_EADMCategory.SelectedIndex > -1 ? comboBox_EADMCategory.SelectedIndex : 0;

            // Index 0 is Rooms and index 1 is Spaces; both event handlers rely on this order when
            // they map the selection back to a category.
            comboBox_EADMCategory.Items.Clear();
            comboBox_EADMCategory.Items.Add(cat_rooms.Name);
            comboBox_EADMCategory.Items.Add(cat_spaces.Name);
            // The handler is detached while the index is set, so that initialising the combo does
            // not open a transaction and rewrite EnergyDataSettings; it is reattached right after,
            // leaving exactly one subscription.
            comboBox_EADMCategory.SelectedIndexChanged -= new EventHandler(comboBox_EADMCategory_SelectedIndexChanged);

            // With no export category in the document the previous selection stays. Otherwise any
            // category other than Rooms maps to index 1, so Spaces is shown.
            if (eds.ExportCategory == ElementId.InvalidElementId)
            {
                comboBox_EADMCategory.SelectedIndex = index;
            }
            else
            {
                comboBox_EADMCategory.SelectedIndex = eds.ExportCategory != cat_rooms.Id ? 1 : 0;
            }

            comboBox_EADMCategory.SelectedIndexChanged += new EventHandler(comboBox_EADMCategory_SelectedIndexChanged);

            // The previous view name is captured before the list is cleared, as a fallback for
            // reselecting it.
            string temp_view3d_name = comboBox_view3D.Text;

            comboBox_view3D.Items.Clear();
            // Template views are skipped, so only views that can actually be exported are listed,
            // in collector order.
            foreach (Element e in collector_3d)
            {
                View3D v3d = e as View3D;
                if (v3d != null)
                {
                    if (v3d.IsTemplate == false)
                    {
                        comboBox_view3D.Items.Add(v3d.Name);
                    }
                }
            }

            // Selection priority is the active view when it is a listed 3D view, then the
            // previously selected name, then the first entry. With no 3D views the index stays -1.
            // For example, a 3D template as active view is not listed, so FindStringExact returns
            // -1 and the previous name is tried.
            int temp_index = -1;
            if (doc.ActiveView != null)
            {
                if (doc.ActiveView is View3D)
                {
                    temp_index = comboBox_view3D.FindStringExact(doc.ActiveView.Name);
                }
            }
            if (temp_index < 0)
            {
                temp_index = comboBox_view3D.FindStringExact(temp_view3d_name);
            }
            if (temp_index < 0 && comboBox_view3D.Items.Count > 0)
            {
                temp_index = 0;
            }
            comboBox_view3D.SelectedIndex = temp_index;
            // The CheckedChanged handlers do not run during Setup, so the dependent enabled states
            // are set here to match the current checkbox values.
            comboBox_view3D.Enabled = checkBox_ExportView3D.Checked;
            checkBox_RoomNamesExport.Enabled = !checkBox_ExportDetailModel.Checked;
            // Resolves the export view now, so getExportView already holds a value when Setup
            // ends.
            m_view3D = ExportView;

            // The phase selection is preserved by name across Setup calls, falling back to the
            // first phase.
            string temp_phase_name = comboBox_Phase.Text;

            comboBox_Phase.Items.Clear();
            foreach (Phase p in doc.Phases)
            {
                comboBox_Phase.Items.Add(p.Name);
            }

            temp_index = comboBox_Phase.FindStringExact(temp_phase_name);
            if (temp_index < 0)
            {
                temp_index = 0;
            }
            comboBox_Phase.SelectedIndex = temp_index;

            // When a view is exported, GetPhaseId takes the phase from that view, so every phase
            // control is disabled.
            checkBox_CurrentPhase.Enabled = !checkBox_ExportView3D.Checked;
            label4.Enabled = !checkBox_CurrentPhase.Checked && !checkBox_ExportView3D.Checked;
            comboBox_Phase.Enabled = !checkBox_CurrentPhase.Checked && !checkBox_ExportView3D.Checked;

            // Holds the display name for each category that gets a checkbox. Only the categories
            // in the switch below qualify, some written as raw integers cast to BuiltInCategory,
            // which match by value like the named ones.
            Dictionary<BuiltInCategory, String> dict_model_category = new Dictionary<BuiltInCategory, string>();
            foreach (Element el in element_list)
            {
                if (el.Category != null)
                {
                    // The category's element id is cast to the enum through its integer value.
                    BuiltInCategory enum_category = (BuiltInCategory)el.Category.Id.IntegerValue;
                    // The first element of each category adds it; later elements of the same
                    // category are skipped.
                    if (dict_model_category.ContainsKey(enum_category) == false)
                    {
                        switch (enum_category)
                        {
                            case BuiltInCategory.OST_Walls:
                            case BuiltInCategory.OST_Windows:
                            case BuiltInCategory.OST_Doors:
                            case BuiltInCategory.OST_Floors:
                            case BuiltInCategory.OST_Roofs:
                            case BuiltInCategory.OST_Ceilings:
                            case (BuiltInCategory)(-2000066):
                            case BuiltInCategory.OST_Furniture:
                            case BuiltInCategory.OST_Columns:
                            case BuiltInCategory.OST_Stairs:
                            case BuiltInCategory.OST_StairsRailing:
                            case (BuiltInCategory)(-2000127):
                            case BuiltInCategory.OST_GenericModel:
                            case BuiltInCategory.OST_CurtainWallPanels:
                            case BuiltInCategory.OST_CurtainWallMullions:
                            case (BuiltInCategory)(-2000181):
                            case (BuiltInCategory)(-2000897):
                            case (BuiltInCategory)(-2000997):
                            case BuiltInCategory.OST_Casework:
                            case (BuiltInCategory)(-2001079):
                            case BuiltInCategory.OST_LightingFixtures:
                            case BuiltInCategory.OST_PlumbingFixtures:
                            case BuiltInCategory.OST_Site:
                            case BuiltInCategory.OST_StructuralFoundation:
                            case BuiltInCategory.OST_StructuralFraming:
                            case BuiltInCategory.OST_StructuralColumns:
                            case BuiltInCategory.OST_Topography:
                            case BuiltInCategory.OST_SpecialityEquipment:
                            case BuiltInCategory.OST_Planting:
                            case BuiltInCategory.OST_Entourage:
                            case BuiltInCategory.OST_Mass:
                                // Elements of any other category get no checkbox, and IsExported
                                // then reports them as exported and not managed.
                                dict_model_category.Add(enum_category, el.Category.Name);
                                break;
                        }
                    }
                }
            }

            // The per-category list is disabled while a view is exported.
            groupBox_ExportTargets.Enabled = !checkBox_ExportView3D.Checked;
            List<int> ignored_category = new List<int>();
            // Reads the saved exclusion list written by Config to decide each checkbox's initial
            // state.
            Parameter param = Aw_Application._current_document.ProjectInformation.get_Parameter(Aw_Application._guid_ignored_categories_parameter);
            if (param != null)
            {
                if (param.HasValue)
                {
                    string ignored_category_list = param.AsString();
                    if (ignored_category_list.Length > 0)
                    {
                        try
                        {
                            // Any entry that is not an integer makes int.Parse throw. The
                            // exception is swallowed and ignored_category stays empty, so every
                            // category comes out checked; "12;x" and a trailing ';' both end this
                            // way.
                            ignored_category = ignored_category_list.Split(';').Select(s => int.Parse(s)).ToList();
                        }
                        catch (Exception)
                        {
                        }
                    }
                }
            }

            // Keyed by display name, so the checkboxes appear in sorted name order; two categories
            // with the same name would collapse into one entry, the later one winning.
            SortedDictionary<string, CategoryRule> dict_sorted_category = new SortedDictionary<string, CategoryRule>();
            foreach (KeyValuePair<BuiltInCategory, string> kv in dict_model_category)
            {
                CheckBox cb;
                if (ignored_category != null)
                {
                    // A category starts unchecked only when its integer value appears in the saved
                    // list; otherwise it starts checked.
                    if (ignored_category.Any(a => a == (int)kv.Key))
                    {
                        dict_sorted_category[kv.Value] = new CategoryRule(kv.Key, false);
                    }
                    else
                    {
                        dict_sorted_category[kv.Value] = new CategoryRule(kv.Key, true);
                    }
                }
                else
                {
                    if (m_dict_cb_category.TryGetValue(kv.Key, out cb) == true)
                    {
                        dict_sorted_category[kv.Value] = new CategoryRule(kv.Key, cb.Checked);
                    }
                    else
                    {
                        dict_sorted_category[kv.Value] = new CategoryRule(kv.Key, true);
                    }
                }
            }

            int i_count = 0;
            m_dict_cb_category.Clear();
            // Disposing a control removes it from its parent's Controls collection, so the loop
            // runs from the end to keep the remaining indices valid.
            for (int i = tableLayoutPanel2.Controls.Count - 1; i >= 0; i--)
            {
                tableLayoutPanel2.Controls[i].Dispose();
            }
            tableLayoutPanel2.Controls.Clear();
            // The table is reset to zero rows and grows by one row per checkbox, each placed in
            // column 0 of the new last row.
            tableLayoutPanel2.RowCount = 0;
            foreach (KeyValuePair<string, CategoryRule> kv in dict_sorted_category)
            {
                CheckBox cb = new CheckBox()
                {
                    Checked = kv.Value.Include,
                    AutoSize = true,
                    Text = kv.Key,
                    Name = "cb" + (i_count++),
                    Margin = new System.Windows.Forms.Padding(5)
                };
                // Re-points the map at the new checkboxes, since the old ones were disposed above.
                m_dict_cb_category[kv.Value.Category] = cb;
                tableLayoutPanel2.RowCount++;
                tableLayoutPanel2.Controls.Add(cb, 0, tableLayoutPanel2.RowCount - 1);
            }
        }

        /// <summary>
        /// Check if the specified category is set to export.
        /// 指定のカテゴリがエクスポートにチェックされているか調べるメソッド
        /// </summary>
        /// <param name="enumCategory">Category</param>
        /// <param name="not_managed">true if the category is not listed in the dialog</param>
        /// <returns>bool</returns>
        public bool IsExported(BuiltInCategory enumCategory, out bool not_managed)
        {
            // A category without a checkbox returns true with not_managed set, so callers export
            // unlisted categories by default.
            CheckBox cb;
            if (m_dict_cb_category.TryGetValue(enumCategory, out cb) == false)
            {
                not_managed = true;
                return true;
            }
            not_managed = false;
            return cb.Checked;
        }

        /// <summary>
        /// Whether the energy analysis detail model is exported.
        /// エネルギー分析詳細モデルをエクスポートするかどうか
        /// </summary>
        public bool IsEnergyAnalysisDetailModelExported()
        {
            return checkBox_ExportDetailModel.Checked;
        }

        /// <summary>
        /// Whether the configuration dialog is hidden.
        /// </summary>
        /// <returns>true/false</returns>
        public bool IsHideConfigDialog()
        {
            // Returns the state of checkBox_enabledPhase, which the designer makes invisible and
            // leaves unchecked.
            return checkBox_enabledPhase.Checked;
        }

        /// <summary>
        /// Whether a 3D view is exported.
        /// </summary>
        /// <returns>true/false</returns>
        public bool Is3DViewExport()
        {
            return checkBox_ExportView3D.Checked;
        }

        /// <summary>
        /// The 3D view selected for export. Returns null if view export is off or the view is not found.
        /// エクスポート対象の3Dビューを返す。設定していない場合はnullを返す
        /// </summary>
        private View3D ExportView
        {
            get
            {
                // With view export off the property returns null, which makes GetPhaseId fall back
                // to the other phase sources.
                if (checkBox_ExportView3D.Checked == false)
                {
                    return null;
                }

                // A fresh collector runs on every call and returns the first non-template 3D view
                // whose name equals the combo text, or null when none does.
                FilteredElementCollector collector = new FilteredElementCollector(m_doc).OfClass(typeof(View3D));
                string temp_name = comboBox_view3D.Text;
                foreach (Element el in collector)
                {
                    View3D v3d = el as View3D;
                    if (v3d != null)
                    {
                        if (v3d.IsTemplate == false)
                        {
                            if (v3d.Name == temp_name)
                            {
                                return v3d;
                            }
                        }
                    }
                }

                return null;
            }
        }

        /// <summary>
        /// The 3D view selected for export, or null if none is set.
        /// エクスポート対象の3Dビューを返す。設定していない場合はnullを返す
        /// </summary>
        /// <returns>View 3D</returns>
        public View3D getExportView()
        {
            // Lazy lookup: the view is recomputed only while the cache is null, so a null result
            // is looked up again on each call.
            if (m_view3D == null)
            {
                m_view3D = ExportView;
            }
            return m_view3D;
        }

        /// <summary>
        /// Phase to export: the phase of the given view, else the active view's phase when the current phase is used, else the selected phase.
        /// 出力するフェーズを返す
        /// </summary>
        /// <param name="doc">document</param>
        /// <param name="view3D">export view</param>
        /// <returns>ElementId</returns>
        public ElementId GetPhaseId(Document doc, View3D view3D)
        {
            // Phase order is the given view's VIEW_PHASE, then the active view's phase when
            // "current phase" is checked, then the phase named in the combo. If none applies or
            // doc is null, InvalidElementId is returned. For example, with no view, the box
            // unchecked and a phase selected by name, that phase's Id comes back.
            if (doc != null)
            {
                if (view3D != null)
                {
                    // A view lacking the phase parameter falls through to the next source instead
                    // of failing.
                    Parameter param = view3D.get_Parameter(BuiltInParameter.VIEW_PHASE);
                    if (param != null)
                    {
                        return param.AsElementId();
                    }
                }

                if (checkBox_CurrentPhase.Checked)
                {
                    if (doc.ActiveView != null)
                    {
                        Parameter param = doc.ActiveView.get_Parameter(BuiltInParameter.VIEW_PHASE);
                        if (param != null)
                        {
                            return param.AsElementId();
                        }
                    }
                }

                // Phases are matched by name against the combo text; no match gives
                // InvalidElementId.
                foreach (Phase p in doc.Phases)
                {
                    if (p.Name == comboBox_Phase.Text)
                    {
                        return p.Id;
                    }
                }
            }

            return ElementId.InvalidElementId;
        }

        /// <summary>
        /// 窓（共有窓）を含めるかのチェック
        /// </summary>
        /// <returns>true/false</returns>
        public bool IsSharedWindowExported()
        {
            return checkBox_IncludeExportedWindows.Checked;
        }

        /// <summary>
        /// 壁タイプを含めるかのチェック
        /// </summary>
        /// <returns>true/false</returns>
        public bool IsExportWallType()
        {
            return checkBox_WallTypeNameExport.Checked;
        }

        /// <summary>
        /// 室名を含めるかのチェック
        /// </summary>
        /// <returns>true/false</returns>
        public bool IsExportRoomNames()
        {
            return checkBox_RoomNamesExport.Checked;
        }

        /// <summary>
        /// Energy analysis checkbox event. Updates the available options and the export category of the energy settings.
        /// エネルギー分析CheckBoxイベント
        /// </summary>
        /// <param name="a"></param>
        /// <param name="b"></param>
        private void checkBox_ExportDetailModel_CheckedChanged(object a, EventArgs b)
        {
            // The category selector is usable only while the detail model is exported, and room
            // names are offered only while it is not.
            tableLayoutPanel3.Enabled = checkBox_ExportDetailModel.Checked;
            checkBox_RoomNamesExport.Enabled = !checkBox_ExportDetailModel.Checked;

            if (checkBox_ExportDetailModel.Checked == false)
            {
                // The wall-type label mentions the operating-temperature translation only while
                // the detail model is exported.
                checkBox_WallTypeNameExport.Text = Aw_Language.Lang("Export Wall Types");
            }
            else
            {
                checkBox_WallTypeNameExport.Text = Aw_Language.Lang("Export Wall Types (Translate Op. Temp. to Space Type)");
            }
            // Re-applies the same enabling rules as Setup, because this toggle can run with any
            // combination of the other checkboxes.
            comboBox_view3D.Enabled = checkBox_ExportView3D.Checked;
            checkBox_CurrentPhase.Enabled = !checkBox_ExportView3D.Checked;
            // The phase controls are enabled only when "current phase" is unchecked and itself
            // enabled, meaning no view is exported.
            label4.Enabled = checkBox_CurrentPhase.Checked == false && checkBox_CurrentPhase.Enabled;
            comboBox_Phase.Enabled = checkBox_CurrentPhase.Checked == false && checkBox_CurrentPhase.Enabled;
            m_view3D = ExportView;
            groupBox_ExportTargets.Enabled = !checkBox_ExportView3D.Checked;

            // EnergyDataSettings is written at once on every toggle, inside its own transaction.
            // Unchecked stores InvalidElementId, which the next Setup treats as "keep the previous
            // combo selection".
            using (Transaction t = new Transaction(this.m_doc, "check Analytical Properties"))
            {
                t.Start();

                EnergyDataSettings eds = EnergyDataSettings.GetFromDocument(this.m_doc);
                eds.ExportCategory =
                    checkBox_ExportDetailModel.Checked == false ? ElementId.InvalidElementId :
                    comboBox_EADMCategory.SelectedIndex == 0 ?
                        Autodesk.Revit.DB.Category.GetCategory(this.m_doc, BuiltInCategory.OST_Rooms).Id
                        : Autodesk.Revit.DB.Category.GetCategory(this.m_doc, BuiltInCategory.OST_MEPSpaces).Id;

                t.Commit();
            }
        }

        private void comboBox_EADMCategory_SelectedIndexChanged(object a, EventArgs b)
        {
            // Returns without writing when Setup has not yet supplied a document.
            if (this.m_doc == null)
            {
                return;
            }

            using (Transaction t = new Transaction(this.m_doc, "Check Analytical Properties"))
            {
                t.Start();

                EnergyDataSettings eds = EnergyDataSettings.GetFromDocument(this.m_doc);
                // Index 0 stores Rooms and any other index stores Spaces; this handler does not
                // check whether the detail model checkbox is on.
                eds.ExportCategory =
                    comboBox_EADMCategory.SelectedIndex == 0 ?
                        Autodesk.Revit.DB.Category.GetCategory(this.m_doc, BuiltInCategory.OST_Rooms).Id
                        : Autodesk.Revit.DB.Category.GetCategory(this.m_doc, BuiltInCategory.OST_MEPSpaces).Id;

                t.Commit();
            }
        }

        /// <summary>
        /// Current phase checkbox event. The phase selection is available only when the current phase is not used.
        /// 現在のフェーズCheckBoxイベント
        /// </summary>
        /// <param name="a">object</param>
        /// <param name="b">EventArgs</param>
        private void checkBox_CurrentPhase_CheckedChanged(object a, EventArgs b)
        {
            // Only the enabled state changes; GetPhaseId reads the checkbox and the combo when it
            // is called.
            label4.Enabled = !checkBox_CurrentPhase.Checked;
            comboBox_Phase.Enabled = !checkBox_CurrentPhase.Checked;
        }

        /// <summary>
        /// Export 3D view checkbox event. Determine which options are available.
        /// 3Dビュー出力CheckBoxイベント
        /// </summary>
        /// <param name="a">object</param>
        /// <param name="b">EventArgs</param>
        private void checkBox_ExportView3D_CheckedChanged(object a, EventArgs b)
        {
            // Exporting a view enables the view picker and disables the current-phase option, the
            // phase picker and the category list, since the view then decides phase and content.
            label1.Enabled = checkBox_ExportView3D.Checked;
            comboBox_view3D.Enabled = checkBox_ExportView3D.Checked;
            checkBox_CurrentPhase.Enabled = !checkBox_ExportView3D.Checked;
            label4.Enabled = !checkBox_CurrentPhase.Checked && checkBox_ExportView3D.Checked == false;
            comboBox_Phase.Enabled = !checkBox_CurrentPhase.Checked && checkBox_ExportView3D.Checked == false;
            groupBox_ExportTargets.Enabled = !checkBox_ExportView3D.Checked;

            // Re-resolves the cached view so getExportView reflects the new checkbox state.
            m_view3D = ExportView;
        }

        /// <summary>
        /// Selected index event in 3D view combo box.
        /// 3Dビューコンボボックスの選択変更イベント
        /// </summary>
        /// <param name="a">object</param>
        /// <param name="b">EventArgs</param>
        private void comboBox_view3D_SelectedIndexChanged(object a, EventArgs b)
        {
            // Keeps the cached view in step with the combo selection.
            m_view3D = ExportView;
        }

        /// <summary>
        /// Dispose of form.
        /// フォームを破棄します。
        /// </summary>
        /// <param name="disposing">boolean</param>
        protected override void Dispose(bool disposing)
        {
            // Managed components are released only on an explicit Dispose; base.Dispose then
            // releases the form with its child controls, including the checkboxes Setup created.
            if (disposing)
            {
                if (components != null)
                {
                    components.Dispose();
                }
            }
            base.Dispose(disposing);
        }

        #region コンポーネントデザイナで生成されたコード

        /// <summary>
        /// デザイナ サポートに必要なメソッドです。このメソッドの内容を
        /// コード エディタで変更しないでください。
        /// </summary>
        private void InitializeComponent()
        {
            this.groupBox_Options = new System.Windows.Forms.GroupBox();
            this.checkBox_RoomNamesExport = new System.Windows.Forms.CheckBox();
            this.checkBox_WallTypeNameExport = new System.Windows.Forms.CheckBox();
            this.tableLayoutPanel5 = new System.Windows.Forms.TableLayoutPanel();
            this.label4 = new System.Windows.Forms.Label();
            this.comboBox_Phase = new System.Windows.Forms.ComboBox();
            this.checkBox_CurrentPhase = new System.Windows.Forms.CheckBox();
            this.checkBox_ExportView3D = new System.Windows.Forms.CheckBox();
            this.tableLayoutPanel4 = new System.Windows.Forms.TableLayoutPanel();
            this.label1 = new System.Windows.Forms.Label();
            this.comboBox_view3D = new System.Windows.Forms.ComboBox();
            this.checkBox_IncludeExportedWindows = new System.Windows.Forms.CheckBox();
            this.tableLayoutPanel3 = new System.Windows.Forms.TableLayoutPanel();
            this.comboBox_EADMCategory = new System.Windows.Forms.ComboBox();
            this.label_EADMCategory = new System.Windows.Forms.Label();
            this.checkBox_ExportDetailModel = new System.Windows.Forms.CheckBox();
            this.groupBox_ExportTargets = new System.Windows.Forms.GroupBox();
            this.tableLayoutPanel2 = new System.Windows.Forms.TableLayoutPanel();
            this.button_OK = new System.Windows.Forms.Button();
            this.pictureBox1 = new System.Windows.Forms.PictureBox();
            this.checkBox_enabledPhase = new System.Windows.Forms.CheckBox();
            this.groupBox_Options.SuspendLayout();
            this.tableLayoutPanel5.SuspendLayout();
            this.tableLayoutPanel4.SuspendLayout();
            this.tableLayoutPanel3.SuspendLayout();
            this.groupBox_ExportTargets.SuspendLayout();
            ((System.ComponentModel.ISupportInitialize)(this.pictureBox1)).BeginInit();
            this.SuspendLayout();

            // groupBox_Options
            this.groupBox_Options.Anchor = ((System.Windows.Forms.AnchorStyles)(((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Left)
            | System.Windows.Forms.AnchorStyles.Right)));
            this.groupBox_Options.Controls.Add(this.checkBox_RoomNamesExport);
            this.groupBox_Options.Controls.Add(this.checkBox_WallTypeNameExport);
            this.groupBox_Options.Controls.Add(this.tableLayoutPanel5);
            this.groupBox_Options.Controls.Add(this.checkBox_CurrentPhase);
            this.groupBox_Options.Controls.Add(this.checkBox_ExportView3D);
            this.groupBox_Options.Controls.Add(this.tableLayoutPanel4);
            this.groupBox_Options.Controls.Add(this.checkBox_IncludeExportedWindows);
            this.groupBox_Options.Controls.Add(this.tableLayoutPanel3);
            this.groupBox_Options.Controls.Add(this.checkBox_ExportDetailModel);
            this.groupBox_Options.Location = new System.Drawing.Point(20, 20);
            this.groupBox_Options.Margin = new System.Windows.Forms.Padding(4, 5, 4, 5);
            this.groupBox_Options.Name = "groupBox_Options";
            this.groupBox_Options.Padding = new System.Windows.Forms.Padding(4, 5, 4, 5);
            this.groupBox_Options.Size = new System.Drawing.Size(510, 434);
            this.groupBox_Options.TabIndex = 10;
            this.groupBox_Options.TabStop = false;
            this.groupBox_Options.Text = "Export export targets";

            // checkBox_RoomNamesExport
            this.checkBox_RoomNamesExport.AutoSize = true;
            this.checkBox_RoomNamesExport.Location = new System.Drawing.Point(10, 164);
            this.checkBox_RoomNamesExport.Margin = new System.Windows.Forms.Padding(24, 5, 4, 5);
            this.checkBox_RoomNamesExport.Name = "checkBox_RoomNamesExport";
            this.checkBox_RoomNamesExport.Size = new System.Drawing.Size(113, 24);
            this.checkBox_RoomNamesExport.TabIndex = 6;
            this.checkBox_RoomNamesExport.Text = "Room";
            this.checkBox_RoomNamesExport.UseVisualStyleBackColor = true;

            // checkBox_WallTypeNameExport
            this.checkBox_WallTypeNameExport.AutoSize = true;
            this.checkBox_WallTypeNameExport.Checked = true;
            this.checkBox_WallTypeNameExport.CheckState = System.Windows.Forms.CheckState.Checked;
            this.checkBox_WallTypeNameExport.Location = new System.Drawing.Point(10, 122);
            this.checkBox_WallTypeNameExport.Margin = new System.Windows.Forms.Padding(24, 5, 4, 5);
            this.checkBox_WallTypeNameExport.Name = "checkBox_WallTypeNameExport";
            this.checkBox_WallTypeNameExport.Size = new System.Drawing.Size(113, 24);
            this.checkBox_WallTypeNameExport.TabIndex = 5;
            this.checkBox_WallTypeNameExport.Text = "Wall type name";
            this.checkBox_WallTypeNameExport.UseVisualStyleBackColor = true;

            // tableLayoutPanel5
            this.tableLayoutPanel5.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Left | System.Windows.Forms.AnchorStyles.Right)));
            this.tableLayoutPanel5.ColumnCount = 2;
            this.tableLayoutPanel5.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 50F));
            this.tableLayoutPanel5.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 50F));
            this.tableLayoutPanel5.Controls.Add(this.label4, 0, 0);
            this.tableLayoutPanel5.Controls.Add(this.comboBox_Phase, 1, 0);
            this.tableLayoutPanel5.Location = new System.Drawing.Point(10, 334);
            this.tableLayoutPanel5.Name = "tableLayoutPanel5";
            this.tableLayoutPanel5.RowCount = 1;
            this.tableLayoutPanel5.RowStyles.Add(new System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 50F));
            this.tableLayoutPanel5.Size = new System.Drawing.Size(492, 43);
            this.tableLayoutPanel5.TabIndex = 14;

            // label4
            this.label4.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Left | System.Windows.Forms.AnchorStyles.Right)));
            this.label4.AutoSize = true;
            this.label4.Location = new System.Drawing.Point(48, 11);
            this.label4.Margin = new System.Windows.Forms.Padding(48, 0, 4, 0);
            this.label4.Name = "label4";
            this.label4.Size = new System.Drawing.Size(194, 20);
            this.label4.TabIndex = 15;
            this.label4.Text = "Phase";

            // comboBox_Phase
            this.comboBox_Phase.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Left | System.Windows.Forms.AnchorStyles.Right)));
            this.comboBox_Phase.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList;
            this.comboBox_Phase.FormattingEnabled = true;
            this.comboBox_Phase.Location = new System.Drawing.Point(250, 7);
            this.comboBox_Phase.Margin = new System.Windows.Forms.Padding(4, 5, 4, 5);
            this.comboBox_Phase.Name = "comboBox_Phase";
            this.comboBox_Phase.Size = new System.Drawing.Size(238, 28);
            this.comboBox_Phase.TabIndex = 16;

            // checkBox_CurrentPhase
            this.checkBox_CurrentPhase.AutoSize = true;
            this.checkBox_CurrentPhase.Checked = true;
            this.checkBox_CurrentPhase.CheckState = System.Windows.Forms.CheckState.Checked;
            this.checkBox_CurrentPhase.Location = new System.Drawing.Point(10, 306);
            this.checkBox_CurrentPhase.Margin = new System.Windows.Forms.Padding(24, 5, 4, 5);
            this.checkBox_CurrentPhase.Name = "checkBox_CurrentPhase";
            this.checkBox_CurrentPhase.Size = new System.Drawing.Size(113, 24);
            this.checkBox_CurrentPhase.TabIndex = 13;
            this.checkBox_CurrentPhase.Text = "Current phase";
            this.checkBox_CurrentPhase.UseVisualStyleBackColor = true;
            this.checkBox_CurrentPhase.CheckedChanged += new System.EventHandler(this.checkBox_CurrentPhase_CheckedChanged);

            // checkBox_ExportView3D
            this.checkBox_ExportView3D.AutoSize = true;
            this.checkBox_ExportView3D.Location = new System.Drawing.Point(10, 211);
            this.checkBox_ExportView3D.Margin = new System.Windows.Forms.Padding(24, 5, 4, 5);
            this.checkBox_ExportView3D.Name = "checkBox_ExportView3D";
            this.checkBox_ExportView3D.Size = new System.Drawing.Size(113, 24);
            this.checkBox_ExportView3D.TabIndex = 9;
            this.checkBox_ExportView3D.Text = "View";
            this.checkBox_ExportView3D.UseVisualStyleBackColor = true;
            this.checkBox_ExportView3D.CheckedChanged += new System.EventHandler(this.checkBox_ExportView3D_CheckedChanged);

            // tableLayoutPanel4
            this.tableLayoutPanel4.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Left | System.Windows.Forms.AnchorStyles.Right)));
            this.tableLayoutPanel4.ColumnCount = 2;
            this.tableLayoutPanel4.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 50F));
            this.tableLayoutPanel4.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 50F));
            this.tableLayoutPanel4.Controls.Add(this.label1, 0, 0);
            this.tableLayoutPanel4.Controls.Add(this.comboBox_view3D, 1, 0);
            this.tableLayoutPanel4.Location = new System.Drawing.Point(10, 239);
            this.tableLayoutPanel4.Name = "tableLayoutPanel4";
            this.tableLayoutPanel4.RowCount = 1;
            this.tableLayoutPanel4.RowStyles.Add(new System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 50F));
            this.tableLayoutPanel4.Size = new System.Drawing.Size(492, 43);
            this.tableLayoutPanel4.TabIndex = 10;

            // label1
            this.label1.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Left | System.Windows.Forms.AnchorStyles.Right)));
            this.label1.AutoSize = true;
            this.label1.Location = new System.Drawing.Point(48, 11);
            this.label1.Margin = new System.Windows.Forms.Padding(48, 0, 4, 0);
            this.label1.Name = "label1";
            this.label1.Size = new System.Drawing.Size(194, 20);
            this.label1.TabIndex = 11;
            this.label1.Text = "Phase";

            // comboBox_view3D
            this.comboBox_view3D.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Left | System.Windows.Forms.AnchorStyles.Right)));
            this.comboBox_view3D.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList;
            this.comboBox_view3D.FormattingEnabled = true;
            this.comboBox_view3D.Location = new System.Drawing.Point(250, 7);
            this.comboBox_view3D.Margin = new System.Windows.Forms.Padding(4, 5, 4, 5);
            this.comboBox_view3D.Name = "comboBox_view3D";
            this.comboBox_view3D.Size = new System.Drawing.Size(238, 28);
            this.comboBox_view3D.TabIndex = 12;
            this.comboBox_view3D.SelectedIndexChanged += new System.EventHandler(this.comboBox_view3D_SelectedIndexChanged);

            // checkBox_IncludeExportedWindows
            this.checkBox_IncludeExportedWindows.AutoSize = true;
            this.checkBox_IncludeExportedWindows.Location = new System.Drawing.Point(10, 391);
            this.checkBox_IncludeExportedWindows.Margin = new System.Windows.Forms.Padding(4, 5, 4, 5);
            this.checkBox_IncludeExportedWindows.Name = "checkBox_IncludeExportedWindows";
            this.checkBox_IncludeExportedWindows.Size = new System.Drawing.Size(113, 24);
            this.checkBox_IncludeExportedWindows.TabIndex = 17;
            this.checkBox_IncludeExportedWindows.Text = "Window";
            this.checkBox_IncludeExportedWindows.UseVisualStyleBackColor = true;

            // tableLayoutPanel3
            this.tableLayoutPanel3.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Left | System.Windows.Forms.AnchorStyles.Right)));
            this.tableLayoutPanel3.ColumnCount = 2;
            this.tableLayoutPanel3.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 50F));
            this.tableLayoutPanel3.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 50F));
            this.tableLayoutPanel3.Controls.Add(this.comboBox_EADMCategory, 1, 0);
            this.tableLayoutPanel3.Controls.Add(this.label_EADMCategory, 0, 0);
            this.tableLayoutPanel3.Location = new System.Drawing.Point(10, 59);
            this.tableLayoutPanel3.Margin = new System.Windows.Forms.Padding(4, 5, 4, 5);
            this.tableLayoutPanel3.Name = "tableLayoutPanel3";
            this.tableLayoutPanel3.RowCount = 1;
            this.tableLayoutPanel3.RowStyles.Add(new System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 33.33333F));
            this.tableLayoutPanel3.Size = new System.Drawing.Size(492, 42);
            this.tableLayoutPanel3.TabIndex = 2;

            // comboBox_EADMCategory
            this.comboBox_EADMCategory.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Left | System.Windows.Forms.AnchorStyles.Right)));
            this.comboBox_EADMCategory.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList;
            this.comboBox_EADMCategory.FormattingEnabled = true;
            this.comboBox_EADMCategory.Location = new System.Drawing.Point(250, 7);
            this.comboBox_EADMCategory.Margin = new System.Windows.Forms.Padding(4, 5, 4, 5);
            this.comboBox_EADMCategory.Name = "comboBox_EADMCategory";
            this.comboBox_EADMCategory.Size = new System.Drawing.Size(238, 28);
            this.comboBox_EADMCategory.TabIndex = 4;
            this.comboBox_EADMCategory.SelectedIndexChanged += new System.EventHandler(this.comboBox_EADMCategory_SelectedIndexChanged);

            // label_EADMCategory
            this.label_EADMCategory.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Left | System.Windows.Forms.AnchorStyles.Right)));
            this.label_EADMCategory.AutoSize = true;
            this.label_EADMCategory.Location = new System.Drawing.Point(48, 11);
            this.label_EADMCategory.Margin = new System.Windows.Forms.Padding(48, 0, 4, 0);
            this.label_EADMCategory.Name = "label_EADMCategory";
            this.label_EADMCategory.Size = new System.Drawing.Size(194, 20);
            this.label_EADMCategory.TabIndex = 3;
            this.label_EADMCategory.Text = "Energy Analysis Detail Model Category";

            // checkBox_ExportDetailModel
            this.checkBox_ExportDetailModel.AutoSize = true;
            this.checkBox_ExportDetailModel.Checked = true;
            this.checkBox_ExportDetailModel.CheckState = System.Windows.Forms.CheckState.Checked;
            this.checkBox_ExportDetailModel.Location = new System.Drawing.Point(10, 31);
            this.checkBox_ExportDetailModel.Margin = new System.Windows.Forms.Padding(4, 5, 4, 5);
            this.checkBox_ExportDetailModel.Name = "checkBox_ExportDetailModel";
            this.checkBox_ExportDetailModel.Size = new System.Drawing.Size(113, 24);
            this.checkBox_ExportDetailModel.TabIndex = 1;
            this.checkBox_ExportDetailModel.Text = "detail model";
            this.checkBox_ExportDetailModel.UseVisualStyleBackColor = true;
            this.checkBox_ExportDetailModel.CheckedChanged += new System.EventHandler(this.checkBox_ExportDetailModel_CheckedChanged);

            // groupBox_ExportTargets
            this.groupBox_ExportTargets.Anchor = ((System.Windows.Forms.AnchorStyles)((((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Bottom)
            | System.Windows.Forms.AnchorStyles.Left)
            | System.Windows.Forms.AnchorStyles.Right)));
            this.groupBox_ExportTargets.Controls.Add(this.tableLayoutPanel2);
            this.groupBox_ExportTargets.Location = new System.Drawing.Point(18, 463);
            this.groupBox_ExportTargets.Margin = new System.Windows.Forms.Padding(4, 5, 4, 5);
            this.groupBox_ExportTargets.Name = "groupBox_ExportTargets";
            this.groupBox_ExportTargets.Padding = new System.Windows.Forms.Padding(4, 5, 4, 5);
            this.groupBox_ExportTargets.Size = new System.Drawing.Size(510, 311);
            this.groupBox_ExportTargets.TabIndex = 1;
            this.groupBox_ExportTargets.TabStop = false;
            this.groupBox_ExportTargets.Text = "Export export targets";

            // tableLayoutPanel2
            this.tableLayoutPanel2.Anchor = ((System.Windows.Forms.AnchorStyles)((((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Bottom)
            | System.Windows.Forms.AnchorStyles.Left)
            | System.Windows.Forms.AnchorStyles.Right)));
            this.tableLayoutPanel2.AutoScroll = true;
            this.tableLayoutPanel2.AutoSizeMode = System.Windows.Forms.AutoSizeMode.GrowAndShrink;
            this.tableLayoutPanel2.ColumnCount = 1;
            this.tableLayoutPanel2.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 100F));
            this.tableLayoutPanel2.Location = new System.Drawing.Point(2, 29);
            this.tableLayoutPanel2.Margin = new System.Windows.Forms.Padding(4, 5, 4, 5);
            this.tableLayoutPanel2.Name = "tableLayoutPanel2";
            this.tableLayoutPanel2.RowCount = 1;
            this.tableLayoutPanel2.RowStyles.Add(new System.Windows.Forms.RowStyle());
            this.tableLayoutPanel2.Size = new System.Drawing.Size(328, 272);
            this.tableLayoutPanel2.TabIndex = 18;

            // button_OK
            this.button_OK.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Bottom | System.Windows.Forms.AnchorStyles.Right)));
            this.button_OK.DialogResult = System.Windows.Forms.DialogResult.OK;
            this.button_OK.Location = new System.Drawing.Point(416, 826);
            this.button_OK.Margin = new System.Windows.Forms.Padding(4, 5, 4, 5);
            this.button_OK.Name = "button_OK";
            this.button_OK.Size = new System.Drawing.Size(112, 35);
            this.button_OK.TabIndex = 3;
            this.button_OK.Text = "OK";
            this.button_OK.UseVisualStyleBackColor = true;

            // pictureBox1
            this.pictureBox1.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Bottom | System.Windows.Forms.AnchorStyles.Left)));
            this.pictureBox1.Location = new System.Drawing.Point(16, 814);
            this.pictureBox1.Margin = new System.Windows.Forms.Padding(4, 5, 4, 5);
            this.pictureBox1.Name = "pictureBox1";
            this.pictureBox1.Size = new System.Drawing.Size(372, 49);
            this.pictureBox1.SizeMode = System.Windows.Forms.PictureBoxSizeMode.Zoom;
            this.pictureBox1.TabStop = false;

            // checkBox_enabledPhase
            this.checkBox_enabledPhase.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Bottom | System.Windows.Forms.AnchorStyles.Right)));
            this.checkBox_enabledPhase.AutoSize = true;
            this.checkBox_enabledPhase.Location = new System.Drawing.Point(415, 785);
            this.checkBox_enabledPhase.Margin = new System.Windows.Forms.Padding(4, 5, 4, 5);
            this.checkBox_enabledPhase.Name = "checkBox_enabledPhase";
            this.checkBox_enabledPhase.Size = new System.Drawing.Size(113, 24);
            this.checkBox_enabledPhase.TabIndex = 2;
            this.checkBox_enabledPhase.Text = "Export phase";
            this.checkBox_enabledPhase.UseVisualStyleBackColor = true;
            this.checkBox_enabledPhase.Visible = false;

            // ExportConfigForm
            this.AcceptButton = this.button_OK;
            this.AutoScaleDimensions = new System.Drawing.SizeF(9F, 20F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.ClientSize = new System.Drawing.Size(546, 878);
            this.Controls.Add(this.checkBox_enabledPhase);
            this.Controls.Add(this.pictureBox1);
            this.Controls.Add(this.button_OK);
            this.Controls.Add(this.groupBox_ExportTargets);
            this.Controls.Add(this.groupBox_Options);
            this.Margin = new System.Windows.Forms.Padding(4, 5, 4, 5);
            this.MaximizeBox = false;
            this.MinimizeBox = false;
            this.MinimumSize = new System.Drawing.Size(559, 647);
            this.Name = "ExportConfigForm";
            this.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent;
            this.groupBox_Options.ResumeLayout(false);
            this.groupBox_Options.PerformLayout();
            this.tableLayoutPanel5.ResumeLayout(false);
            this.tableLayoutPanel5.PerformLayout();
            this.tableLayoutPanel4.ResumeLayout(false);
            this.tableLayoutPanel4.PerformLayout();
            this.tableLayoutPanel3.ResumeLayout(false);
            this.tableLayoutPanel3.PerformLayout();
            this.groupBox_ExportTargets.ResumeLayout(false);
            ((System.ComponentModel.ISupportInitialize)(this.pictureBox1)).EndInit();
            this.ResumeLayout(false);
            this.PerformLayout();
        }
        #endregion
    }
}
