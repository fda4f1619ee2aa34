/*
 * Holds per-language tables of user-facing text and resolves a string against the table picked by
 * the application's Culture setting. The constructor fills four string-to-string dictionaries, one
 * per language, using a common set of identifier keys. It also registers CultureInfo objects under
 * two-letter codes. Localize reads the culture setting on every call and uses its first two
 * letters to choose a table. It then tries the string as a key, next as a translated value
 * (returning that value's key), and otherwise returns the string unchanged. The tables are public
 * fields read directly by Localize, so entries added after construction also take part in lookups.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Globalization;
using System.Windows.Forms;
using System.Threading;
using System.IO;
using System.Resources;

namespace JalreTia
{
    /// <summary>
    /// One instance owns all four tables, and all the filling happens during construction: a few
    /// hundred dictionary inserts per instance. Nothing here is static, so each instance has its
    /// own mutable copies. A change made to one instance's tables is not seen through another
    /// instance.
    /// </summary>
    public class DictionaryResource
    {
        /// <summary>
        /// Russian table, mapping identifier keys to display text. It uses the default string
        /// comparer, which is ordinal and case-sensitive. So "AutoStart" and "Autostart" below are
        /// two separate entries, and a lookup must match a key's exact casing, spacing and
        /// punctuation.
        /// </summary>
        public Dictionary<string, string> ru = new Dictionary<string, string>();
        /// <summary>
        /// English table, mapping the same identifiers to English text. Many entries map a key to
        /// an identical string, such as "Yes" to "Yes", so under English the forward lookup in
        /// Localize often returns its input as it came in. The default branch of Localize also uses
        /// this table for any unrecognised culture prefix.
        /// </summary>
        public Dictionary<string, string> en = new Dictionary<string, string>();
        /// <summary>
        /// Romanian table. Some values are English text, such as "ServerEncoding" mapping to "Code
        /// page". They resolve through the forward and reverse lookups exactly like the translated
        /// entries.
        /// </summary>
        public Dictionary<string, string> ro = new Dictionary<string, string>();
        /// <summary>
        /// Bulgarian table, keyed like the others. If a key is absent here, Localize finds no
        /// forward hit, scans the values without a match, and returns the key itself.
        /// </summary>
        public Dictionary<string, string> bg = new Dictionary<string, string>();

        //Supported cultures
        public Dictionary<string, CultureInfo> supportedCultures = new Dictionary<string, CultureInfo>();
        /// <summary>
        /// Reference to the constructing thread's UI culture, taken once in the constructor.
        /// Assigning a new CurrentUICulture to the thread later replaces the thread's reference,
        /// but this field keeps the one it captured.
        /// </summary>
        private CultureInfo _currentCulture;
        /// <summary>
        /// Out target shared by every TryGetValue call in Localize. After a hit it holds the
        /// translation, and after a miss TryGetValue sets it to null, the default for string.
        /// Localize returns it at once on a hit, so its content between calls carries no meaning.
        /// </summary>
        private string _localized;

        /// <summary>
        /// Each Add must use a key not yet present in that particular dictionary. Dictionary.Add
        /// throws ArgumentException on a duplicate key, which would abort the constructor partway
        /// and leave no instance. The four tables are independent, so a key can be present in some
        /// tables and absent from others.
        /// </summary>
        public DictionaryResource()
        {
            CultureInfo ci = new CultureInfo("ru-RU");

            // Nothing in this constructor changes the thread's culture, so reading it here or
            // after the registrations below gives the same captured value.
            _currentCulture = System.Threading.Thread.CurrentThread.CurrentUICulture;

            // These two-letter codes are the same strings Localize switches on after taking the
            // first two characters of the Culture setting; for example, "ru-RU" gives "ru". Each
            // Add builds a specific culture from its name. An unknown name would throw an
            // ArgumentException-derived culture exception, and a repeated code would throw
            // ArgumentException from Add.
            supportedCultures.Add("ru", new CultureInfo("ru-RU"));
            supportedCultures.Add("en", new CultureInfo("en-US"));
            supportedCultures.Add("bg", new CultureInfo("bg-BG"));
            // Localize picks its table through a switch statement, not through this map. Adding a
            // culture here alone does not give it translations: it would also need a table field,
            // the Add calls to fill it, and a matching case in Localize.
            supportedCultures.Add("ro", new CultureInfo("ro-RO"));

            #region Русский словарь
            // Russian entries: the left string is the shared identifier and the right string is
            // the Russian text. Each identifier appears once here, as Add requires.
            ru.Add("SelectedFile", "Файл для обработки");
            ru.Add("SelectFile", "Выберите файл");
            ru.Add("DownloadComplete", "Загрузка окончена.");
            ru.Add("NewVersion", "Новая версия");
            ru.Add("DownloadForm", "Загрузка файла установки");
            ru.Add("Execute", "Выполнить");
            ru.Add("Download", "Скачать");
            // The ampersand in this key is an ordinary character for the dictionary. A forward
            // lookup must pass "Download&Install" exactly, including the '&'.
            ru.Add("Download&Install", "Скачать и установить");
            ru.Add("Request", "Заказ поставщику");
            ru.Add("Database", "База данных");
            ru.Add("RemoveLicense", "Удалить/перенести");
            ru.Add("QuestionToRemoveLicense", "Удалить/перенести лицензию?");
            ru.Add("TitleQuestionToRemoveLicense", "Удаление/перенос лицензии");
            // This key is itself a composite format string with {0} and {1} placeholders separated
            // by a CR LF line break. The Russian value keeps both placeholders in the same order.
            // The result of Localize can therefore still be passed to string.Format with two
            // arguments, which gives two lines of text with those values filled in.
            ru.Add("RegisterNumber: {0}\r\nSerialNumber: {1}", "Регистрационный номер: {0}\r\nКод для переноса лицензии: {1}");
            ru.Add("InfoForLicense", "Информация для переноса лицензии");
            
            // "DeleteServerConfirmation" here, and "Delete" and "Remove" further down, all map to
            // "Удалить". Reversing "Удалить" returns the key of whichever matching pair the
            // enumeration reaches first. So under "ru", Localize(Localize("Remove")) is not
            // certain to give back "Remove".
            ru.Add("DeleteServerConfirmation", "Удалить");
            ru.Add("DeleteServer", "Удаление сервера UC");
            ru.Add("Manufacturers", "Производители");
            ru.Add("Categories", "Категории");
            ru.Add("Products", "Товары");
            ru.Add("PriceGroups", "Ценовые группы");
            ru.Add("Options", "Опции");
            ru.Add("F1Help", "F1 - Справка");
            
            ru.Add("IDString", "Идентификатор");
            ru.Add("MailFrom", "Отправитель");
            ru.Add("MailTo", "Получатель");
            ru.Add("TextFolder", "Подробное описание");
            ru.Add("NoObjectSelected", "Не выбран объект!");
            ru.Add("Option1", "Параметр 1");
            ru.Add("Option2", "Параметр 2");
            ru.Add("Option3", "Параметр 3");
            // "ServerPartner" shares the value "Партнер" with "Partner" below. The reverse scan
            // returns only one of the two keys for that text.
            ru.Add("ServerPartner", "Партнер");
            ru.Add("ReplacementString", "Заменяемая строка");
            ru.Add("ReplacingString", "Заменяющая строка");
            ru.Add("FileType", "Тип файла");
            ru.Add("DocumentTypes", "Тип документа");
            ru.Add("Order", "Заказ");
            ru.Add("IssuedInvoices", "Выданные С/Ф");
            ru.Add("ReceivedInvoices", "Полученные С/Ф");

            ru.Add("AllProducts", "Все товары");
            ru.Add("ProductIsVeryUsed", "Часто используемые");
            ru.Add("ProductIsAvailable", "Доступные товары");

            ru.Add("Usability", "Состояние");
            ru.Add("AlternativeUnload", "Альтернативный обмен");
            // PriceOut1 to PriceOut10 form a numbered series. The first two are named price kinds,
            // and 3 to 10 are price groups 1 to 8, so each key's number is two more than the group
            // number in its text. For example, PriceOut5 is group 3 and PriceOut10 is group 8.
            ru.Add("PriceOut1", "Оптовая цена");
            ru.Add("PriceOut2", "Розничная цена");
            ru.Add("PriceOut3", "Ценовая группа 1");
            ru.Add("PriceOut4", "Ценовая группа 2");
            ru.Add("PriceOut5", "Ценовая группа 3");
            ru.Add("PriceOut6", "Ценовая группа 4");
            ru.Add("PriceOut7", "Ценовая группа 5");
            ru.Add("PriceOut8", "Ценовая группа 6");
            ru.Add("PriceOut9", "Ценовая группа 7");
            ru.Add("PriceOut10", "Ценовая группа 8");
            ru.Add("UsePricesWithVAT", "Цены с НДС");
            ru.Add("MIPrice", "Ценовая группа");
            ru.Add("ImageFolder", "Изображения");
            ru.Add("UseInternalID", "Использовать внутренний код товара");
            ru.Add("ServerEncoding", "Кодовая страница");
            ru.Add("UsePredictorKey", "Включить предиктор");
            ru.Add("PredictorKey", "Предиктор");
            ru.Add("TerminatorKeyCount", "Кол-во повторений терминатора");
            ru.Add("PredictorKeyCount", "Кол-во повторений предиктора");
            ru.Add("Logs", "Лог");
            ru.Add("StringStartIndex", "Стартовый индекс");
            ru.Add("StringLengthOut", "Длина строки");
            // "OnlyTimeToSendData" and "OnlyTimeToGetData" share the same text, as do
            // TimeToSendData/TimeToGetData and SendDataInterval/GetDataInterval further down.
            // Reversing any of these strings yields just one key of each pair.
            ru.Add("OnlyTimeToSendData", "Время запуска");
            ru.Add("OnlyTimeToGetData", "Время запуска");

            // The lic-prefixed entries form one group. "licCancel" and the general "Cancel" have
            // different Russian texts here ("Отмена" and "Отменить"), so in this table each
            // reverses to its own key.
            ru.Add("licHeader", "Уважаемые пользователи,");
            ru.Add("licNumber", "Лицензионный номер:");
            ru.Add("licPrompt", "Пожалуйста, введите данные, необходимые для лицензирования");
            ru.Add("licSNumber", "Серийный номер:");
            ru.Add("licCancel", "Отмена");

            ru.Add("KIDField", "Коэффициент");
            ru.Add("Keyboard", "Клавиатура");
            ru.Add("MeasureUnit", "Тип единицы измерения");
            ru.Add("PartnerIDField", "Ключевое поле партнера");
            ru.Add("PartnersGroupsList", "Группы партнеров");
            ru.Add("ObjectsGroupsList", "Группы объектов");

            ru.Add("CDR", "ОКС");
            ru.Add("Production", "Производство");
            ru.Add("Security", "Безопасность");
            ru.Add("Purchase", "Приход");
            ru.Add("Sale", "Продажа");
            ru.Add("Waste", "Брак");
            ru.Add("StockTaking", "Переучет");
            ru.Add("Transfer", "Перемещение");
            ru.Add("WriteOff", "Списание");
            ru.Add("Refund", "Возврат от покупателя");
            ru.Add("RefundToSupplier", "Возврат поставщику");
            ru.Add("CashRegister", "Кассовый журнал");
            ru.Add("POS", "Розничные продажи");

            ru.Add("DecimalPlaces", "Положение десятичного разделителя");
            // "HTTPAddress" and "FTPServerAddress" both map to "Адрес". "HTTPPort", "IPPort" and
            // "FTPServerPort" all map to "Порт". Reverse lookup of either word returns one key
            // from its group.
            ru.Add("HTTPAddress", "Адрес");
            ru.Add("HTTPPort", "Порт");

            ru.Add("DocumentTypesList", "Типы документов");

            ru.Add("General", "Общие");
            ru.Add("Network", "Сетевой");
            ru.Add("Serial", "Последовательный");
            ru.Add("Parallel", "Параллельный");
            // The key equals its value, so Localize("USB") is answered by the forward lookup and
            // never reaches the scan.
            ru.Add("USB", "USB");
            ru.Add("File", "Файл");

            ru.Add("Devices", "Устройства");
            // "AutoStart" and "Autostart" differ only in the case of one letter. The
            // case-sensitive comparer keeps them as two keys, so adding both does not throw. Both
            // have the same Russian text, so reversing that text yields whichever of the two the
            // enumeration reaches first.
            ru.Add("AutoStart", "Автостарт");
            ru.Add("Autostart", "Автостарт");
            ru.Add("Started", "Активен");
            ru.Add("Yes", "Да");
            ru.Add("No", "Нет");
            
            ru.Add("Interface", "Интерфейс");
            ru.Add("ServerType", "Тип сервера");
            ru.Add("ServerId", "Идентификатор сервера");
            ru.Add("RecordId", "Индентификатор записи");
            ru.Add("ServerName", "Наименование сервера");
            ru.Add("PortNumber", "Номер порта");
            ru.Add("BaudRate", "Скорость обмена");
            ru.Add("DataBits", "Биты данных");
            ru.Add("Parity", "Четность");
            ru.Add("StopBit", "Стоповые биты");
            ru.Add("IPAddress", "IP адрес");
            ru.Add("IPPort", "Порт");
            ru.Add("MACAddress", "МАС адрес");
            // The value ends with CR LF, so the translated text carries a trailing line break. A
            // reverse lookup of this text only matches when the caller's string includes that same
            // line break.
            ru.Add("DeviceDriverIsAbsent", "Отсутствует файл драйвера устройства!\r\n");
            ru.Add("New", "Новый");
            ru.Add("Edit", "Правка");
            ru.Add("Delete", "Удалить");
            ru.Add("GetInfo", "Свойства");
            ru.Add("Start", "Старт");
            ru.Add("Stop", "Стоп");
            ru.Add("Collection", "Список");
            ru.Add("DeviceCollection", "Список устройств");
            ru.Add("DeviceProperties", "Параметры устройства");
            ru.Add("DevicePropertiesEditor", "Изменение параметров устройств");
            ru.Add("DeviceInfo", "Информация об устройстве");
            ru.Add("DeviceSerialNumber", "Серийный/Сетевой номер");
            ru.Add("ProductorSign", "Литера производителя");
            ru.Add("Name", "Наименование");
            ru.Add("Description", "Описание");
            ru.Add("RequestInterval", "Интервал опроса");
            ru.Add("WrongIPFormat", "Неверный формат IP адреса!");
            ru.Add("WrongFormat", "Неверный формат!");

            ru.Add("Serial Reader", "Считыватель данных RS232");
            ru.Add("ExtraSymbols", "Специальные настройки");
            // "ExtraSymbols" and "UseExtraSymbols" share one Russian text, so reversing it returns
            // one of the two keys.
            ru.Add("UseExtraSymbols", "Специальные настройки");
            ru.Add("UsePrefixes", "Включить префикс");
            ru.Add("UseSuffixes", "Включить суффикс");
            ru.Add("Prefix", "Префикс");
            ru.Add("Suffix", "Суффикс");
            ru.Add("UseTerminatorKey", "Включить терминатор");
            ru.Add("TerminatorKey", "Терминатор");
            ru.Add("UseEnter", "Нажимать Enter после ввода");
            // Another key that is a format string, this time with a single {0}. The translation
            // keeps the placeholder. For example, string.Format on the Russian result with "COM3"
            // produces the message with "COM3" in place of {0}.
            ru.Add("Port {0} is busy or not exists!", "Порт {0} занят или не существует!");

            ru.Add("Partner", "Партнер");
            ru.Add("Object", "Объект");
            ru.Add("Actions", "Действия");
            ru.Add("Settings", "Настройки");
            ru.Add("Language", "Язык");
            ru.Add("Help", "Справка");
            ru.Add("Contents", "Содержание");
            ru.Add("About", "О программе");
            ru.Add("Show/Hide", "Показать/Спрятать");
            ru.Add("StartAll", "Запустить все");
            ru.Add("StopAll", "Остановить все");
            ru.Add("RestartAll", "Перезапустить все");
            ru.Add("Exit", "Выход");
            ru.Add("Site", "Сайт");
            ru.Add("Forum", "Форум");
            ru.Add("Manage", "Управление");
            ru.Add("Hide", "Скрыть");

            ru.Add("Driver", "Драйвер");
            // "ExchangeFolderInbox" and "ExchangeFolderOutbox" have the same texts as
            // "GlobalExchangeFolderIn" and "GlobalExchangeFolderOut" further down. Reversing these
            // folder captions may return either the Global or the non-Global key.
            ru.Add("ExchangeFolderInbox", "Папка входящих файлов");
            ru.Add("ExchangeFolderOutbox", "Папка исходящих файлов");
            ru.Add("SelectFolderLocation", "Выберите местоположение папки");

            ru.Add("WHProNotInstalled", "Складская программа не установлена на этом компьютере!");
            // "Error" and "MBC_ERROR" share the text "Ошибка". Reversing it returns one of them,
            // depending on enumeration order.
            ru.Add("Error", "Ошибка");
            ru.Add("InfoExchangeRules", "Правила обмена");
            ru.Add("StartTypeSendData", "Выгрузка");
            ru.Add("StartTypeGetData", "Загрузка");
            ru.Add("TimeToSendData", "Дата/время запуска");
            ru.Add("TimeToGetData", "Дата/время запуска");
            ru.Add("SendDataInterval", "Интервал, мин");
            ru.Add("GetDataInterval", "Интервал, мин");
            ru.Add("SymbolFilterType", "Фильтр символов");

            ru.Add("None", "Отсутствует");
            ru.Add("Numeric", "Цифровой");
            ru.Add("AlphaNumeric", "Буквенно-цифровой");
            ru.Add("Alpha", "Буквенный");
            ru.Add("PrintableCharacters", "Печатные символы");

            ru.Add("WithServerStart", "При запуске сервера");
            ru.Add("EveryDayAtExactTime", "Ежедневно в указанное время");
            ru.Add("Cycle", "Периодично");
            ru.Add("ExactDateTime", "В указанные дату/время");
            ru.Add("DoNotStart", "Не запускать");

            ru.Add("Idle", "Ожидание");
            ru.Add("Working", "Рабочий режим");
            ru.Add("DataExchange", "Обмен данными");
            ru.Add("DataCollection", "Сбор данных");
            ru.Add("DataProcessing", "Обработка данных");
            ru.Add("DeviceConnecting", "Подключение устройства");
            ru.Add("DeviceDisconnecting", "Отключение устройства");
            ru.Add("LoadDataToDevice", "Загрузка данных");
            ru.Add("UnloadDataFromDevice", "Выгрузка данных");
            ru.Add("ServerError", "Ошибка сервера");
            ru.Add("Stopped", "Остановлено");
            ru.Add("DeviceConnectingError", "Ошибка подключения устройства!");
            ru.Add("IncompatibleDatabaseSettings", "Настройки базы данных не позволяют выполнить операцию!");

            ru.Add("GlobalExchangeFolder", "Директория обмена");
            ru.Add("GlobalExchangeFolderOut", "Папка исходящих файлов");
            ru.Add("GlobalExchangeFolderIn", "Папка входящих файлов");
            ru.Add("TimeOut", "Истекло время ожидания устройства!");
            ru.Add("Add", "Добавить");
            ru.Add("Remove", "Удалить");
            ru.Add("Ok", "Принять");
            ru.Add("Cancel", "Отменить");

            ru.Add("FTPServerAddress", "Адрес");
            ru.Add("FTPServerPort", "Порт");
            ru.Add("UserLogin", "Имя пользователя");
            ru.Add("UserPassword", "Пароль");
            ru.Add("GoodsIDField", "Ключевое поле товара");
            ru.Add("GoodsGroup", "Группа товаров");
            ru.Add("StartDate", "Начало периода");
            ru.Add("EndDate", "Конец периода");
            ru.Add("GoodsGroupList", "Группы товаров");

            // The MB_ keys hold longer message texts and the MBC_ keys hold short captions.
            // MB_NOTRIALVERSION carries a {0} placeholder, and its translation keeps it for
            // string.Format.
            ru.Add("MB_TRIALVERSION", "Вы используете пробный вариант продукта. Хотите ли зарегистрировать Вашу копию сейчас?");
            ru.Add("MB_TRIALVERSIONExtended", "Вы используете пробный вариант версии продукта с расширенными возможностями. Хотите ли зарегистрировать Вашу копию сейчас?");
            ru.Add("MB_NOTRIALVERSION", "Демонстрационная версия модуля {0} недоступна!");
            ru.Add("MBC_INFORMATION", "Информация");
            ru.Add("TranslateNotFound", "Перевод не найден");
            ru.Add("MB_INVALID_REG_NUMBER", "Вы ввели недействительный регистрационный номер! Пожалуйста, заполните правильно все поля!");
            ru.Add("MBC_ATTENTION", "Внимание");
            ru.Add("MB_REG_SUCCESSFUL", "Лицензирование Вашей копии продукта выполнено успешно!");
            ru.Add("MB_NOHK", "Внимание! Эта копия программы НЕЛЕГАЛЬНА! Для продолжения работы продукт должен быть лицензирован! Хотите зарегистировать Вашу копию?");
            ru.Add("MBC_ERROR", "Ошибка");
            ru.Add("Licensing", "Лицензия");
            ru.Add("COPY_LICENSED_TO", "Эта копия лицензирована под номером:");
            ru.Add("TRANSFER_REGISTRATION", "Вы хотите перебросить (удалить) лицензию (регистрацию) продукта?");
            ru.Add("TRANSFER_REGISTRATION_WARNING", "Внимание! Лицензия будет удалена! Это действие необратимо! Продолжить?");
            ru.Add("TRANSFER_NO", "Пожалуйста, запишите внимательно этот код! Код переброса лицензии:");
            #endregion

            #region Английский словарь
            // English entries, using the same identifiers as the Russian block. The order of Add
            // calls differs between blocks in places. That has no effect on forward lookups, which
            // hash the key, and affects only the order in which the reverse scan meets duplicate
            // values.
            en.Add("SelectedFile", "File for processing");
            en.Add("SelectFile", "Select file");
            en.Add("DownloadComplete", "Download сomplete.");
            en.Add("NewVersion", "New version");
            en.Add("DownloadForm", "Download installation file");
            en.Add("Execute", "Execute");
            en.Add("Download", "Download");
            // The key and value are the same string, ampersand included, so the forward lookup
            // returns the input as is.
            en.Add("Download&Install", "Download&Install");
            en.Add("Request", "Request to supplier");
            en.Add("Database", "Database");
            en.Add("RemoveLicense", "Remove/transfer");
            en.Add("QuestionToRemoveLicense", "Are you sure to remove/transfer license?");
            en.Add("TitleQuestionToRemoveLicense", "Remove/transfer license");
            // Same two-placeholder format key as in the other tables; the English text keeps {0}
            // and {1} in the same order.
            en.Add("RegisterNumber: {0}\r\nSerialNumber: {1}", "Registration number: {0}\r\nLicense transfer code: {1}");
            en.Add("InfoForLicense", "License transfer information");
            
            en.Add("DeleteServerConfirmation", "Delete");
            en.Add("DeleteServer", "Deleting UC server");
            en.Add("Manufacturers", "Manufacturers");
            en.Add("Categories", "Categories");
            en.Add("Products", "Products");
            en.Add("PriceGroups", "Price Groups");
            en.Add("Options", "Options");
            en.Add("F1Help", "F1 - Help");
            
            en.Add("IDString", "Identificator");
            en.Add("MailFrom", "Mail from");
            en.Add("MailTo", "Mail to");
            en.Add("TextFolder", "Detail description");
            en.Add("NoObjectSelected", "No object selected!");
            en.Add("Option1", "Option 1");
            en.Add("Option2", "Option 2");
            en.Add("Option3", "Option 3");
            en.Add("ServerPartner", "Partner");
            en.Add("ReplacementString", "Replacement string");
            en.Add("ReplacingString", "Replacing string");

            en.Add("FileType", "File type");
            en.Add("DocumentTypes", "Document type");
            en.Add("Order", "Client order");
            en.Add("IssuedInvoices", "Issued Invoices");
            en.Add("ReceivedInvoices", "Received Invoices");

            en.Add("AllProducts", "All Products");
            en.Add("ProductIsVeryUsed", "Product Is Very Used");
            en.Add("ProductIsAvailable", "Product Is Available");
            
            en.Add("Usability", "Usability");
            en.Add("AlternativeUnload", "Alternative Unload");
            // Same PriceOut numbering as in the Russian table: PriceOut3 to PriceOut10 are price
            // groups 1 to 8.
            en.Add("PriceOut1", "Wholesale price");
            en.Add("PriceOut2", "Retail price");
            en.Add("PriceOut3", "Price group 1");
            en.Add("PriceOut4", "Price group 2");
            en.Add("PriceOut5", "Price group 3");
            en.Add("PriceOut6", "Price group 4");
            en.Add("PriceOut7", "Price group 5");
            en.Add("PriceOut8", "Price group 6");
            en.Add("PriceOut9", "Price group 7");
            en.Add("PriceOut10", "Price group 8");
            en.Add("UsePricesWithVAT", "Prices with VAT");
            en.Add("MIPrice", "Price group");
            en.Add("ImageFolder", "Image folder");
            en.Add("UseInternalID", "Use internal good ID");
            en.Add("ServerEncoding", "Code page");
            en.Add("UsePredictorKey", "Use Predictor Key");
            en.Add("PredictorKey", "Predictor Key");
            en.Add("TerminatorKeyCount", "Terminator Key repeats");
            en.Add("PredictorKeyCount", "Predictor Key repeats");
            en.Add("Logs", "Log");
            en.Add("StringStartIndex", "Start index");
            en.Add("StringLengthOut", "Length");
            // Both keys map to "Time", and "Time" is not itself a key. So under "en",
            // Localize("Time") falls through to the scan and returns one of these two keys.
            en.Add("OnlyTimeToSendData", "Time");
            en.Add("OnlyTimeToGetData", "Time");

            // "licCancel" and "Cancel" both map to "Cancel" in English. Localize("Cancel") still
            // returns "Cancel", because "Cancel" is also a key and the forward lookup runs before
            // any reverse match.
            en.Add("licHeader", "License");
            en.Add("licNumber", "License number:");
            en.Add("licPrompt", "Please enter the license number corresponding to your serial number!");
            en.Add("licSNumber", "Serial number:");
            en.Add("licCancel", "Cancel");

            en.Add("KIDField", "Coefficient");
            en.Add("Keyboard", "Keyboard");
            en.Add("MeasureUnit", "Measure unit type");
            en.Add("PartnerIDField", "Partner ID field");
            en.Add("PartnersGroupsList", "Partners groups");
            en.Add("ObjectsGroupsList", "Objects groups");

            en.Add("CDR", "Cashier Dayly Report");
            en.Add("Production", "Production");
            en.Add("Security", "Security");
            en.Add("Purchase", "Purchase");
            en.Add("Sale", "Sale");
            en.Add("Waste", "Waste");
            en.Add("StockTaking", "Stock-taking");
            en.Add("Transfer", "Transfer");
            en.Add("WriteOff", "Write-off");
            en.Add("Refund", "Refund");
            en.Add("RefundToSupplier", "Refund to supplier");
            en.Add("CashRegister", "Cash register");
            en.Add("POS", "Point of sale");
            
            en.Add("DecimalPlaces", "Decimal separator's place");

            // "Address" and "Port" are shared with the FTP entries further down. Under "en",
            // reversing "Address" returns either "HTTPAddress" or "FTPServerAddress".
            en.Add("HTTPAddress", "Address");
            en.Add("HTTPPort", "Port");

            en.Add("DocumentTypesList", "Document types");

            en.Add("General", "General");
            en.Add("Network", "Network");
            en.Add("Serial", "Serial");
            en.Add("Parallel", "Parallel");
            en.Add("USB", "USB");
            en.Add("File", "File");

            en.Add("Devices", "Devices");
            // Both keys map to "AutoStart". Localize("Autostart") is a forward hit that returns
            // "AutoStart", so the casing of its input changes. Localize("AutoStart") returns the
            // same string it was given.
            en.Add("AutoStart", "AutoStart");
            en.Add("Autostart", "AutoStart");
            en.Add("Started", "Started");
            en.Add("Yes", "Yes");
            en.Add("No", "No");
            
            en.Add("Interface", "Interface");
            en.Add("ServerType", "Server Type");
            en.Add("ServerId", "Server ID");
            en.Add("RecordId", "Record ID");
            en.Add("ServerName", "Server Name");
            en.Add("PortNumber", "Port Number");
            en.Add("BaudRate", "BaudRate");
            en.Add("DataBits", "Data Bits");
            en.Add("Parity", "Parity");
            en.Add("StopBit", "Stop Bits");            
            en.Add("IPAddress", "IP Address");
            en.Add("IPPort", "IP Port");
            en.Add("MACAddress", "МАС Address");

            // Trailing CR LF as in the Russian text, so the same exact-match rule applies when
            // reversing.
            en.Add("DeviceDriverIsAbsent", "Device driver is absent!\r\n");
            en.Add("New", "New");
            en.Add("Edit", "Edit");
            en.Add("Delete", "Delete");
            en.Add("GetInfo", "Get Info");
            en.Add("Start", "Start");
            en.Add("Stop", "Stop");
            en.Add("Collection", "Collection");
            en.Add("DeviceCollection", "Device list");
            en.Add("DeviceProperties", "Device properties");
            en.Add("DevicePropertiesEditor", "Edit device properties");
            en.Add("DeviceInfo", "Device information");
            en.Add("DeviceSerialNumber", "Serial/Network number");
            en.Add("ProductorSign", "Productor sign");
            en.Add("Name", "Name");
            en.Add("Description", "Description");
            en.Add("RequestInterval", "Request Interval");
            en.Add("WrongIPFormat", "Wrong IP-address format!");
            en.Add("WrongFormat", "Wrong format!");

            en.Add("SerialReader", "RS232 Reader");
            en.Add("ExtraSymbols", "Special Extra Symbols");
            en.Add("UseExtraSymbols", "Use Extra Symbols");
            en.Add("UsePrefixes", "Use Prefixes");
            en.Add("UseSuffixes", "Use Suffixes");
            en.Add("Prefix", "Prefix");
            en.Add("Suffix", "Suffix");
            en.Add("UseTerminatorKey", "Use Terminator Key");
            en.Add("TerminatorKey", "Terminator Key");
            en.Add("UseEnter", "Press Enter after input");
            // The key and value are the same format string. The forward lookup returns it
            // unchanged, with its {0} placeholder intact for string.Format.
            en.Add("Port {0} is busy or not exists!", "Port {0} is busy or not exists!");

            en.Add("Partner", "Partner");
            en.Add("Object", "Object");
            en.Add("Actions", "Actions");
            en.Add("Settings", "Settings");
            en.Add("Language", "Language");
            en.Add("Help", "Help");
            en.Add("Contents", "Contents");
            en.Add("About", "About");
            en.Add("Show/Hide", "Show/Hide");
            en.Add("StartAll", "Start all");
            en.Add("StopAll", "Stop all");
            en.Add("RestartAll", "Restart all");
            en.Add("Exit", "Exit");
            
            en.Add("Site", "Site");
            en.Add("Forum", "Forum");
            en.Add("Manage", "Manage");
            en.Add("Hide", "Hide");
            
            en.Add("Driver", "Driver");
            en.Add("ExchangeFolderInbox", "Inbox folder");
            en.Add("ExchangeFolderOutbox", "Outbox folder");
            en.Add("SelectFolderLocation", "Select folder location");

            en.Add("WHProNotInstalled", "Accounting software is not installed!");
            // "Error" is a key and also the value of "MBC_ERROR". Under "en", Localize("Error")
            // returns "Error" from the forward lookup and never reaches the scan.
            en.Add("Error", "Error");
            en.Add("InfoExchangeRules", "Information exchange rules");
            en.Add("StartTypeSendData", "Send data");
            en.Add("StartTypeGetData", "Collect data"); 
            en.Add("TimeToSendData", "Time to send data");            
            en.Add("TimeToGetData", "Time to collect data");
            en.Add("SendDataInterval", "Period, min");
            en.Add("GetDataInterval", "Period, min");
            en.Add("SymbolFilterType", "Symbol filter");

            en.Add("None", "None");
            en.Add("Numeric", "Numeric");
            en.Add("AlphaNumeric", "AlphaNumeric");
            en.Add("Alpha", "Alpha");
            en.Add("PrintableCharacters", "Printable сharacters");

            en.Add("WithServerStart", "When server starts");
            en.Add("EveryDayAtExactTime", "Every day at exact time");
            // Under "en", "Interval" is not a key. Localize("Interval") therefore scans the
            // values, finds this pair and returns "Cycle".
            en.Add("Cycle", "Interval");
            en.Add("ExactDateTime", "Exact date/time");            
            en.Add("DoNotStart", "Do not start");

            en.Add("Idle", "Idle");
            en.Add("Working", "Working");
            en.Add("DataExchange", "Data exchange");
            en.Add("DataCollection", "Data collecting");
            en.Add("DataProcessing", "Data processing");
            en.Add("DeviceConnecting", "Device connecting");
            en.Add("DeviceDisconnecting", "Device disconnecting");
            en.Add("LoadDataToDevice", "Load data to device");
            en.Add("UnloadDataFromDevice", "Unload data from device");
            en.Add("ServerError", "Server error");
            en.Add("Stopped", "Stopped");
            en.Add("DeviceConnectingError", "Device connection error!");
            en.Add("IncompatibleDatabaseSettings", "Wrong database settings for this operation!");

            en.Add("GlobalExchangeFolder", "Exchange Folder");
            // In and Out appear in the opposite order here compared with the Russian block.
            // Forward lookups are unaffected, and these two values differ, so the reverse scan is
            // unaffected too.
            en.Add("GlobalExchangeFolderIn", "Inbox");
            en.Add("GlobalExchangeFolderOut", "Outbox");
            en.Add("TimeOut", "Device timeout!");
            en.Add("Add", "Add");
            en.Add("Remove", "Remove");
            en.Add("Ok", "Ok");
            en.Add("Cancel", "Cancel");

            en.Add("FTPServerAddress", "Address");
            en.Add("FTPServerPort", "Port");
            en.Add("UserLogin", "User Login");
            en.Add("UserPassword", "User Password");
            en.Add("GoodsIDField", "Goods ID field");
            en.Add("GoodsGroup", "Goods group");
            en.Add("StartDate", "Start date");
            en.Add("EndDate", "End date");
            en.Add("GoodsGroupList", "Goods groups");

            // MB_NOTRIALVERSION below keeps the {0} placeholder, so its English text still takes
            // one string.Format argument.
            en.Add("MB_TRIALVERSION", "You are using a trial version of this product. Would you like to license your copy now?");
            en.Add("MB_TRIALVERSIONExtended", "You are using a trial version of this product with extended posibilities. Would you like to license your copy now?");
            en.Add("MB_NOTRIALVERSION", "Trial version is not available for {0}!");
            en.Add("MBC_INFORMATION", "Information");
            en.Add("MB_INVALID_REG_NUMBER", "The Licence number you have entered is invalid! Please, fill in the required fields carefully!");
            en.Add("MBC_ATTENTION", "Attention");
            en.Add("MB_REG_SUCCESSFUL", "The licensing of your copy of the product is successfully completed!");
            en.Add("MB_NOHK", "Attention! This copy of the program IS ILLEGAL! You will not be able to start the program again! Do you want to register the product?");
            en.Add("MBC_ERROR", "Error");
            en.Add("TranslateNotFound", "Translate Not Found");
            en.Add("Licensing", "Licensing");
            en.Add("COPY_LICENSED_TO", "This copy is licenced by number:");
            en.Add("TRANSFER_REGISTRATION", "Do you want to transfer (delete) product's license (registration)?");
            en.Add("TRANSFER_REGISTRATION_WARNING", "Attention!!! The licence for this computer will be deleted! The action is irreversible! Do you want to continue?");
            en.Add("TRANSFER_NO", "Please write down this number carefully! Code for license transferring:");
            #endregion            

            #region Болгарский словарь
            // Bulgarian entries, using the same identifiers as the blocks above. The tables are
            // independent, so a key misspelled here would simply miss in the forward lookup under
            // "bg" and come back unchanged.
            bg.Add("SelectedFile", "Файл за обработка");
            bg.Add("SelectFile", "Избор на файла");
            bg.Add("DownloadComplete", "Изтеглянето приключи успешно.");
            bg.Add("NewVersion", "Нова версия");
            bg.Add("DownloadForm", "Изтегляне на инсталационен файл");
            bg.Add("Execute", "Изпълни");
            bg.Add("Download", "Изтегляне");
            bg.Add("Download&Install", "Изтегляне и инсталиране");
            bg.Add("Request", "Заявка");
            bg.Add("Database", "База данни");
            bg.Add("RemoveLicense", "Премахване/прехвърляне");
            bg.Add("QuestionToRemoveLicense", "Сигурни ли сте относно премахване/прехвърляне на лиценза?");
            bg.Add("TitleQuestionToRemoveLicense", "Премахване/прехвърляне на лиценза");
            // Same two-placeholder format key; the Bulgarian text keeps {0} and {1} in the same
            // order.
            bg.Add("RegisterNumber: {0}\r\nSerialNumber: {1}", "Номер на регистрация: {0}\r\nКод за прехвърляне на лиценза: {1}");
            bg.Add("InfoForLicense", "Информация за прехвърляне на лиценза");
            
            bg.Add("DeleteServerConfirmation", "Искате ли да изтриете");
            bg.Add("DeleteServer", "Изтриване на сървъра на UC");
            bg.Add("Manufacturers", "Производители");
            bg.Add("Categories", "Категории");
            bg.Add("Products", "Продукти");
            bg.Add("PriceGroups", "Ценови групи");
            bg.Add("Options", "Опции");
            bg.Add("F1Help", "F1 - Помощ");
            
            bg.Add("IDString", "Идентификатор");
            bg.Add("MailFrom", "Изпращач");
            bg.Add("MailTo", "Получател");
            bg.Add("TextFolder", "Подробно описание");
            bg.Add("NoObjectSelected", "Не е посочен обект!");
            bg.Add("Option1", "Опция 1");
            bg.Add("Option2", "Опция 2");
            bg.Add("Option3", "Опция 3");
            bg.Add("ServerPartner", "Партньор");
            bg.Add("ReplacementString", "Подменяеми символи");
            bg.Add("ReplacingString", "Подменящи символи");

            bg.Add("FileType", "Вид на файла");
            bg.Add("DocumentTypes", "Вид на документа");
            bg.Add("Order", "Поръчка");
            bg.Add("IssuedInvoices", "Издадени фактури");
            bg.Add("ReceivedInvoices", "Получени фактури");

            bg.Add("AllProducts", "Всички стоки");
            bg.Add("ProductIsVeryUsed", "Стоките се исползва често");
            bg.Add("ProductIsAvailable", "Стоките се исползва");

            bg.Add("Usability", "Състояние");
            bg.Add("AlternativeUnload", "Алтернативно изпращане");
            // Same PriceOut numbering: PriceOut3 to PriceOut10 are price groups 1 to 8.
            bg.Add("PriceOut1", "Цена на едро");
            bg.Add("PriceOut2", "Цена на дребно");
            bg.Add("PriceOut3", "Ценова група 1");
            bg.Add("PriceOut4", "Ценова група 2");
            bg.Add("PriceOut5", "Ценова група 3");
            bg.Add("PriceOut6", "Ценова група 4");
            bg.Add("PriceOut7", "Ценова група 5");
            bg.Add("PriceOut8", "Ценова група 6");
            bg.Add("PriceOut9", "Ценова група 7");
            bg.Add("PriceOut10", "Ценова група 8");
            bg.Add("UsePricesWithVAT", "Цени с ДДС");
            bg.Add("MIPrice", "Ценова група");
            bg.Add("ImageFolder", "Папка със снимки");
            bg.Add("UseInternalID", "Се ползва вътрешен код на стоката");
            bg.Add("ServerEncoding", "Кодова страница");
            bg.Add("UsePredictorKey", "Използване на предиктор");
            bg.Add("PredictorKey", "Предиктор");
            bg.Add("TerminatorKeyCount", "Повтаряне на терминатора");
            bg.Add("PredictorKeyCount", "Повтаряне на предиктора");
            bg.Add("Logs", "Лог");
            bg.Add("StringStartIndex", "Стартов индекс");
            bg.Add("StringLengthOut", "Дължина");
            // This pair shares one text, as in the other tables, so reversing it under "bg" gives
            // one of the two keys.
            bg.Add("OnlyTimeToSendData", "Време за стартиране");
            bg.Add("OnlyTimeToGetData", "Време за стартиране");

            bg.Add("licHeader", "Лицензиране");
            bg.Add("licNumber", "Лицензионен номер:");
            bg.Add("licPrompt", "Моля въведете лицензионен номер отговарящ на вашия сериен номер");
            bg.Add("licSNumber", "Сериен номер:");
            // "licCancel" and the later "Cancel" both map to "Отказ". Reversing "Отказ" under "bg"
            // returns whichever of the two the enumeration reaches first.
            bg.Add("licCancel", "Отказ");

            bg.Add("KIDField", "Коефициент");
            bg.Add("Keyboard", "Клавиатура");
            bg.Add("MeasureUnit", "Тип на мярната единица");
            bg.Add("PartnerIDField", "Ключово поле на партньори");
            bg.Add("PartnersGroupsList", "Групи от партньори");
            bg.Add("ObjectsGroupsList", "Групи от обекти");

            bg.Add("CDR", "Дневен касов отчет");
            bg.Add("Production", "Производство");
            bg.Add("Security", "Сигурност");
            bg.Add("Purchase", "Доставка");
            bg.Add("Sale", "Продажба");
            bg.Add("Waste", "Брак");
            bg.Add("StockTaking", "Ревизия");
            bg.Add("Transfer", "Трансфер");
            bg.Add("WriteOff", "Изписване");
            bg.Add("Refund", "Рекламация");
            bg.Add("RefundToSupplier", "Рекламация към доставчик");
            bg.Add("CashRegister", "Касова книга");
            bg.Add("POS", "Търговски обект");

            bg.Add("DecimalPlaces", "Място на десетична запетая");
            // "HTTPAddress" and "FTPServerAddress" share "Адрес", and the HTTP and FTP port keys
            // share "Порт", as in the Russian table.
            bg.Add("HTTPAddress", "Адрес");
            bg.Add("HTTPPort", "Порт");

            bg.Add("DocumentTypesList", "Видове документи");

            bg.Add("General", "Общи");
            bg.Add("Network", "Мрежа");
            bg.Add("Serial", "Сериен");
            bg.Add("Parallel", "Паралелно");
            bg.Add("USB", "USB");
            bg.Add("File", "Файл");

            bg.Add("Devices", "Устройство");
            // Two keys that differ only in case, again kept apart by the case-sensitive comparer.
            // Their values are compared exactly when reversing.
            bg.Add("AutoStart", "Автостарт");
            bg.Add("Autostart", "Автоcтарт");
            bg.Add("Started", "Стартиран");
            bg.Add("Yes", "Да");
            bg.Add("No", "Не");
            
            bg.Add("Interface", "Интерфейс");
            bg.Add("ServerType", "Тип на сървъра");
            bg.Add("ServerId", "ID на сървъра");
            bg.Add("RecordId", "ID на реда");
            bg.Add("ServerName", "Име на сървъра");
            bg.Add("PortNumber", "Номер на порт");
            bg.Add("BaudRate", "Скорост");
            bg.Add("DataBits", "Бита данни");
            bg.Add("Parity", "Паритет");
            bg.Add("StopBit", "Стоп-бита");
            bg.Add("IPAddress", "IP адрес");
            bg.Add("IPPort", "IP порт");
            bg.Add("MACAddress", "МАС адрес");
            // Trailing CR LF, so reversing this text needs the line break in the input.
            bg.Add("DeviceDriverIsAbsent", "Драйвера на устройството липсва!\r\n");
            bg.Add("New", "Нов");
            bg.Add("Edit", "Редакция");
            bg.Add("Delete", "Изтриване");
            bg.Add("GetInfo", "Получаване информация");
            bg.Add("Start", "Старт");
            bg.Add("Stop", "Стоп");
            bg.Add("Collection", "Списък");
            bg.Add("DeviceCollection", "Списък на устройства");
            bg.Add("DeviceProperties", "Настройки на устройството");
            bg.Add("DevicePropertiesEditor", "Редактиране на настройките");
            bg.Add("DeviceInfo", "Информация на устройството");
            bg.Add("DeviceSerialNumber", "Сериен/Мрежов номер");
            bg.Add("ProductorSign", "Подпис на производител");
            bg.Add("Name", "Име");
            bg.Add("Description", "Описание");
            bg.Add("RequestInterval", "Интервал на заявка");
            bg.Add("WrongIPFormat", "Грешка на формата на IP-address!");
            bg.Add("WrongFormat", "Грешка на формата!");

            bg.Add("SerialReader", "RS232 Четец");
            bg.Add("ExtraSymbols", "Специални символи");
            bg.Add("UseExtraSymbols", "Използване на допълнителни символи");
            bg.Add("UsePrefixes", "Използване на префикс");
            bg.Add("UseSuffixes", "Използване на суфикс");
            bg.Add("Prefix", "Префикс");
            bg.Add("Suffix", "Суфикс");
            bg.Add("UseTerminatorKey", "Използване на терминатор");
            bg.Add("TerminatorKey", "Терминатор");
            bg.Add("UseEnter", "Натискането на Enter след въвеждане");
            // Single-placeholder format key; the Bulgarian text keeps {0} for string.Format.
            bg.Add("Port {0} is busy or not exists!", "Порт {0} е зает или не съществува!");

            bg.Add("Partner", "Партньор");
            bg.Add("Object", "Обект");
            bg.Add("Actions", "Действия");
            bg.Add("Settings", "Настройки");
            bg.Add("Language", "Език");
            bg.Add("Help", "Помощ");
            bg.Add("Contents", "Съдържание");
            bg.Add("About", "За програмата");
            bg.Add("Show/Hide", "Покажи/Скрий");
            bg.Add("StartAll", "Стартирай всички");
            bg.Add("StopAll", "Спри всички");
            bg.Add("RestartAll", "Рестартирай всички");
            bg.Add("Exit", "Излизане");

            bg.Add("Site", "Уебсайт");
            bg.Add("Forum", "Форум");
            bg.Add("Manage", "Управление");
            bg.Add("Hide", "Скриване");

            bg.Add("Driver", "Драйвер");
            // These folder captions have the same texts as "GlobalExchangeFolderIn" and
            // "GlobalExchangeFolderOut" below, so reversing them may land on either key.
            bg.Add("ExchangeFolderInbox", "Папка входящи");
            bg.Add("ExchangeFolderOutbox", "Папка изходящи");
            bg.Add("SelectFolderLocation", "Изберете място на папка");

            bg.Add("WHProNotInstalled", "Складов софтуер не е инсталиран!");
            bg.Add("Error", "Грешка");
            bg.Add("InfoExchangeRules", "Правила за обмен");
            bg.Add("StartTypeSendData", "Изпращане на данни");
            bg.Add("StartTypeGetData", "Събиране на данни");
            bg.Add("TimeToSendData", "Време за изпращане");
            bg.Add("TimeToGetData", "Време за събиране");
            bg.Add("SendDataInterval", "Интервал, мин");
            bg.Add("GetDataInterval", "Интервал, мин");
            bg.Add("SymbolFilterType", "Филтър на символи");

            bg.Add("None", "Нищо");
            bg.Add("Numeric", "Цифров");
            bg.Add("AlphaNumeric", "Буквено-цифров");
            bg.Add("Alpha", "Буквен");
            bg.Add("PrintableCharacters", "Символи за принтиране");

            bg.Add("WithServerStart", "При стартиране на сървъра");
            bg.Add("EveryDayAtExactTime", "Ежедневно в точното време");
            bg.Add("Cycle", "Интервал");
            bg.Add("ExactDateTime", "Точна дата/час");            
            bg.Add("DoNotStart", "Не стартирай");

            bg.Add("Idle", "Очакване");
            bg.Add("Working", "Работя");
            bg.Add("DataExchange", "Обмен на данни");
            bg.Add("DataCollection", "Събиране на данни");
            bg.Add("DataProcessing", "Обработка на данни");
            bg.Add("DeviceConnecting", "Свързване с устройството");
            bg.Add("DeviceDisconnecting", "Изключване от устройството");
            bg.Add("LoadDataToDevice", "Пращане на данни");
            bg.Add("UnloadDataFromDevice", "Получване на данни");
            bg.Add("ServerError", "Грешка на сървъра");
            bg.Add("Stopped", "Спрян");
            bg.Add("DeviceConnectingError", "Грешка при свързване към устройството!");
            bg.Add("IncompatibleDatabaseSettings", "Невалидни настройки за работа с база данни!");

            bg.Add("GlobalExchangeFolder", "Папка за обмен на данни");
            bg.Add("GlobalExchangeFolderOut", "Папка изходящи");
            bg.Add("GlobalExchangeFolderIn", "Папка входящи");
            bg.Add("TimeOut", "Изчакването изтече!");
            bg.Add("Add", "Добави");
            bg.Add("Remove", "Премахни");
            bg.Add("Ok", "Потвърди");
            bg.Add("Cancel", "Отказ");

            bg.Add("FTPServerAddress", "Адрес");
            bg.Add("FTPServerPort", "Порт");
            bg.Add("UserLogin", "Потребител");
            bg.Add("UserPassword", "Парола");
            bg.Add("GoodsIDField", "Ключово поле на стоки");
            bg.Add("GoodsGroup", "Група на стоки");
            bg.Add("StartDate", "Начало на периода");
            bg.Add("EndDate", "Край на периода");
            bg.Add("GoodsGroupList", "Групи от стоки");
            
            bg.Add("MB_TRIALVERSION", "Вие използвате пробна версия на продукта. Желаете ли да лицензирате Вашето копие сега?");
            bg.Add("MB_TRIALVERSIONExtended", "Вие използвате пробна версия на продукта с допълнителни модули. Желаете ли да лицензирате Вашето копие сега?");
            // The {0} placeholder stays in the Bulgarian text, so the module name can still be
            // formatted in.
            bg.Add("MB_NOTRIALVERSION", "Демонстрационна версия за модул {0} не е налична!");
            bg.Add("MBC_INFORMATION", "Информация");            
            bg.Add("MB_INVALID_REG_NUMBER", "Въвели сте невалиден регистрационен номер! Моля, попълнете правилно всички полета!");
            bg.Add("MBC_ATTENTION", "Внимание");
            bg.Add("TranslateNotFound", "Не е намерен превод!");
            bg.Add("MB_REG_SUCCESSFUL", "Лицензирането на Вашето копие на продукта е извършено успешно!");
            bg.Add("MB_NOHK", "Внимание! Това копие от програмата НЕ Е ЛЕГАЛНО! Нямате право на повече стартирания! Желаете ли лицензиране?");
            bg.Add("MBC_ERROR", "Грешка");
            bg.Add("Licensing", "Регистрация");
            bg.Add("COPY_LICENSED_TO", "Това копие е лицензирано под номер:");
            bg.Add("TRANSFER_REGISTRATION", "Желаете ли прехвърляне (изтриване) на лиценза (регистрацията) на програмата?");
            bg.Add("TRANSFER_REGISTRATION_WARNING", "Внимание! Ще бъде извършено изтриване на лиценза за този компютър! Действието е необратимо! Желаете ли продължение?");
            bg.Add("TRANSFER_NO", "Моля запишете внимателно този код! Код за прехвърляне на лиценз:");
            #endregion

            #region Румынский словарь
            // Romanian entries. The first few values are English text equal to the English table's
            // values. For example, under "ro", Localize("File for processing") is not a key, so
            // the scan returns "SelectedFile".
            ro.Add("SelectedFile", "File for processing");
            ro.Add("SelectFile", "Select file");
            ro.Add("DownloadComplete", "Download Complete.");
            ro.Add("NewVersion", "Noua versiune");
            ro.Add("DownloadForm", "Descărca fișierul de instalare");
            ro.Add("Execute", "Executa");
            ro.Add("Download", "Descărca");
            ro.Add("Download&Install", "Descărca și instala");
            ro.Add("Request", "Comanda");
            ro.Add("Database", "Baza de date");
            ro.Add("RemoveLicense", "Eliminarea/transferul");
            ro.Add("QuestionToRemoveLicense", "Sigur doriți să eliminați/transferați licența?");
            ro.Add("TitleQuestionToRemoveLicense", "Eliminarea/transferul licenței");
            // Same two-placeholder format key; the Romanian text keeps {0} and {1} in the same
            // order.
            ro.Add("RegisterNumber: {0}\r\nSerialNumber: {1}", "Numărul de înregistrare: {0}\r\nCodul transferului licenței: {1}");
            ro.Add("InfoForLicense", "Informații despre transferul licenței");

            ro.Add("DeleteServerConfirmation", "Doriți să ștergeți");
            ro.Add("DeleteServer", "Ștergerea serverului UC");
            ro.Add("Manufacturers", "Producatori");
            ro.Add("Categories", "Categorii");
            ro.Add("Products", "Produse");
            ro.Add("PriceGroups", "Grupe de prețuri");
            // "Opțiuni" here and "Optiuni" for "Manage" further down are different strings because
            // one letter differs. Under "ro", each reverses to its own key, since matching is
            // exact character by character.
            ro.Add("Options", "Opțiuni");
            ro.Add("F1Help", "F1 - Ajutor");
            
            ro.Add("IDString", "Identificator");
            ro.Add("MailFrom", "Expeditor");
            ro.Add("MailTo", "Adresant");
            ro.Add("TextFolder", "Observatii");
            ro.Add("NoObjectSelected", "Nici un obiect selectat!");
            ro.Add("Option1", "Optiunea 1");
            ro.Add("Option2", "Optiunea 2");
            ro.Add("Option3", "Optiunea 3");
            ro.Add("ServerPartner", "Partener");
            ro.Add("ReplacementString", "Sirul ce va fi inlocuit");
            ro.Add("ReplacingString", "Sirul cu care va fi inlocuit");

            ro.Add("FileType", "Tip fisier");
            ro.Add("DocumentTypes", "Tip documente");
            ro.Add("Order", "Comanda client");
            ro.Add("IssuedInvoices", "Facturi emise");
            ro.Add("ReceivedInvoices", "Facturi primite");

            ro.Add("AllProducts", "Toate produsele");
            ro.Add("ProductIsVeryUsed", "Produsul este des folosit");
            ro.Add("ProductIsAvailable", "Produsul este utilizabil");

            ro.Add("Usability", "Uzabilitate");
            ro.Add("AlternativeUnload", "Alternative Unload");
            // Same PriceOut numbering: PriceOut3 to PriceOut10 are price groups 1 to 8.
            ro.Add("PriceOut1", "Pret cu ridicata");
            ro.Add("PriceOut2", "Pret cu amanuntul");
            ro.Add("PriceOut3", "Grupa de pret 1");
            ro.Add("PriceOut4", "Grupa de pret 2");
            ro.Add("PriceOut5", "Grupa de pret 3");
            ro.Add("PriceOut6", "Grupa de pret 4");
            ro.Add("PriceOut7", "Grupa de pret 5");
            ro.Add("PriceOut8", "Grupa de pret 6");
            ro.Add("PriceOut9", "Grupa de pret 7");
            ro.Add("PriceOut10", "Grupa de pret 8");
            ro.Add("UsePricesWithVAT", "Pret cu TVA");
            ro.Add("MIPrice", "Grupa de preturi");
            ro.Add("ImageFolder", "Mapa pentru imagini");
            ro.Add("UseInternalID", "Foloseste ID-uri interne pt articole");
            ro.Add("ServerEncoding", "Code page");
            ro.Add("UsePredictorKey", "Use Predictor Key");
            ro.Add("PredictorKey", "Predictor Key");
            ro.Add("TerminatorKeyCount", "Terminator Key repeats");
            ro.Add("PredictorKeyCount", "Predictor Key repeats");
            ro.Add("Logs", "Jurnal");
            ro.Add("StringStartIndex", "Index de pornire");
            ro.Add("StringLengthOut", "Lungime");
            // Both keys map to "Time", as in English, so under "ro", Localize("Time") returns one
            // of the two keys from the scan.
            ro.Add("OnlyTimeToSendData", "Time");
            ro.Add("OnlyTimeToGetData", "Time");

            ro.Add("licHeader", "Licenta");
            ro.Add("licNumber", "Numar licenta:");
            ro.Add("licPrompt", "Va rugam introduceti numarul de licenta corespunzator numarului serial!");
            ro.Add("licSNumber", "Numar serial:");
            ro.Add("licCancel", "Anulare");

            ro.Add("KIDField", "Coeficient");
            ro.Add("Keyboard", "Tastatura");
            ro.Add("MeasureUnit", "Unitate de masura");
            ro.Add("PartnerIDField", "Campul ID partener");
            ro.Add("PartnersGroupsList", "Grupe parteneri");
            ro.Add("ObjectsGroupsList", "Grupe depozite");

            ro.Add("CDR", "Raport zilnic casierie");
            ro.Add("Production", "Productie");
            ro.Add("Security", "Securitate");
            ro.Add("Purchase", "Achizitie");
            ro.Add("Sale", "Vanzare");
            ro.Add("Waste", "Casare");
            ro.Add("StockTaking", "Inventar");
            ro.Add("Transfer", "Transfer");
            ro.Add("WriteOff", "Consum intern");
            ro.Add("Refund", "Retur");
            ro.Add("RefundToSupplier", "Retur la furnizor");
            ro.Add("CashRegister", "Casa fiscala");
            ro.Add("POS", "POS");
            
            ro.Add("DecimalPlaces", "Formatul zecimalelor");

            ro.Add("HTTPAddress", "Adresa");
            ro.Add("HTTPPort", "Port");

            ro.Add("DocumentTypesList", "Tipuri documente");

            ro.Add("General", "General");
            ro.Add("Network", "Retea");
            ro.Add("Serial", "Serial");
            ro.Add("Parallel", "Paralel");
            ro.Add("USB", "USB");
            ro.Add("File", "Fisier");

            // The key equals its value, so the forward lookup returns "Devices" unchanged under
            // "ro".
            ro.Add("Devices", "Devices");
            ro.Add("AutoStart", "AutoStart");
            ro.Add("Autostart", "AutoStart");
            ro.Add("Started", "Pornit");
            ro.Add("Yes", "Da");
            ro.Add("No", "Nu");
            
            ro.Add("Interface", "Interfata");
            ro.Add("ServerType", "Tip server");
            ro.Add("ServerId", "ID Server");
            ro.Add("RecordId", "ID inregistrare");
            ro.Add("ServerName", "Nume Server");
            ro.Add("PortNumber", "Numar Port");
            ro.Add("BaudRate", "Viteza");
            ro.Add("DataBits", "Data Bits");
            ro.Add("Parity", "Paritatea");
            ro.Add("StopBit", "Stop Bits");
            ro.Add("IPAddress", "Adresa IP");
            ro.Add("IPPort", "IP Port");
            ro.Add("MACAddress", " Adresa");
            // Trailing CR LF, as in the other tables.
            ro.Add("DeviceDriverIsAbsent", "Driverul nu exista!\r\n");
            ro.Add("New", "Nou");
            ro.Add("Edit", "Editeaza");
            // "Delete" and "Remove" both map to "Sterge". Reversing "Sterge" under "ro" returns
            // one of the two keys.
            ro.Add("Delete", "Sterge");
            ro.Add("GetInfo", "Culege informatii");
            ro.Add("Start", "Start");
            ro.Add("Stop", "Stop");
            ro.Add("Collection", "Collection");
            ro.Add("DeviceCollection", "Lista dispozitive");
            ro.Add("DeviceProperties", "Proprietati dispozitiv");
            ro.Add("DevicePropertiesEditor", "Redactare proprietati dispozitiv");
            ro.Add("DeviceInfo", "Informatii dispozitiv");
            ro.Add("DeviceSerialNumber", "Numar serial");
            ro.Add("ProductorSign", "Productor sign");
            ro.Add("Name", "Nume");
            ro.Add("Description", "Descriere");
            ro.Add("RequestInterval", "Request Interval");
            ro.Add("WrongIPFormat", "Formatul IP-ului este gresit!");
            ro.Add("WrongFormat", "Format gresit!");

            ro.Add("SerialReader", "Citire RS232");
            ro.Add("ExtraSymbols", "Simboluri speciale");
            ro.Add("UseExtraSymbols", "Folosire simboluri speciale");
            ro.Add("UsePrefixes", "Folositi Prefixuri");
            ro.Add("UseSuffixes", "Folositi Sufixuri");
            ro.Add("Prefix", "Prefix");
            ro.Add("Suffix", "Sufix");
            ro.Add("UseTerminatorKey", "Folositi butonul de terminare");
            ro.Add("TerminatorKey", "Buton de terminare");
            ro.Add("UseEnter", "Apasati Enter dupa introducere");
            // Single-placeholder format key; the Romanian text keeps {0}.
            ro.Add("Port {0} is busy or not exists!", "Portul {0} este ocupat sau nu exista!");

            ro.Add("Partner", "Partener");
            ro.Add("Object", "Depozit");
            ro.Add("Actions", "Operatiuni");
            ro.Add("Settings", "Setari");
            ro.Add("Language", "Limba");
            ro.Add("Help", "Ajutor");
            ro.Add("Contents", "Continut");
            ro.Add("About", "Despre");
            ro.Add("Show/Hide", "Afiseaza/Ascunde");
            ro.Add("StartAll", "Porneste tot");
            ro.Add("StopAll", "Opreste tot");
            ro.Add("RestartAll", "Reporneste tot");
            ro.Add("Exit", "Iesire");

            ro.Add("Site", "Site");
            ro.Add("Forum", "Forum");
            ro.Add("Manage", "Optiuni");
            ro.Add("Hide", "Ascunde");
            
            ro.Add("Driver", "Driver");
            ro.Add("ExchangeFolderInbox", "Cale fisier import");
            ro.Add("ExchangeFolderOutbox", "Cale fisier export");
            ro.Add("SelectFolderLocation", "Cale fisier");

            ro.Add("WHProNotInstalled", "Softul de contabilitate nu este instalat!");
            ro.Add("Error", "Eroare");
            ro.Add("InfoExchangeRules", "Reguli pentru schimbul de informatii");
            ro.Add("StartTypeSendData", "Trimitere date");
            ro.Add("StartTypeGetData", "Primire date");
            ro.Add("TimeToSendData", "Time to send data");
            ro.Add("TimeToGetData", "Time to collect data");
            ro.Add("SendDataInterval", "Interval trimitere date, min");
            ro.Add("GetDataInterval", "Interval preluare date, min");
            ro.Add("SymbolFilterType", "Symbol filter");
            
            ro.Add("None", "Nimic");
            ro.Add("Numeric", "Numeric");
            ro.Add("AlphaNumeric", "AlfaNumeric");
            ro.Add("Alpha", "Alfa");
            ro.Add("PrintableCharacters", "Caractere printabile");            

            ro.Add("WithServerStart", "Cand porneste serverul");
            ro.Add("EveryDayAtExactTime", "In aceeasi zi, la aceeasi ora");
            ro.Add("Cycle", "Interval");
            ro.Add("ExactDateTime", "Data/Ora");
            ro.Add("DoNotStart", "Nu porni");

            ro.Add("Idle", "Idle");
            ro.Add("Working", "Procesare");
            ro.Add("DataExchange", "Schimb de date");
            ro.Add("DataCollection", "Colectare date");
            ro.Add("DataProcessing", "Procesare date");
            ro.Add("DeviceConnecting", "Conectare la dispozitiv");
            ro.Add("DeviceDisconnecting", "Dispozitiv neconectat");
            ro.Add("LoadDataToDevice", "Incarcare date in dispozitiv");
            ro.Add("UnloadDataFromDevice", "Descarcare date din dispozitiv");
            ro.Add("ServerError", "Eroare server");
            ro.Add("Stopped", "Oprit");
            ro.Add("DeviceConnectingError", "Eroare de conectare a dispozitivului!");
            ro.Add("IncompatibleDatabaseSettings", "Setari incorecte ale bazei de date pentru aceasta operatiune!");

            ro.Add("GlobalExchangeFolder", "Cale");            
            ro.Add("GlobalExchangeFolderIn", "Cale import");
            ro.Add("GlobalExchangeFolderOut", "Cale export");
            ro.Add("TimeOut", "Timp expirat!");
            ro.Add("Add", "Adauga");
            ro.Add("Remove", "Sterge");
            // "Ok" and "Cancel" map to themselves, so under "ro" both are forward hits that return
            // the input unchanged.
            ro.Add("Ok", "Ok");
            ro.Add("Cancel", "Cancel");

            ro.Add("FTPServerAddress", "AdresaFTP");
            ro.Add("FTPServerPort", "Port");
            ro.Add("UserLogin", "Autentificare utilizator");
            ro.Add("UserPassword", "Parola");
            ro.Add("GoodsIDField", "Campul ID articole");
            ro.Add("GoodsGroup", "Categorie articole");
            ro.Add("StartDate", "Data de inceput");
            ro.Add("EndDate", "Data de final");
            ro.Add("GoodsGroupList", "Categorii articole");

            ro.Add("MB_TRIALVERSION", "Folositi versiunea demo a programului. Doriti sa inregistrati programul acum?");
            ro.Add("MB_TRIALVERSIONExtended", "Folositi versiunea demo a programului cu posibilitati extinse. Doriti sa inregistrati programul acum?");
            // The Romanian message keeps {0} for the module name.
            ro.Add("MB_NOTRIALVERSION", "Versiunea demo pentru modul {0} nu există!");
            ro.Add("MBC_INFORMATION", "Informatii");            
            ro.Add("MB_INVALID_REG_NUMBER", "Numarul de licenta introdus este incorect! Va rugam completati cu atentie!");
            ro.Add("MBC_ATTENTION", "Atentie");
            ro.Add("MB_REG_SUCCESSFUL", "Licentierea programului s-a incheiat cu succes!");
            ro.Add("MB_NOHK", "Atentie! Aceasta copie a programului este NEINREGISTRATA! Nu veti mai putea porni programul! Doriti sa il inregistrati acum?");
            ro.Add("MBC_ERROR", "Eroare");
            ro.Add("TranslateNotFound", "Traducerea nu a fost gasita");
            ro.Add("Licensing", "Licentiere");
            ro.Add("COPY_LICENSED_TO", "Aceasta copie este licentiata cu numarul:");
            ro.Add("TRANSFER_REGISTRATION", "Doriti sa transferati(stergeti) licenta produsului?");
            ro.Add("TRANSFER_REGISTRATION_WARNING", "Atentie!!! Codul de licenta pentru acest computer se va sterge! Actiunea este ireversibila! Doriti sa continuati?");
            ro.Add("TRANSFER_NO", "Va rugam sa notati intr-un loc sigur acest cod! Este codul pentru transferul licentei:");
            #endregion                                
        }

        /// <summary>
        /// Resolves one string in up to three steps against the table picked by the culture
        /// setting. First it tries a forward key lookup and returns the translation. Next it scans
        /// every pair and returns the key of the first value equal to the input. Otherwise it
        /// returns the input. The middle step also turns translated text back into its identifier:
        /// under "ru", Localize("Выход") returns "Exit". Both directions compare exactly and
        /// case-sensitively. A null argument makes TryGetValue throw ArgumentNullException before
        /// the scan.
        /// </summary>
        public string Localize(string stringToLocalize)
        {
            // The setting is read again on every call, so a culture change takes effect at the
            // next lookup without rebuilding this object. Only the first two characters pick the
            // table, so "en-GB" and "en-US" both select English. "RU-ru" gives "RU", which matches
            // no case because the switch is case-sensitive, and goes to default. A result shorter
            // than two characters makes Substring throw ArgumentOutOfRangeException, and a null
            // result throws NullReferenceException.
            switch (GlobalData.GetApplicationProperty("Culture", "en").Substring(0, 2))
            {
                // The forward lookup runs first, and the table is scanned only after a miss. A
                // miss therefore costs a pass over every pair. A string that is both a key and
                // another entry's value always resolves as a key.
                case "ru":
                    // On a hit the translation goes straight from the shared _localized field to
                    // the caller. On a miss the field holds null, but it is not read again.
                    if (ru.TryGetValue(stringToLocalize, out _localized))
                        return _localized;
                    else
                        foreach (KeyValuePair<string, string> _pair in ru)
                            if (_pair.Value == stringToLocalize)
                                return _pair.Key;
                    // Reached only when neither the key lookup nor the scan matched. Control
                    // leaves the switch and the input is returned unchanged at the end of the
                    // method.
                    break;
                // Same three steps against the Bulgarian table. Each case repeats this pattern
                // with its own dictionary, so a new language needs its own case here as well as a
                // table.
                case "bg":
                    if (bg.TryGetValue(stringToLocalize, out _localized))
                        return _localized;
                    else
                        foreach (KeyValuePair<string, string> _pair in bg)
                            if (_pair.Value == stringToLocalize)
                                return _pair.Key;
                    break;
                // The English case; its effect is the same as the default branch below, which also
                // uses the en table.
                case "en":
                    if (en.TryGetValue(stringToLocalize, out _localized))
                        return _localized;
                    else
                        foreach (KeyValuePair<string, string> _pair in en)
                            if (_pair.Value == stringToLocalize)
                                return _pair.Key;
                    break;
                // The Romanian case, with the same steps and fall-through as the others.
                case "ro":
                    if (ro.TryGetValue(stringToLocalize, out _localized))
                        return _localized;
                    else
                        foreach (KeyValuePair<string, string> _pair in ro)
                            if (_pair.Value == stringToLocalize)
                                return _pair.Key;
                    break;
                // Any other prefix is served from the English table; for example, "de" from
                // "de-DE". Such cultures get English text for known keys and their own input for
                // everything else.
                default:
                    if (en.TryGetValue(stringToLocalize, out _localized))
                        return _localized;
                    else
                        foreach (KeyValuePair<string, string> _pair in en)
                            if (_pair.Value == stringToLocalize)
                                return _pair.Key;
                    break;
            }
            // Fallback when nothing matched: the caller gets its own string back rather than an
            // error. An unknown identifier such as "Foo" is therefore returned as "Foo" under
            // every culture.
            return stringToLocalize;
        }
    }
}
