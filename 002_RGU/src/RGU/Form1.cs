/*
 * Shows two registry files side by side as trees, so that their entries can be compared, copied
 * from one to the other, edited and saved. Opening a file loads it into LeftFile or RightFile
 * through RegistryFile.OpenFile and then rebuilds that side's tree. Copies and label edits change
 * the Entries of a RegistryFile directly, and Save writes those Entries back out. The copy buttons
 * and the hide option only become usable once both files have a FileName. While the hide option is
 * checked, every rebuild compares each entry with the other file.
 */
using System;
using System.Collections.Generic;
using System.Windows.Forms;

namespace RGU
{
    public partial class Form1 : Form
    {
        private ToolStrip toolStrip1;
        private ToolStripButton OpenLeftButton;
        private ToolStripButton SaveLeftButton;
        private TreeView treeViewLeft;
        private TreeView treeViewRight;
        private TableLayoutPanel tableLayoutPanel1;
        private ToolStrip toolStrip2;
        private ToolStripButton OpenRightButton;
        private ToolStripButton SaveRightButton;
        private Label labelRight;
        private Label labelLeft;
        private ToolStrip toolStrip3;
        private ToolStripButton CopyToLeft;
        private ToolStripButton CopyToRight;
        private ToolStripSeparator toolStripSeparator1;
        private ToolStripButton HideIdentical;
        private System.ComponentModel.Container components;

        /// <summary>
        /// Both objects live for the whole form, and OpenFile clears Entries, so reopening a side
        /// replaces its content. PopulateTreeView tells the sides apart by comparing a reference
        /// with LeftFile.
        /// </summary>
        private RegistryFile LeftFile;
        private RegistryFile RightFile;

        public Form1()
        {
            LeftFile = new RegistryFile();
            RightFile = new RegistryFile();

            // The flag is set only after InitializeComponent returns, so the finally block
            // disposes the form only when building the controls threw; the exception still
            // propagates.
            bool initialized = false;

            try
            {
                InitializeComponent();
                initialized = true;
            }
            finally
            {
                if (!initialized)
                    base.Dispose(true);
            }
        }

        /// <summary>
        /// Nothing is disposed while no container has been assigned.
        /// </summary>
        private void DisposeComponents()
        {
            if (components == null)
                return;
            components.Dispose();
        }

        /// <summary>
        /// Row 0 (20 px) holds the file labels and row 1 the trees, in two 50% columns around an
        /// auto-sized middle column for the copy and hide strip. Both Save buttons start disabled,
        /// and both trees share handlers that tell the sides apart by sender.
        /// </summary>
        private void InitializeComponent()
        {
            System.ComponentModel.ComponentResourceManager componentResourceManager = new System.ComponentModel.ComponentResourceManager(typeof(Form1));
            toolStrip1 = new System.Windows.Forms.ToolStrip();
            OpenLeftButton = new System.Windows.Forms.ToolStripButton();
            SaveLeftButton = new System.Windows.Forms.ToolStripButton();
            treeViewLeft = new System.Windows.Forms.TreeView();
            treeViewRight = new System.Windows.Forms.TreeView();
            tableLayoutPanel1 = new System.Windows.Forms.TableLayoutPanel();
            labelLeft = new System.Windows.Forms.Label();
            labelRight = new System.Windows.Forms.Label();
            toolStrip3 = new System.Windows.Forms.ToolStrip();
            CopyToLeft = new System.Windows.Forms.ToolStripButton();
            CopyToRight = new System.Windows.Forms.ToolStripButton();
            toolStripSeparator1 = new System.Windows.Forms.ToolStripSeparator();
            HideIdentical = new System.Windows.Forms.ToolStripButton();
            toolStrip2 = new System.Windows.Forms.ToolStrip();
            OpenRightButton = new System.Windows.Forms.ToolStripButton();
            SaveRightButton = new System.Windows.Forms.ToolStripButton();
            toolStrip1.SuspendLayout();
            tableLayoutPanel1.SuspendLayout();
            toolStrip3.SuspendLayout();
            toolStrip2.SuspendLayout();
            base.SuspendLayout();
            toolStrip1.Dock = System.Windows.Forms.DockStyle.Left;
            toolStrip1.Items.AddRange(new System.Windows.Forms.ToolStripItem[] { OpenLeftButton, SaveLeftButton });
            toolStrip1.Location = new System.Drawing.Point(0, 0);
            toolStrip1.Name = "toolStrip1";
            toolStrip1.RenderMode = System.Windows.Forms.ToolStripRenderMode.System;
            toolStrip1.Size = new System.Drawing.Size(32, 499);
            toolStrip1.TabIndex = 0;
            toolStrip1.Text = "toolStripLeft";
            OpenLeftButton.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image;
            OpenLeftButton.Image = (System.Drawing.Image)componentResourceManager.GetObject("OpenLeftButton.Image");
            OpenLeftButton.ImageTransparentColor = System.Drawing.Color.Magenta;
            OpenLeftButton.Name = "OpenLeftButton";
            OpenLeftButton.Size = new System.Drawing.Size(29, 20);
            OpenLeftButton.Text = "Open left file";
            OpenLeftButton.Click += new System.EventHandler(OpenButton_Click);
            SaveLeftButton.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image;
            SaveLeftButton.Enabled = false;
            SaveLeftButton.Image = (System.Drawing.Image)componentResourceManager.GetObject("SaveLeftButton.Image");
            SaveLeftButton.ImageTransparentColor = System.Drawing.Color.Magenta;
            SaveLeftButton.Name = "SaveLeftButton";
            SaveLeftButton.Size = new System.Drawing.Size(29, 20);
            SaveLeftButton.Text = "Save left file";
            SaveLeftButton.ToolTipText = "Save left file";
            SaveLeftButton.Click += new System.EventHandler(SaveButton_Click);
            treeViewLeft.Dock = System.Windows.Forms.DockStyle.Fill;
            treeViewLeft.LabelEdit = true;
            treeViewLeft.Location = new System.Drawing.Point(3, 23);
            treeViewLeft.Name = "treeViewLeft";
            treeViewLeft.Size = new System.Drawing.Size(328, 473);
            treeViewLeft.TabIndex = 1;
            treeViewLeft.Enter += new System.EventHandler(treeView_Enter);
            treeViewLeft.AfterLabelEdit += new System.Windows.Forms.NodeLabelEditEventHandler(treeView_AfterLabelEdit);
            treeViewLeft.BeforeLabelEdit += new System.Windows.Forms.NodeLabelEditEventHandler(treeView_BeforeLabelEdit);
            treeViewRight.Dock = System.Windows.Forms.DockStyle.Fill;
            treeViewRight.LabelEdit = true;
            treeViewRight.Location = new System.Drawing.Point(361, 23);
            treeViewRight.Name = "treeViewRight";
            treeViewRight.Size = new System.Drawing.Size(329, 473);
            treeViewRight.TabIndex = 2;
            treeViewRight.Enter += new System.EventHandler(treeView_Enter);
            treeViewRight.AfterLabelEdit += new System.Windows.Forms.NodeLabelEditEventHandler(treeView_AfterLabelEdit);
            treeViewRight.BeforeLabelEdit += new System.Windows.Forms.NodeLabelEditEventHandler(treeView_BeforeLabelEdit);
            tableLayoutPanel1.ColumnCount = 3;
            tableLayoutPanel1.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 50f));
            tableLayoutPanel1.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle());
            tableLayoutPanel1.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 50f));
            tableLayoutPanel1.Controls.Add(treeViewLeft, 0, 1);
            tableLayoutPanel1.Controls.Add(labelLeft, 0, 0);
            tableLayoutPanel1.Controls.Add(treeViewRight, 2, 1);
            tableLayoutPanel1.Controls.Add(labelRight, 2, 0);
            tableLayoutPanel1.Controls.Add(toolStrip3, 1, 1);
            tableLayoutPanel1.Dock = System.Windows.Forms.DockStyle.Fill;
            tableLayoutPanel1.Location = new System.Drawing.Point(32, 0);
            tableLayoutPanel1.Name = "tableLayoutPanel1";
            tableLayoutPanel1.RowCount = 2;
            tableLayoutPanel1.RowStyles.Add(new System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 20f));
            tableLayoutPanel1.RowStyles.Add(new System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 100f));
            tableLayoutPanel1.Size = new System.Drawing.Size(693, 499);
            tableLayoutPanel1.TabIndex = 3;
            labelLeft.AutoEllipsis = true;
            labelLeft.Dock = System.Windows.Forms.DockStyle.Fill;
            labelLeft.Location = new System.Drawing.Point(3, 0);
            labelLeft.Name = "labelLeft";
            labelLeft.Size = new System.Drawing.Size(328, 20);
            labelLeft.TabIndex = 4;
            labelLeft.Text = "No file opened";
            labelLeft.TextAlign = System.Drawing.ContentAlignment.MiddleCenter;
            labelRight.AutoEllipsis = true;
            labelRight.Dock = System.Windows.Forms.DockStyle.Fill;
            labelRight.Location = new System.Drawing.Point(361, 0);
            labelRight.Name = "labelRight";
            labelRight.Size = new System.Drawing.Size(329, 20);
            labelRight.TabIndex = 3;
            labelRight.Text = "No file opened";
            labelRight.TextAlign = System.Drawing.ContentAlignment.MiddleCenter;
            toolStrip3.Dock = System.Windows.Forms.DockStyle.Fill;
            toolStrip3.Items.AddRange(new System.Windows.Forms.ToolStripItem[] { CopyToLeft, CopyToRight, toolStripSeparator1, HideIdentical });
            toolStrip3.LayoutStyle = System.Windows.Forms.ToolStripLayoutStyle.VerticalStackWithOverflow;
            toolStrip3.Location = new System.Drawing.Point(334, 20);
            toolStrip3.Name = "toolStrip3";
            toolStrip3.RenderMode = System.Windows.Forms.ToolStripRenderMode.System;
            toolStrip3.Size = new System.Drawing.Size(24, 479);
            toolStrip3.TabIndex = 5;
            toolStrip3.Text = "toolStrip3";
            CopyToLeft.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image;
            CopyToLeft.Image = (System.Drawing.Image)componentResourceManager.GetObject("CopyToLeft.Image");
            CopyToLeft.ImageTransparentColor = System.Drawing.Color.Magenta;
            CopyToLeft.Name = "CopyToLeft";
            CopyToLeft.Size = new System.Drawing.Size(22, 20);
            CopyToLeft.Text = "Copy to left";
            CopyToLeft.Click += new System.EventHandler(CopyToLeft_Click);
            CopyToRight.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image;
            CopyToRight.Image = (System.Drawing.Image)componentResourceManager.GetObject("CopyToRight.Image");
            CopyToRight.ImageTransparentColor = System.Drawing.Color.Magenta;
            CopyToRight.Name = "CopyToRight";
            CopyToRight.Size = new System.Drawing.Size(22, 20);
            CopyToRight.Text = "Copy to right";
            CopyToRight.Click += new System.EventHandler(CopyToRight_Click);
            toolStripSeparator1.Name = "toolStripSeparator1";
            toolStripSeparator1.Size = new System.Drawing.Size(22, 6);
            HideIdentical.CheckOnClick = true;
            HideIdentical.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image;
            HideIdentical.Image = (System.Drawing.Image)componentResourceManager.GetObject("HideIdentical.Image");
            HideIdentical.ImageTransparentColor = System.Drawing.Color.Magenta;
            HideIdentical.Name = "HideIdentical";
            HideIdentical.Size = new System.Drawing.Size(22, 20);
            HideIdentical.Text = "hide identical entries";
            HideIdentical.CheckedChanged += new System.EventHandler(HideIdentical_Changed);
            toolStrip2.Dock = System.Windows.Forms.DockStyle.Right;
            toolStrip2.Items.AddRange(new System.Windows.Forms.ToolStripItem[] { OpenRightButton, SaveRightButton });
            toolStrip2.Location = new System.Drawing.Point(725, 0);
            toolStrip2.Name = "toolStrip2";
            toolStrip2.RenderMode = System.Windows.Forms.ToolStripRenderMode.System;
            toolStrip2.Size = new System.Drawing.Size(24, 499);
            toolStrip2.TabIndex = 4;
            toolStrip2.Text = "toolStripLeft";
            OpenRightButton.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image;
            OpenRightButton.Image = (System.Drawing.Image)componentResourceManager.GetObject("OpenRightButton.Image");
            OpenRightButton.ImageTransparentColor = System.Drawing.Color.Magenta;
            OpenRightButton.Name = "OpenRightButton";
            OpenRightButton.Size = new System.Drawing.Size(21, 20);
            OpenRightButton.Text = "Open right file";
            OpenRightButton.Click += new System.EventHandler(OpenButton_Click);
            SaveRightButton.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image;
            SaveRightButton.Enabled = false;
            SaveRightButton.Image = (System.Drawing.Image)componentResourceManager.GetObject("SaveRightButton.Image");
            SaveRightButton.ImageTransparentColor = System.Drawing.Color.Magenta;
            SaveRightButton.Name = "SaveRightButton";
            SaveRightButton.Size = new System.Drawing.Size(21, 20);
            SaveRightButton.Text = "Save right file";
            SaveRightButton.ToolTipText = "Save right file";
            SaveRightButton.Click += new System.EventHandler(SaveButton_Click);
            this.AutoScaleDimensions = new System.Drawing.SizeF(6f, 13f);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            base.ClientSize = new System.Drawing.Size(749, 499);
            base.Controls.Add(tableLayoutPanel1);
            base.Controls.Add(toolStrip2);
            base.Controls.Add(toolStrip1);
            base.Name = "Form1";
            this.Text = "Form1";
            toolStrip1.ResumeLayout(false);
            toolStrip1.PerformLayout();
            tableLayoutPanel1.ResumeLayout(false);
            tableLayoutPanel1.PerformLayout();
            toolStrip3.ResumeLayout(false);
            toolStrip3.PerformLayout();
            toolStrip2.ResumeLayout(false);
            toolStrip2.PerformLayout();
            base.ResumeLayout(false);
            base.PerformLayout();
        }

        /// <summary>
        /// Any sender other than the left Open button is treated as the right side.
        /// </summary>
        private void OpenButton_Click(object sender, System.EventArgs e)
        {
            RegistryFile registryFile;
            System.Windows.Forms.ToolStripButton button;
            System.Windows.Forms.Label label;
            System.Windows.Forms.TreeView treeView;

            if (sender == OpenLeftButton)
            {
                treeView = treeViewLeft;
                registryFile = LeftFile;
                label = labelLeft;
                button = SaveLeftButton;
            }
            else
            {
                treeView = treeViewRight;
                registryFile = RightFile;
                label = labelRight;
                button = SaveRightButton;
            }

            OpenFileDialog fileDialog = new OpenFileDialog();

            fileDialog.Filter = "rgu files (*.rgu)|*.rgu| hv files (*.hv)|*.hv";
            fileDialog.RestoreDirectory = true;
            if (fileDialog.ShowDialog() == DialogResult.OK && fileDialog.FileName != null)
            {
                registryFile.OpenFile(fileDialog.FileName);
                PopulateTreeView(treeView, registryFile);
                label.Text = registryFile.FileName;
                button.Enabled = true;
            }

            // With a null sender only the trees' Focused state picks the copy direction; if
            // neither tree has focus, the copy buttons keep their current visibility.
            treeView_Enter(null, null);
        }

        /// <summary>
        /// Matches on the exact node text at one level and creates the node if it is missing, so
        /// repeated calls descend one path segment at a time.
        /// </summary>
        TreeNodeCollection GetNodeCollection(TreeNodeCollection treeNodeCollection, string key)
        {
            foreach (TreeNode treeNode in treeNodeCollection)
            {
                if (key == treeNode.Text)
                    return treeNode.Nodes;
            }
            return treeNodeCollection.Add(key).Nodes;
        }

        /// <summary>
        /// Refills the tree from the file: each key path is split on '\' into nested nodes, and under
        /// it one node per value shows its file line (name=data), with its Entry as the Tag. While
        /// HideIdentical is checked, the entries that the other file holds with the same data are
        /// left out.
        /// </summary>
        private void PopulateTreeView(TreeView treeView, RegistryFile registryFile)
        {
            RegistryFile other = registryFile == LeftFile ? RightFile : LeftFile;
            string otherData;

            treeView.BeginUpdate();
            treeView.Nodes.Clear();
            foreach (KeyValuePair<Entry, string> entry in registryFile.Entries)
            {
                if (HideIdentical.Checked && other.Entries.TryGetValue(entry.Key, out otherData) && otherData == entry.Value)
                    continue;
                TreeNodeCollection nodes = treeView.Nodes;
                // Empty segments are dropped, so "\A\\B" nests A and then B, and an entry under
                // the empty key sits at the root.
                foreach (string key in entry.Key.Key.Split(new char[] { '\\' }, StringSplitOptions.RemoveEmptyEntries))
                    nodes = GetNodeCollection(nodes, key);
                // Only value nodes get a Tag; key nodes keep a null Tag, which CopySelected and
                // BeforeLabelEdit use to tell them apart.
                nodes.Add(entry.Key.Name + "=" + entry.Value).Tag = entry.Key;
            }
            treeView.EndUpdate();
        }

        /// <summary>
        /// SaveFile also stores the new path in FileName, which the label then shows. The tree is
        /// not rebuilt because the entries are unchanged.
        /// </summary>
        private void SaveButton_Click(object sender, System.EventArgs e)
        {
            RegistryFile registryFile;
            System.Windows.Forms.Label label;

            if (sender == SaveLeftButton)
            {
                registryFile = LeftFile;
                label = labelLeft;
            }
            else
            {
                registryFile = RightFile;
                label = labelRight;
            }

            SaveFileDialog fileDialog = new SaveFileDialog();

            fileDialog.Filter = "rgu files (*.rgu)|*.rgu| hv files (*.hv)|*.hv";
            fileDialog.RestoreDirectory = true;
            if (fileDialog.ShowDialog() == DialogResult.OK && fileDialog.FileName != null)
            {
                registryFile.SaveFile(fileDialog.FileName);
                label.Text = registryFile.FileName;
            }
        }

        /// <summary>
        /// The visible copy button points away from the focused tree: entering the left tree shows
        /// "Copy to right", so the focused side is the source.
        /// </summary>
        private void treeView_Enter(object sender, System.EventArgs e)
        {
            if (LeftFile.FileName != null && RightFile.FileName != null)
            {
                // Mono raises Enter before Focused turns true, so the sender tells which tree it is.
                if (sender == treeViewLeft || treeViewLeft.Focused)
                {
                    CopyToLeft.Visible = false;
                    CopyToRight.Visible = true;
                }
                if (sender == treeViewRight || treeViewRight.Focused)
                {
                    CopyToLeft.Visible = true;
                    CopyToRight.Visible = false;
                }
                HideIdentical.Enabled = true;
            }
            else
            {
                CopyToLeft.Visible = false;
                CopyToRight.Visible = false;
                HideIdentical.Enabled = false;
            }
        }

        /// <summary>
        /// Both trees are rebuilt from scratch, so expansion and selection are lost. CopySelected
        /// also calls this handler to show its changes.
        /// </summary>
        private void HideIdentical_Changed(object sender, System.EventArgs e)
        {
            PopulateTreeView(treeViewLeft, LeftFile);
            PopulateTreeView(treeViewRight, RightFile);
        }

        private void CopyToLeft_Click(object sender, System.EventArgs e)
        {
            CopySelected(treeViewRight, RightFile, LeftFile);
        }

        private void CopyToRight_Click(object sender, System.EventArgs e)
        {
            CopySelected(treeViewLeft, LeftFile, RightFile);
        }

        /// <summary>
        /// A selected value node copies its entry; a selected key node copies every entry at or
        /// under its key. An entry with the same key and name is overwritten.
        /// </summary>
        private void CopySelected(TreeView treeView, RegistryFile from, RegistryFile to)
        {
            TreeNode node = treeView.SelectedNode;

            if (node == null)
                return;
            if (node.Tag != null)
            {
                // The Tag holds a boxed Entry, so the cast unboxes it and the same key is used to
                // look up the source and write the target.
                to.Entries[(Entry)node.Tag] = from.Entries[(Entry)node.Tag];
            }
            else
            {
                foreach (KeyValuePair<Entry, string> entry in from.Entries)
                {
                    // FullPath joins the node texts with the tree's path separator, which by
                    // default is a backslash. The added backslash keeps "A\B" from matching
                    // "A\BC", while "A\B\C" still matches.
                    if (entry.Key.Key == node.FullPath || entry.Key.Key.StartsWith(node.FullPath + "\\"))
                        to.Entries[entry.Key] = entry.Value;
                }
            }
            HideIdentical_Changed(null, null);
        }

        private void treeView_BeforeLabelEdit(object sender, NodeLabelEditEventArgs e)
        {
            // Key nodes are generated from the entry paths and have no entry behind them, so they
            // are not editable.
            if (e.Node.Tag == null)
            {
                e.CancelEdit = true;
            }
        }

        /// <summary>
        /// The new label is read as a file line (name=data) under the entry's key and replaces the
        /// edited entry. A cancelled edit leaves the label null and changes nothing, and a label
        /// without '=' is cancelled, as it is no file line.
        /// </summary>
        private void treeView_AfterLabelEdit(object sender, NodeLabelEditEventArgs e)
        {
            if (e.Label == null || e.Label.IndexOf("=") < 0)
            {
                e.CancelEdit = true;
                return;
            }

            RegistryFile registryFile = sender == treeViewLeft ? LeftFile : RightFile;
            Entry entry = (Entry)e.Node.Tag;
            string key = entry.Key;
            string line = e.Label.Trim();

            // Removing the old entry first keeps a renamed value from leaving its old name behind.
            // Add then files the line under the same key, which key carries in.
            registryFile.Entries.Remove(entry);
            registryFile.Add(line, ref key, null);
            // Entry is copied out of the Tag, so the new name must be stored back into the Tag for
            // later copies and edits. The name is the text before the first '=', as Add splits it:
            // "Foo=dword:1" gives "Foo".
            entry.Name = line.Substring(0, line.IndexOf("="));
            e.Node.Tag = entry;
        }

        protected override void Dispose(bool disposing)
        {
            // The base disposal runs even if disposing the container throws.
            if (disposing)
                try
                {
                    DisposeComponents();
                }
                finally
                {
                    base.Dispose(true);
                }
            else
                base.Dispose(false);
        }
    }
}
