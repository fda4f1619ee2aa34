/*
 * Prints an object graph as indented text, two spaces per level: strings and value types on one
 * line, collections item by item, other objects as a line per public property. The public Write
 * starts at level 0 and the private overload recurses, stopping at the given depth, which also
 * keeps cyclic references from looping forever.
 */
using System.Collections;
using System.IO;
using System.Reflection;

namespace ObviZa.SynchronizationService
{
    /// <summary>
    /// Writes an object's public properties, and those of the objects and arrays it holds down to
    /// the given depth, one per line (trace logs of the SOAP requests and replies).
    /// </summary>
    public static class ObjectDumper
    {
        public static void Write(object element, TextWriter writer, int depth)
        {
            Write(element, writer, depth, 0);
        }

        private static void Write(object element, TextWriter writer, int depth, int level)
        {
            string indent = new string(' ', level * 2);
            // Strings are tested before IEnumerable because a string is enumerable and would
            // otherwise print one character per line.
            if (element == null || element is string || element.GetType().IsValueType)
            {
                writer.WriteLine(indent + (element ?? "null"));
                return;
            }
            if (element is IEnumerable)
            {
                foreach (object item in (IEnumerable)element)
                {
                    // Past the depth limit each item prints "...": with depth 0, a top-level array
                    // of three items prints three "..." lines.
                    if (level < depth) Write(item, writer, depth, level + 1);
                    else writer.WriteLine(indent + "...");
                }
                return;
            }
            foreach (PropertyInfo property in element.GetType().GetProperties(BindingFlags.Public | BindingFlags.Instance))
            {
                if (property.GetIndexParameters().Length > 0) continue;
                object value = property.GetValue(element, null);
                if (value == null || value is string || value.GetType().IsValueType)
                    writer.WriteLine(indent + property.Name + "=" + (value ?? "null"));
                else if (level < depth)
                {
                    writer.WriteLine(indent + property.Name + ":");
                    Write(value, writer, depth, level + 1);
                }
                else
                    writer.WriteLine(indent + property.Name + "={ }");
            }
        }
    }
}
