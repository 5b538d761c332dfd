/*
 * A modal settings dialog for a light map analysis. It lets the user pick the result type (light
 * level or daylight factor), the scope (selection or whole view), a height offset with an override
 * toggle, and whether missing schemas are created. Every choice lives in static fields, so
 * reopening the dialog restores the last values. The change handlers write each edit back as it
 * happens, even if the dialog is then cancelled. The caller reads the properties after the dialog
 * closes, and must call UpdateHeightOffset before reading HeightOffset.
 */
using System;
using System.ComponentModel;
using System.Drawing;
using System.IO;
using System.Reflection;
using System.Windows.Forms;
using AWLink;

namespace teldavik
{
    public class LightMapConfigForm : Form
    {
        /// <summary>
        /// These statics outlive each form instance and seed the controls in the constructor. The
        /// defaults are light level, selection only, 0.7 offset, override on and create-missing
        /// off.
        /// </summary>
        private static int s_resultType = 0;
        private static int s_selectionType = 0;
        private static double s_offset = 0.7;
        private static bool s_overrideDistance = true;
        private static bool s_createMissingSchemas = false;

        private IContainer components;
        private GroupBox grpSettings;
        private ComboBox cboSelectType;
        private Button btnOk;
        private PictureBox picLogo;
        private Button btnCancel;
        private Label lblSelectType;
        private Label lblResultType;
        private ComboBox cboResultType;
        private TextBox txtHeightOffset;
        private Label lblHeightOffset;
        private CheckBox chkOverrideDistance;
        private CheckBox chkCreateMissing;

        public LightMapConfigForm()
        {
            // Controls must exist before the localized texts and saved values below are applied.
            // The designer-set texts and checked states are overwritten here.
            InitializeComponent();

            this.Text = Texts.LightMapTitle;
            grpSettings.Text = Texts.LightMapSettings;
            lblResultType.Text = Texts.ResultType;
            lblSelectType.Text = Texts.SelectionType;
            lblHeightOffset.Text = Texts.HeightOffset;
            chkOverrideDistance.Text = Texts.OverrideDistance;
            chkCreateMissing.Text = Texts.CreateMissingSchemas;

            cboResultType.Items.Add(Texts.LightLevelName);
            cboResultType.Items.Add(Texts.DaylightFactorName);
            // Setting SelectedIndex fires the change handler, which just writes the same index
            // back into the static.
            cboResultType.SelectedIndex = s_resultType;

            cboSelectType.Items.Add(Texts.SelectionOnly);
            cboSelectType.Items.Add(Texts.WholeView);
            cboSelectType.SelectedIndex = s_selectionType;

            chkOverrideDistance.Checked = s_overrideDistance;
            // Shows three decimals, e.g. 0.7 becomes "0.700" (or "0,700" under a comma-decimal
            // culture; UpdateHeightOffset accepts both).
            txtHeightOffset.Text = string.Format("{0:0.000}", s_offset);
            txtHeightOffset.Enabled = s_overrideDistance;
            chkCreateMissing.Checked = s_createMissingSchemas;

            this.CancelButton = btnCancel;
            this.AcceptButton = btnOk;

            if (Aw_Application._icon != null)
            {
                this.Icon = Aw_Application._icon;
            }

            Stream image = Assembly.GetExecutingAssembly().GetManifestResourceStream("TeldaVik.Resources.awconnect-lightmap-logo-144h.png");
            picLogo.Image = Image.FromStream(image);
        }

        /// <summary>
        /// Index meaning follows the Items.Add order in the constructor: 0 is light level and 1 is
        /// daylight factor.
        /// </summary>
        public bool IsDaylightFactor
        {
            get { return cboResultType.SelectedIndex == 1; }
        }

        /// <summary>
        /// Index 0 is selection only and 1 is whole view.
        /// </summary>
        public bool ComputeSelection
        {
            get { return cboSelectType.SelectedIndex == 0; }
        }

        public bool OverrideDistance
        {
            get { return chkOverrideDistance.Checked; }
        }

        public bool CreateMissing
        {
            get { return chkCreateMissing.Checked; }
        }

        /// <summary>
        /// With false, forces whole view and disables the choice. The forced index is also stored
        /// in s_selectionType, so the next dialog opens on whole view.
        /// </summary>
        public void SetSelectionStatus(bool status)
        {
            if (!status)
            {
                cboSelectType.SelectedIndex = 1;
            }
            lblSelectType.Enabled = status;
            cboSelectType.Enabled = status;
        }

        /// <summary>
        /// Commas become dots and parsing uses the invariant culture, so "1,5" gives 1.5.
        /// Unparsable or negative input leaves the previous value untouched.
        /// </summary>
        public void UpdateHeightOffset()
        {
            double offset;
            if (double.TryParse(txtHeightOffset.Text.Replace(',', '.'), System.Globalization.NumberStyles.Any, System.Globalization.CultureInfo.InvariantCulture, out offset) && offset >= 0)
            {
                s_offset = offset;
            }
        }

        /// <summary>
        /// Returns the last committed offset, not the live text box contents.
        /// </summary>
        public double HeightOffset
        {
            get { return s_offset; }
        }

        private void CboResultType_SelectedIndexChanged(object sender, EventArgs e)
        {
            s_resultType = cboResultType.SelectedIndex;
        }

        private void CboSelectType_SelectedIndexChanged(object sender, EventArgs e)
        {
            s_selectionType = cboSelectType.SelectedIndex;
        }

        /// <summary>
        /// The offset box is editable only while the override is checked.
        /// </summary>
        private void ChkOverrideDistance_CheckedChanged(object sender, EventArgs e)
        {
            s_overrideDistance = chkOverrideDistance.Checked;
            txtHeightOffset.Enabled = s_overrideDistance;
        }

        private void ChkCreateMissing_CheckedChanged(object sender, EventArgs e)
        {
            s_createMissingSchemas = chkCreateMissing.Checked;
        }

        protected override void Dispose(bool disposing)
        {
            if (disposing && (components != null))
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }

        /// <summary>
        /// The CheckedChanged handlers are attached after Checked is set to true, so the checks set
        /// here do not touch the statics.
        /// </summary>
        private void InitializeComponent()
        {
            this.grpSettings = new GroupBox();
            this.chkCreateMissing = new CheckBox();
            this.chkOverrideDistance = new CheckBox();
            this.txtHeightOffset = new TextBox();
            this.lblHeightOffset = new Label();
            this.lblResultType = new Label();
            this.cboResultType = new ComboBox();
            this.lblSelectType = new Label();
            this.cboSelectType = new ComboBox();
            this.btnOk = new Button();
            this.picLogo = new PictureBox();
            this.btnCancel = new Button();
            this.grpSettings.SuspendLayout();
            ((ISupportInitialize)(this.picLogo)).BeginInit();
            this.SuspendLayout();
            // 
            // grpSettings
            // 
            this.grpSettings.Controls.Add(this.chkCreateMissing);
            this.grpSettings.Controls.Add(this.chkOverrideDistance);
            this.grpSettings.Controls.Add(this.txtHeightOffset);
            this.grpSettings.Controls.Add(this.lblHeightOffset);
            this.grpSettings.Controls.Add(this.lblResultType);
            this.grpSettings.Controls.Add(this.cboResultType);
            this.grpSettings.Controls.Add(this.lblSelectType);
            this.grpSettings.Controls.Add(this.cboSelectType);
            this.grpSettings.Location = new Point(12, 12);
            this.grpSettings.Name = StringLookup.Lookup("", 60032);
            this.grpSettings.Size = new Size(418, 148);
            this.grpSettings.TabIndex = 2;
            this.grpSettings.TabStop = false;
            this.grpSettings.Text = StringLookup.Lookup("", 61999);
            // 
            // chkCreateMissing
            // 
            this.chkCreateMissing.AutoSize = true;
            this.chkCreateMissing.Checked = true;
            this.chkCreateMissing.CheckState = CheckState.Checked;
            this.chkCreateMissing.Location = new Point(16, 123);
            this.chkCreateMissing.Name = StringLookup.Lookup("", 63252);
            this.chkCreateMissing.Size = new Size(150, 17);
            this.chkCreateMissing.TabIndex = 10;
            this.chkCreateMissing.Text = StringLookup.Lookup("", 58781);
            this.chkCreateMissing.UseVisualStyleBackColor = true;
            this.chkCreateMissing.CheckedChanged += new EventHandler(this.ChkCreateMissing_CheckedChanged);
            // 
            // chkOverrideDistance
            // 
            this.chkOverrideDistance.AutoSize = true;
            this.chkOverrideDistance.Checked = true;
            this.chkOverrideDistance.CheckState = CheckState.Checked;
            this.chkOverrideDistance.Location = new Point(16, 73);
            this.chkOverrideDistance.Name = StringLookup.Lookup("", 61697);
            this.chkOverrideDistance.Size = new Size(111, 17);
            this.chkOverrideDistance.TabIndex = 9;
            this.chkOverrideDistance.Text = StringLookup.Lookup("", 59862);
            this.chkOverrideDistance.UseVisualStyleBackColor = true;
            this.chkOverrideDistance.CheckedChanged += new EventHandler(this.ChkOverrideDistance_CheckedChanged);
            // 
            // txtHeightOffset
            // 
            this.txtHeightOffset.Location = new Point(106, 97);
            this.txtHeightOffset.Name = StringLookup.Lookup("", 63532);
            this.txtHeightOffset.Size = new Size(306, 20);
            this.txtHeightOffset.TabIndex = 7;
            // 
            // lblHeightOffset
            // 
            this.lblHeightOffset.AutoSize = true;
            this.lblHeightOffset.Location = new Point(13, 100);
            this.lblHeightOffset.Name = StringLookup.Lookup("", 57581);
            this.lblHeightOffset.Size = new Size(69, 13);
            this.lblHeightOffset.TabIndex = 6;
            this.lblHeightOffset.Text = StringLookup.Lookup("", 58662);
            // 
            // lblResultType
            // 
            this.lblResultType.AutoSize = true;
            this.lblResultType.Location = new Point(13, 22);
            this.lblResultType.Name = StringLookup.Lookup("", 61169);
            this.lblResultType.Size = new Size(86, 13);
            this.lblResultType.TabIndex = 5;
            this.lblResultType.Text = StringLookup.Lookup("", 59650);
            // 
            // cboResultType
            // 
            this.cboResultType.DropDownStyle = ComboBoxStyle.DropDownList;
            this.cboResultType.FormattingEnabled = true;
            this.cboResultType.Location = new Point(106, 19);
            this.cboResultType.Name = StringLookup.Lookup("", 60341);
            this.cboResultType.Size = new Size(306, 21);
            this.cboResultType.TabIndex = 4;
            this.cboResultType.SelectedIndexChanged += new EventHandler(this.CboResultType_SelectedIndexChanged);
            // 
            // lblSelectType
            // 
            this.lblSelectType.AutoSize = true;
            this.lblSelectType.Location = new Point(13, 49);
            this.lblSelectType.Name = StringLookup.Lookup("", 61245);
            this.lblSelectType.Size = new Size(74, 13);
            this.lblSelectType.TabIndex = 3;
            this.lblSelectType.Text = StringLookup.Lookup("", 60527);
            // 
            // cboSelectType
            // 
            this.cboSelectType.DropDownStyle = ComboBoxStyle.DropDownList;
            this.cboSelectType.FormattingEnabled = true;
            this.cboSelectType.Location = new Point(106, 46);
            this.cboSelectType.Name = StringLookup.Lookup("", 61938);
            this.cboSelectType.Size = new Size(306, 21);
            this.cboSelectType.TabIndex = 1;
            this.cboSelectType.SelectedIndexChanged += new EventHandler(this.CboSelectType_SelectedIndexChanged);
            // 
            // btnOk
            // 
            this.btnOk.DialogResult = DialogResult.OK;
            this.btnOk.Location = new Point(268, 177);
            this.btnOk.Name = StringLookup.Lookup("", 59449);
            this.btnOk.Size = new Size(75, 23);
            this.btnOk.TabIndex = 3;
            this.btnOk.Text = StringLookup.Lookup("", 58997);
            this.btnOk.UseVisualStyleBackColor = true;
            // 
            // picLogo
            // 
            this.picLogo.Location = new Point(3, 166);
            this.picLogo.Name = StringLookup.Lookup("", 59393);
            this.picLogo.Size = new Size(259, 50);
            this.picLogo.SizeMode = PictureBoxSizeMode.Zoom;
            this.picLogo.TabStop = false;
            // 
            // btnCancel
            // 
            this.btnCancel.DialogResult = DialogResult.Cancel;
            this.btnCancel.Location = new Point(349, 177);
            this.btnCancel.Name = StringLookup.Lookup("", 62140);
            this.btnCancel.Size = new Size(75, 23);
            this.btnCancel.TabIndex = 5;
            this.btnCancel.Text = StringLookup.Lookup("", 57929);
            this.btnCancel.UseVisualStyleBackColor = true;
            // 
            // LightMapConfigForm
            // 
            this.AcceptButton = this.btnOk;
            this.AutoScaleDimensions = new SizeF(6F, 13F);
            this.AutoScaleMode = AutoScaleMode.Font;
            this.ClientSize = new Size(444, 221);
            this.Controls.Add(this.btnCancel);
            this.Controls.Add(this.picLogo);
            this.Controls.Add(this.btnOk);
            this.Controls.Add(this.grpSettings);
            this.FormBorderStyle = FormBorderStyle.Fixed3D;
            this.MaximizeBox = false;
            this.MinimizeBox = false;
            this.Name = StringLookup.Lookup("", 63049);
            this.StartPosition = FormStartPosition.CenterParent;
            this.grpSettings.ResumeLayout(false);
            this.grpSettings.PerformLayout();
            ((ISupportInitialize)(this.picLogo)).EndInit();
            this.ResumeLayout(false);
        }
    }
}
