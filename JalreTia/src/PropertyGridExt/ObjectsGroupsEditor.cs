/*
 * A property-grid drop-down for choosing object groups, stored as one string of names with each
 * name followed by ';'. It reads the names of groups whose Code is three characters long and sorts
 * them. It ticks those already named in the value, shows the list, and rebuilds the string from
 * whatever is ticked when the drop-down closes.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Windows.Forms.Design;
using System.Windows.Forms;
using System.Drawing.Design;

namespace JalreTia.PropertyGridExt
{
    public class ObjectsGroupsEditor : UITypeEditor
    {

        public override object EditValue(ITypeDescriptorContext context,
                IServiceProvider provider, object value)
        {

            if (context != null && provider != null)
            {

                IWindowsFormsEditorService edSvc =
                  (IWindowsFormsEditorService)provider.GetService
                   (typeof(IWindowsFormsEditorService));

                ListView lv = new ListView();
                lv.CheckBoxes = true;
                lv.MultiSelect = true;
                lv.Scrollable = true;
                lv.Height = 200;
                lv.View = View.List;

                // Names are both the display text and the stored token, so matching against the
                // old value is by exact name.
                System.Data.DataSet DS = GlobalData.WHPro.dbApp.ExecuteDataset("SELECT Name FROM objectsgroups WHERE Len(Code)=3", "objectsgroups");

                foreach (System.Data.DataRow dr in DS.Tables[0].Rows)
                {
                    lv.Items.Add(dr["Name"].ToString());
                }

                lv.Sorting = SortOrder.Ascending;

                lv.Sort();

                foreach (ListViewItem lvItem in lv.Items)
                {
                    // Splitting "A;B;" gives "A", "B" and a trailing empty piece that matches no
                    // item.
                    if (Array.IndexOf(value.ToString().Split(';'), lvItem.Text) >= 0) lvItem.Checked = true;
                    // An empty value ticks every item, so an unset list opens fully selected.
                    if (string.IsNullOrEmpty(value.ToString())) lvItem.Checked = true;
                }

                // DropDownControl returns only after the drop-down closes, so the ticks are read
                // after the user is done.
                edSvc.DropDownControl(lv);

                string result = "";
                foreach (ListViewItem lvItem in lv.CheckedItems)
                {
                    result += lvItem.Text + ";";
                }
                value = result;
            }
            // The base editor hands back the value it receives, so the rebuilt string is what the
            // grid stores.
            return base.EditValue(context, provider, value);
        }

        public override UITypeEditorEditStyle GetEditStyle(ITypeDescriptorContext context)
        {
            if (context != null)
                return UITypeEditorEditStyle.DropDown;

            return base.GetEditStyle(context);
        }
    }
}
