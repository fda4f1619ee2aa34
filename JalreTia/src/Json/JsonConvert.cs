/*
 * Passes JSON calls through to Newtonsoft.Json's JsonConvert without changing anything. Callers
 * can then depend on this namespace, not on the library. Formatting mirrors the library's enum so
 * that it can be cast across by number.
 */
using System;

namespace JalreTia.Json
{
    /// <summary>
    /// The JSON serializer the plug-ins call; it hands on to Newtonsoft.Json.
    /// </summary>
    public static class JsonConvert
    {
        public static string SerializeObject(object value)
        {
            return Newtonsoft.Json.JsonConvert.SerializeObject(value);
        }

        public static string SerializeObject(object value, Formatting formatting)
        {
            // The cast works by numeric value, so None must stay 0 and Indented 1, matching
            // Newtonsoft.Json.Formatting.
            return Newtonsoft.Json.JsonConvert.SerializeObject(value, (Newtonsoft.Json.Formatting)formatting);
        }

        public static object DeserializeObject(string value)
        {
            return Newtonsoft.Json.JsonConvert.DeserializeObject(value);
        }

        public static object DeserializeObject(string value, Type type)
        {
            return Newtonsoft.Json.JsonConvert.DeserializeObject(value, type);
        }

        public static T DeserializeObject<T>(string value)
        {
            return Newtonsoft.Json.JsonConvert.DeserializeObject<T>(value);
        }
    }

    public enum Formatting
    {
        None = 0,
        Indented = 1
    }
}
