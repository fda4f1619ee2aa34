/*
 * Holds a sales journal read from a register. Journal is a list of JournalRecord plus header
 * fields (receipt number, register ID, timestamp and total) that the GetData methods fill.
 * JournalRecord parses one text line and picks the layout from the outer static driverID. Driver 9
 * drops two leading characters and splits on commas, driver 10 splits the whole line on commas,
 * and other drivers drop two characters and split on slashes. A record left with plu "0" is not a
 * sale line, and the callers drop it.
 */
namespace UniwellECR
{
    using System;
    using System.Collections.Generic;

    public partial class UniwellECR
    {
        public class Journal : List<JournalRecord>
        {
            public string datetime;
            public int number;
            public string ECRID;
            public double totalSum = 0;
        }

        public class JournalRecord
        {
            public double amount11;
            public double amount12;
            public double amount21;
            public double amount22;
            public double qtty11;
            public double qtty12;
            public double qtty21;
            public double qtty22;
            public double stock;

            /// <summary>
            /// "0" marks a line that did not parse; callers keep only records where this value
            /// changed.
            /// </summary>
            public string plu = "0";
            public string description = "";

            public JournalRecord()
            {
            }

            public JournalRecord(string data)
            {
                if (String.IsNullOrEmpty(data)) return;
                string[] items;
                if (driverID == 9)
                {
                    items = data.Substring(2).Split(',');
                    if (items.Length < 3) return;
                    if (items.Length > 0) plu = items[1];
                    if (items.Length > 0) description = items[1];
                    if ((items.Length > 3) && !String.IsNullOrEmpty(items[3])) amount11 = Convert.ToDouble(items[3]);
                    if ((items.Length > 2) && !String.IsNullOrEmpty(items[2])) qtty11 = Convert.ToDouble(items[2]);
                    // Copied so that callers can read the 21 pair for every driver.
                    amount21 = amount11;
                    qtty21 = qtty11;
                }
                else if (driverID == 10)
                {
                    items = data.Split(',');
                    if (items.Length < 3) return;
                    if (items.Length > 0) plu = items[1];
                    if (items.Length > 0) description = items[1];
                    if ((items.Length > 3) && !String.IsNullOrEmpty(items[3])) amount11 = Convert.ToDouble(items[3]);
                    if ((items.Length > 2) && !String.IsNullOrEmpty(items[2])) qtty11 = Convert.ToDouble(items[2]);
                    amount21 = amount11;
                    qtty21 = qtty11;
                }
                else
                {
                    // E.g. "xx4006/950/2000" gives plu "4006", amount11 950 and qtty11 2000. Fewer
                    // than three fields leaves plu at "0".
                    items = data.Substring(2).Split('/');
                    if (items.Length < 3) return;
                    if (items.Length > 0) plu = items[0];
                    if (items.Length > 0) description = items[0];
                    if ((items.Length > 1) && !String.IsNullOrEmpty(items[1])) amount11 = Convert.ToDouble(items[1]);
                    if ((items.Length > 2) && !String.IsNullOrEmpty(items[2])) qtty11 = Convert.ToDouble(items[2]);
                    if ((items.Length > 3) && !String.IsNullOrEmpty(items[3])) amount12 = Convert.ToDouble(items[3]);
                    if ((items.Length > 4) && !String.IsNullOrEmpty(items[4])) qtty12 = Convert.ToDouble(items[4]);
                    amount21 = amount11;
                    qtty21 = qtty11;

                    // Fields 5 and 6 replace the copied 21 pair only when they are present and
                    // non-empty.
                    if ((items.Length > 5) && !String.IsNullOrEmpty(items[5])) amount21 = Convert.ToDouble(items[5]);
                    if ((items.Length > 6) && !String.IsNullOrEmpty(items[6])) qtty21 = Convert.ToDouble(items[6]);

                    if ((items.Length > 7) && !String.IsNullOrEmpty(items[7])) amount22 = Convert.ToDouble(items[7]);
                    if ((items.Length > 8) && !String.IsNullOrEmpty(items[8])) qtty22 = Convert.ToDouble(items[8]);

                    if ((items.Length > 9) && !String.IsNullOrEmpty(items[9])) stock = Convert.ToDouble(items[9]);
                }
            }
        }
    }
}
