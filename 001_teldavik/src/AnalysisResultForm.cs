/*
 * Dialog that shows import entries as a three-level check-box tree (view, analysis, subtype) and
 * returns the file paths of the checked leaves. Callers fill it with AddImportData, call
 * ShowDialog(reload, currentResults) to pre-check leaves that match existing results, and read
 * GetResultPaths after OK. Datas ties each path to its leaf node, so the leaf's check state is the
 * selection. User checks spread down through CheckNode and up through Recheck; the handler ignores
 * checks set in code, so code that sets Checked calls these helpers itself.
 */
using System.ComponentModel;
using System.Windows.Forms;

namespace teldavik
{
    public partial class AnalysisResultForm : System.Windows.Forms.Form
    {
        /// <summary>
        /// Links one imported file path to its leaf tree node and the view/type/subtype keys that
        /// ShowDialog matches against existing results.
        /// </summary>
        private struct AnalysisResultEntry
        {
            public string FilePath;
            public System.Windows.Forms.TreeNode Node;
            public string ViewUid;
            public AnalysisResultType AnalysisType;
            public int SubTypeId;

            public AnalysisResultEntry(string path, System.Windows.Forms.TreeNode node, string uid, AnalysisResultType type, int subTypeId)
            {
                FilePath = path;
                Node = node;
                ViewUid = uid;
                AnalysisType = type;
                SubTypeId = subTypeId;
            }
        }

        /// <summary>
        /// TreeView that drops double-click messages before the base control sees them.
        /// </summary>
        private class NoDoubleClickTreeView : System.Windows.Forms.TreeView
        {
            protected override void WndProc(ref System.Windows.Forms.Message m)
            {
                // quash dbl-click to prevent checkbox toggling
                if (m.Msg == 0x0203)
                {
                    m.Result = System.IntPtr.Zero;
                    return;
                }
                
                base.WndProc(ref m);
            }
        }

        /// <summary>
        /// Filled by AddImportData in insertion order; several entries may share one leaf node if
        /// the same view/analysis/subtype names are added twice.
        /// </summary>
        private System.Collections.Generic.List<AnalysisResultEntry> Datas = new System.Collections.Generic.List<AnalysisResultEntry>();

        public AnalysisResultForm()
        {
            InitializeComponent();

            Text = LocalResource.AnalysisResultForm_htm;

            // Swaps the designer TreeView for the double-click-blocking subclass, copying its
            // layout and properties; the designer's AfterCheck subscription belonged to the
            // disposed control, so the handler is attached again here, and the field is reassigned
            // so every other method uses the new tree.
            NoDoubleClickTreeView treeView = new NoDoubleClickTreeView();
            Controls.Remove(TreeView);
            treeView.Anchor = TreeView.Anchor;
            treeView.CheckBoxes = TreeView.CheckBoxes;
            treeView.Location = TreeView.Location;
            treeView.Name = TreeView.Name;
            treeView.Size = TreeView.Size;
            treeView.TabIndex = TreeView.TabIndex;
            treeView.AfterCheck += TreeView_AfterCheck;
            Controls.Add(treeView);
            TreeView.Dispose();
            TreeView = treeView;

            // The stream is left open because Image.FromStream needs it for the image's lifetime.
            var ms = System.Reflection.Assembly.GetExecutingAssembly().GetManifestResourceStream("teldavik.Resources.icon.ico");
            picLoadStatus.Image = System.Drawing.Image.FromStream(ms);

            if( Aw_Application._icon != null)
            {
                this.Icon = Aw_Application._icon;
            }
        }

        /// <summary>
        /// Returns Cancel without showing when reload is false and nothing was added; with reload
        /// true and no data the dialog still opens, with OK disabled.
        /// </summary>
        public System.Windows.Forms.DialogResult ShowDialog(bool reload, System.Collections.Generic.List<AnalysisResultData> currentResults)
        {
            if (!reload && Datas.Count == 0)
            {
                return System.Windows.Forms.DialogResult.Cancel;
            }

            foreach (var item in currentResults)
            {
                // Results without a view GUID can never match an entry and are skipped.
                if (string.IsNullOrEmpty(item.ViewGuid))
                {
                    continue;
                }

                foreach (AnalysisResultEntry data in Datas)
                {
                    if (data.ViewUid != item.ViewGuid)
                    {
                        continue;
                    }

                    // A leaf is pre-checked only when view GUID, type and subtype all match;
                    // leaves that match nothing keep their current state.
                    if (data.AnalysisType == item.Type && data.SubTypeId == (int)item.SubTypeId)
                    {
                        data.Node.Checked = true;
                        // Setting Checked in code raises AfterCheck with Action Unknown, which the
                        // handler ignores, so parent nodes are updated here explicitly.
                        Recheck(data.Node);
                    }
                }
            }

            ButtonOK.Enabled = Datas.Count > 0;

            return base.ShowDialog();
        }

        /// <summary>
        /// Paths come back in insertion order; if two entries share a checked leaf, both paths are
        /// returned.
        /// </summary>
        public System.Collections.Generic.List<string> GetResultPaths()
        {
            System.Collections.Generic.List<string> result = new System.Collections.Generic.List<string>();
            foreach (AnalysisResultEntry data in Datas)
            {
                if (data.Node.Checked)
                {
                    result.Add(data.FilePath);
                }
            }

            return result;
        }

        public bool HasImportData
        {
            get { return Datas.Count > 0; }
        }

        /// <summary>
        /// Finds or creates the view, analysis and subtype nodes by name (the name is both key and
        /// text), searching only direct children at each level. Every level's Checked is set to
        /// check, so a later call with check false unchecks shared view and analysis nodes that an
        /// earlier call checked.
        /// </summary>
        public void AddImportData(string path, string analysisName, string subTypeName, string viewName, string viewUID, AnalysisResultType analysisType, int subTypeId, bool check)
        {
            System.Windows.Forms.TreeNode node;
            System.Windows.Forms.TreeNode[] newNodes = TreeView.Nodes.Find(viewName, false);
            if (newNodes.Length == 0)
            {
                node = TreeView.Nodes.Add(viewName, viewName);
            }
            else
            {
                node = newNodes[0];
            }

            node.Checked = check;

            newNodes = node.Nodes.Find(analysisName, false);
            if (newNodes.Length == 0)
            {
                node = node.Nodes.Add(analysisName, analysisName);
            }
            else
            {
                node = newNodes[0];
            }

            node.Checked = check;

            newNodes = node.Nodes.Find(subTypeName, false);
            if (newNodes.Length == 0)
            {
                node = node.Nodes.Add(subTypeName, subTypeName);
            }
            else
            {
                node = newNodes[0];
            }

            node.Checked = check;

            Datas.Add(new AnalysisResultEntry(path, node, viewUID, analysisType, subTypeId));
            TreeView.ExpandAll();
        }

        /// <summary>
        /// Sets every descendant to check depth-first; needed because checks set in code do not
        /// pass through the AfterCheck handler.
        /// </summary>
        void CheckNode(System.Windows.Forms.TreeNode node, bool check)
        {
            foreach (System.Windows.Forms.TreeNode child in node.Nodes)
            {
                child.Checked = check;
                if (child.Nodes.Count > 0)
                {
                    CheckNode(child, check);
                }
            }
        }

        /// <summary>
        /// Walks up to the root, checking a parent only when all its children are checked: a
        /// checked subtype A with an unchecked sibling B leaves the analysis node and its view node
        /// unchecked.
        /// </summary>
        void Recheck(System.Windows.Forms.TreeNode node)
        {
            System.Windows.Forms.TreeNode parent = node.Parent;
            if (parent == null)
            {
                return;
            }

            bool allChecked = true;
            foreach (System.Windows.Forms.TreeNode child in parent.Nodes)
            {
                if (!child.Checked)
                {
                    allChecked = false;
                    break;
                }
            }
            parent.Checked = allChecked;
            Recheck(parent);
        }

        private void TreeView_AfterCheck(object sender, System.Windows.Forms.TreeViewEventArgs e)
        {
            // Only mouse or keyboard checks propagate; this also stops the Checked changes made by
            // CheckNode and Recheck from re-entering this handler.
            if (e.Action == System.Windows.Forms.TreeViewAction.Unknown)
            {
                return;
            }

            if (e.Node.Nodes.Count > 0)
            {
                CheckNode(e.Node, e.Node.Checked);
            }

            Recheck(e.Node);
        }

        private void ButtonSelectAll_Click(object sender, System.EventArgs e)
        {
            foreach (System.Windows.Forms.TreeNode node in TreeView.Nodes)
            {
                // The root is set in code, which the handler ignores, so CheckNode applies the
                // same state to its descendants.
                node.Checked = true;
                CheckNode(node, true);
            }
        }

        private void ButtonSelectNothing_Click(object sender, System.EventArgs e)
        {
            foreach (System.Windows.Forms.TreeNode node in TreeView.Nodes)
            {
                node.Checked = false;
                CheckNode(node, false);
            }
        }

        protected override void Dispose(bool disposing)
        {
            if (disposing)
            {
                if (components != null)
                {
                    components.Dispose();
                }
            }
            base.Dispose(disposing);
        }

        #region Windows 窗体设计器生成的代码

        /// <summary>
        /// 设计器支持所需的方法 - 不要修改
        /// 使用代码编辑器修改此方法的内容。
        /// </summary>
        private void InitializeComponent()
        {
            this.ButtonCancel = new Button();
            this.picLoadStatus = new PictureBox();
            this.TreeView = new System.Windows.Forms.TreeView();
            this.ButtonSelectAll = new Button();
            this.ButtonSelectNothing = new Button();
            this.tableLayoutPanel1 = new TableLayoutPanel();
            this.ButtonOK = new Button();
            ((ISupportInitialize)(this.picLoadStatus)).BeginInit();
            this.tableLayoutPanel1.SuspendLayout();
            this.SuspendLayout();
            // 
            // tableLayoutPanel1
            // 
            this.tableLayoutPanel1.Anchor = ((AnchorStyles)(((AnchorStyles.Bottom | AnchorStyles.Left) | AnchorStyles.Right)));
            this.tableLayoutPanel1.ColumnCount = 2;
            this.tableLayoutPanel1.ColumnStyles.Add(new ColumnStyle(System.Windows.Forms.SizeType.Percent, 50F));
            this.tableLayoutPanel1.ColumnStyles.Add(new ColumnStyle(System.Windows.Forms.SizeType.Percent, 50F));
            this.tableLayoutPanel1.Controls.Add(this.ButtonSelectAll, 0, 0);
            this.tableLayoutPanel1.Controls.Add(this.ButtonSelectNothing, 1, 0);
            this.tableLayoutPanel1.Location = new System.Drawing.Point(12, 238);
            this.tableLayoutPanel1.Name = "tableLayoutPanel1";
            this.tableLayoutPanel1.RowCount = 1;
            this.tableLayoutPanel1.RowStyles.Add(new RowStyle(System.Windows.Forms.SizeType.Percent, 100F));
            this.tableLayoutPanel1.Size = new System.Drawing.Size(460, 28);
            this.tableLayoutPanel1.TabIndex = 7;
            // 
            // ButtonSelectAll
            // 
            this.ButtonSelectAll.Dock = DockStyle.Fill;
            this.ButtonSelectAll.Location = new System.Drawing.Point(3, 3);
            this.ButtonSelectAll.Name = "ButtonSelectAll";
            this.ButtonSelectAll.Size = new System.Drawing.Size(224, 22);
            this.ButtonSelectAll.TabIndex = 5;
            this.ButtonSelectAll.Text = "全选";
            this.ButtonSelectAll.UseVisualStyleBackColor = true;
            this.ButtonSelectAll.Click += new System.EventHandler(this.ButtonSelectAll_Click);
            // 
            // ButtonSelectNothing
            // 
            this.ButtonSelectNothing.Dock = DockStyle.Fill;
            this.ButtonSelectNothing.Location = new System.Drawing.Point(233, 3);
            this.ButtonSelectNothing.Name = "ButtonSelectNothing";
            this.ButtonSelectNothing.Size = new System.Drawing.Size(224, 22);
            this.ButtonSelectNothing.TabIndex = 6;
            this.ButtonSelectNothing.Text = "清除全部";
            this.ButtonSelectNothing.UseVisualStyleBackColor = true;
            this.ButtonSelectNothing.Click += new System.EventHandler(this.ButtonSelectNothing_Click);
            // 
            // ButtonOK
            // 
            this.ButtonOK.Anchor = ((AnchorStyles)((AnchorStyles.Bottom | AnchorStyles.Right)));
            this.ButtonOK.DialogResult = System.Windows.Forms.DialogResult.OK;
            this.ButtonOK.Location = new System.Drawing.Point(316, 299);
            this.ButtonOK.Name = "ButtonOK";
            this.ButtonOK.Size = new System.Drawing.Size(75, 23);
            this.ButtonOK.TabIndex = 0;
            this.ButtonOK.Text = "保存";
            this.ButtonOK.UseVisualStyleBackColor = true;
            // 
            // ButtonCancel
            // 
            this.ButtonCancel.Anchor = ((AnchorStyles)((AnchorStyles.Bottom | AnchorStyles.Right)));
            this.ButtonCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel;
            this.ButtonCancel.Location = new System.Drawing.Point(397, 299);
            this.ButtonCancel.Name = "ButtonCancel";
            this.ButtonCancel.Size = new System.Drawing.Size(75, 23);
            this.ButtonCancel.TabIndex = 1;
            this.ButtonCancel.Text = "取消";
            this.ButtonCancel.UseVisualStyleBackColor = true;
            // 
            // picLoadStatus
            // 
            this.picLoadStatus.Anchor = ((AnchorStyles)(((AnchorStyles.Bottom | AnchorStyles.Left) | AnchorStyles.Right)));
            this.picLoadStatus.Location = new System.Drawing.Point(12, 272);
            this.picLoadStatus.Name = "picLoadStatus";
            this.picLoadStatus.Size = new System.Drawing.Size(298, 50);
            this.picLoadStatus.SizeMode = PictureBoxSizeMode.CenterImage;
            this.picLoadStatus.TabStop = false;
            // 
            // TreeView
            // 
            this.TreeView.Anchor = ((AnchorStyles)((((AnchorStyles.Top | AnchorStyles.Bottom) | AnchorStyles.Left) | AnchorStyles.Right)));
            this.TreeView.CheckBoxes = true;
            this.TreeView.Location = new System.Drawing.Point(12, 13);
            this.TreeView.Name = "TreeView";
            this.TreeView.Size = new System.Drawing.Size(460, 224);
            this.TreeView.TabIndex = 4;
            this.TreeView.AfterCheck += new System.Windows.Forms.TreeViewEventHandler(this.TreeView_AfterCheck);
            // 
            // AnalysisResultForm
            // 
            this.AcceptButton = this.ButtonOK;
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.CancelButton = this.ButtonCancel;
            this.ClientSize = new System.Drawing.Size(484, 334);
            this.Controls.Add(this.ButtonOK);
            this.Controls.Add(this.tableLayoutPanel1);
            this.Controls.Add(this.TreeView);
            this.Controls.Add(this.picLoadStatus);
            this.Controls.Add(this.ButtonCancel);
            this.MaximizeBox = false;
            this.MinimizeBox = false;
            this.MinimumSize = new System.Drawing.Size(500, 300);
            this.Name = "AnalysisResultForm";
            this.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent;
            this.Text = "计算结果";
            ((ISupportInitialize)(this.picLoadStatus)).EndInit();
            this.tableLayoutPanel1.ResumeLayout(false);
            this.ResumeLayout(false);
        }

        #endregion

        private System.ComponentModel.IContainer components;
        private System.Windows.Forms.Button ButtonCancel;
        private System.Windows.Forms.PictureBox picLoadStatus;
        private System.Windows.Forms.TreeView TreeView;
        private System.Windows.Forms.Button ButtonSelectAll;
        private System.Windows.Forms.Button ButtonSelectNothing;
        private System.Windows.Forms.TableLayoutPanel tableLayoutPanel1;
        private System.Windows.Forms.Button ButtonOK;
    }
}
