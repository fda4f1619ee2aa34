/*
 * Reads, edits, writes and restores the device's option block in the 1.0.042 layout. GetOptions
 * requests a block sized to OptionsStorage_1_0_42 and wraps the result in OptionsBase_1_0_42,
 * whose properties the editors change; SetOptions sends that storage back with the same length.
 * SYSTEM_OPTIONS_1_0_42 exposes this version's system settings as typed properties and fills in
 * defaults when built from older options. Implicit conversions narrow 1.0.35 and 1.0.43 storage
 * into this layout, and GenericOptionsBinder resolves saved type names by short class name so
 * Restore can accept files in all three layouts.
 */
using System;
using System.ComponentModel;
using System.Drawing.Design;
using System.Windows.Forms;
using System.Runtime.InteropServices;
using System.Runtime.Serialization;


namespace alpha400NetSO
{
	using Lanvarel.alpha400Net;
	using Editors = Lanvarel.alpha400Net.Editors;

	[HardwareId(@"HID\Vid_0c70&Pid_0000&Rev_0100")]
	[ServiceObject("Alpha-400K Service Object", "1.0.042")]
	public class alpha400Net_1_0_42 : alpha400Net_1_0_41
	{
		/// <summary>
		/// Sends a read command whose length argument is the marshalled size of
		/// OptionsStorage_1_0_42, so the block is read in this version's layout; the returned
		/// object is unboxed directly to that struct and wrapped in OptionsBase_1_0_42, whose
		/// storage the editors then change.
		/// </summary>
		protected override Options GetOptions()
		{
			return new OptionsBase_1_0_42((OptionsStorage_1_0_42)Request(
				new EcrDevice.EcrCMD_READ(7, 0x8000, (UInt16)Marshal.SizeOf(typeof(OptionsStorage_1_0_42))),
				typeof(OptionsStorage_1_0_42),
				Resources.IDS_READING_OPTIONS));
		}

		/// <summary>
		/// Writes whatever GetStorage returns, with a length fixed to the 1.0.042 layout, so the
		/// options passed in should hold an OptionsStorage_1_0_42; nothing here checks that.
		/// </summary>
		protected override void SetOptions(Options options)
		{
			Request(
				new EcrDevice.EcrCMD_OPTIONS_WRITE((UInt16)Marshal.SizeOf(typeof(OptionsStorage_1_0_42))),
				options.GetStorage(),
				Resources.IDS_WRITING_OPTIONS);
		}

		public alpha400Net_1_0_42()
			: base()
		{
		}

		public override void Test()
		{
			MessageBox.Show("1.0.042");
		}

		#region SYSTEM_OPTIONS_1_0_42

		/// <summary>
		/// Views this version's system options as typed properties; each getter and setter goes
		/// through GetBool/SetBool or GetInt/SetInt, and the two numeric arguments choose where in
		/// the stored value the setting lives, so changing them changes what the property reads and
		/// writes.
		/// </summary>
		[Serializable]
		[StructLayout(LayoutKind.Sequential, Pack = 1)]
		[TypeConverter(typeof(Lanvarel.alpha400Net.Editors.ExpandableObjectToEmptyStringConverter))]
		public class SYSTEM_OPTIONS_1_0_42 : SYSTEM_OPTIONS
		{
			#region Входные типы данных

			/// <summary>
			/// Values stored through ScalesProtocol; only 0, 1 and 2 are members, and the
			/// constructor resets any other stored value to ScalesVoid.
			/// </summary>
			[TypeConverter(typeof(EnumTypeConverter))]
			public enum SCALES_PROTOCOL : int
			{
				[Description("Не установлен")]
				ScalesVoid = 0,

				[Description("Протокол МЕРА")]
				ScalesMERA = 1,

				[Description("Протокол МАССА-К (№2)")]
				ScalesMASSA_K = 2,
			}

			#endregion

			#region Конструктор

			/// <summary>
			/// Takes the stored value from the given options; if they are already
			/// SYSTEM_OPTIONS_1_0_42, only an undefined scales protocol is repaired (a stored 3,
			/// for example, becomes ScalesVoid) and every other field is kept.
			/// </summary>
			public SYSTEM_OPTIONS_1_0_42(SYSTEM_OPTIONS system_options)
			{
				value = system_options.GetValue();
				if (system_options is SYSTEM_OPTIONS_1_0_42)
				{
					if (!Enum.IsDefined(typeof(SCALES_PROTOCOL), ScalesProtocol))
						ScalesProtocol = SCALES_PROTOCOL.ScalesVoid;
					return;
				}

				// An older options object lacks the fields this version adds, so they receive
				// fixed defaults here; PaperEndEnabled is not set and keeps whatever the taken
				// value holds.
				BeepFunctionKeys = true;
				BeepNumericKeys = false;
				BeepVolumme = false;
				PrinterContrast = 3;
				ShowZReportGross = true;
				GrossFromReg = true;
				BeepFunctionKeys = true;
				BeepNumericKeys = false;
				BeepVolumme = false;
				ScalesProtocol = SCALES_PROTOCOL.ScalesVoid;
				// The default rights for time correction combine the payment, sale, void, X report
				// and Z report flags.
				AuthorizeTimerAccess = ACCESS_RIGHT.Authorize_Payment
										| ACCESS_RIGHT.Authorize_Sale
										| ACCESS_RIGHT.Authorize_Void
										| ACCESS_RIGHT.Authorize_X_Report
										| ACCESS_RIGHT.Authorize_Z_Report;
				DefaultDocType = false;
			}

			#endregion
			
			#region Свойства

			[TypeConverter(typeof(Editors.BooleanTypeConverter))]
			[Editors.PropertyOrder(114)]
			[Editors.BooleanYesNoAttribute("Показывать", "Не показывать")]
			[DisplayName("Гросс в Z-отчете")]
			[Description("Если установлено Включать, то в Z-отчет будет включен гросс.")]
			public bool ShowZReportGross
			{
				get { return GetBool(20, 8); }
				set { SetBool(20, 8, value); }
			}

			[Editors.BooleanYesNoAttribute("Включен", "Отключен")]
			[TypeConverter(typeof(Lanvarel.alpha400Net.Editors.BooleanTypeConverter))]
			[Lanvarel.alpha400Net.Editors.PropertyOrder(160)]
			[DisplayName("Датчик конца бумаги")]
			[Description("Отключает или включает датчик конца бумаги.")]
			public bool PaperEndEnabled
			{ 
				// The stored flag is inverted: a set flag means the sensor is off, so both the
				// getter and the setter negate it.
				get { return !GetBool(25, 2); }
				set { SetBool(25, 2, !value); }
			}

			[Editors.PropertyOrder(220)]
			[DisplayName("Контраст принтера")]
			[Description("Позволяет изменить контрастность принтера.")]
			public int PrinterContrast 
			{ 
				get { return GetInt(30, 3); }
				set { SetInt(30, 3, value); } 
			}

			[Editors.PropertyOrder(230)]
			[DisplayName("Подсчет ГРОСС")]
			[Description("Позволяет изменить способ подсчета ГРОСС.")]
			[Editors.BooleanYesNo("С последней регистрации", "С фискализации")]
			[TypeConverter(typeof(Lanvarel.alpha400Net.Editors.BooleanTypeConverter))]
			public bool GrossFromReg 
			{ 
				get { return GetBool(31, 1); }
				set { SetBool(31, 1, value); } 
			}

			[Editors.BooleanYesNoAttribute("Включить", "Выключить")]
			[DisplayName("Звуковой сигнал функций")]
			[Description("Включает звуковой сигнал при нажатии на функциональную клавишу.")]
			[Lanvarel.alpha400Net.Editors.PropertyOrder(240)]
			[TypeConverter(typeof(Lanvarel.alpha400Net.Editors.BooleanTypeConverter))]
			public bool BeepFunctionKeys { get { return GetBool(32, 1); } set { SetBool(32, 1, value); } }

			[Editors.PropertyOrder(242)]
			[TypeConverter(typeof(Lanvarel.alpha400Net.Editors.BooleanTypeConverter))]
			[DisplayName("Звуковой сигнал клавиш")]
			[Description("Включает звуковой сигнал при нажатии на цифровую клавишу.")]
			[Editors.BooleanYesNoAttribute("Включить", "Выключить")]
			public bool BeepNumericKeys { get { return GetBool(32, 2); } set { SetBool(32, 2, value); } }

			[Editors.PropertyOrder(243)]
			[TypeConverter(typeof(Lanvarel.alpha400Net.Editors.BooleanTypeConverter))]
			[Editors.BooleanYesNoAttribute("Громче", "Тише")]
			[DisplayName("Громкость звукового сигнала")]
			[Description("Позволяет изменить громкость звукового сигнала.")]
			public bool BeepVolumme { get { return GetBool(32, 4); } set { SetBool(32, 4, value); } }

			[Editors.PropertyOrder(250)]
			[DisplayName("Протокол весов")]
			[Description("Позволяет изменить протокол, по которому работают весы.")]
			public SCALES_PROTOCOL ScalesProtocol
			{
				// The raw integer is cast without a range check, so a value that is not a member
				// survives here; only the constructor resets it.
				get { return (SCALES_PROTOCOL)GetInt(33, 3); }
				set { SetInt(33, 3, (Int32)value); }
			}
			
			[Editors.PropertyOrder(260)]
			[DisplayName("Права при корректировке времени")]
			[Description("Устанавливает права доступа, необходимые для корректировки времени в режимах REG1, REG2.")]
			public ACCESS_RIGHT AuthorizeTimerAccess
			{
				get { return (ACCESS_RIGHT)GetInt(34, 0x3F); }
				// The value is narrowed to Byte before it is stored, so flag bits above the low
				// eight are dropped; for example, 0x1FF would be stored as 0xFF.
				set { SetInt(34, 0x3F, (Byte)value); }
			}

			[Editors.PropertyOrder(270)]
			[TypeConverter(typeof(Lanvarel.alpha400Net.Editors.BooleanTypeConverter))]
			[DisplayName("Тип документа по-умолчанию")]
			[Description("Устанавливает тип документа, который оформляется по-умолчанию.")]
			[Editors.BooleanYesNoAttribute("Предприятию", "Частному лицу")]
			public bool DefaultDocType
			{
				get { return GetBool(35, 1); }
				set { SetBool(35, 1, value); }
			}

			#endregion
			
		}
		#endregion









		#region OptionsStorage_1_0_42

		/// <summary>
		/// Mirrors the device's option block field by field with byte packing and is padded to at
		/// least 8192 bytes; GetOptions and SetOptions use its marshalled size as the transfer
		/// length, so field order and array lengths fix the byte offsets and must not be
		/// rearranged.
		/// </summary>
		[Serializable]
		[StructLayout(LayoutKind.Sequential, Size = 8192, Pack = 1)]
		public struct OptionsStorage_1_0_42
		{
			/// Данные читаемы/записываемы сервисным режимом. (Не редактируется)
			[MarshalAs(UnmanagedType.ByValArray, SizeConst = 9, ArraySubType = UnmanagedType.U1)]
			public Byte[] system_data;

			/// Соответствие кнопок программированию. (Редактируется)
			public KEYBOARD keyboard;

			/// Системные опции. (Редактируется)
			public SYSTEM_OPTIONS_1_0_42 system_options;

			/// Пользователи. (Редактируются)
			[MarshalAs(UnmanagedType.ByValArray, SizeConst = 10)]
			public USER[] users;

			/// Сотрудник ЦТО. (Редактируется)
			public CTO_USER cto_user;

			/// Заголовок чека. (Редактируется)
			public HEADER_LINES header_lines;

			/// Трейлер чека. (Редактируется)
			public HEADER_LINES trailer_lines;

			/// Налоги. (Редактируются)
			[MarshalAs(UnmanagedType.ByValArray, SizeConst = 8)]
			public NALOG[] nalogs;

			/// Отделы. (Редактируются)
			[MarshalAs(UnmanagedType.ByValArray, SizeConst = 100)]
			public DEPARTMENT[] departments;

			/// Скидки/Наценки. (Редактируются)
			[MarshalAs(UnmanagedType.ByValArray, SizeConst = 8)]
			public ADJUSTMENT[] adjustments;

			/// Порты ввода/вывода. (Редактируются)
			[MarshalAs(UnmanagedType.ByValArray, SizeConst = 2)]
			public UART[] uarts;

			/// Виды оплат. (Редактируются)
			[MarshalAs(UnmanagedType.ByValArray, SizeConst = 6)]
			public PAY[] pays;

			/// Раскладка клавиатуры по-умолчанию. (Не редактируется)
			public KEYBOARD keyboard_default;

			/// Значения системных опций по-умолчанию. (Не редактируется)
			public SYSTEM_OPTIONS system_options_default;

			/// Пользователи по-умолчанию. (Не редактируются)
			[MarshalAs(UnmanagedType.ByValArray, SizeConst = 10)]
			public USER[] users_default;

			/// Сотрудник ЦТО по-умолчанию. (Не редактируется)
			public CTO_USER cto_user_default;

			/// <summary>
			/// Converts a 1.0.35 storage by sharing every field and rebuilding the system options
			/// through the SYSTEM_OPTIONS_1_0_42 constructor, which fills the new fields with
			/// defaults; the arrays are the same instances as in the source, not copies.
			/// </summary>
			public static implicit operator OptionsStorage_1_0_42(alpha400Net_1_0_35.OptionsStorage storage)
			{
				return new OptionsStorage_1_0_42
				{
					system_data = storage.system_data,
					keyboard = storage.keyboard,
					system_options = new SYSTEM_OPTIONS_1_0_42(storage.system_options),
					users = storage.users,
					cto_user = storage.cto_user,
					header_lines = storage.header_lines,
					trailer_lines = storage.trailer_lines,
					nalogs = storage.nalogs,
					departments = storage.departments,
					adjustments = storage.adjustments,
					uarts = storage.uarts,
					pays = storage.pays,
					keyboard_default = storage.keyboard_default,
					system_options_default = storage.system_options_default,
					users_default = storage.users_default,
					cto_user_default = storage.cto_user_default
				};
			}

			/// <summary>
			/// Narrows a 1.0.43 storage the same way, keeping only the fields this layout has;
			/// whether the constructor keeps the system options or resets them to defaults depends
			/// on whether the source options are a SYSTEM_OPTIONS_1_0_42 instance.
			/// </summary>
			public static implicit operator OptionsStorage_1_0_42(alpha400Net_1_0_43.OptionsStorage_1_0_43 storage)
			{
				return new OptionsStorage_1_0_42
				{
					system_data = storage.system_data,
					keyboard = storage.keyboard,
					system_options = new SYSTEM_OPTIONS_1_0_42(storage.system_options),
					users = storage.users,
					cto_user = storage.cto_user,
					header_lines = storage.header_lines,
					trailer_lines = storage.trailer_lines,
					nalogs = storage.nalogs,
					departments = storage.departments,
					adjustments = storage.adjustments,
					uarts = storage.uarts,
					pays = storage.pays,
					keyboard_default = storage.keyboard_default,
					system_options_default = storage.system_options_default,
					users_default = storage.users_default,
					cto_user_default = storage.cto_user_default
				};
			}
		}
		#endregion

		#region OptionsBase_1_0_42

		/// <summary>
		/// Wraps one OptionsStorage_1_0_42 for property editing; each property reads or replaces
		/// one field of the held struct and raises NotifyPropertyChanged with its own name.
		/// </summary>
		public class OptionsBase_1_0_42 : Options
		{
			/// <summary>
			/// Held by value, so edits change only this copy, and GetStorage hands out a boxed
			/// snapshot that later edits do not reach.
			/// </summary>
			private OptionsStorage_1_0_42 storage;

			public OptionsBase_1_0_42(OptionsStorage_1_0_42 storage)
			{
				this.storage = storage;
			}

			/// <summary>
			/// Older storage goes through the implicit conversion, so its system options arrive
			/// with this version's defaults.
			/// </summary>
			public OptionsBase_1_0_42(alpha400Net_1_0_35.OptionsStorage storage)
			{
				this.storage = storage;
			}
				
			public override object GetStorage()
			{
				return storage;
			}


			#region Свойства

			[Editors.PropertyOrder(100)]
			[DisplayName("10. Системные опции")]
			[AccessLevel(AccessLevel.PREPROG)]
			[Description("Редактирование системных опций ККМ.")]
			public SYSTEM_OPTIONS SystemOptions
			{
				get { return storage.system_options; }
				// The cast requires a SYSTEM_OPTIONS_1_0_42; assigning a plain SYSTEM_OPTIONS
				// throws InvalidCastException before anything is stored or notified.
				set { storage.system_options = (SYSTEM_OPTIONS_1_0_42)value; NotifyPropertyChanged("SystemOptions"); }
			}

			[Editors.PropertyOrder(110)]
			[DisplayName("11. Клавиатура")]
			[AccessLevel(AccessLevel.PROGRAMMING)]
			[Description("Программирование функций клавиатуры.")]
			[TypeConverter(typeof(Editors.ObjectToEmptyStringConverter))]
			[Editor(typeof(Editors.KeyboardEditor), typeof(UITypeEditor))]
			public KEYBOARD Keyboard
			{
				get { return storage.keyboard; }
				set { storage.keyboard = value; NotifyPropertyChanged("Keyboard"); }
			}

			[Editors.PropertyOrder(20)]
			[AccessLevel(AccessLevel.PREPROG)]
			[DisplayName("2. Пользователи")]
			[Description("Редактирование свойств пользователей ККМ.")]
			[TypeConverter(typeof(Editors.ArrayToEmptyStringConverter))]
			[Editor(typeof(Editors.ArrayEditor), typeof(UITypeEditor))]
			public override USER[] Users
			{
				get { return storage.users; }
				set { storage.users = value; NotifyPropertyChanged("Users"); }
			}

			[Editors.PropertyOrder(140)]
			[DisplayName("14. Сотрудник ЦТО")]
			[AccessLevel(AccessLevel.PROGRAMMING)]
			[Description("Редактирование свойств сотрудника ЦТО.")]
			public override CTO_USER CtoUser
			{
				get { return storage.cto_user; }
				set { storage.cto_user = value; NotifyPropertyChanged("CtoUser"); }
			}

			[Editors.PropertyOrder(80)]
			[DisplayName("8. Заголовок чека")]
			[AccessLevel(AccessLevel.PREPROG)]
			[Description("Редактирование заголовка.")]
			[TypeConverter(typeof(Editors.ObjectToEmptyStringConverter))]
			[Editor(typeof(HeaderLinesEditor), typeof(UITypeEditor))]
			public HEADER_LINES Header
			{
				get { return storage.header_lines; }
				set { storage.header_lines = value; NotifyPropertyChanged("Header"); }
			}

			[Editors.PropertyOrder(81)]
			[DisplayName("8. Трейлер чека")]
			[AccessLevel(AccessLevel.PREPROG)]
			[Description("Редактирование рекламного текста.")]
			[TypeConverter(typeof(Editors.ObjectToEmptyStringConverter))]
			[Editor(typeof(HeaderLinesEditor), typeof(UITypeEditor))]
			public HEADER_LINES Trailer
			{
				get { return storage.trailer_lines; }
				set { storage.trailer_lines = value; NotifyPropertyChanged("Trailer"); }
			}

			[Editors.PropertyOrder(40)]
			[DisplayName("4. Налоги")]
			[AccessLevel(AccessLevel.PREPROG)]
			[Description("Редактирование налоговых ставок.")]
			[TypeConverter(typeof(Editors.ArrayToEmptyStringConverter))]
			[Editor(typeof(Editors.ArrayEditor), typeof(UITypeEditor))]
			public NALOG[] Nalogs
			{
				get { return storage.nalogs; }
				set { storage.nalogs = value; NotifyPropertyChanged("Nalogs"); }
			}

			[Editors.PropertyOrder(50)]
			[DisplayName("5. Отделы")]
			[AccessLevel(AccessLevel.PREPROG)]
			[Description("Редактирование свойств отделов.")]
			[TypeConverter(typeof(Editors.ArrayToEmptyStringConverter))]
			[Editor(typeof(Editors.ArrayEditor), typeof(UITypeEditor))]
			public DEPARTMENT[] Departments
			{
				get { return storage.departments; }
				set { storage.departments = value; NotifyPropertyChanged("Departments"); }
			}

			[Editors.PropertyOrder(30)]
			[DisplayName("3. Скидки/Наценки")]
			[AccessLevel(AccessLevel.PREPROG)]
			[Description("Редактирование фиксированных скидок/наценок.")]
			[TypeConverter(typeof(Editors.ArrayToEmptyStringConverter))]
			[Editor(typeof(Editors.ArrayEditor), typeof(UITypeEditor))]
			public ADJUSTMENT[] Adjustments
			{
				get { return storage.adjustments; }
				set { storage.adjustments = value; NotifyPropertyChanged("Adjustments"); }
			}

			[Editors.PropertyOrder(120)]
			[DisplayName("12. COM-порты")]
			[AccessLevel(AccessLevel.PROGRAMMING)]
			[Description("Редактирование настроек COM портов.")]
			[TypeConverter(typeof(Editors.ArrayToEmptyStringConverter))]
			[Editor(typeof(Editors.ArrayEditor), typeof(UITypeEditor))]
			public UART[] Uarts
			{
				get { return storage.uarts; }
				set { storage.uarts = value; NotifyPropertyChanged("Uarts"); }
			}

			[Editors.PropertyOrder(90)]
			[DisplayName("9. Виды оплат")]
			[AccessLevel(AccessLevel.PREPROG)]
			[Description("Редактирование типов оплат.")]
			[TypeConverter(typeof(Editors.ArrayToEmptyStringConverter))]
			[Editor(typeof(Editors.ArrayEditor), typeof(UITypeEditor))]
			public PAY[] PayTypes
			{
				get { return storage.pays; }
				set { storage.pays = value; NotifyPropertyChanged("PayTypes"); }
			}

			#endregion
			
			public override void Save(string file_path)
			{
				// Serializes a boxed copy of the current storage, so the saved type name is
				// OptionsStorage_1_0_42, which Restore later recognizes.
				Lanvarel.alpha400Net.XmlUtil.ToSoap(storage, file_path);
			}

			/// <summary>
			/// Replaces storage from a saved file according to the exact runtime type found; older
			/// and newer layouts are accepted only after the user agrees, and a refusal leaves
			/// storage as it was.
			/// </summary>
			public override void Restore(string file_path, string password)
			{
				Object opts;
				try
				{
					// GenericOptionsBinder maps saved type names by short class name, which lets
					// files from other versions deserialize into the types compared below.
					opts = Lanvarel.alpha400Net.XmlUtil.SoapToFromFile(file_path, new GenericOptionsBinder());
				}
				catch
				{
					// Any deserialization failure ends the method here, so base.Restore and the
					// change notification are skipped.
					MessageBox.Show(
						"Версия файла не поддерживается.",
						"Ошибка.",
						MessageBoxButtons.OK, MessageBoxIcon.Error);
					return;
				}

				// The comparisons use exact types, so a subclass of any listed storage type falls
				// into the unsupported branch.
				if (opts.GetType() == typeof(alpha400Net_1_0_35.OptionsStorage))
				{
					if (MessageBox.Show(
						"Загружаемый файл более ранней версии.\n" +
						"Некоторые поля будут выставлены в значения по-умолчанию.\n" +
						"Продолжить?",
						"Предупреждение.",
						MessageBoxButtons.YesNo, MessageBoxIcon.Warning)
						== DialogResult.Yes)
					{
						// The implicit operator converts the older storage, giving the new system
						// fields their default values.
						storage = (alpha400Net_1_0_35.OptionsStorage)opts;
					}
				}
				else if (opts.GetType() == typeof(OptionsStorage_1_0_42))
				{
					storage = (OptionsStorage_1_0_42)opts;
				}
				else if (opts.GetType() == typeof(alpha400Net_1_0_43.OptionsStorage_1_0_43))
				{
					if (MessageBox.Show(
						"Загружаемый файл более поздней версии.\n" +
						"Некоторые поля будут проигнорированы.\n" +
						"Продолжить?",
						"Предупреждение.",
						MessageBoxButtons.YesNo, MessageBoxIcon.Warning)
						== DialogResult.Yes)
					{
						// The implicit operator narrows the newer storage, copying only the fields
						// this layout has.
						storage = (alpha400Net_1_0_43.OptionsStorage_1_0_43)opts;
					}
				}
				else
				{
					// An unknown type only shows an error; execution still continues to
					// base.Restore and the notification below.
					MessageBox.Show(
						"Версия файла не поддерживается.",
						"Ошибка.",
						MessageBoxButtons.OK, MessageBoxIcon.Error);
				}

				// Runs for every outcome except a failed deserialization, including a declined
				// prompt, with the same path and password.
				base.Restore(file_path, password);

				// An empty property name is the PropertyChanged convention for a change to all
				// properties, which fits a wholesale replacement of storage.
				NotifyPropertyChanged("");

				return;
			}

		}

		#endregion
	}

	/// <summary>
	/// Resolves serialized type names by their last name segment, ignoring the recorded assembly
	/// for the first two lookups, before deferring to OptionsBinder.
	/// </summary>
	public class GenericOptionsBinder : OptionsBinder
	{
		#region SerializationBinder

		/// <summary>
		/// Scans only public exported types and compares Type.Name, the short name without
		/// namespace or enclosing type; if several types share it, the first one GetExportedTypes
		/// yields wins, and null means no match.
		/// </summary>
		private Type BindFromAssembly(System.Reflection.Assembly assembly, String className)
		{
			foreach (Type type in assembly.GetExportedTypes())
			{
				String name = type.Name;
				if (name == className)
					return type;
			}
			return null;
		}
		
		public override Type BindToType(String assemblyName, String typeName)
		{
			// Splitting on '.' and '+' strips the namespace and nesting; for example,
			// alpha400NetSO.alpha400Net_1_0_42+OptionsStorage_1_0_42 gives OptionsStorage_1_0_42.
			String[] name_arr = typeName.Split('.', '+');
			String className = name_arr[name_arr.Length - 1];
			
			// The executing assembly is searched first, so its types win over same-named types in
			// the assembly that holds EcrExplorer.
			Type type = BindFromAssembly(System.Reflection.Assembly.GetExecutingAssembly(), className);
			if (type != null)
				return type;

			type = BindFromAssembly(System.Reflection.Assembly.GetAssembly(typeof(EcrExplorer)), className);
			if (type != null)
				return type;

			// Only when neither assembly has the short name does the base binder see the full
			// assembly and type names.
			return base.BindToType(assemblyName, typeName);
		}

		#endregion

	}
}
