/*
 * Provides a drop-down tree with check boxes for picking goods groups for a ServerSectionConfig
 * and returns the choice as a string of quoted codes. Group codes nest in three-character steps:
 * the roots are codes of up to three characters, and BuildGroupTree recursively queries each
 * node's direct children, codes that extend the parent code by exactly three characters. The
 * stored selection, held in val, sets the initial checks. After the drop-down closes, the checked
 * codes are collected into items.
 */
using System;
using System.ComponentModel.Design.Serialization;
using System.Windows.Forms;
using System.Windows.Forms.Design;
using JalreTia.PropertyGridExt;
using System.Drawing.Design;
using System.ComponentModel;
using JalreTia;

namespace JalreTia.PropertyGridExt
{
    /// <summary>
    /// Custom editor that provides check drop down tree view to choose goods groups.
    /// </summary>
    public class GroupsEditor : UITypeEditor
    {
        /// <summary>
        /// Both fields hold per-edit state shared between EditValue and the recursive helpers; they
        /// are overwritten at the start of each edit.
        /// </summary>
        object val;
        string items;

        public override object EditValue(ITypeDescriptorContext context, IServiceProvider provider, object value)
        {
            if ((context != null) && (provider != null))
            {
                IWindowsFormsEditorService edSvc = (IWindowsFormsEditorService)provider.GetService(typeof(IWindowsFormsEditorService));
                val = value;
                // The incoming value is replaced by the instance's GoodsGroupCodes, whose text is
                // searched for quoted codes in the format this method produces.
                val = ((ServerSectionConfig)context.Instance).GoodsGroupCodes;

                TreeView control = new TreeView();
                control.CheckBoxes = true;
                control.Scrollable = true;
                control.Height = 200;
                control.AfterCheck += new TreeViewEventHandler(control_AfterCheck);
                
                    string query = "SELECT Code, Name FROM goodsgroups WHERE Len(Code)<=3";

                    System.Data.DataSet dstmp = GlobalData.WHPro.dbApp.ExecuteDataset(query, "goodsgroups");
                    for (int i = 0; i < dstmp.Tables[0].Rows.Count; i++)
                    {
                        control.Nodes.Add(dstmp.Tables[0].Rows[i]["Code"].ToString(), dstmp.Tables[0].Rows[i]["Name"].ToString());
                    }
                    for (int i = 0; i < control.Nodes.Count; i++)
                    {
                        // A node is checked when its code appears in quotes in the stored
                        // selection; the quotes stop 001 from matching inside '001002'. An empty
                        // selection checks every node.
                        if (val.ToString().Contains("'" + control.Nodes[i].Name + "'"))
                        {
                            control.Nodes[i].Checked = true;
                        }
                        if (string.IsNullOrEmpty(val.ToString()))
                        {
                            control.Nodes[i].Checked = true;
                        }
                        // Loads this root's whole subtree before sorting and showing the tree,
                        // running one query per node.
                        BuildGroupTree(control.Nodes[i]);
                    }

                    control.Sort();
                
                // This call blocks until the drop-down closes, so the check states read below are
                // the user's final choice.
                edSvc.DropDownControl(control);
                items = "";

                for (int i = 0; i < control.Nodes.Count;i++ )
                {
                    TreeNode node = control.Nodes[i];
                    if (node.Checked)
                    {
                        // Each checked code is appended as 'code' followed by a comma; checking
                        // 001 and its child 001002 gives "'001','001002',".
                        items = items + "'"+node.Name+"',";
                    }

                    BuildGroupChecked(node);
                }

                value = items;
            }

            // The base UITypeEditor returns the value it is given, so the built string becomes the
            // property value; without context or provider the original value comes back unchanged.
            return base.EditValue(context, provider, value);
        }

        void control_AfterCheck(object sender, TreeViewEventArgs e)
        {
            // An Unknown action means the check was set by code, as in the initial load and the
            // cascading below, so cascading runs only for user clicks.
            if (e.Action == TreeViewAction.Unknown) return;

            if (e.Node.Nodes.Count > 0)
            {
                // Checking or unchecking a parent gives every descendant the same state.
                CheckAllChildNodes(e.Node, e.Node.Checked);
            }
        }

        private void CheckAllChildNodes(TreeNode treeNode, bool nodeChecked)
        {
            foreach (TreeNode node in treeNode.Nodes)
            {
                node.Checked = nodeChecked;
                if (node.Nodes.Count > 0)
                {
                    CheckAllChildNodes(node, nodeChecked);
                }
            }
        }

        private void BuildGroupChecked(TreeNode node)
        {
            for (int i = 0; i < node.Nodes.Count; i++)
            {
                TreeNode tn = node.Nodes[i];

                if (tn.Checked)
                {
                    items = items + "'" + tn.Name + "',";
                }

                if (tn.Nodes.Count > 0)
                {
                    BuildGroupChecked(tn);
                }
            }
        }

        private void BuildGroupTree(TreeNode node)
        {
            // The parameters are the parent code's length, the parent code twice, and that length
            // plus three; for parent 001 this selects six-character codes that start with 001,
            // such as 001002.
            string query = "SELECT Code, Name FROM goodsgroups WHERE LEFT(Code, ?) = ? AND Code <> ? AND LEN(Code) = ?";

            System.Data.DataSet dstmp = GlobalData.WHPro.dbApp.ExecuteDataset(query, new object[] { node.Name.Length, node.Name, node.Name, node.Name.Length + 3, "goodsgroups" });
            for (int i = 0; i < dstmp.Tables[0].Rows.Count; i++)
            {
                node.Nodes.Add(dstmp.Tables[0].Rows[i]["Code"].ToString(), dstmp.Tables[0].Rows[i]["Name"].ToString());
            }
            for (int i = 0; i < node.Nodes.Count; i++)
            {
                if (val.ToString().Contains("'" + node.Nodes[i].Name + "'"))
                {
                    node.Nodes[i].Checked = true;
                }
                if (string.IsNullOrEmpty(val.ToString()))
                {
                    node.Nodes[i].Checked = true;
                }
                BuildGroupTree(node.Nodes[i]);
            }
        }

        /// <summary>
        /// A non-null context gets a drop-down edit style; otherwise the base style applies.
        /// </summary>
        public override UITypeEditorEditStyle GetEditStyle(ITypeDescriptorContext context)
        {
            if (context != null)
            {
                return UITypeEditorEditStyle.DropDown;
            }

            return base.GetEditStyle(context);
        }
    }

    
}
