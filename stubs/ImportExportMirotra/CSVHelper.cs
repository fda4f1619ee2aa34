// Stand-in for the ImportExportMirotra CSV helper library (ImportExportMirotra.CSVHelper): the CsvWriter
// and CsvReader members WarehouseDataExchange calls. Compiled into 034's project.
using System;
using System.Collections.Generic;
using System.Data;
using System.Globalization;
using System.IO;
using System.Text;

namespace ImportExportMirotra.CSVHelper
{
    /// <summary>
    /// Writes a DataTable as a comma-separated UTF-8 file with a header row; a value holding a comma, quote
    /// or line break is quoted. Dates are written as yyyy-MM-dd HH:mm:ss.
    /// </summary>
    public class CsvWriter : IDisposable
    {
        public void WriteCsv(DataTable table, string path)
        {
            using (StreamWriter writer = new StreamWriter(path, false, Encoding.UTF8))
            {
                List<string> fields = new List<string>();
                foreach (DataColumn column in table.Columns) fields.Add(Quote(column.ColumnName));
                writer.WriteLine(string.Join(",", fields));

                foreach (DataRow row in table.Rows)
                {
                    fields.Clear();
                    foreach (object value in row.ItemArray)
                        fields.Add(Quote(value is DateTime ? ((DateTime)value).ToString("yyyy-MM-dd HH:mm:ss", CultureInfo.InvariantCulture) : Convert.ToString(value)));
                    writer.WriteLine(string.Join(",", fields));
                }
            }
        }

        private static string Quote(string value)
        {
            if (value.IndexOfAny(new[] { ',', '"', '\r', '\n' }) < 0) return value;
            return "\"" + value.Replace("\"", "\"\"") + "\"";
        }

        public void Dispose()
        {
        }
    }

    /// <summary>
    /// Reads a comma-separated file (quoted values may hold commas, quotes and line breaks) into a DataTable
    /// of text columns, named from the first row when HasHeaderRow is set.
    /// </summary>
    public class CsvReader : IDisposable
    {
        private readonly string path;

        public bool HasHeaderRow { get; set; }

        public CsvReader(string path)
        {
            this.path = path;
        }

        public DataTable ReadIntoDataTable()
        {
            DataTable table = new DataTable(Path.GetFileNameWithoutExtension(path));
            List<List<string>> records = Parse(File.ReadAllText(path, Encoding.UTF8));
            if (records.Count == 0) return table;

            int columns = 0;
            foreach (List<string> record in records) columns = Math.Max(columns, record.Count);
            for (int c = 0; c < columns; c++)
                table.Columns.Add(HasHeaderRow && c < records[0].Count ? records[0][c] : "Column" + (c + 1));

            for (int r = HasHeaderRow ? 1 : 0; r < records.Count; r++)
                table.Rows.Add(records[r].ToArray());
            return table;
        }

        private static List<List<string>> Parse(string text)
        {
            List<List<string>> records = new List<List<string>>();
            List<string> record = new List<string>();
            StringBuilder field = new StringBuilder();
            bool quoted = false;

            for (int i = 0; i < text.Length; i++)
            {
                char ch = text[i];
                if (quoted)
                {
                    if (ch != '"') field.Append(ch);
                    else if (i + 1 < text.Length && text[i + 1] == '"') field.Append(text[++i]);
                    else quoted = false;
                }
                else if (ch == '"') quoted = true;
                else if (ch == ',') { record.Add(field.ToString()); field.Clear(); }
                else if (ch == '\r' || ch == '\n')
                {
                    if (ch == '\r' && i + 1 < text.Length && text[i + 1] == '\n') i++;
                    record.Add(field.ToString()); field.Clear();
                    records.Add(record);
                    record = new List<string>();
                }
                else field.Append(ch);
            }
            if (field.Length > 0 || record.Count > 0)
            {
                record.Add(field.ToString());
                records.Add(record);
            }
            return records;
        }

        public void Dispose()
        {
        }
    }
}
