/*
 * Shows a settings dialog for a solar map computation and keeps its choices in static fields, so a
 * later dialog in the same session opens with the previous answers. The static constructor builds
 * a fixed list of category entries. The instance constructor fills the checked list box from that
 * list in order, so list item i matches categories[i]. Combo, check-box and item-check events
 * write straight back into the static state. Callers read the result through ComputeSelection,
 * ApplyZero, ComputeInsideRooms, GetFilter and the two frame checks.
 */
using Autodesk.Revit.DB;

namespace teldavik
{
    using System;
    using System.Collections.Generic;
    using System.ComponentModel;
    using System.Windows.Forms;
    using System.Linq;

    public partial class SolarMapConfForm : Form
    {
        /// <summary>
        /// Index into cbComputeSelection. The default of 1 selects the second item the constructor
        /// adds, so ComputeSelection stays false until the user picks index 0.
        /// </summary>
        private static int computeSelectionIndex = 1;
        private static bool applyZero = false;
        private static bool computeInsideRooms = false;
        private static List<CategoryEntry> categories;
        /// <summary>
        /// Gates the long-computation prompt in OnCategoryItemCheck. It is false while the
        /// constructor fills the list and while Check All runs, so neither raises a dialog per
        /// item.
        /// </summary>
        private bool warningsEnabled = false;
        /// <summary>
        /// Pairs a category id, stored as a long and cast to BuiltInCategory on demand, with its
        /// checked state and a display name that is resolved lazily.
        /// </summary>
        private class CategoryEntry
        {
            public BuiltInCategory GetBuiltInCategory()
            {
                return (BuiltInCategory)this.id;
            }

            internal CategoryEntry(long id, bool enabled = true)
            {
                this.id = id;
                this.enabled = enabled;
                this.name = "";
            }

            /// <summary>
            /// Resolves the name from the document's category settings once and caches it. An empty
            /// name means not yet resolved, so if the lookup returns null the empty string is
            /// returned and the lookup is retried on the next call.
            /// </summary>
            public string GetCategoryName(Document document)
            {
                if (this.name == "")
                {
                    BuiltInCategory idFromLong = (BuiltInCategory)this.id;

                    Category semNaSuperficie = document.Settings.Categories.get_Item(idFromLong);
                    if (semNaSuperficie == null)
                    {
                        return this.name;
                    }
                    this.name = semNaSuperficie.Name;
                    // Two entries get a prefixed label. For id -2000018 the Windows category name
                    // is prepended, giving "<Windows name>/<own name>", and -2000029 gets the
                    // Doors name the same way. If the prefix lookup fails, the plain name is kept.
                    if ((long)idFromLong == -2000018)
                    {
                        var ventimp = document.Settings.Categories.get_Item(BuiltInCategory.OST_Windows);
                        if (ventimp != null)
                        {
                            this.name = ventimp.Name + "/" + this.name;
                        }
                    }
                    else if ((long)idFromLong == -2000029)
                    {
                        var portaimp = document.Settings.Categories.get_Item(BuiltInCategory.OST_Doors);
                        if (portaimp != null)
                        {
                            this.name =  portaimp.Name +"/"+this.name;
                        }
                    }
                }
                return this.name;
            }

            public long CategoryId
            {
                get
                {
                    return this.id;
                }
            }

            public bool IsEnabled
            {
                get
                {
                    return this.enabled;
                }
                set
                {
                    this.enabled = value;
                }
            }

            private long id;
            private bool enabled;
            private string name;
        }
        public SolarMapConfForm(Document doc)
        {
            this.InitializeComponent();
            this.Text = StringTable.SolarMapConfTitle;
            this.groupBox.Text = StringTable.SolarMapConfSurfaces;
            this.label.Text = StringTable.SolarMapConfCompute;
            this.cbComputeSelection.Items.Add(StringTable.SolarMapConfComputeSelection);
            this.cbComputeSelection.Items.Add(StringTable.SolarMapConfComputeAll);
            this.checkApplyZero.Text = StringTable.SolarMapConfApplyZero;
            this.checkApplyZero.Checked = applyZero;
            this.checkInsideRooms.Text = StringTable.SolarMapConfInsideRooms;
            this.checkInsideRooms.Checked = computeInsideRooms;
            // Items are added in list order with their stored checked state, which lets GetFilter
            // and OnCategoryItemCheck use a list-box index directly on categories.
            for (int i = 0; i < categories.Count; i++)
            {
                this.listCategories.Items.Add(categories[i].GetCategoryName(doc), categories[i].IsEnabled);
            }
            // Setting SelectedIndex raises SelectedIndexChanged, whose handler writes the same
            // index back to the static field.
            this.cbComputeSelection.SelectedIndex = computeSelectionIndex;
            this.btCheckAll.Text = StringTable.SolarMapConfCheckAll;
            this.btClearAll.Text = StringTable.SolarMapConfClearAll;
            this.CancelButton = this.btClose;
            this.AcceptButton = this.btOk;

            System.IO.Stream manifestResourceStream = System.Reflection.Assembly.GetExecutingAssembly().GetManifestResourceStream("teldavik.resources.ihm.logo_doblo3d.png");
            this.pictureBox.Image = System.Drawing.Image.FromStream(manifestResourceStream);

            if (Aw_Application._icon != null)
            {
                this.Icon = Aw_Application._icon;
            }
            // Turned on only after the list is filled, so prompts come only from checks made after
            // construction.
            this.warningsEnabled = true;
        }

        static SolarMapConfForm()
        {
            computeSelectionIndex = 1;
            applyZero = false;
            computeInsideRooms = false;
            categories = new List<CategoryEntry>
            {
                new CategoryEntry(-2000011L),
                new CategoryEntry(-2000035L),
                new CategoryEntry(-2000032L),
                new CategoryEntry(-2001300L),
                new CategoryEntry(-2000100L),
                new CategoryEntry(-2001320L),
                new CategoryEntry(-2003400L),
                new CategoryEntry(-2001260L),
                new CategoryEntry(-2000023L),
                new CategoryEntry(-2000029L, false),
                new CategoryEntry(-2000014L),
                new CategoryEntry(-2000018L, false),
                new CategoryEntry(-2000171L),
                new CategoryEntry(-2000170L)
            };
        }

        /// <summary>
        /// True only when the first combo item is selected. It reads the control rather than the
        /// static index.
        /// </summary>
        public bool ComputeSelection
        {
            get
            {
                return this.cbComputeSelection.SelectedIndex == 0;
            }
        }

        public bool ApplyZero
        {
            get
            {
                return this.checkApplyZero.Checked;
            }
        }

        /// <summary>
        /// Static, unlike ApplyZero, so it can be read without a form instance. It holds the last
        /// value the check box reported through OnInsideRoomsChanged.
        /// </summary>
        public static bool ComputeInsideRooms
        {
            get
            {
                return computeInsideRooms;
            }
        }

        /// <summary>
        /// Reads the static entry rather than the list box, and OnCategoryItemCheck keeps the two
        /// in step. Returns false if no entry has the id.
        /// </summary>
        public bool IsWindowsFrameChecked()
        {
            int categoryId = -2000018;
            CategoryEntry entry = categories.Where(x => x.CategoryId == categoryId).FirstOrDefault();
            if (entry == null) return false;
            return entry.IsEnabled;
        }


        public bool IsDoorsFrameChecked()
        {
            int categoryId = -2000029;
            CategoryEntry entry = categories.Where(x => x.CategoryId == categoryId).FirstOrDefault();
            if (entry == null) return false;
            
            return entry.IsEnabled;
        }
        /// <summary>
        /// Maps each checked list index to the entry at the same index in categories and collects
        /// its id. Nothing checked gives an empty list.
        /// </summary>
        public List<long> GetFilter()
        {
            List<long> list = new List<long>();
            foreach (int index in this.listCategories.CheckedIndices)
            {
                list.Add(categories[index].CategoryId);
            }
            return list;
        }

        private void OnComputeSelectionChanged(object sender, EventArgs e)
        {
            computeSelectionIndex = this.cbComputeSelection.SelectedIndex;
        }

        private void OnCategoryItemCheck(object sender, ItemCheckEventArgs e)
        {
            // The state is stored first, so unchecking takes effect with no prompt. Only checking
            // one of the two frame entries, with warnings on, asks for confirmation.
            categories[e.Index].IsEnabled = (e.NewValue == CheckState.Checked);
            if (e.NewValue != CheckState.Checked || !this.warningsEnabled)
            {
                return;
            }
            if ((long)categories[e.Index].CategoryId == -2000029 || (long)categories[e.Index].CategoryId == -2000018)
            {
                if (Autodesk.Revit.UI.TaskDialog.Show(this.Text, StringTable.SolarMapConfLongComputeWarning, Autodesk.Revit.UI.TaskDialogCommonButtons.Yes | Autodesk.Revit.UI.TaskDialogCommonButtons.No) == Autodesk.Revit.UI.TaskDialogResult.Yes)
                {
                    return;
                }
                // On No, both the stored state and the pending new value are reset, so the box
                // stays unchecked after the event.
                categories[e.Index].IsEnabled = false;
                e.NewValue = CheckState.Unchecked;
            }
        }

        private void OnCheckAllClick(object sender, EventArgs e)
        {
            // One prompt covers the whole batch and is shown only if either frame entry is still
            // off. Declining leaves every item unchanged.
            if (!this.IsWindowsFrameChecked() || !this.IsDoorsFrameChecked())
            {
                if (Autodesk.Revit.UI.TaskDialog.Show(this.Text, StringTable.SolarMapConfLongComputeWarning, Autodesk.Revit.UI.TaskDialogCommonButtons.Yes | Autodesk.Revit.UI.TaskDialogCommonButtons.No) != Autodesk.Revit.UI.TaskDialogResult.Yes)
                {
                    return;
                }
            }
            // With warnings off, each SetItemChecked below fires OnCategoryItemCheck without a
            // per-item prompt. The assignment inside the call also sets IsEnabled directly.
            this.warningsEnabled = false;
            for (int i = this.listCategories.Items.Count - 1; i >= 0; i--)
            {
                this.listCategories.SetItemChecked(i, categories[i].IsEnabled = true);
            }
            this.warningsEnabled = true;
        }

        private void OnClearAllClick(object sender, EventArgs e)
        {
            // No warning flag is needed here, because OnCategoryItemCheck prompts only when an
            // item becomes checked.
            for (int i = this.listCategories.Items.Count - 1; i >= 0; i--)
            {
                this.listCategories.SetItemChecked(i, categories[i].IsEnabled = false);
            }
        }

        /// <summary>
        /// Stored statically so the next dialog opens with the same choice.
        /// </summary>
        private void OnApplyZeroChanged(object sender, EventArgs e)
        {
            applyZero = this.checkApplyZero.Checked;
        }

        private void OnInsideRoomsChanged(object sender, EventArgs e)
        {
            computeInsideRooms = this.checkInsideRooms.Checked;
        }

        protected override void Dispose(bool disposing)
        {
            if (disposing && this.components != null)
            {
                this.components.Dispose();
            }
            base.Dispose(disposing);
        }

        /// <summary>
        /// Builds and lays out the controls and wires their events. The constructor then replaces
        /// most of the Text values set here with StringTable strings.
        /// </summary>
        private void InitializeComponent()
        {
            this.btClose = new Button();
            this.pictureBox = new PictureBox();
            this.btOk = new Button();
            this.groupBox = new GroupBox();
            this.checkApplyZero = new CheckBox();
            this.btClearAll = new Button();
            this.btCheckAll = new Button();
            this.label = new Label();
            this.cbComputeSelection = new ComboBox();
            this.listCategories = new CheckedListBox();
            this.checkInsideRooms = new CheckBox();
            ((ISupportInitialize)this.pictureBox).BeginInit();
            this.groupBox.SuspendLayout();
            base.SuspendLayout();
            this.btClose.DialogResult = DialogResult.Cancel;
            this.btClose.Location = new System.Drawing.Point(358, 252);
            this.btClose.Name = "btFechar";
            this.btClose.Size = new System.Drawing.Size(75, 23);
            this.btClose.TabIndex = 9;
            this.btClose.Text = StringTable.Close;
            this.btClose.UseVisualStyleBackColor = true;
            this.pictureBox.Location = new System.Drawing.Point(12, 241);
            this.pictureBox.Name = "pictureBox1";
            this.pictureBox.Size = new System.Drawing.Size(259, 50);
            this.pictureBox.TabIndex = 8;
            this.pictureBox.TabStop = false;
            this.btOk.DialogResult = DialogResult.OK;
            this.btOk.Location = new System.Drawing.Point(277, 252);
            this.btOk.Name = "btOk";
            this.btOk.Size = new System.Drawing.Size(75, 23);
            this.btOk.TabIndex = 7;
            this.btOk.Text = "Ok";
            this.btOk.UseVisualStyleBackColor = true;
            this.groupBox.Controls.Add(this.checkInsideRooms);
            this.groupBox.Controls.Add(this.checkApplyZero);
            this.groupBox.Controls.Add(this.btClearAll);
            this.groupBox.Controls.Add(this.btCheckAll);
            this.groupBox.Controls.Add(this.listCategories);
            this.groupBox.Controls.Add(this.label);
            this.groupBox.Controls.Add(this.cbComputeSelection);
            this.groupBox.Location = new System.Drawing.Point(12, 12);
            this.groupBox.Name = "groupBox1";
            this.groupBox.Size = new System.Drawing.Size(418, 223);
            this.groupBox.TabIndex = 6;
            this.groupBox.TabStop = false;
            this.groupBox.Text = "Escolha as superf\u00edcies incluidas no estudo sol\u00e1rio";
            this.checkApplyZero.AutoSize = true;
            this.checkApplyZero.Location = new System.Drawing.Point(12, 42);
            this.checkApplyZero.Name = "на_фоне_границ_объ";
            this.checkApplyZero.Size = new System.Drawing.Size(77, 17);
            this.checkApplyZero.TabIndex = 7;
            this.checkApplyZero.Text = "На фоне границ";
            this.checkApplyZero.UseVisualStyleBackColor = true;
            this.checkApplyZero.CheckedChanged += new EventHandler(this.OnApplyZeroChanged);
            this.btClearAll.Location = new System.Drawing.Point(93, 194);
            this.btClearAll.Name = "btLimpar";
            this.btClearAll.Size = new System.Drawing.Size(75, 23);
            this.btClearAll.TabIndex = 6;
            this.btClearAll.Text = "Limpar tudo";
            this.btClearAll.UseVisualStyleBackColor = true;
            this.btClearAll.Click += new EventHandler(this.OnClearAllClick);
            this.btCheckAll.Location = new System.Drawing.Point(12, 194);
            this.btCheckAll.Name = "btMarcar";
            this.btCheckAll.Size = new System.Drawing.Size(75, 23);
            this.btCheckAll.TabIndex = 5;
            this.btCheckAll.Text = "Marcar tudo";
            this.btCheckAll.UseVisualStyleBackColor = true;
            this.btCheckAll.Click += new EventHandler(this.OnCheckAllClick);
            this.listCategories.CheckOnClick = true;
            this.listCategories.FormattingEnabled = true;
            this.listCategories.Location = new System.Drawing.Point(12, 65);
            this.listCategories.Name = "listCategories";
            this.listCategories.Size = new System.Drawing.Size(399, 124);
            this.listCategories.TabIndex = 4;
            this.listCategories.ItemCheck += new ItemCheckEventHandler(this.OnCategoryItemCheck);
            this.label.AutoSize = true;
            this.label.Location = new System.Drawing.Point(13, 22);
            this.label.Name = "label1";
            this.label.Size = new System.Drawing.Size(74, 13);
            this.label.TabIndex = 3;
            this.label.Text = "Calcular frame:";
            this.cbComputeSelection.DropDownStyle = ComboBoxStyle.DropDownList;
            this.cbComputeSelection.FormattingEnabled = true;
            this.cbComputeSelection.Location = new System.Drawing.Point(106, 19);
            this.cbComputeSelection.Name = "cbComputeSelection";
            this.cbComputeSelection.Size = new System.Drawing.Size(306, 21);
            this.cbComputeSelection.TabIndex = 1;
            this.cbComputeSelection.SelectedIndexChanged += new EventHandler(this.OnComputeSelectionChanged);
            this.checkInsideRooms.Anchor = AnchorStyles.Top | AnchorStyles.Right;
            this.checkInsideRooms.AutoSize = true;
            this.checkInsideRooms.Location = new System.Drawing.Point(294, 46);
            this.checkInsideRooms.Name = "apenasSombra";
            this.checkInsideRooms.Size = new System.Drawing.Size(118, 17);
            this.checkInsideRooms.TabIndex = 8;
            this.checkInsideRooms.Text = " Computar insolação";
            this.checkInsideRooms.UseVisualStyleBackColor = true;
            this.checkInsideRooms.CheckedChanged += new EventHandler(this.OnInsideRoomsChanged);
            base.AutoScaleDimensions = new System.Drawing.SizeF(6f, 13f);
            base.AutoScaleMode = AutoScaleMode.Font;
            base.ClientSize = new System.Drawing.Size(444, 303);
            base.Controls.Add(this.btClose);
            base.Controls.Add(this.pictureBox);
            base.Controls.Add(this.btOk);
            base.Controls.Add(this.groupBox);
            base.FormBorderStyle = FormBorderStyle.Fixed3D;
            base.MaximizeBox = false;
            base.MinimizeBox = false;
            base.Name = "SolarMap";
            base.StartPosition = FormStartPosition.CenterParent;
            ((ISupportInitialize)this.pictureBox).EndInit();
            this.groupBox.ResumeLayout(false);
            this.groupBox.PerformLayout();
            base.ResumeLayout(false);
        }

        private IContainer components = null;

        private Button btClose;
        private PictureBox pictureBox;
        private Button btOk;
        private GroupBox groupBox;
        private Label label;
        private ComboBox cbComputeSelection;
        private CheckedListBox listCategories;
        private Button btClearAll;
        private Button btCheckAll;
        private CheckBox checkApplyZero;
        private CheckBox checkInsideRooms;
    }
}
