using System.Windows.Forms;

namespace teldavik
{
	public partial class MaterialConfig
	{
		private GroupBox groupBoxMaterial;
		private TableLayoutPanel tableLayoutPanelMaterial;
		private RichTextBox richTextBoxTips;
		private PictureBox pictureBoxInstruction;
		private Button buttonOk;
	}
}
