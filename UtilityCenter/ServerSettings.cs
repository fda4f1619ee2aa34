using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Drawing.Design;
using System.Linq;
using System.Reflection;
using JalreTia;
using JalreTia.PropertyGridExt;
using PropertyAttributes = JalreTia.PropertyGridExt.PropertyAttributes;

namespace UtilityCenter
{
    /// <summary>
    /// What the property grid edits: the server's section (ServerSectionConfig), showing only the
    /// settings whose _X switch the plug-in turns on, with the visibility, read-only marks and order
    /// of its AttributesList, each captioned and edited as the DeviceServer property of the same name
    /// says. It is put on the section itself (an instance provider), so the grid's selected object and
    /// the editors' context.Instance are the section.
    /// </summary>
    public class ServerSettings : TypeDescriptionProvider
    {
        private readonly ServerSectionConfig section;
        private readonly PropertyDescriptorCollection settings;

        public ServerSettings(ServerSectionConfig section, DeviceServer server)
            : base(TypeDescriptor.GetProvider(typeof(ServerSectionConfig)))
        {
            this.section = section;
            PropertyDescriptorCollection serverProperties = TypeDescriptor.GetProperties(server);
            List<KeyValuePair<int, PropertyDescriptor>> shown = new List<KeyValuePair<int, PropertyDescriptor>>();
            foreach (PropertyDescriptor sectionProperty in base.GetTypeDescriptor(typeof(ServerSectionConfig), section).GetProperties())
            {
                string name = sectionProperty.Name;
                PropertyDescriptor serverProperty = serverProperties[name];
                PropertyInfo visibleSwitch = server.GetType().GetProperty("_" + name);
                if (typeof(ServerSectionConfig).GetProperty(name, BindingFlags.Public | BindingFlags.Instance | BindingFlags.DeclaredOnly) == null ||
                    serverProperty == null || visibleSwitch == null || !(bool)visibleSwitch.GetValue(server, null))
                    continue;
                PropertyAttributes marks = server.AttributesList == null ? null : server.AttributesList.FindLast(a => a.Name == name);
                if (marks != null && !marks.IsBrowsable)
                    continue;
                VisibleAttribute visible = (VisibleAttribute)serverProperty.Attributes[typeof(VisibleAttribute)];
                // The id and type name the section; they are shown, not edited.
                bool readOnly = (marks != null && marks.IsReadOnly) || (visible != null && visible.ReadOnly) || name == "ServerId" || name == "ServerType";
                shown.Add(new KeyValuePair<int, PropertyDescriptor>(marks == null ? 0 : marks.Order,
                    new Setting(section, sectionProperty, serverProperty, Caption(server, name, serverProperty.DisplayName), readOnly)));
            }
            settings = new PropertyDescriptorCollection(shown.OrderBy(s => s.Key).Select(s => s.Value).ToArray(), true);
        }

        /// <summary>
        /// A text by its key: the plug-in's own dictionary first, then the program's. A key that
        /// neither knows gives the fallback.
        /// </summary>
        public static string Caption(DeviceServer server, string key, string fallback)
        {
            DictionaryResource dictionary;
            if (server == null || !GlobalData.GlobalTranslateManager.TryGetValue(server.ToString(), out dictionary))
                dictionary = GlobalData.TranslateManager;
            bool known = dictionary.en.ContainsKey(key) || dictionary.ru.ContainsKey(key) || dictionary.bg.ContainsKey(key) || dictionary.ro.ContainsKey(key);
            return known ? dictionary.Localize(key) : fallback;
        }

        public PropertyDescriptorCollection Settings
        {
            get { return settings; }
        }

        /// <summary>
        /// From now on the section shows these settings (TypeDescriptor, the grid).
        /// </summary>
        public void Attach()
        {
            TypeDescriptor.AddProvider(this, section);
        }

        public void Detach()
        {
            TypeDescriptor.RemoveProvider(this, section);
        }

        public override ICustomTypeDescriptor GetTypeDescriptor(Type objectType, object instance)
        {
            return new Descriptor(base.GetTypeDescriptor(objectType, instance), settings);
        }

        class Descriptor : CustomTypeDescriptor
        {
            private readonly PropertyDescriptorCollection settings;

            public Descriptor(ICustomTypeDescriptor parent, PropertyDescriptorCollection settings)
                : base(parent)
            {
                this.settings = settings;
            }

            public override PropertyDescriptorCollection GetProperties()
            {
                return settings;
            }

            public override PropertyDescriptorCollection GetProperties(Attribute[] attributes)
            {
                return settings;
            }
        }

        /// <summary>
        /// One setting of the section, described by the server's property of the same name.
        /// </summary>
        class Setting : PropertyDescriptor
        {
            private readonly ServerSectionConfig section;
            private readonly PropertyDescriptor sectionProperty;
            private readonly PropertyDescriptor serverProperty;
            private readonly bool readOnly;

            public Setting(ServerSectionConfig section, PropertyDescriptor sectionProperty, PropertyDescriptor serverProperty, string caption, bool readOnly)
                : base(sectionProperty.Name, new Attribute[] { new DisplayNameAttribute(caption), new DescriptionAttribute(serverProperty.Description) })
            {
                this.section = section;
                this.sectionProperty = sectionProperty;
                this.serverProperty = serverProperty;
                this.readOnly = readOnly;
            }

            public override Type ComponentType { get { return typeof(ServerSectionConfig); } }
            public override Type PropertyType { get { return sectionProperty.PropertyType; } }

            // The Clients list is edited in place (GlobalData.CurrentClientCollection) and written
            // by the collection editor itself.
            public override bool IsReadOnly { get { return readOnly || (sectionProperty.IsReadOnly && Name != "Clients"); } }

            public override object GetValue(object component)
            {
                return Name == "Clients" ? GlobalData.CurrentClientCollection : sectionProperty.GetValue(section);
            }

            public override void SetValue(object component, object value)
            {
                if (!sectionProperty.IsReadOnly)
                    sectionProperty.SetValue(section, value);
                OnValueChanged(section, EventArgs.Empty);
            }

            public override bool CanResetValue(object component) { return false; }
            public override void ResetValue(object component) { }
            public override bool ShouldSerializeValue(object component) { return false; }

            public override TypeConverter Converter
            {
                get
                {
                    TypeConverterAttribute converter = (TypeConverterAttribute)serverProperty.Attributes[typeof(TypeConverterAttribute)];
                    return converter == null || converter.Equals(TypeConverterAttribute.Default) ? sectionProperty.Converter : serverProperty.Converter;
                }
            }

            /// <summary>
            /// The server property's editor; where it names none, PropertyEditor still serves the
            /// settings it has an editor for (group lists, option lists, folders, files, enums).
            /// </summary>
            public override object GetEditor(Type editorBaseType)
            {
                object editor = serverProperty.GetEditor(editorBaseType);
                if (editor == null && editorBaseType == typeof(UITypeEditor))
                {
                    PropertyEditor propertyEditor = new PropertyEditor();
                    if (propertyEditor.GetEditStyle(new Context(this, section)) != UITypeEditorEditStyle.None)
                        editor = propertyEditor;
                }
                return editor ?? sectionProperty.GetEditor(editorBaseType);
            }
        }

        /// <summary>
        /// Enough of a grid context to ask PropertyEditor whether it edits a setting.
        /// </summary>
        class Context : ITypeDescriptorContext
        {
            public Context(PropertyDescriptor property, object instance) { PropertyDescriptor = property; Instance = instance; }
            public IContainer Container { get { return null; } }
            public object Instance { get; private set; }
            public PropertyDescriptor PropertyDescriptor { get; private set; }
            public void OnComponentChanged() { }
            public bool OnComponentChanging() { return true; }
            public object GetService(Type serviceType) { return null; }
        }
    }
}
