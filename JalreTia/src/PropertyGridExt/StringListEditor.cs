/*
 * Edits a string property in a property grid as a drop-down of checkable list items and stores the
 * checked texts as one semicolon-separated string such as "a;b;". The list shown is one of the
 * shared ListViews in GlobalData, chosen by the property's name.
 */
using System;
using System.ComponentModel;
using System.Windows.Forms.Design;
using System.Windows.Forms;
using System.Drawing.Design;
using Telbebex.DBObject.Translation;

namespace JalreTia.PropertyGridExt
{
    public class StringListEditor : UITypeEditor
    {
        private string LocaleString(string stringToLocalize)   // Used to Localize the strings
        {

            return GlobalData.TranslateManager.Localize(stringToLocalize);
        }

        public override object EditValue(ITypeDescriptorContext context,
                IServiceProvider provider, object value)
        {

            if (context != null && provider != null)
            {

                IWindowsFormsEditorService edSvc =
                  (IWindowsFormsEditorService)provider.GetService
                   (typeof(IWindowsFormsEditorService));

                ListView lv = new ListView();
                // Only OptionList, OptionList1 and OptionList2 map to a shared list; any other
                // name keeps the new empty ListView, so the result is an empty string.
                string propName = context.PropertyDescriptor.Name;
                switch (propName)
                {
                    case "OptionList":
                        { lv = GlobalData.ListViewOption; }
                        break;
                    case "OptionList1":
                        { lv = GlobalData.ListViewOption1; }
                        break;
                    case "OptionList2":
                        { lv = GlobalData.ListViewOption2; }
                        break;
                }

                string result = "";
                bool config_is_k = lv.Items.ContainsKey(GlobalData.TranslateManager.Localize("AllChecked"));

                //if value exists in options list - mark it checked
                foreach (ListViewItem lvItem in lv.Items)
                {
                    // An item is checked only when its text equals one whole ';'-separated part of
                    // the current value, so "ab" does not match "a;b".
                    lvItem.Checked = Array.IndexOf(value.ToString().Split(';'), lvItem.Text) >= 0;
                }

                // Blocks until the drop-down closes, so the checked state read below is what the
                // user left.
                edSvc.DropDownControl(lv);

                foreach (ListViewItem lvItem in lv.CheckedItems)
                {
                    if (!string.IsNullOrEmpty(lvItem.Text))
                        {
                            result += lvItem.Text + ";";
                        }
                }
                // A single-select list keeps only the first checked text: "a;b;" splits into a, b
                // and an empty part, which gives "a;". With nothing checked the split yields one
                // empty part, and the resulting ";" is turned back into an empty string.
                if (!lv.MultiSelect)
                {
                    string[] strs = result.Split(new char[] { ';' });
                    result = strs.Length > 0 ? strs[0] + ";" : "";
                    if (result == ";") result = "";
                }
                value = result;
            }
            // The base editor returns the value unchanged, so this hands back the new string, or
            // the old value when context or provider is null.
            return base.EditValue(context, provider, value);
        }

        public override UITypeEditorEditStyle GetEditStyle(ITypeDescriptorContext context)
        {
            // Without a context the base style is used, so the drop-down appears only when the
            // grid supplies a context.
            if (context != null)
                return UITypeEditorEditStyle.DropDown;

            return base.GetEditStyle(context);
        }
    }
}
