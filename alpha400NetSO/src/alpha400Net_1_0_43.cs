/*
 * Binds the 1.0.043 service object to a device whose whole settings block is read and written as
 * one fixed-layout struct, OptionsStorage_1_0_43. GetOptions reads the block into that struct and
 * wraps it in OptionsBase_1_0_43. The wrapper's properties expose each section for editing and
 * raise a change notice on every set. SetOptions sends the struct back with the same byte size.
 * Save and Restore move the same struct to and from a SOAP file, and Restore lifts the two older
 * layouts through the struct's implicit operators, which start the new scales protocol at
 * ScalesVoid. PLU pages go through a collection that calls back into this object's ReadPage and
 * WritePage.
 */
using System;
using System.ComponentModel;
using System.Windows;
using System.Runtime.InteropServices;

using System.Collections.Generic;

using System.Windows.Forms;

using Lanvarel.alpha400Net;
using Lanvarel.alpha400Net.EcrDevice;
using Lanvarel.alpha400Net.Editors;

namespace alpha400NetSO
{
/// <summary>
/// Extends the 1.0.42 object by overriding only options access, the PLU collection and Test;
/// everything else is inherited.
/// </summary>
[HardwareId(@"HID\Vid_0c70&Pid_0000&Rev_0100")]
[ServiceObject("Alpha-400K Service Object", "1.0.043")]
public class alpha400Net_1_0_43 : alpha400Net_1_0_42
{
	/// <summary>
	/// Reads the block in one request whose length is Marshal.SizeOf of OptionsStorage_1_0_43. The
	/// StructLayout Size pads that length to at least 0x2000 (8192) bytes. Request is told which
	/// struct type to fill, and its result is cast back to that type, so the requested length and
	/// the struct layout must agree.
	/// </summary>
	protected override Options GetOptions()
	{
		return new OptionsBase_1_0_43((OptionsStorage_1_0_43)Request(new EcrCMD_READ(7, 0x8000, (ushort)Marshal.SizeOf(typeof(OptionsStorage_1_0_43))), typeof(OptionsStorage_1_0_43), Resources.IDS_READING_OPTIONS));
	}

	/// <summary>
	/// Uses the same struct size as GetOptions, so a block read there can be written back
	/// unchanged. For an OptionsBase_1_0_43, GetStorage yields a boxed copy of its storage as it
	/// stood at the moment of the call.
	/// </summary>
	protected override void SetOptions(Options options)
	{
		base.Request(new EcrCMD_OPTIONS_WRITE((ushort)Marshal.SizeOf(typeof(OptionsStorage_1_0_43))), options.GetStorage(), Resources.IDS_WRITING_OPTIONS);
	}

	/// <summary>
	/// The collection holds delegates to this instance's ReadPage and WritePage, so PLU page
	/// traffic runs over this object's device connection.
	/// </summary>
	protected override PluCollection CreatePluCollection()
	{
		return new PluCollection_1_0_43(new PluCollection_1_0_35.ReadPageDelegate(base.ReadPage), new PluCollection_1_0_35.WritePageDelegate(base.WritePage));
	}

	/// <summary>
	/// Shows the version number; the derived versions override it with their own number.
	/// </summary>
	public override void Test()
	{
		MessageBox.Show("1.0.43");
	}

	/// <summary>
	/// System options for 1.0.43: the 1.0.42 settings plus a scales protocol choice.
	/// </summary>
	[Serializable]
	[StructLayout(LayoutKind.Sequential, CharSet = CharSet.Ansi, Pack = 1)]
	[TypeConverter(typeof(ExpandableObjectToEmptyStringConverter))]
	public class SYSTEM_OPTIONS_1_0_43 : alpha400Net_1_0_42.SYSTEM_OPTIONS_1_0_42
	{
		/// <summary>
		/// Takes over an existing options object through the base constructor, then sets
		/// ScalesProtocol to ScalesVoid. As a result, every conversion from an older storage starts
		/// with no scales protocol selected.
		/// </summary>
		public SYSTEM_OPTIONS_1_0_43(Lanvarel.alpha400Net.SYSTEM_OPTIONS system_options)
			: base(system_options)
		{
			this.ScalesProtocol = SCALES_PROTOCOL.ScalesVoid;
		}

		/// <summary>
		/// The numeric values are what the setter stores, so renumbering them changes how settings
		/// already on the device are read.
		/// </summary>
		[TypeConverter(typeof(EnumTypeConverter))]
		public enum SCALES_PROTOCOL
		{
			[Description("Не установлен")]
			ScalesVoid = 0,
			[Description("Протокол МЕРА")]
			ScalesMERA = 1,
			[Description("Протокол МАССА-К (№2)")]
			ScalesMASSA_K = 2,
			[Description("Протокол CAS (AP)")]
			ScalesCAS_AP = 3
		}

		/// <summary>
		/// Getter and setter pass the same two arguments, 33 and 3, to GetInt and SetInt, so both
		/// address the same stored value. A stored number outside 0 to 3 comes back as an unnamed
		/// enum value, because the cast does not check it.
		/// </summary>
		[Description("Позволяет изменить протокол, по которому работают весы.")]
		[PropertyOrder(250)]
		[DisplayName("Протокол весов")]
		public SCALES_PROTOCOL ScalesProtocol
		{
			get
			{
				return (SCALES_PROTOCOL)base.GetInt(33, 3);
			}
			set
			{
				base.SetInt(33, 3, (int)value);
			}
		}
	}

	/// <summary>
	/// Editable wrapper over one OptionsStorage_1_0_43 held by value. Each getter reads a field of
	/// that copy, and each setter writes the field and then raises NotifyPropertyChanged with the
	/// property's own name. Array properties hand out the stored arrays themselves, so edits to
	/// their elements change the storage without raising a notice.
	/// </summary>
	public class OptionsBase_1_0_43 : Options
	{
		private OptionsStorage_1_0_43 storage;

		public OptionsBase_1_0_43(OptionsStorage_1_0_43 storage)
		{
			this.storage = storage;
		}

		/// <summary>
		/// Boxing returns a copy, so property sets made after this call do not reach an object
		/// already returned.
		/// </summary>
		public override object GetStorage()
		{
			return storage;
		}

		[DisplayName("10. Системные опции")]
		[Description("Редактирование системных опций ККМ.")]
		[PropertyOrder(100)]
		[AccessLevel(Options.AccessLevel.Service)]
		public SYSTEM_OPTIONS_1_0_43 SystemOptions
		{
			get
			{
				return storage.system_options;
			}
			set
			{
				storage.system_options = value;
				NotifyPropertyChanged("SystemOptions");
			}
		}

		[DisplayName("11. Клавиатура")]
		[Description("Программирование функций клавиатуры.")]
		[AccessLevel(Options.AccessLevel.Manager)]
		[Editor(typeof(KeyboardEditor), typeof(System.Drawing.Design.UITypeEditor))]
		[PropertyOrder(110)]
		[TypeConverter(typeof(ObjectToEmptyStringConverter))]
		public KEYBOARD Keyboard
		{
			get
			{
				return storage.keyboard;
			}
			set
			{
				storage.keyboard = value;
				NotifyPropertyChanged("Keyboard");
			}
		}

		/// <summary>
		/// Users and CtoUser override base members, so code that holds only an Options reference
		/// still reaches the 1.0.43 storage through them.
		/// </summary>
		[DisplayName("2. Пользователи")]
		[Description("Редактирование свойств пользователей ККМ.")]
		[AccessLevel(Options.AccessLevel.Service)]
		[Editor(typeof(ArrayEditor), typeof(System.Drawing.Design.UITypeEditor))]
		[PropertyOrder(20)]
		[TypeConverter(typeof(ArrayToEmptyStringConverter))]
		public override USER[] Users
		{
			get
			{
				return storage.users;
			}
			set
			{
				storage.users = value;
				NotifyPropertyChanged("Users");
			}
		}

		[DisplayName("14. Сотрудник ЦТО")]
		[Description("Редактирование свойств сотрудника ЦТО.")]
		[AccessLevel(Options.AccessLevel.Manager)]
		[PropertyOrder(140)]
		public override CTO_USER CtoUser
		{
			get
			{
				return storage.cto_user;
			}
			set
			{
				storage.cto_user = value;
				NotifyPropertyChanged("CtoUser");
			}
		}

		[DisplayName("8. Заголовок чека")]
		[Description("Редактирование заголовка.")]
		[AccessLevel(Options.AccessLevel.Service)]
		[Editor(typeof(HeaderLinesEditor), typeof(System.Drawing.Design.UITypeEditor))]
		[PropertyOrder(80)]
		[TypeConverter(typeof(ObjectToEmptyStringConverter))]
		public HEADER_LINES Header
		{
			get
			{
				return storage.header_lines;
			}
			set
			{
				storage.header_lines = value;
				NotifyPropertyChanged("Header");
			}
		}

		/// <summary>
		/// Header and Trailer share the "8." label and the same editor; PropertyOrder 80 and 81
		/// keep the header first.
		/// </summary>
		[DisplayName("8. Трейлер чека")]
		[Description("Редактирование рекламного текста.")]
		[AccessLevel(Options.AccessLevel.Service)]
		[Editor(typeof(HeaderLinesEditor), typeof(System.Drawing.Design.UITypeEditor))]
		[PropertyOrder(81)]
		[TypeConverter(typeof(ObjectToEmptyStringConverter))]
		public HEADER_LINES Trailer
		{
			get
			{
				return storage.trailer_lines;
			}
			set
			{
				storage.trailer_lines = value;
				NotifyPropertyChanged("Trailer");
			}
		}

		[DisplayName("4. Налоги")]
		[Description("Редактирование налоговых ставок.")]
		[AccessLevel(Options.AccessLevel.Service)]
		[Editor(typeof(ArrayEditor), typeof(System.Drawing.Design.UITypeEditor))]
		[PropertyOrder(40)]
		[TypeConverter(typeof(ArrayToEmptyStringConverter))]
		public NALOG[] Nalogs
		{
			get
			{
				return storage.nalogs;
			}
			set
			{
				storage.nalogs = value;
				NotifyPropertyChanged("Nalogs");
			}
		}

		[DisplayName("5. Отделы")]
		[Description("Редактирование свойств отделов.")]
		[AccessLevel(Options.AccessLevel.Service)]
		[Editor(typeof(ArrayEditor), typeof(System.Drawing.Design.UITypeEditor))]
		[PropertyOrder(50)]
		[TypeConverter(typeof(ArrayToEmptyStringConverter))]
		public DEPARTMENT[] Departments
		{
			get
			{
				return storage.departments;
			}
			set
			{
				storage.departments = value;
				NotifyPropertyChanged("Departments");
			}
		}

		[DisplayName("3. Скидки/Наценки")]
		[Description("Редактирование фиксированных скидок/наценок.")]
		[AccessLevel(Options.AccessLevel.Service)]
		[Editor(typeof(ArrayEditor), typeof(System.Drawing.Design.UITypeEditor))]
		[PropertyOrder(30)]
		[TypeConverter(typeof(ArrayToEmptyStringConverter))]
		public ADJUSTMENT[] Adjustments
		{
			get
			{
				return storage.adjustments;
			}
			set
			{
				storage.adjustments = value;
				NotifyPropertyChanged("Adjustments");
			}
		}

		[DisplayName("12. COM-порты")]
		[Description("Редактирование настроек COM портов.")]
		[AccessLevel(Options.AccessLevel.Manager)]
		[Editor(typeof(ArrayEditor), typeof(System.Drawing.Design.UITypeEditor))]
		[PropertyOrder(120)]
		[TypeConverter(typeof(ArrayToEmptyStringConverter))]
		public UART[] Uarts
		{
			get
			{
				return storage.uarts;
			}
			set
			{
				storage.uarts = value;
				NotifyPropertyChanged("Uarts");
			}
		}

		[DisplayName("9. Виды оплат")]
		[Description("Редактирование типов оплат.")]
		[AccessLevel(Options.AccessLevel.Service)]
		[Editor(typeof(ArrayEditor), typeof(System.Drawing.Design.UITypeEditor))]
		[PropertyOrder(90)]
		[TypeConverter(typeof(ArrayToEmptyStringConverter))]
		public PAY[] PayTypes
		{
			get
			{
				return storage.pays;
			}
			set
			{
				storage.pays = value;
				NotifyPropertyChanged("PayTypes");
			}
		}

		/// <summary>
		/// Writes the whole storage in the 1.0.43 layout; Restore recognises this type by exact
		/// match.
		/// </summary>
		public override void Save(string file_path)
		{
			XmlUtil.ToSoap(storage, file_path);
		}

		/// <summary>
		/// Accepts three storage types by exact runtime type. The two older types load after a Yes
		/// in a warning dialog, and OptionsStorage_1_0_43 loads directly. A No answer or an unknown
		/// type leaves the current storage in place. A failed load shows an error and returns
		/// before base.Restore and the change notice.
		/// </summary>
		public override void Restore(string file_path, string password)
		{
			object obj;
			try
			{
				obj = XmlUtil.SoapToFromFile(file_path, new GenericOptionsBinder());
			}
			catch
			{
				MessageBox.Show("Версия файла не поддерживается.", "Ошибка.", MessageBoxButtons.OK, MessageBoxIcon.Hand);
				return;
			}
			if (obj.GetType() == typeof(OptionsStorage))
			{
				if (MessageBox.Show(
					"Загружаемый файл более ранней версии." +
					"\nНекоторые поля будут выставлены в значения по-умолчанию." +
					"\nПродолжить?",
					"Предупреждение.", MessageBoxButtons.YesNo, MessageBoxIcon.Warning) == DialogResult.Yes)
				{
					// This assignment runs the implicit conversion from OptionsStorage, so
					// ScalesProtocol is reset to ScalesVoid.
					storage = (OptionsStorage)obj;
				}
			}
			else if (obj.GetType() == typeof(OptionsStorage_1_0_42))
			{
				if (MessageBox.Show(
					"Загружаемый файл более ранней версии." +
					"\nНекоторые поля будут выставлены в значения по-умолчанию." +
					"\nПродолжить?",
					"Предупреждение.", MessageBoxButtons.YesNo, MessageBoxIcon.Warning) == DialogResult.Yes)
				{
					// Same conversion path, through the operator that takes OptionsStorage_1_0_42.
					storage = (OptionsStorage_1_0_42)obj;
				}
			}
			else if (obj.GetType() == typeof(OptionsStorage_1_0_43))
			{
				storage = (OptionsStorage_1_0_43)obj;
			}
			else
			{
				// The error is shown, but control still falls through to base.Restore and the
				// notice below, with storage unchanged.
				MessageBox.Show("Версия файла не поддерживается.", "Ошибка.", MessageBoxButtons.OK, MessageBoxIcon.Hand);
			}
			// Reached on every path except a failed load, a No answer included.
			base.Restore(file_path, password);
			NotifyPropertyChanged("");
		}
	}

	/// <summary>
	/// Byte image of the device's settings block. Sequential layout with Pack = 1 places the fields
	/// back to back in declaration order with no padding. The SizeConst values are element counts:
	/// 9 bytes, 10 USER, 8 NALOG, 100 DEPARTMENT, 8 ADJUSTMENT, 2 UART, 6 PAY and 10 default USER.
	/// Changing any count or the field order moves the offset of every later field.
	/// </summary>
	[Serializable]
	[StructLayout(LayoutKind.Sequential, CharSet = CharSet.Ansi, Pack = 1, Size = 0x2000)]
	public struct OptionsStorage_1_0_43
	{
		[MarshalAs(UnmanagedType.ByValArray, SizeConst = 9, ArraySubType = UnmanagedType.U1)]
		public byte[] system_data;

		public KEYBOARD keyboard;
		public SYSTEM_OPTIONS_1_0_43 system_options;

		[MarshalAs(UnmanagedType.ByValArray, SizeConst = 10)]
		public USER[] users;

		public CTO_USER cto_user;
		public HEADER_LINES header_lines;
		public HEADER_LINES trailer_lines;

		[MarshalAs(UnmanagedType.ByValArray, SizeConst = 8)]
		public NALOG[] nalogs;

		[MarshalAs(UnmanagedType.ByValArray, SizeConst = 100)]
		public DEPARTMENT[] departments;

		[MarshalAs(UnmanagedType.ByValArray, SizeConst = 8)]
		public ADJUSTMENT[] adjustments;

		[MarshalAs(UnmanagedType.ByValArray, SizeConst = 2)]
		public UART[] uarts;

		[MarshalAs(UnmanagedType.ByValArray, SizeConst = 6)]
		public PAY[] pays;

		public KEYBOARD keyboard_default;
		/// <summary>
		/// Holds the base SYSTEM_OPTIONS type, unlike system_options, and both converters copy it
		/// unchanged.
		/// </summary>
		public SYSTEM_OPTIONS system_options_default;

		[MarshalAs(UnmanagedType.ByValArray, SizeConst = 10)]
		public USER[] users_default;

		public CTO_USER cto_user_default;

		/// <summary>
		/// Copies each field of an OptionsStorage. The array fields are shared with the source
		/// rather than duplicated. system_options is rebuilt as SYSTEM_OPTIONS_1_0_43, so the
		/// scales protocol starts at ScalesVoid.
		/// </summary>
		public static implicit operator OptionsStorage_1_0_43(OptionsStorage storage)
		{
			OptionsStorage_1_0_43 new_storage = new OptionsStorage_1_0_43();
			new_storage.adjustments = storage.adjustments;
			new_storage.cto_user = storage.cto_user;
			new_storage.cto_user_default = storage.cto_user_default;
			new_storage.departments = storage.departments;
			new_storage.header_lines = storage.header_lines;
			new_storage.keyboard = storage.keyboard;
			new_storage.keyboard_default = storage.keyboard_default;
			new_storage.nalogs = storage.nalogs;
			new_storage.pays = storage.pays;
			new_storage.system_data = storage.system_data;
			new_storage.system_options = new SYSTEM_OPTIONS_1_0_43(storage.system_options);
			new_storage.system_options_default = storage.system_options_default;
			new_storage.trailer_lines = storage.trailer_lines;
			new_storage.uarts = storage.uarts;
			new_storage.users = storage.users;
			new_storage.users_default = storage.users_default;
			return new_storage;
		}

		/// <summary>
		/// Same field-by-field copy for the 1.0.42 layout, with the same array sharing and the same
		/// ScalesVoid reset.
		/// </summary>
		public static implicit operator OptionsStorage_1_0_43(OptionsStorage_1_0_42 storage)
		{
			OptionsStorage_1_0_43 new_storage = new OptionsStorage_1_0_43();
			new_storage.adjustments = storage.adjustments;
			new_storage.cto_user = storage.cto_user;
			new_storage.cto_user_default = storage.cto_user_default;
			new_storage.departments = storage.departments;
			new_storage.header_lines = storage.header_lines;
			new_storage.keyboard = storage.keyboard;
			new_storage.keyboard_default = storage.keyboard_default;
			new_storage.nalogs = storage.nalogs;
			new_storage.pays = storage.pays;
			new_storage.system_data = storage.system_data;
			new_storage.system_options = new SYSTEM_OPTIONS_1_0_43(storage.system_options);
			new_storage.system_options_default = storage.system_options_default;
			new_storage.trailer_lines = storage.trailer_lines;
			new_storage.uarts = storage.uarts;
			new_storage.users = storage.users;
			new_storage.users_default = storage.users_default;
			return new_storage;
		}
	}

	/// <summary>
	/// Keeps the 1.0.35 PLU paging and is driven by the delegates passed in from
	/// CreatePluCollection.
	/// </summary>
	protected class PluCollection_1_0_43 : PluCollection_1_0_35
	{
		public PluCollection_1_0_43(ReadPageDelegate ReadPage, WritePageDelegate WritePage) : base(ReadPage, WritePage)
		{
		}

		protected override void SetZReportPageList(List<RecordsPageDescriptor> pdList)
		{
			base.SetZReportPageList(pdList);
		}
	}
}
}
