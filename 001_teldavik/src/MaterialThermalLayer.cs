/*
 * A modal Windows Forms dialog collects a material type, a behavior, a light-transmission flag and
 * three thermal values. The caller reads the results through the read-only properties after the
 * dialog closes. Each numeric property parses its text box on every read and converts the number
 * with eUnit.GUIUnitsToFtLbPound, using the unit from RevState.WindowsGUISettings.Lot_Dimensions.
 * The OK handler reads the same properties and keeps the dialog open while any of them is zero.
 * Choosing the composite envelope type shows the behavior and light controls.
 */
using System;
using System.Drawing;
using System.Windows.Forms;
using Autodesk.Revit.UI;

namespace teldavik
{
    /// <summary>
    /// Form for entering the thermal properties of a material layer
    /// </summary>
    public partial class MaterialThermalLayer : System.Windows.Forms.Form
    {
        private System.ComponentModel.IContainer components;
        private System.Windows.Forms.GroupBox groupBox1;
        private System.Windows.Forms.Label label1;
        private System.Windows.Forms.Button btnOK;
        private System.Windows.Forms.Button btnCancel;
        private System.Windows.Forms.ComboBox cbxMaterialType;
        private System.Windows.Forms.Label lblBehavior;
        private System.Windows.Forms.Label label6;
        private System.Windows.Forms.Label label3;
        private System.Windows.Forms.Label label5;
        private System.Windows.Forms.TextBox txtDensity;
        private System.Windows.Forms.TextBox txtSpecificHeat;
        private System.Windows.Forms.TextBox txtConductivity;
        private System.Windows.Forms.ComboBox cbxBehavior;
        private System.Windows.Forms.CheckBox chkTransmitsLight;
        private System.Windows.Forms.Label lblTransmitsLight;
        private System.Windows.Forms.Label lblDensityUnit;
        private System.Windows.Forms.Label lblSpecificHeatUnit;
        private System.Windows.Forms.Label lblConductivityUnit;

        public MaterialThermalLayer()
        {
            //
            // Required for Windows Form Designer support
            //
            InitializeComponent();

            // InitializeComponent must run first because it creates the combo boxes and hooks
            // materialTypeIndex_Changed. Setting index 2 here fires that handler, so the dialog
            // opens on Envelope (Composite) with the behavior and light controls visible.
            this.cbxMaterialType.SelectedIndex = 2;
            this.cbxBehavior.SelectedIndex = 0;
            Icon = Aw_Application._icon;
        }

        /// <summary>
        /// Returns the 1-based position in the designer item list: Opaque gives 1, Transparent
        /// gives 2 and Envelope (Composite) gives 3, so reordering the items changes the values
        /// callers receive.
        /// </summary>
        public int MaterialType => cbxMaterialType.SelectedIndex + 1;
        /// <summary>
        /// 0 means Homogeneous (Air gaps) and 1 means Heterogeneous (Insulation), following the
        /// item order.
        /// </summary>
        public int Behavior => cbxBehavior.SelectedIndex;
        public bool TransmitsLight => chkTransmitsLight.Checked;
        public double ThermalConductivity
        {
            get
            {
                // Text that does not parse yields 0, including the initial "Default". btnOK_Click
                // treats that 0 as missing input. double.TryParse here uses the current culture's
                // number format.
                double value = 0;
                if (!double.TryParse(this.txtConductivity.Text, out value))
                    return 0;
                value = (eUnit.GUIUnitsToFtLbPound(value, RevState.WindowsGUISettings.Lot_Dimensions!.Unit));
                return value;
            }
        }
        public double SpecificHeat
        {
            get
            {
                // Follows the same parse-then-convert path as ThermalConductivity, with the same
                // unit passed to the converter, as Density does as well.
                double value = 0;
                if (!double.TryParse(this.txtSpecificHeat.Text, out value))
                    return 0;
                value = (eUnit.GUIUnitsToFtLbPound(value, RevState.WindowsGUISettings.Lot_Dimensions!.Unit));
                return value;
            }
        }
        public double Density
        {
            get
            {
                double value = 0;
                if (!double.TryParse(this.txtDensity.Text, out value))
                    return 0;
                value = (eUnit.GUIUnitsToFtLbPound(value, RevState.WindowsGUISettings.Lot_Dimensions!.Unit));            
                return value;
            }
        }
        
        /// <summary>
        /// Invoked when the value of the material type combo box is changed
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void materialTypeIndex_Changed(object sender, System.EventArgs e)
        {
            // Index 2 is Envelope (Composite); any other type hides the behavior and light
            // controls.
            bool compositeEnvelopes = (this.cbxMaterialType.SelectedIndex == 2);
            this.lblBehavior.Visible = compositeEnvelopes;
            this.cbxBehavior.Visible = compositeEnvelopes;
            this.chkTransmitsLight.Visible = compositeEnvelopes;
            this.lblTransmitsLight.Visible = compositeEnvelopes;
        }
        
        /// <summary>
        /// Invoked when the user clicks the OK button to make sure that all values entered are numeric and non-zero.
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void btnOK_Click(object sender, System.EventArgs e)
        {
            // btnOK has DialogResult OK, so the form would close after this handler; resetting the
            // form's DialogResult to None keeps it open. All three checks run, so when several
            // values are zero the focus ends on the last one selected, density.
            if (SpecificHeat == 0)
            {
                this.DialogResult = DialogResult.None;
                this.txtSpecificHeat.Select();
            }
            
            if (ThermalConductivity == 0)
            {
                this.DialogResult = DialogResult.None;
                this.txtConductivity.Select();
            }
            
            if (Density == 0)
            {
                this.DialogResult = DialogResult.None;
                this.txtDensity.Select();
            }
        }

        /// <summary>
        /// Clean up any resources being used.
        /// </summary>
        protected override void Dispose( bool disposing )
        {
            if( disposing )
            {
                // InitializeComponent never assigns components, so it stays null unless other code
                // sets it.
                if (components != null) 
                {
                    components.Dispose();
                }
            }
            base.Dispose( disposing );
        }

        /// <summary>
        /// Required method for Designer support - do not modify
        /// the contents of this method with the code editor.
        /// </summary>
        private void InitializeComponent()
        {
            this.groupBox1 = new System.Windows.Forms.GroupBox();
            this.lblDensityUnit = new System.Windows.Forms.Label();
            this.lblSpecificHeatUnit = new System.Windows.Forms.Label();
            this.lblConductivityUnit = new System.Windows.Forms.Label();
            this.chkTransmitsLight = new System.Windows.Forms.CheckBox();
            this.lblTransmitsLight = new System.Windows.Forms.Label();
            this.txtDensity = new System.Windows.Forms.TextBox();
            this.txtSpecificHeat = new System.Windows.Forms.TextBox();
            this.txtConductivity = new System.Windows.Forms.TextBox();
            this.lblBehavior = new System.Windows.Forms.Label();
            this.cbxBehavior = new System.Windows.Forms.ComboBox();
            this.cbxMaterialType = new System.Windows.Forms.ComboBox();
            this.label6 = new System.Windows.Forms.Label();
            this.label3 = new System.Windows.Forms.Label();
            this.label5 = new System.Windows.Forms.Label();
            this.label1 = new System.Windows.Forms.Label();
            this.btnOK = new System.Windows.Forms.Button();
            this.btnCancel = new System.Windows.Forms.Button();
            this.groupBox1.SuspendLayout();
            this.SuspendLayout();
            // 
            // groupBox1
            // 
            this.groupBox1.Controls.Add(this.lblDensityUnit);
            this.groupBox1.Controls.Add(this.lblSpecificHeatUnit);
            this.groupBox1.Controls.Add(this.lblConductivityUnit);
            this.groupBox1.Controls.Add(this.chkTransmitsLight);
            this.groupBox1.Controls.Add(this.lblTransmitsLight);
            this.groupBox1.Controls.Add(this.txtDensity);
            this.groupBox1.Controls.Add(this.txtSpecificHeat);
            this.groupBox1.Controls.Add(this.txtConductivity);
            this.groupBox1.Controls.Add(this.lblBehavior);
            this.groupBox1.Controls.Add(this.cbxBehavior);
            this.groupBox1.Controls.Add(this.cbxMaterialType);
            this.groupBox1.Controls.Add(this.label6);
            this.groupBox1.Controls.Add(this.label3);
            this.groupBox1.Controls.Add(this.label5);
            this.groupBox1.Controls.Add(this.label1);
            this.groupBox1.Location = new System.Drawing.Point(12, 12);
            this.groupBox1.Name = "groupBox1";
            this.groupBox1.Size = new System.Drawing.Size(334, 207);
            this.groupBox1.TabIndex = 0;
            this.groupBox1.TabStop = false;
            this.groupBox1.Text = "Material Properties";
            // 
            // lblDensityUnit
            // 
            this.lblDensityUnit.AutoSize = true;
            this.lblDensityUnit.ImageAlign = System.Drawing.ContentAlignment.BottomLeft;
            this.lblDensityUnit.Location = new System.Drawing.Point(279, 120);
            this.lblDensityUnit.Name = "lblDensityUnit";
            this.lblDensityUnit.Size = new System.Drawing.Size(35, 13);
            this.lblDensityUnit.TabIndex = 14;
            this.lblDensityUnit.Text = "Label";
            this.lblDensityUnit.TextAlign = System.Drawing.ContentAlignment.BottomLeft;
            // 
            // lblSpecificHeatUnit
            // 
            this.lblSpecificHeatUnit.AutoSize = true;
            this.lblSpecificHeatUnit.ImageAlign = System.Drawing.ContentAlignment.BottomLeft;
            this.lblSpecificHeatUnit.Location = new System.Drawing.Point(279, 90);
            this.lblSpecificHeatUnit.Name = "lblSpecificHeatUnit";
            this.lblSpecificHeatUnit.Size = new System.Drawing.Size(50, 13);
            this.lblSpecificHeatUnit.TabIndex = 13;
            this.lblSpecificHeatUnit.Text = "Behavior";
            this.lblSpecificHeatUnit.TextAlign = System.Drawing.ContentAlignment.BottomLeft;
            // 
            // lblConductivityUnit
            // 
            this.lblConductivityUnit.AutoSize = true;
            this.lblConductivityUnit.ImageAlign = System.Drawing.ContentAlignment.BottomLeft;
            this.lblConductivityUnit.Location = new System.Drawing.Point(279, 60);
            this.lblConductivityUnit.Name = "lblConductivityUnit";
            this.lblConductivityUnit.Size = new System.Drawing.Size(47, 13);
            this.lblConductivityUnit.TabIndex = 12;
            this.lblConductivityUnit.Text = "Density";
            this.lblConductivityUnit.TextAlign = System.Drawing.ContentAlignment.BottomLeft;
            // 
            // chkTransmitsLight
            // 
            this.chkTransmitsLight.AutoSize = true;
            this.chkTransmitsLight.CheckAlign = System.Drawing.ContentAlignment.BottomLeft;
            this.chkTransmitsLight.Location = new System.Drawing.Point(149, 180);
            this.chkTransmitsLight.Name = "chkTransmitsLight";
            this.chkTransmitsLight.Size = new System.Drawing.Size(15, 14);
            this.chkTransmitsLight.TabIndex = 11;
            this.chkTransmitsLight.TextAlign = System.Drawing.ContentAlignment.BottomLeft;
            this.chkTransmitsLight.UseVisualStyleBackColor = true;
            // 
            // lblTransmitsLight
            // 
            this.lblTransmitsLight.AutoSize = true;
            this.lblTransmitsLight.ImageAlign = System.Drawing.ContentAlignment.BottomLeft;
            this.lblTransmitsLight.Location = new System.Drawing.Point(7, 180);
            this.lblTransmitsLight.Name = "lblTransmitsLight";
            this.lblTransmitsLight.Size = new System.Drawing.Size(78, 13);
            this.lblTransmitsLight.TabIndex = 10;
            this.lblTransmitsLight.Text = "Transmits Light";
            this.lblTransmitsLight.TextAlign = System.Drawing.ContentAlignment.BottomLeft;
            // 
            // txtDensity
            // 
            this.txtDensity.Location = new System.Drawing.Point(149, 120);
            this.txtDensity.Name = "txtDensity";
            this.txtDensity.Size = new System.Drawing.Size(121, 20);
            this.txtDensity.TabIndex = 9;
            this.txtDensity.Text = "Default";
            // 
            // txtSpecificHeat
            // 
            this.txtSpecificHeat.Location = new System.Drawing.Point(149, 90);
            this.txtSpecificHeat.Name = "txtSpecificHeat";
            this.txtSpecificHeat.Size = new System.Drawing.Size(121, 20);
            this.txtSpecificHeat.TabIndex = 8;
            this.txtSpecificHeat.Text = "Default";
            // 
            // txtConductivity
            // 
            this.txtConductivity.Location = new System.Drawing.Point(149, 60);
            this.txtConductivity.Name = "txtConductivity";
            this.txtConductivity.Size = new System.Drawing.Size(121, 20);
            this.txtConductivity.TabIndex = 7;
            this.txtConductivity.Text = "Default";
            // 
            // lblBehavior
            // 
            this.lblBehavior.AutoSize = true;
            this.lblBehavior.ImageAlign = System.Drawing.ContentAlignment.BottomLeft;
            this.lblBehavior.Location = new System.Drawing.Point(7, 150);
            this.lblBehavior.Name = "lblBehavior";
            this.lblBehavior.Size = new System.Drawing.Size(49, 13);
            this.lblBehavior.TabIndex = 4;
            this.lblBehavior.Text = "Behavior";
            this.lblBehavior.TextAlign = System.Drawing.ContentAlignment.BottomLeft;
            // 
            // cbxBehavior
            // 
            this.cbxBehavior.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList;
            this.cbxBehavior.Enabled = true;
            this.cbxBehavior.FormattingEnabled = true;
            this.cbxBehavior.Items.AddRange(new object[] {
            "Homogeneous (Air gaps)",
            "Heterogeneous (Insulation)"});
            this.cbxBehavior.Location = new System.Drawing.Point(149, 150);
            this.cbxBehavior.Name = "cbxBehavior";
            this.cbxBehavior.Size = new System.Drawing.Size(121, 21);
            this.cbxBehavior.TabIndex = 6;
            // 
            // cbxMaterialType
            // 
            this.cbxMaterialType.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList;
            this.cbxMaterialType.FormattingEnabled = true;
            this.cbxMaterialType.Items.AddRange(new object[] {
            "Opaque",
            "Transparent (window or skylight)",
            "Envelope (Composite)"});
            this.cbxMaterialType.Location = new System.Drawing.Point(149, 30);
            this.cbxMaterialType.Name = "cbxMaterialType";
            this.cbxMaterialType.Size = new System.Drawing.Size(121, 21);
            this.cbxMaterialType.TabIndex = 5;
            this.cbxMaterialType.SelectedIndexChanged += new System.EventHandler(this.materialTypeIndex_Changed);
            // 
            // label6
            // 
            this.label6.AutoSize = true;
            this.label6.Font = new System.Drawing.Font(System.Windows.Forms.Control.DefaultFont.FontFamily, 8.25F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, 0);
            this.label6.ImageAlign = System.Drawing.ContentAlignment.BottomLeft;
            this.label6.Location = new System.Drawing.Point(7, 120);
            this.label6.Name = "label6";
            this.label6.Size = new System.Drawing.Size(42, 13);
            this.label6.TabIndex = 3;
            this.label6.Text = "Density";
            this.label6.TextAlign = System.Drawing.ContentAlignment.BottomLeft;
            // 
            // label3
            // 
            this.label3.AutoSize = true;
            this.label3.Font = new System.Drawing.Font(System.Windows.Forms.Control.DefaultFont.FontFamily, 8.25F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, 0);
            this.label3.ImageAlign = System.Drawing.ContentAlignment.BottomLeft;
            this.label3.Location = new System.Drawing.Point(7, 90);
            this.label3.Name = "label3";
            this.label3.Size = new System.Drawing.Size(71, 13);
            this.label3.TabIndex = 2;
            this.label3.Text = "Specific Heat";
            this.label3.TextAlign = System.Drawing.ContentAlignment.BottomLeft;
            // 
            // label5
            // 
            this.label5.AutoSize = true;
            this.label5.Font = new System.Drawing.Font(System.Windows.Forms.Control.DefaultFont.FontFamily, 8.25F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, 0);
            this.label5.ImageAlign = System.Drawing.ContentAlignment.BottomLeft;
            this.label5.Location = new System.Drawing.Point(7, 60);
            this.label5.Name = "label5";
            this.label5.Size = new System.Drawing.Size(106, 13);
            this.label5.TabIndex = 1;
            this.label5.Text = "Thermal Conductivity";
            this.label5.TextAlign = System.Drawing.ContentAlignment.BottomLeft;
            // 
            // label1
            // 
            this.label1.AutoSize = true;
            this.label1.Font = new System.Drawing.Font(System.Windows.Forms.Control.DefaultFont.FontFamily, 8.25F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, 0);
            this.label1.ImageAlign = System.Drawing.ContentAlignment.BottomLeft;
            this.label1.Location = new System.Drawing.Point(7, 30);
            this.label1.Name = "label1";
            this.label1.Size = new System.Drawing.Size(71, 13);
            this.label1.TabIndex = 0;
            this.label1.Text = "Material Type";
            this.label1.TextAlign = System.Drawing.ContentAlignment.BottomLeft;
            // 
            // btnOK
            // 
            this.btnOK.DialogResult = System.Windows.Forms.DialogResult.OK;
            this.btnOK.Location = new System.Drawing.Point(180, 228);
            this.btnOK.Name = "btnOK";
            this.btnOK.Size = new System.Drawing.Size(75, 23);
            this.btnOK.TabIndex = 1;
            this.btnOK.Text = "OK";
            this.btnOK.UseVisualStyleBackColor = true;
            this.btnOK.Click += new System.EventHandler(this.btnOK_Click);
            // 
            // btnCancel
            // 
            this.btnCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel;
            this.btnCancel.Location = new System.Drawing.Point(271, 228);
            this.btnCancel.Name = "btnCancel";
            this.btnCancel.Size = new System.Drawing.Size(75, 23);
            this.btnCancel.TabIndex = 2;
            this.btnCancel.Text = "Cancel";
            this.btnCancel.UseVisualStyleBackColor = true;
            // 
            // MaterialThermalLayer
            // 
            this.AcceptButton = this.btnOK;
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.CancelButton = this.btnCancel;
            this.ClientSize = new System.Drawing.Size(359, 259);
            this.Controls.Add(this.btnCancel);
            this.Controls.Add(this.btnOK);
            this.Controls.Add(this.groupBox1);
            this.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle;
            this.Name = "MaterialThermalLayer";
            this.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent;
            this.Text = "New Opaque Material";
            this.groupBox1.ResumeLayout(false);
            this.groupBox1.PerformLayout();
            this.ResumeLayout(false);

        }
    }
}
