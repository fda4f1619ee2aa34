/*
 * Converts between a DataTable and a dBase III file image. Save works in passes: it settles each
 * column's field type, width and decimals, then renders every cell to text while widening C fields
 * to their longest encoded value, and only then writes the header, the field descriptors and the
 * fixed-width records, because the header must carry the final record length. Load reads the same
 * layout from a byte array and cuts each record by the stored field widths.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Globalization;
using System.IO;
using System.Text;

namespace WarehouseDataExchange
{
    /// <summary>
    /// dBase III tables for WhObject: Save writes a DataTable as Folder/TableName.dbf, Load reads one back.
    /// Field names are the first 10 letters of the column name in capitals; numbers are N fields (read back
    /// as double), booleans L fields, everything else C fields (dates as yyyy-MM-dd HH:mm:ss). Text is in
    /// code page 1251 (language driver 0xC9).
    /// </summary>
    internal static class DBFParser
    {
        /// <summary>
        /// Code page 1251 is single-byte, so for each character that Save writes, one byte goes
        /// into the file.
        /// </summary>
        private static readonly Encoding TextEncoding = Encoding.GetEncoding(1251);

        public static void Save(DataTable table, string folder)
        {
            int count = table.Columns.Count;
            char[] types = new char[count];
            int[] widths = new int[count];
            int[] decimals = new int[count];
            string[][] values = new string[table.Rows.Count][];

            for (int c = 0; c < count; c++)
            {
                Type t = table.Columns[c].DataType;
                bool integer = t == typeof(int) || t == typeof(long) || t == typeof(short) || t == typeof(byte) || t == typeof(uint) || t == typeof(ulong) || t == typeof(ushort) || t == typeof(sbyte);
                bool real = t == typeof(double) || t == typeof(float) || t == typeof(decimal);
                types[c] = integer || real ? 'N' : t == typeof(bool) ? 'L' : 'C';
                // N fields are a fixed 20 wide. C fields start at 1 and grow in the row pass
                // below. L fields stay at 1 for their T or F.
                widths[c] = types[c] == 'N' ? 20 : 1;
                decimals[c] = real ? 6 : 0;
            }

            for (int r = 0; r < table.Rows.Count; r++)
            {
                values[r] = new string[count];
                for (int c = 0; c < count; c++)
                {
                    object v = table.Rows[r][c];
                    string s;
                    // A null or DBNull cell is written as blanks, which Load leaves as DBNull.
                    if (v == null || v is DBNull) s = "";
                    else if (types[c] == 'N') s = Convert.ToDecimal(v).ToString(decimals[c] > 0 ? "0.000000" : "0", CultureInfo.InvariantCulture);
                    else if (types[c] == 'L') s = (bool)v ? "T" : "F";
                    else if (v is DateTime) s = ((DateTime)v).ToString("yyyy-MM-dd HH:mm:ss", CultureInfo.InvariantCulture);
                    else s = Convert.ToString(v, CultureInfo.InvariantCulture);
                    // The 254-character cap keeps a C field's width within its one descriptor
                    // byte.
                    if (types[c] == 'C' && s.Length > 254) s = s.Substring(0, 254);
                    values[r][c] = s;
                    // Example: a string column whose longest value is "Apple" gets width 5, and a
                    // column with only empty values keeps width 1.
                    if (types[c] == 'C') widths[c] = Math.Max(widths[c], TextEncoding.GetByteCount(s));
                }
            }

            // The leading 1 is the deletion flag byte of each record. An int column (20) plus that
            // 5-wide column gives 26.
            int recordLength = 1;
            foreach (int w in widths) recordLength += w;

            using (BinaryWriter writer = new BinaryWriter(File.Create(Path.Combine(folder, table.TableName + ".dbf"))))
            {
                DateTime now = DateTime.Now;
                // The 32-byte header holds the version, the date as year-1900, month and day, the
                // record count, the header and record lengths, and 20 reserved bytes whose index
                // 17 is the language driver byte.
                writer.Write((byte)0x03);
                writer.Write((byte)(now.Year - 1900));
                writer.Write((byte)now.Month);
                writer.Write((byte)now.Day);
                writer.Write(table.Rows.Count);
                // Example: with two columns the header length is 32 + 64 + 1 = 97, counting the
                // terminator.
                writer.Write((short)(32 + 32 * count + 1));
                writer.Write((short)recordLength);
                byte[] reserved = new byte[20];
                reserved[17] = 0xC9;
                writer.Write(reserved);

                for (int c = 0; c < count; c++)
                {
                    string name = table.Columns[c].ColumnName.ToUpperInvariant();
                    byte[] field = new byte[32];
                    // Names are cut to 10 ASCII bytes, and the rest of the 11-byte name area stays
                    // zero, which Load trims.
                    Encoding.ASCII.GetBytes(name.Length > 10 ? name.Substring(0, 10) : name).CopyTo(field, 0);
                    field[11] = (byte)types[c];
                    field[16] = (byte)widths[c];
                    field[17] = (byte)decimals[c];
                    writer.Write(field);
                }
                writer.Write((byte)0x0D);

                foreach (string[] record in values)
                {
                    writer.Write((byte)' ');
                    for (int c = 0; c < count; c++)
                    {
                        byte[] bytes = TextEncoding.GetBytes(record[c]);
                        byte[] cell = new byte[widths[c]];
                        for (int k = 0; k < cell.Length; k++) cell[k] = (byte)' ';
                        // Numbers are right-aligned and text is left-aligned and cut to the field
                        // width. Example: "12.500000" in a 20-wide N field follows 11 spaces.
                        if (types[c] == 'N') bytes.CopyTo(cell, Math.Max(0, cell.Length - bytes.Length));
                        else Array.Copy(bytes, cell, Math.Min(bytes.Length, cell.Length));
                        writer.Write(cell);
                    }
                }
                writer.Write((byte)0x1A);
            }
        }

        public static DataTable Load(string path)
        {
            DataTable table = new DataTable(Path.GetFileNameWithoutExtension(path));
            byte[] data = File.ReadAllBytes(path);
            int records = BitConverter.ToInt32(data, 4);
            int headerLength = BitConverter.ToInt16(data, 8);
            int recordLength = BitConverter.ToInt16(data, 10);

            List<char> types = new List<char>();
            List<int> widths = new List<int>();
            // The loop stops at the 0x0D terminator or at the end of the declared header,
            // whichever comes first.
            for (int offset = 32; offset + 32 <= headerLength && data[offset] != 0x0D; offset += 32)
            {
                string name = Encoding.ASCII.GetString(data, offset, 11).TrimEnd('\0', ' ');
                char type = (char)data[offset + 11];
                types.Add(type);
                widths.Add(data[offset + 16]);
                // Only N, F and L get typed columns. Dates come back as their yyyy-MM-dd HH:mm:ss
                // text.
                table.Columns.Add(name, type == 'N' || type == 'F' ? typeof(double) : type == 'L' ? typeof(bool) : typeof(string));
            }

            for (int r = 0; r < records; r++)
            {
                int position = headerLength + r * recordLength;
                // A record flagged '*' is deleted and skipped. Save writes a space flag on every
                // record.
                if (data[position] == '*') continue;
                position++;
                DataRow row = table.NewRow();
                for (int c = 0; c < types.Count; c++)
                {
                    // A cell of only blanks trims to empty and leaves the column DBNull.
                    string s = TextEncoding.GetString(data, position, widths[c]).Trim();
                    position += widths[c];
                    if (s.Length == 0) continue;
                    // The invariant culture matches the '.' decimal point that Save writes. An L
                    // field is true when its first character is T, t, Y or y.
                    if (types[c] == 'N' || types[c] == 'F') row[c] = double.Parse(s, CultureInfo.InvariantCulture);
                    else if (types[c] == 'L') row[c] = "TtYy".IndexOf(s[0]) >= 0;
                    else row[c] = s;
                }
                table.Rows.Add(row);
            }
            return table;
        }
    }
}
