/*
 * Appends text records to log files in a Logs folder under the application's working folder.
 * Instance must run first because it sets the folder path that the static RegisterMessage
 * overloads build on, and it creates that folder. Messages from direct subclasses of DeviceServer
 * go to hourly files in a subfolder named after the server, and the text is copied to the server's
 * LastMessage. Other senders write hourly files in the root folder, and every exception writes a
 * daily file in the root folder. Each call reopens its file in append mode, and static fields
 * carry the file name and module text between steps.
 */
#region

using System;
using JalreTia.Core;

#endregion

namespace JalreTia.Managers {
    /// <summary>
    /// Holds a single instance, but all logging methods are static and only use the shared static
    /// fields.
    /// </summary>
    public class Logger {
        #region private fields

        /// <summary>
        ///   РРјРµ РЅР° С„Р°Р№Р»Р° РІ РєРѕР№С‚Рѕ СЃРµ РїРёС€Р°С‚ Р»РѕРі
        /// </summary>
        private static string _logFileName;

        /// <summary>
        ///   Logger СЃСЉСЃ static РєР»Р°СЃР°
        /// </summary>
        private static Logger _logger;

        /// <summary>
        /// Stays null until Instance has run, so a RegisterMessage call before that builds a path
        /// from a null prefix.
        /// </summary>
        private static string GlobalLogFolder;

        /// <summary>
        /// Holds the AssemblyVersion for a DeviceServer sender and the sender's ToString() for any
        /// other sender; it is set again on each call.
        /// </summary>
        private static string _moduleVersion;

        #endregion

        #region .ctor

        /// <summary>
        /// A private constructor means Instance is the only way to get an object.
        /// </summary>
        private Logger() {}

        /// <summary>
        ///   Р¤СѓРЅРєС†РёСЏ РєРѕСЏС‚Рѕ РІСЂСЉС‰Р°
        /// </summary>
        /// <returns> Logger object </returns>
        public static Logger Instance() {
            if (_logger == null) {
                _logger = new Logger();
            }
            // No separator is inserted, so the result depends on how AppWorkingFolder ends; this
            // runs on every call, not only the first.
            GlobalLogFolder = GlobalData.AppWorkingFolder + @"Logs";
            if (!System.IO.Directory.Exists(GlobalLogFolder)) {
                System.IO.Directory.CreateDirectory(GlobalLogFolder);
            }

            return _logger;
        }

        #endregion

        #region public Methods

        /// <summary>
        ///   Р¤СѓРЅРєС†РёСЏ РєРѕСЏС‚Рѕ Р·Р°РїРёСЃРІР° РІ Р»РѕРіР°
        /// </summary>
        /// <param name="sender"> РџРѕР·РІР°Р»СЏС‰РёСЏС‚ */</param>
        /// <param name="message"> РЎСЉРѕР±С‰РµРЅРёРµ РєРѕРµС‚Рѕ С‰Рµ СЃРµ РѕС‚РїРµС‡Р°С‚Р° РІ Р»РѕРіР° </ param>   
        /// <param name="addDateTime"> Р”Р°Р»Рё РґР° СЃРµ РґРѕР±Р°РІРё РґР°С‚Р° </ param>
        public static void RegisterMessage(object sender, string message, bool addDateTime) {
            try {
                // Only types whose immediate base class is DeviceServer match; an instance of
                // DeviceServer itself or of a deeper subclass takes the else branch.
                if (sender.GetType().BaseType == typeof (DeviceServer)) {
                    if (!System.IO.Directory.Exists(GlobalLogFolder + @"\" + ((DeviceServer) sender).ServerName)) {
                        System.IO.Directory.CreateDirectory(GlobalLogFolder + @"\" + ((DeviceServer) sender).ServerName);
                    }
                    // The hour in the name starts a new file each hour, so a message at 14:05 goes
                    // to a file ending in _14.log.
                    _logFileName = GlobalLogFolder + @"\" + ((DeviceServer) sender).ServerName + @"\" +
                                   string.Format(@"{0:yyyy_MM_dd_HH}.log", DateTime.Now);
                    _moduleVersion = ((DeviceServer) sender).AssemblyVersion;
                    ((DeviceServer) sender).LastMessage = message;
                }
                else {
                    _logFileName = GlobalLogFolder + @"\" + string.Format(@"{0:yyyy_MM_dd_HH}.log", DateTime.Now);
                    _moduleVersion = sender.ToString();
                }
                // The true argument appends to an existing file or creates a new one; any
                // exception here or above is caught and dropped, so nothing is written.
                using (System.IO.TextWriter tw = new System.IO.StreamWriter(_logFileName, true)) {
                    if (addDateTime) {
                        // The leading \r\n together with the WriteLine below leaves a blank line
                        // between entries.
                        tw.Write("\r\nDate/Time:  {0:yyyy/MM/dd HH:mm:ss.fff} Message: {1}", DateTime.Now, message);
                    }
                    else {
                        tw.Write("\r\nMessage: {0}", message);
                    }
                    tw.WriteLine();
                    tw.Flush();
                    tw.Close();
                }
            }
            catch {}
        }


        /// <summary>
        /// Writes a fuller entry with product, OS and module lines, and always adds the time.
        /// </summary>
        public static void RegisterMessage(object sender, string message) {
            try {
                // Unlike the overload with the date flag, this one creates the root folder again
                // itself.
                if (!System.IO.Directory.Exists(GlobalLogFolder)) {
                    System.IO.Directory.CreateDirectory(GlobalLogFolder);
                }
                if (sender.GetType().BaseType == typeof (DeviceServer)) {
                    if (!System.IO.Directory.Exists(GlobalLogFolder + @"\" + ((DeviceServer) sender).ServerName)) {
                        System.IO.Directory.CreateDirectory(GlobalLogFolder + @"\" + ((DeviceServer) sender).ServerName);
                    }
                    _logFileName = GlobalLogFolder + @"\" + ((DeviceServer) sender).ServerName + @"\" +
                                   string.Format(@"{0:yyyy_MM_dd_HH}.log", DateTime.Now);
                    _moduleVersion = ((DeviceServer) sender).AssemblyVersion;
                    ((DeviceServer) sender).LastMessage = message;
                }
                else {
                    _logFileName = GlobalLogFolder + @"\" + string.Format(@"{0:yyyy_MM_dd_HH}.log", DateTime.Now);
                    _moduleVersion = sender.ToString();
                }
                using (System.IO.TextWriter tw = new System.IO.StreamWriter(_logFileName, true)) {
                    // Placeholder 6 is the module text, printed before the object, so the argument
                    // order differs from the line order.
                    tw.Write("\r\nApplication:{0} {1}" +
                             "\r\nDate/Time:  {2:yyyy/MM/dd HH:mm:ss.fff}" +
                             "\r\nOS:         {3}" +
                             "\r\nModule:     {6}" +
                             "\r\nObject:     {4}" +
                             "\r\nMessage:    {5}", System.Windows.Forms.Application.ProductName,
                             System.Windows.Forms.Application.ProductVersion,
                             DateTime.Now, Environment.OSVersion,
                             sender,
                             message, _moduleVersion);
                    tw.WriteLine();
                    tw.Flush();
                    tw.Close();
                }
            }
            catch {}
        }

        /// <summary>
        ///   Р¤СѓРЅРєС†РёСЏ РєРѕСЏС‚Рѕ Р·Р°РїРёСЃРІР° РІ Р»РѕРіР° Р¤СѓСЂРєС†РёСЏ
        /// </summary>
        /// <param name="sender"> РџРѕР·РІР°Р»СЏС‰РёСЏС‚ */</param>
        /// <param name="exception"> Р“СЂРµС€РєР°та от типа exception, e, която се пише в лога </param>
        public static void RegisterMessage(object sender, Exception exception) {
            try {
                // A null sender throws here, and the catch below drops the entry.
                _moduleVersion = sender.GetType().BaseType == typeof (DeviceServer)
                                     ? ((DeviceServer) sender).AssemblyVersion
                                     : sender.ToString();
                // The name uses only the date, so exceptions collect in one daily root file even
                // when the sender is a DeviceServer.
                _logFileName = GlobalLogFolder + @"\" + string.Format(@"{0:yyyy_MM_dd}.log", DateTime.Now);
                // Only the exception message is stored on the server; the source, target and stack
                // go only to the file.
                if (sender.GetType().BaseType == typeof (DeviceServer)) {
                    ((DeviceServer) sender).LastErrorMessage = exception.Message;
                }
                using (System.IO.TextWriter tw = new System.IO.StreamWriter(_logFileName, true)) {
                    tw.Write("\r\nApplication:{0} {1}" +
                             "\r\nDate/Time:  {2:yyyy/MM/dd HH:mm:ss.fff}" +
                             "\r\nOS:         {3}" +
                             "\r\nModule:     {9}" +
                             "\r\nObject:     {4}" +
                             "\r\nSource:     {5}" +
                             "\r\nException:  {6}" +
                             "\r\nTarget:     {7}" +
                             "\r\nStack:      {8}", System.Windows.Forms.Application.ProductName,
                             System.Windows.Forms.Application.ProductVersion,
                             DateTime.Now, Environment.OSVersion,
                             sender.ToString(),
                             exception.Source, exception.Message, exception.TargetSite, exception.StackTrace, _moduleVersion
                        );
                    tw.WriteLine();
                    tw.Flush();
                    tw.Close();
                }
            }
            catch {}
        }

        #endregion
    }
}
