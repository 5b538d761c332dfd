/*
 * Gathers model data and opens two configuration dialogs: one for energy-model export settings and
 * one for material setup. The constructor obtains both forms, and the other methods reuse them.
 * open_aw_config collects the non-type elements of the host document and of each loaded link,
 * skipping hidden links when the ignore option is on, then passes the list to the export form and
 * shows it. config_get_phase_ID asks that form for a phase. open_material_config builds one
 * material dictionary from the host and its links inside a transaction, runs the material dialog,
 * and then commits, or rolls back on any exception.
 */
using System;
using Autodesk.Revit.UI;
using Autodesk.Revit.DB;
using System.Collections.Generic;
using System.Linq;


namespace teldavik
{




    public partial class aw_translator
    {
        // 声明一个类型为Options的私有变量GeometryOptions，用于存储几何图形选项
        Autodesk.Revit.DB.Options GeometryOptions;
        // 声明一个类型为double数组的私有变量Bounds，用于存储点的坐标
        double[] Bounds;
        // 声明一个类型为Document的私有变量RevitDocument，用于存储Revit文档
        Document RevitDocument;
        // 声明一个类型为Material的私有变量defaultMaterial，用于存储建筑材料
        Material defaultMaterial;
        // 声明一个类型为double的私有变量storedDistance，用于存储偏移量
        double storedDistance;
        //声明一个类型为Transform的私有变量ExportTransform，用于存储变换信息
        Transform ExportTransform;
        //声明一个类型为Element的私有变量currentElement，用于存储元素信息
        Element currentElement;
        // 声明一个类型为ExportConfigForm的私有变量ExportSettings，用于存储导出配置
        private ExportConfigForm ExportSettings;
        // 声明一个类型为double的私有变量distanceTolerance，用于存储距离容差
        private double distanceTolerance;
        // 声明一个类型为MaterialConfig的私有变量materialConfig，用于存储材料配置
        private MaterialConfig materialConfig;
        // 声明一个类型为bool的私有变量isConfigured，用于指示是否已完成配置
        private bool isConfigured = false;

        // 构造函数，获取导出配置和材料配置
        public aw_translator()
        {
            // These fields are set only here, so every later call on this instance works with the
            // same two form objects.
            this.ExportSettings = ExportConfigForm.GetExportConfigForm();
            this.materialConfig = MaterialConfig.GetMatConfigForm();
        }

        /// <summary>
        /// Returns false when no settings form was obtained, so callers treat a missing
        /// configuration as "do not export the energy model".
        /// </summary>
        public bool GetExportEnergyModel()
        {
            // 检查ExportSettings是否为null
            if (this.ExportSettings != null)
            {
                // 如果不是null，返回配置的ExportEnergyModel值
                return ExportSettings.ExportEnergyModel;
            }
            // 如果为null，返回false
            return false;
        }


        // 该方法用于打开能源配置
        public void open_aw_config(Document document)
        {
            IList<Element> list4 = null;
            List<Element> links = new List<Element>();

            // 收集当前文档中的元素
            list4 = new FilteredElementCollector(document).WhereElementIsNotElementType().ToElements();
            // Host elements are added first, so in the list given to Setup they come before the
            // elements of any link.
            links.AddRange(list4);

            // 遍历链接
            foreach (Element element in new FilteredElementCollector(document).OfClass(typeof(RevitLinkInstance)).ToList<Element>())
            {
                RevitLinkInstance revitLinkInstance = (RevitLinkInstance)element;
                // This check never fails after a successful cast; a wrong type would throw
                // InvalidCastException instead.
                if (revitLinkInstance != null)
                {
                    // 如果不忽略隐藏的链接或者链接在三维视图中未被隐藏
                    if (!ExportSettings.check_ignore_external || !revitLinkInstance.IsHidden(ExportSettings.getExportView()))
                    {
                        Document linkDocument = revitLinkInstance.GetLinkDocument();
                        // GetLinkDocument returns null for a link that is not loaded, and such
                        // links add no elements.
                        if (linkDocument != null)
                        {
                            list4 = new FilteredElementCollector(linkDocument).WhereElementIsNotElementType().ToElements();
                            links.AddRange(list4);
                        }
                    }
                }
            }
            // Setup runs before ShowDialog so the dialog opens on the collected list; ShowDialog
            // blocks until the user closes it.
            this.ExportSettings.Setup(document, links);
            this.ExportSettings.ShowDialog();
        }

        // 该方法用于获取能源配置的阶段ID
        public Autodesk.Revit.DB.ElementId config_get_phase_ID(Document document)
        {
            // 再次检查ExportSettings是否为null
            if (this.ExportSettings == null)
            {
                // 如果是null，返回ElementId的无效值
                return Autodesk.Revit.DB.ElementId.InvalidElementId;
            }
            // 声明一个View3D类型的变量view3D
            Autodesk.Revit.DB.View3D view3D = null;
            // 如果配置中忽略隐藏的链接
            if (ExportSettings.check_ignore_external)
            {
                // 获取3D视图
                view3D = ExportSettings.getExportView();
            }
            // 获取能源配置的阶段ID
            return ExportSettings.GetPhaseId(document, view3D);
        }



        //这个函数是用于配置能源的材料的
        public void open_material_config(Autodesk.Revit.DB.Document document)
        {
            // The transaction wraps the whole collection and the dialog, so any model changes the
            // material dialog makes are kept or dropped together.
            Transaction transaction = new Transaction(document, Properties.Resources.material_config_title);
            transaction.Start();

            try
            {
                // 创建一个字典对象，用于映射材料 ID 和材料本身
                Dictionary<ElementId, Material> dicMat = new Dictionary<Autodesk.Revit.DB.ElementId, Autodesk.Revit.DB.Material>();

                // 处理当前文档中元素的材料
                foreach (Autodesk.Revit.DB.Element item in new FilteredElementCollector(document).WhereElementIsNotElementType().ToElements())
                {
                    // The same dictionary is passed by ref for every element of the host and every
                    // link, so results from all documents build up in one map.
                    get_element_materials(document, item, ref dicMat);
                }

                // 遍历当前文档中的每个链接文档
                foreach (Autodesk.Revit.DB.Document link_doc in GetLinkDocuments(document))
                {
                    // 在链接文档中处理材料
                    foreach (Element item in new FilteredElementCollector(link_doc).WhereElementIsNotElementType().ToElements())
                    {
                        get_element_materials(link_doc, item, ref dicMat);
                    }
                }

                // 将处理后的材料配置到 materialConfig 中
                this.materialConfig.Setup(dicMat);

                // Only the host document is passed, even though the map may hold materials found
                // in links.
                this.materialConfig.ConfigDialog(document);
                transaction.Commit();
            }
            catch(Exception ex) 
            {
                // The message is shown before the rollback, and no changes from this run remain
                // after it.
                TaskDialog.Show("MessageBox", ex.Message);
                transaction.RollBack();
            }
        }
    }
}
