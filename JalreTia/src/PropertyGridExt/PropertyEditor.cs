/*
 * Two property-grid editors share one drop-down chooser. PropertyEditor routes a property by its
 * name to a dedicated editor; for an enum property with no such editor, it offers the enum's
 * distinct values. PropertyDialog edits connection settings: Keys values through a modal
 * key-capture form, the Interface property from the current server's supported list, and other
 * enums from their values. Both hand their list to ChooseValue, which shows localized names and
 * returns the chosen object or the old value.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Drawing.Design;
using System.Windows.Forms;
using System.Windows.Forms.Design;

namespace JalreTia.PropertyGridExt
{
    /// <summary>
    /// The editor of the server settings: it hands each setting to the editor made for it (the
    /// Clients collection, the group lists, the document types, the option lists, folders and
    /// files), and offers the values of an enum setting in a drop-down list.
    /// </summary>
    public class PropertyEditor : UITypeEditor
    {
        /// <summary>
        /// Each call builds a fresh editor, and both GetEditStyle and EditValue ask it again, so
        /// the style and the editing always come from the same choice. An unlisted name returns
        /// null and falls through to enum or base handling.
        /// </summary>
        internal static UITypeEditor EditorFor(ITypeDescriptorContext context)
        {
            if (context == null || context.PropertyDescriptor == null)
                return null;
            switch (context.PropertyDescriptor.Name)
            {
                case "Clients":
                    // The collection editor is typed as List<Client>, the type the Clients getter
                    // of ServerSectionConfig returns.
                    return new ExtendedPropertiesCollectionEditor(typeof(List<Client>));
                case "GoodsGroupList":
                    return new GroupsEditor();
                case "PartnersGroupsList":
                    return new PartnersGroupsEditor();
                case "ObjectsGroupsList":
                    return new ObjectsGroupsEditor();
                case "DocumentTypes":
                // Several property names can share one editor; here both document-type names go to
                // DocumentTypesEditor.
                case "DocumentTypesList":
                    return new DocumentTypesEditor();
                case "OptionList":
                case "OptionList1":
                case "OptionList2":
                    return new StringListEditor();
                case "SelectedFile":
                    return new SelectFileNameEditor();
                case "GlobalExchangeFolder":
                case "GlobalExchangeFolderIn":
                case "GlobalExchangeFolderOut":
                case "ImageFolder":
                case "TextFolder":
                case "InstallationPath":
                    return new DirectoryNameEditor();
            }
            return null;
        }

        public override UITypeEditorEditStyle GetEditStyle(ITypeDescriptorContext context)
        {
            UITypeEditor editor = EditorFor(context);
            if (editor != null)
                return editor.GetEditStyle(context);
            // The descriptor is checked for null before reading PropertyType, since a context may
            // carry none.
            if (context != null && context.PropertyDescriptor != null && context.PropertyDescriptor.PropertyType.IsEnum)
                return UITypeEditorEditStyle.DropDown;
            return base.GetEditStyle(context);
        }

        public override object EditValue(ITypeDescriptorContext context, IServiceProvider provider, object value)
        {
            UITypeEditor editor = EditorFor(context);
            if (editor != null)
                return editor.EditValue(context, provider, value);
            // This is reached only when no named editor applies, so the enum branch never
            // overrides a dedicated editor.
            if (context != null && provider != null && context.PropertyDescriptor.PropertyType.IsEnum)
                return ChooseValue(provider, value, EnumValues(context.PropertyDescriptor.PropertyType));
            return base.EditValue(context, provider, value);
        }

        /// <summary>
        /// One value per number: aliases of one value are offered once, under their first name.
        /// </summary>
        internal static List<object> EnumValues(Type enumType)
        {
            List<object> values = new List<object>();
            foreach (string name in Enum.GetNames(enumType))
            {
                object oneValue = Enum.Parse(enumType, name);
                // Boxed enum values compare by number, so for an enum with A = 0, B = 1 and C = 1
                // the list holds two entries, one for 0 and one for 1.
                if (!values.Contains(oneValue))
                    values.Add(oneValue);
            }
            return values;
        }

        /// <summary>
        /// Shows the values in a drop-down list, translated where the dictionary knows them, and
        /// returns the one chosen (or the old value when nothing is chosen).
        /// </summary>
        internal static object ChooseValue(IServiceProvider provider, object value, IEnumerable<object> values)
        {
            IWindowsFormsEditorService edSvc = (IWindowsFormsEditorService)provider.GetService(typeof(IWindowsFormsEditorService));
            // Without the editor service there is nothing to drop down, so the value comes back
            // unchanged.
            if (edSvc == null)
                return value;
            ListBox list = new ListBox();
            // The values are copied into a list so the ListBox index, which refers only to display
            // strings, maps back to the same object afterwards.
            List<object> items = new List<object>(values);
            foreach (object oneValue in items)
            {
                // The enum member name is the translation key; an empty translation falls back to
                // the value's ToString.
                string text = GlobalData.TranslateManager.Localize(Enum.GetName(oneValue.GetType(), oneValue));
                list.Items.Add(string.IsNullOrEmpty(text) ? oneValue.ToString() : text);
                // This preselects the current value so it is highlighted when the list opens; if
                // several items equal it, the last one stays selected.
                if (oneValue.Equals(value))
                    list.SelectedIndex = list.Items.Count - 1;
            }
            // A single click closes the drop-down, and DropDownControl returns only once it is
            // closed.
            list.Click += delegate { edSvc.CloseDropDown(); };
            edSvc.DropDownControl(list);
            // An index of −1, meaning no item matched the old value and none was clicked, returns
            // the old value.
            return list.SelectedIndex < 0 ? value : items[list.SelectedIndex];
        }
    }

    /// <summary>
    /// The editor of the connection settings: the interface is chosen from those the server
    /// supports, baud rate, parity and stop bits from their values, and a key by pressing it.
    /// </summary>
    public class PropertyDialog : UITypeEditor
    {
        public override UITypeEditorEditStyle GetEditStyle(ITypeDescriptorContext context)
        {
            // Only Keys properties open a modal dialog; every other property is reported as a
            // drop-down.
            if (context != null && context.PropertyDescriptor != null && context.PropertyDescriptor.PropertyType == typeof(Keys))
                return UITypeEditorEditStyle.Modal;
            return UITypeEditorEditStyle.DropDown;
        }

        public override object EditValue(ITypeDescriptorContext context, IServiceProvider provider, object value)
        {
            if (context == null || provider == null || context.PropertyDescriptor == null)
                return base.EditValue(context, provider, value);
            Type propertyType = context.PropertyDescriptor.PropertyType;
            if (propertyType == typeof(Keys))
                return PressKey(value);
            // This is checked before the general enum branch, so Interface offers only what the
            // current server supports rather than every value of its type.
            if (context.PropertyDescriptor.Name == "Interface")
            {
                DeviceServer server = GlobalData.ServerManager.GetCurrentServer();
                List<object> interfaces = new List<object>();
                // With no current server or no supported list, ChooseValue gets an empty list,
                // finds no selection and returns the old value.
                if (server != null && server.SupportedInterfaces != null)
                    foreach (Interfaces oneInterface in server.SupportedInterfaces)
                        interfaces.Add(oneInterface);
                return PropertyEditor.ChooseValue(provider, value, interfaces);
            }
            if (propertyType.IsEnum)
                return PropertyEditor.ChooseValue(provider, value, PropertyEditor.EnumValues(propertyType));
            return base.EditValue(context, provider, value);
        }

        private static object PressKey(object value)
        {
            // A value that is not a Keys shows as Keys.None, yet that original value is what comes
            // back if no key is pressed.
            Keys pressed = value is Keys ? (Keys)value : Keys.None;
            using (Form form = new Form())
            {
                Label label = new Label() { Dock = DockStyle.Fill, TextAlign = System.Drawing.ContentAlignment.MiddleCenter, Text = pressed.ToString() };
                form.Controls.Add(label);
                // KeyPreview sends every key to the form before the label sees it.
                form.KeyPreview = true;
                form.FormBorderStyle = FormBorderStyle.FixedDialog;
                form.StartPosition = FormStartPosition.CenterParent;
                form.Width = 260;
                form.Height = 120;
                form.KeyDown += delegate(object sender, KeyEventArgs e)
                {
                    // KeyData carries modifier flags, so Ctrl+A is stored as Keys.A |
                    // Keys.Control.
                    pressed = e.KeyData;
                    label.Text = pressed.ToString();
                    // Setting DialogResult closes the modal form, so the first KeyDown ends the
                    // dialog, even one from a lone modifier key.
                    form.DialogResult = DialogResult.OK;
                };
                // Closing the window any other way leaves the result at Cancel and returns the
                // original value.
                return form.ShowDialog() == DialogResult.OK ? pressed : value;
            }
        }
    }
}
