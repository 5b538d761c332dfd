/*
 * Windows Forms dialog that lists materials in a three-column table: a name label, a category
 * dropdown, and, for materials with no thermal asset, a button that creates and assigns one. One
 * of the two Setup overloads must run first. It rebuilds the rows and records each row's starting
 * category in list_material_category, in the same order as map_material_element_id_2_combobox.
 * Config or ConfigDialog then shows the form modally and, on OK, compares each dropdown with its
 * recorded baseline by position and writes only the changed ones back. config_Click reads thermal
 * values from a MaterialThermalLayer dialog, registers a new thermal property set and attaches it
 * to the material.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Data;
using System.Drawing;
using System.IO;
using System.Linq;
using System.Windows.Forms;
using Document = Autodesk.Revit.DB.Document;
using ElementId = Autodesk.Revit.DB.ElementId;
using Parameter = Autodesk.Revit.DB.Parameter;
using PropertySetElement = Autodesk.Revit.DB.PropertySetElement;
using StructuralBehavior = Autodesk.Revit.DB.StructuralBehavior;
using ThermalAsset = Autodesk.Revit.DB.ThermalAsset;
using ThermalMaterialType = Autodesk.Revit.DB.ThermalMaterialType;

namespace teldavik
{
	public partial class MaterialConfig : Form
	{
		/// <summary>
		/// Baseline category index per row, in row order; a -1 entry comes from the Material
		/// overload of Setup when no usable category parameter was found.
		/// </summary>
		private List<int> list_material_category = [];

		/// <summary>
		/// Row dropdowns keyed by material id, filled in the same order as list_material_category
		/// so the n-th entry of each belongs to the same row.
		/// </summary>
		private Dictionary<ElementId, ComboBox> map_material_element_id_2_combobox = [];

		/// <summary>
		/// Assigned only by the aw_node overload of Setup; Config returns false while it is null or
		/// empty.
		/// </summary>
		private Dictionary<ElementId, aw_node> map_material_element_id_2_node;

		private IContainer components = null;

		public MaterialConfig()
		{
			// Runs before the resource text below, so the resource strings replace the literal
			// texts set in InitializeComponent.
			InitializeComponent();
			Text = Properties.Resources.material_config_title;
			groupBoxMaterial.Text = Properties.Resources.material_config_group;
			richTextBoxTips.Text = Properties.Resources.material_config_tips;
			// The stream is left open because Image.FromStream needs it for as long as the image
			// is in use.
			Stream manifestResourceStream = typeof(MaterialConfig).Assembly.GetManifestResourceStream("teldavik.img.sap_instruction.png");
			pictureBoxInstruction.BackgroundImage = Image.FromStream(manifestResourceStream);
			if (Aw_Application._icon != null)
			{
				Icon = Aw_Application._icon;
			}
		}

		public void Setup(Dictionary<ElementId, aw_node> map_material_element_id_2_node)
		{
			if (map_material_element_id_2_node == null)
			{
				return;
			}
			// Disposing a control removes it from its parent collection, so the loop walks
			// backwards to keep the remaining indices valid.
			for (int num = tableLayoutPanelMaterial.Controls.Count - 1; num >= 0; num--)
			{
				tableLayoutPanelMaterial.Controls[num].Dispose();
			}
			list_material_category.Clear();
			map_material_element_id_2_combobox.Clear();
			richTextBoxTips.Text = Properties.Resources.material_config_tips;
			tableLayoutPanelMaterial.RowCount = 1;
			this.map_material_element_id_2_node = map_material_element_id_2_node;
			int num2 = -1;
			bool flag = false;
			// Every row's dropdown shares this option list, so a stored category number is used
			// directly as a dropdown index.
			string[] text = Properties.Resources.material_category_options.Split(new[] { ';' }, StringSplitOptions.None);
			foreach (KeyValuePair<ElementId, aw_node> item in map_material_element_id_2_node)
			{
				num2++;
				Autodesk.Revit.DB.Material material_0 = Aw_Application._current_document.GetElement(item.Key) as Autodesk.Revit.DB.Material;
				string text2 = item.Value.get_parameter(awnames.material_name)._value;
				// The stored value must parse as an integer and fall inside the option list, or
				// setting SelectedIndex below throws.
				int num3 = int.Parse(item.Value.get_parameter(awnames.material_category)._value);
				Label val = new Label();
				val.Text = text2;
				val.Anchor = AnchorStyles.Top | AnchorStyles.Left;
				val.AutoSize = true;
				val.TextAlign = ContentAlignment.BottomLeft;
				val.Name = item.Key.ToString();
				if (material_0 != null)
				{
					// A material with no thermal asset gets a red label and sets flag, which later
					// appends the red hint to the tips box.
					if (material_0.ThermalAssetId == ElementId.InvalidElementId)
					{
						val.ForeColor = Color.Red;
						flag = true;
					}
				}
				Padding margin = val.Margin;
				margin.Right = 5;
				val.Margin = margin;
				ComboBox val4 = new ComboBox();
				val4.Anchor = AnchorStyles.Top | AnchorStyles.Left | AnchorStyles.Right;
				val4.DropDownStyle = ComboBoxStyle.DropDownList;
				val4.FormattingEnabled = true;
				val4.Items.AddRange(text);
				val4.Name = item.Key.ToString();
				val4.SelectedIndex = num3;
				Padding margin2 = val4.Margin;
				margin2.Right = 4;
				val4.Margin = margin2;
				// The dropdown is disabled when the id does not resolve to a Material in the
				// current document; such a row also gets no button.
				if (material_0 == null)
				{
					val4.Enabled = false;
				}
				Button val2 = new Button();
				val2.Anchor = AnchorStyles.Top | AnchorStyles.Right;
				val2.Name = item.Key.ToString();
				val2.Font = new System.Drawing.Font(val2.Font.FontFamily, 16f);
				val2.Text = "设置";
				val2.Size = new Size(30, 23);
				val2.Click += config_Click;
				new ToolTip().SetToolTip(val2, Properties.Resources.material_config_button_tip);
				list_material_category.Add(num3);
				map_material_element_id_2_combobox.Add(item.Key, val4);
				// The table starts with one row, so only rows after the first add to RowCount.
				if (num2 > 0)
				{
					tableLayoutPanelMaterial.RowCount = tableLayoutPanelMaterial.RowCount + 1;
				}
				tableLayoutPanelMaterial.Controls.Add(val, 0, num2);
				tableLayoutPanelMaterial.Controls.Add(val4, 1, num2);
				if (material_0 != null && material_0.ThermalAssetId == ElementId.InvalidElementId)
				{
					// The button shares the element id as Name with the label and dropdown;
					// config_Click relies on this to find the row and parse the id.
					tableLayoutPanelMaterial.Controls.Add(val2, 2, num2);
				}
			}
			if (flag)
			{
				richTextBoxTips.Text = Properties.Resources.material_config_tips + "红色材料缺少热工参数，请点击“设置”。" + Environment.NewLine;
				// The selection starts where the plain tips end, so only the appended hint turns
				// red.
				richTextBoxTips.Select(Properties.Resources.material_config_tips.Length, richTextBoxTips.TextLength);
				richTextBoxTips.SelectionColor = Color.Red;
			}
		}

		public bool Config(Document doc)
		{
			if (map_material_element_id_2_node == null || map_material_element_id_2_node.Count == 0)
			{
				return false;
			}
			// Returns false without showing the dialog if Setup has not supplied node data.
			TopMost = true;
			DialogResult dialogResult = ShowDialog();
			if (dialogResult == DialogResult.OK)
			{
				int num2 = -1;
				foreach (KeyValuePair<ElementId, ComboBox> item in map_material_element_id_2_combobox)
				{
					num2++;
					if (item.Value.SelectedIndex == list_material_category[num2])
					{
						continue;
					}
					// Pairs the n-th dropdown with the n-th node entry by position, matching the
					// order in which Setup added them.
					KeyValuePair<ElementId, aw_node> val = map_material_element_id_2_node.ElementAt(num2);
					int selectedIndex = item.Value.SelectedIndex;
					// The change goes to the aw_node parameter and also, when the Revit material
					// has the category parameter, to that parameter.
					val.Value.get_parameter(awnames.material_category)._value = selectedIndex.ToString();
					Parameter val2 = Utility_Material.get_parameter(doc.GetElement(val.Key) as Autodesk.Revit.DB.Material, Aw_Application._guid_material_category_parameter);
					if (val2 != null)
					{
						val2.Set(item.Value.SelectedIndex);
					}
				}
			}
			return dialogResult == DialogResult.OK;
		}

		public bool ConfigDialog(Document doc)
		{
			// Unlike Config, this neither checks the node map nor sets TopMost, and it writes only
			// the Revit parameter.
			DialogResult dialogResult = ShowDialog();
			if (dialogResult == DialogResult.OK)
			{
				int num2 = -1;
				foreach (KeyValuePair<ElementId, ComboBox> item in map_material_element_id_2_combobox)
				{
					num2++;
					if (item.Value.SelectedIndex == list_material_category[num2])
					{
						continue;
					}
					Autodesk.Revit.DB.Material material_0 = doc.GetElement(item.Key) as Autodesk.Revit.DB.Material;
					if (material_0 != null)
					{
						Parameter parameter = Utility_Material.get_parameter(material_0, Aw_Application._guid_material_category_parameter);
						if (parameter != null)
						{
							parameter.Set(item.Value.SelectedIndex);
						}
					}
				}
			}
			return dialogResult == DialogResult.OK;
		}

		public void Setup(Dictionary<ElementId, Autodesk.Revit.DB.Material> material_list)
		{
			if (material_list == null)
			{
				return;
			}
			for (int num = tableLayoutPanelMaterial.Controls.Count - 1; num >= 0; num--)
			{
				tableLayoutPanelMaterial.Controls[num].Dispose();
			}
			list_material_category.Clear();
			map_material_element_id_2_combobox.Clear();
			richTextBoxTips.Text = Properties.Resources.material_config_tips;
			tableLayoutPanelMaterial.RowCount = 1;
			string[] text = Properties.Resources.material_category_options.Split(new[] { ';' }, StringSplitOptions.None);
			int num2 = -1;
			bool flag = false;
			foreach (KeyValuePair<ElementId, Autodesk.Revit.DB.Material> material in material_list)
			{
				num2++;
				string text2 = Utility_Revit.get_material_class_name(material.Value);
				Parameter parameter = Utility_Material.get_parameter(material.Value, Aw_Application._guid_material_category_parameter);
				// Stays -1 when the category parameter is missing or not available.
				int num3 = -1;
				if (parameter != null && Utility_Material.is_parameter_available(parameter))
				{
					num3 = Utility_Material.get_category_by_int(parameter);
				}
				int num4 = num3;
				Label val2 = new Label();
				val2.Text = text2;
				val2.Anchor = AnchorStyles.Top | AnchorStyles.Left;
				val2.AutoSize = true;
				val2.TextAlign = ContentAlignment.BottomLeft;
				val2.Name = material.Key.ToString();
				if (material.Value.ThermalAssetId == ElementId.InvalidElementId)
				{
					val2.ForeColor = Color.Red;
					flag = true;
				}
				Padding margin = val2.Margin;
				margin.Right = 5;
				val2.Margin = margin;
				ComboBox val = new ComboBox();
				val.Anchor = AnchorStyles.Top | AnchorStyles.Left | AnchorStyles.Right;
				val.DropDownStyle = ComboBoxStyle.DropDownList;
				val.FormattingEnabled = true;
				val.Items.AddRange(text);
				val.Name = material.Key.ToString();
				// A -1 category shows option 9 while -1 stays the baseline, so on OK such a row
				// differs from its baseline and 9 is written even if the user left it unchanged.
				val.SelectedIndex = num4 == -1 ? 9 : num4;
				Padding margin2 = val.Margin;
				margin2.Right = 4;
				val.Margin = margin2;
				Button val3 = new Button();
				val3.Anchor = AnchorStyles.Top | AnchorStyles.Right;
				val3.Name = material.Key.ToString();
				val3.Font = new System.Drawing.Font(val3.Font.FontFamily, 16f);
				val3.Text = "设置";
				val3.Size = new Size(30, 23);
				val3.Click += config_Click;
				new ToolTip().SetToolTip(val3, Properties.Resources.material_config_button_tip);
				// Rows whose id does not resolve to a Material in the current document get both
				// the dropdown and the button disabled.
				if (!(Aw_Application._current_document.GetElement(material.Key) is Autodesk.Revit.DB.Material))
				{
					val.Enabled = false;
					val3.Enabled = false;
				}
				list_material_category.Add(num4);
				map_material_element_id_2_combobox.Add(material.Key, val);
				if (num2 > 0)
				{
					tableLayoutPanelMaterial.RowCount = tableLayoutPanelMaterial.RowCount + 1;
				}
				tableLayoutPanelMaterial.Controls.Add(val2, 0, num2);
				tableLayoutPanelMaterial.Controls.Add(val, 1, num2);
				if (material.Value.ThermalAssetId == ElementId.InvalidElementId)
				{
					tableLayoutPanelMaterial.Controls.Add(val3, 2, num2);
				}
			}
			if (flag)
			{
				richTextBoxTips.Text = Properties.Resources.material_config_tips + "红色材料缺少热工参数，请点击“设置”。" + Environment.NewLine;
				richTextBoxTips.Select(Properties.Resources.material_config_tips.Length, richTextBoxTips.TextLength);
				richTextBoxTips.SelectionColor = Color.Red;
			}
		}

		private void config_Click(object sender, EventArgs e)
		{
			Button val = (Button)sender;
			// The button's Name is the material id as an integer string, set in Setup.
			ElementId val2 = new ElementId(int.Parse(val.Name));
			Autodesk.Revit.DB.Material val3 = Aw_Application._current_document.GetElement(val2) as Autodesk.Revit.DB.Material;
			if (val3 == null)
			{
				return;
			}
			MaterialThermalLayer thermalMaterial_thermal_layer = new MaterialThermalLayer();
			thermalMaterial_thermal_layer.Text = Utility_Revit.get_material_class_name(val3);
			thermalMaterial_thermal_layer.setup();
			// Cancelling the thermal dialog leaves the material unchanged.
			if (thermalMaterial_thermal_layer.ShowDialog() != DialogResult.OK)
			{
				return;
			}
			try
			{
				ThermalAsset newThermalAsset = Utility_Application.getNewThermalAsset(Utility_Revit.get_material_class_name(val3), (ThermalMaterialType)thermalMaterial_thermal_layer.get_thermal_material_type());
				newThermalAsset.Behavior = (StructuralBehavior)thermalMaterial_thermal_layer.get_structural_behavior();
				newThermalAsset.ThermalConductivity = thermalMaterial_thermal_layer.get_thermal_conductivity();
				newThermalAsset.SpecificHeat = thermalMaterial_thermal_layer.get_specific_heat();
				newThermalAsset.Density = thermalMaterial_thermal_layer.get_density();
				newThermalAsset.Permeability = thermalMaterial_thermal_layer.get_permeability();
				int num = 0;
				PropertySetElement val4 = null;
				// Each failed registration appends the running failure count to the material's
				// class name and retries, for example "Brick1" and then "Brick2", for at most 100
				// attempts.
				for (int attempt = 0; val4 == null && attempt < 100; attempt++)
				{
					try
					{
						val4 = Utility_Application.registerThermalPropertySet(Aw_Application._current_document, newThermalAsset);
					}
					catch (Exception)
					{
						num++;
						newThermalAsset.Name = Utility_Revit.get_material_class_name(val3) + num;
					}
				}
				if (val4 != null)
				{
					// Once the asset is assigned, the row's button is hidden and its label turns
					// black.
					Utility_Material.set_thermal_asset(val3, val4.Id);
					val.Visible = false;
					// The label, dropdown and button of a row share one Name, and the label is
					// added to the table first, so array[0] is the row's label.
					Control[] array = tableLayoutPanelMaterial.Controls.Find(val.Name, true);
					if (array.Length != 0)
					{
						(array[0] as Label).ForeColor = Color.Black;
					}
					int num2 = 0;
					// Once no visible button remains, the tips box goes back to the plain text
					// without the red hint.
					foreach (Control item in tableLayoutPanelMaterial.Controls)
					{
						Button val5 = item as Button;
						if (val5 != null && val5.Visible)
						{
							num2++;
						}
					}
					if (num2 == 0)
					{
						richTextBoxTips.Text = Properties.Resources.material_config_tips;
					}
				}
			}
			catch (Exception ex)
			{
				// Any failure while building, registering or assigning the asset is logged, and
				// the row keeps its button and red label.
				ErrorLogger.Log("Error", ex.Message);
			}
		}

		/// <summary>
		/// The base call disposes the form's child controls, including the rows added by Setup.
		/// </summary>
		protected override void Dispose(bool disposing)
		{
			if (disposing && components != null)
			{
				components.Dispose();
			}
			base.Dispose(disposing);
		}

		/// <summary>
		/// The table has two 50% columns for label and dropdown and a 30-pixel column for the
		/// button; buttonOk's DialogResult ends ShowDialog with OK, and AcceptButton lets Enter do
		/// the same.
		/// </summary>
		private void InitializeComponent()
		{
			groupBoxMaterial = new GroupBox();
			tableLayoutPanelMaterial = new TableLayoutPanel();
			richTextBoxTips = new RichTextBox();
			pictureBoxInstruction = new PictureBox();
			buttonOk = new Button();
			groupBoxMaterial.SuspendLayout();
			((ISupportInitialize)pictureBoxInstruction).BeginInit();
			SuspendLayout();
			groupBoxMaterial.Anchor = AnchorStyles.Top | AnchorStyles.Bottom | AnchorStyles.Left | AnchorStyles.Right;
			groupBoxMaterial.Controls.Add(tableLayoutPanelMaterial);
			groupBoxMaterial.Location = new Point(12, 12);
			groupBoxMaterial.Name = "groupBoxMaterial";
			groupBoxMaterial.Size = new Size(453, 193);
			groupBoxMaterial.TabIndex = 0;
			groupBoxMaterial.TabStop = false;
			groupBoxMaterial.Text = "材料";
			tableLayoutPanelMaterial.Anchor = AnchorStyles.Top | AnchorStyles.Bottom | AnchorStyles.Left | AnchorStyles.Right;
			tableLayoutPanelMaterial.AutoScroll = true;
			tableLayoutPanelMaterial.AutoSizeMode = AutoSizeMode.GrowAndShrink;
			tableLayoutPanelMaterial.ColumnCount = 3;
			tableLayoutPanelMaterial.ColumnStyles.Add(new ColumnStyle(SizeType.Percent, 50f));
			tableLayoutPanelMaterial.ColumnStyles.Add(new ColumnStyle(SizeType.Percent, 50f));
			tableLayoutPanelMaterial.ColumnStyles.Add(new ColumnStyle(SizeType.Absolute, 30f));
			tableLayoutPanelMaterial.Location = new Point(7, 20);
			tableLayoutPanelMaterial.Name = "tableLayoutPanelMaterial";
			tableLayoutPanelMaterial.Padding = new Padding(0, 0, 5, 0);
			tableLayoutPanelMaterial.RowCount = 1;
			tableLayoutPanelMaterial.RowStyles.Add(new RowStyle());
			tableLayoutPanelMaterial.Size = new Size(440, 167);
			tableLayoutPanelMaterial.TabIndex = 0;
			richTextBoxTips.Anchor = AnchorStyles.Bottom | AnchorStyles.Left | AnchorStyles.Right;
			richTextBoxTips.Location = new Point(9, 211);
			richTextBoxTips.Name = "richTextBoxTips";
			richTextBoxTips.ReadOnly = true;
			richTextBoxTips.Size = new Size(456, 60);
			richTextBoxTips.TabIndex = 1;
			richTextBoxTips.Text = "";
			pictureBoxInstruction.Anchor = AnchorStyles.Bottom | AnchorStyles.Left | AnchorStyles.Right;
			pictureBoxInstruction.Location = new Point(9, 278);
			pictureBoxInstruction.Name = "undefined_material_category隔热材料";
			pictureBoxInstruction.Size = new Size(368, 50);
			pictureBoxInstruction.TabIndex = 2;
			pictureBoxInstruction.TabStop = false;
			buttonOk.Anchor = AnchorStyles.Bottom | AnchorStyles.Right;
			buttonOk.DialogResult = DialogResult.OK;
			buttonOk.Location = new Point(383, 304);
			buttonOk.Name = "buttonOk";
			buttonOk.Size = new Size(82, 23);
			buttonOk.TabIndex = 3;
			buttonOk.Text = "f6nb7k5s6n3q0c3vh";
			buttonOk.UseVisualStyleBackColor = true;
			AcceptButton = buttonOk;
			AutoScaleDimensions = new SizeF(6f, 13f);
			AutoScaleMode = AutoScaleMode.Font;
			ClientSize = new Size(484, 334);
			Controls.Add(buttonOk);
			Controls.Add(pictureBoxInstruction);
			Controls.Add(richTextBoxTips);
			Controls.Add(groupBoxMaterial);
			MaximizeBox = false;
			MinimizeBox = false;
			MinimumSize = new Size(500, 300);
			Name = "MaterialConfig";
			StartPosition = FormStartPosition.CenterParent;
			Text = "材料配置";
			groupBoxMaterial.ResumeLayout(false);
			((ISupportInitialize)pictureBoxInstruction).EndInit();
			ResumeLayout(false);
		}
	}
}
