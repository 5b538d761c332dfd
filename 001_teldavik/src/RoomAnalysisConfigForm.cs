using System;
using System.Drawing;
using System.Windows.Forms;

namespace teldavik
{
    /// <summary>
    /// Formulaire de configuration pour l'analyse des pièces
    /// </summary>
    public partial class RoomAnalysisConfigForm : Form
    {
        /// <summary>
        /// Index de l'élément sélectionné dans la combobox de type d'analyse
        /// </summary>
        private static int analysisIndex = 0;

        /// <summary>
        /// Index de l'élément sélectionné dans la combobox de mode de calcul
        /// </summary>
        private static int compute_selection = 0;

        /// <summary>
        /// Initialise une nouvelle instance du formulaire de configuration d'analyse de pièce
        /// </summary>
        public RoomAnalysisConfigForm()
        {
            InitializeComponent();
            if (Aw_Application._icon != null)
            {
                this.Icon = Aw_Application._icon;
            }
            System.IO.Stream myStream = teldavik.Properties.Resources.AW_Logo_300p;
            pictureBox1.Image = Image.FromStream(myStream);
            FillComboBox();
        }

        /// <summary>
        /// Obtient le GUID associé au type d'analyse sélectionné
        /// </summary>
        public Guid AnalysisTypeGuid
        {
            get
            {
                switch (comboBoxAnalysisType.SelectedIndex)
                {
                    case 0: return Aw_Application._guid_luminous_autonomy_room_parameter;
                    case 1: return Aw_Application._guid_luminous_comfort_room_parameter;
                    case 2: return Aw_Application._guid_en12831_nominal_thermic_load_room_parameter;
                    case 3: return Aw_Application._guid_en12831_nominal_thermic_load_room_parameter;
                    case 4: return Aw_Application._guid_unheated_space_room_parameter;
                    case 5: return Aw_Application._guid_zone_type_room_parameter;
                    default: return Guid.Empty;
                }
            }
        }

        /// <summary>
        /// Obtient la valeur associée au type d'analyse sélectionné
        /// </summary>
        public string AnalysisTypeValue { get { return comboBoxAnalysisType.SelectedItem.ToString(); } }

        /// <summary>
        /// Détermine si le mode de calcul est automatique ou semi-automatique
        /// </summary>
        public bool ComputeSelection { get { return radioAutoComputeSelection.SelectedIndex == 0; } }

        /// <summary>
        /// Obtient l'unité d'analyse sélectionnée sous forme d'énumération RoomAnalysisType
        /// </summary>
        public RoomAnalysisType AnalysisType
        {
            get
            {
                switch (comboBoxAnalysisType.SelectedIndex)
                {
                    case 0: return RoomAnalysisType.LuminousAutonomy;
                    case 1: return RoomAnalysisType.LightingComfort;
                    case 2: return RoomAnalysisType.NominalThermicLoad;
                    case 3: return RoomAnalysisType.NominalPlanarThermicLoad;
                    case 4: return RoomAnalysisType.UnheatedSpace;
                    case 5: return RoomAnalysisType.Zone;
                    default: return RoomAnalysisType.LuminousAutonomy;
                }
            }
        }

        /// <summary>
        /// Obtient l'unité d'analyse sélectionnée sous forme d'index
        /// </summary>
        public int UnitType
        {
            get
            {
                return comboBoxAnalysisType.SelectedIndex;
            }
        }

        /// <summary>
        /// Remplit la combobox avec les éléments disponibles
        /// </summary>
        private void FillComboBox()
        {
            // Ajouter les types de calcul disponibles
            comboBoxAnalysisType.Items.Add(Language.languageAW.languageID("ID_1"));
            comboBoxAnalysisType.Items.Add(Language.languageAW.languageID("ID_2"));
            
            if (Aw_Application._aw_en12831_available)
            {
                comboBoxAnalysisType.Items.Add(Language.languageAW.languageID("ID_3"));
                comboBoxAnalysisType.Items.Add(Language.languageAW.languageID("ID_16"));
            }

            // Restaurer la dernière sélection
            comboBoxAnalysisType.SelectedIndex = analysisIndex;
            radioAutoComputeSelection.Items.Add(Language.languageAW.languageID("ID_20")); // Auto
            radioAutoComputeSelection.Items.Add(Language.languageAW.languageID("ID_21")); // Semi-Auto
            radioAutoComputeSelection.SelectedIndex = compute_selection;
        }

        /// <summary>
        /// Mémorise le type d'analyse sélectionné
        /// </summary>
        private void comboAnalysisTypeHasChanged(object sender, EventArgs e)
        {
            analysisIndex = comboBoxAnalysisType.SelectedIndex; ;
        }

        private void comboComputeSelectionHasChanged(object sender, EventArgs e)
        {
            compute_selection = radioAutoComputeSelection.SelectedIndex;
        }

        /// <summary>
        /// Définit si l'utilisateur peut modifier la sélection automatique des pièces
        /// </summary>
        /// <param name="status">True pour autoriser la modification, False pour la bloquer</param>
        public void SetSelectionStatus(bool status)
        {
            if (status == false)
            {
                radioAutoComputeSelection.SelectedIndex = 1;
            }
            label2.Enabled = status;
            radioAutoComputeSelection.Enabled = status;
        }
    }
}
