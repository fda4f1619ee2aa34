/*
 * Converts warehouse goods into item records for the register. The Item constructor reads a TGood
 * and, depending on the outer static driverID, prepares either the comma-separated DX fields
 * (drivers 9 and 10) or the fixed-position legacy fields; ToString joins them into one record.
 * Items then rewrites the group links. ReAssignGroups maps each good's database group to the
 * number given by the static groups list, so the groups must be built first. ReAssignGroupsDX
 * takes the number from the group's name. Prices become integer hundredths on both paths.
 */
namespace UniwellECR
{
    using System;
    using System.Collections.Generic;
    using System.Linq;
    using Telbebex.Common.CommonModule;
    using Telbebex.Nomenclatures;
    using JalreTia;
    using JalreTia.Managers;

    public partial class UniwellECR
    {
        /// <summary>
        /// PLU = "14", // name (PLU First level type, Length 14 digit)
        /// linkPLU = "B0", // name (PLU link, Data1 00 ~ 99)
        /// Function = "F00/00/00/00/00/00/", // name (PLU Function)
        /// HALO = "H98", // name (PLU HALO switch, PLU Read/delete/write)
        /// linkGroup = "L00", // name (PLU group link, Data1 00-99)
        /// linkSupplementMessage = "M00", // name (PLU supplement message link, Data1 00-99)
        /// VATString = "00", // name (PLU  VAT link, Data1 11-16)
        /// descriptor = "Name", // (PLU description, Max 16 alpha-numeric, 0~9 and space)
        /// price = "P8", // name (PLU Unit price, Max 9 Digit available)
        /// PLUCodeSet = "R", // name (Direct PLU and Total reset mode)
        /// Stock = "S-79999.999", // name (PLU Register/Delete the Stock)
        /// PLUDeletion = "V"; // name (PLU Delete)
        /// </summary>
        public class Item
        {
            public string PLU = "14"; // name (PLU First level type, Length 14 digit)
            public string linkPLU = "B0"; // name (PLU link, Data1 00 ~ 99)
            public string Function = "F00/00/00/00/00/00/"; // name (PLU Function)
            public string HALO = "H98"; // name (PLU HALO switch, PLU Read/delete/write)
            public string linkGroup = "L00"; // name (PLU group link, Data1 00-99)
            public string linkSupplementMessage = "M00"; // name (PLU supplement message link, Data1 00-99)
            public string VATString = "00"; // name (PLU  VAT link, Data1 11-16)
            public string descriptor = "Name (16)"; // (PLU description, Max 16 alpha-numeric, 0~9 and space)
            public string price = "P8"; // name (PLU Unit price, Max 9 Digit available)
            /// <summary>
            /// Nine price slots, used only by the DX record, each holding seven digits of
            /// hundredths.
            /// </summary>
            public string price11 = "0", price12 = "0", price13 = "0", price21 = "0", price22 = "0", price23 = "0", price31 = "0", price32 = "0", price33 = "0";
            public string PLUCodeSet = "R"; // name (Direct PLU and Total reset mode)
            public string Stock = "S-79999.999"; // name (PLU Register/Delete the Stock)
            public string PLUDeletion = "V"; // name (PLU Delete)
            public int oldGroupID = 0;
            public string weightForDX = "";

            public Item(TGood Good)
            {
                // Any exception is logged, and the item keeps whatever fields were set before it;
                // callers still add the item to their list.
                try
                {
                    oldGroupID = Good.GroupID;
                    // E.g. group 7 gives "L07". The d2 format is only a minimum width, so group
                    // 123 gives "L123".
                    linkGroup = String.Format("L{0:d2}", oldGroupID);
                    int descriptLength = 16;
                    // Name width by driver; an unlisted driverID keeps 16.
                    switch (driverID)
                    {
                        case 1: descriptLength = 16; break;
                        case 2: descriptLength = 16; break;
                        case 3: descriptLength = 18; break;
                        case 4: descriptLength = 18; break;
                        case 5: descriptLength = 22; break;
                        case 6: descriptLength = 22; break;
                        case 7: descriptLength = 22; break;
                        case 8: descriptLength = 22; break;
                        case 9: descriptLength = 32; break;
                        case 10: descriptLength = 32; break;

                    }

                    VATString = Good.VATGroupID.ToString("00");
                    if (driverID == 9 || driverID == 10)
                    {
                        PLU = Good.BarCode1.Trim().PadLeft(16, '0');
                        descriptor = Good.DisplayName.PadRight(descriptLength, ' ').Substring(0, descriptLength);
                        // Group ID minus one, e.g. group 7 gives "06". ReAssignGroupsDX replaces
                        // this value before any DX record is built.
                        linkGroup = String.Format("{0:d2}", Math.Abs(oldGroupID) - 1);
                        // PriceOut1 fills slot 12 and PriceOut2 fills slot 11. The cast truncates:
                        // 12.5 gives 1250, written as "0001250", while 0.999 gives 99.
                        price12 = String.Format("{0:d7}", (Int64)(Good.PriceOut1 * 100));
                        price11 = String.Format("{0:d7}", (Int64)(Good.PriceOut2 * 100));
                        price13 = String.Format("{0:d7}", (Int64)(Good.PriceOut3 * 100));
                        price21 = String.Format("{0:d7}", (Int64)(Good.PriceOut4 * 100));
                        price22 = String.Format("{0:d7}", (Int64)(Good.PriceOut5 * 100));
                        price23 = String.Format("{0:d7}", (Int64)(Good.PriceOut6 * 100));
                        price31 = String.Format("{0:d7}", (Int64)(Good.PriceOut7 * 100));
                        price32 = String.Format("{0:d7}", (Int64)(Good.PriceOut8 * 100));
                        price33 = String.Format("{0:d7}", (Int64)(Good.PriceOut9 * 100));
                        string kp = "00";
                        // "KP" anywhere in Description sets this flag to 01.
                        if (Good.Description.Contains("KP"))
                            kp = "01";
                        // Weighed goods (Measure1 "w") get the ",08" VAT suffix and a tail
                        // carrying 01 and 80; other goods get zeros in those places.
                        if (Good.Measure1 == "w")
                        {
                            VATString = Good.VATGroupID.ToString("00") + ",08";
                            weightForDX = "," + kp + ",01,00,000,000,000,000,000,00,0000000,80";
                        }
                        else
                        {
                            VATString = Good.VATGroupID.ToString("00") + ",00";
                            weightForDX = "," + kp + ",00,00,000,000,000,000,000,00,0000000,00";
                        }

                    }
                    else
                    {
                        string kp = "00";
                        if (Good.Description.Contains("KP"))
                            kp = "01";
                        // E.g. VAT group 2: a weighed good gives "F00/C2/00/00/00/00/", any other
                        // good "F00/02/00/00/00/00/"; a KP good has 01 in the fourth slot.
                        if (Good.Measure1 == "w")
                            Function = "F00/C" + Good.VATGroupID.ToString("0") + "/00/" + kp + "/00/00/";
                        else
                            Function = "F00/" + Good.VATGroupID.ToString("00") + "/00/" + kp + "/00/00/";

                        // Barcodes are left-padded to 14 digits here and to 16 on the DX path;
                        // longer barcodes are kept whole.
                        PLU = Good.BarCode1.Trim().PadLeft(14, '0');
                        descriptor = "N" + Good.DisplayName.PadRight(descriptLength, ' ').Substring(0, descriptLength);

                        // Convert.ToInt32 rounds to the nearest value instead of truncating. E.g.
                        // PriceOut2 1.5 and PriceOut1 2 give "P150/200".
                        price = string.Format("P{0}/{1}", Convert.ToInt32(Good.PriceOut2 * 100).ToString("0"), Convert.ToInt32(Good.PriceOut1 * 100).ToString("0"));
                    }

                    // Services use "H00" instead of the default "H98"; the DX record takes the two
                    // characters after the H.
                    if (Good.Type == GoodType.Service)
                    {
                        HALO = "H00";
                    }
                }
                catch (Exception ex)
                {
                    Logger.RegisterMessage(this, ex);
                }
            }

            public string ToString()
            {
                // An all-zero PLU, such as an all-zero barcode after padding, gives an empty
                // record, which the senders skip for middle and last packets.
                if (PLU == "00000000000000" || PLU == "0000000000000000") return "";

                if (driverID == 9 || driverID == 10)
                {
                    var strForDX = VATString + ",00,00," + HALO.Substring(1, 2) + weightForDX + ",0000,000,0000,00,00,00,00,00,00,00,00,00,000000000,00000000,0000";
                    // E.g. a weighed DX good with VAT group 2 continues after the nine prices with
                    // "02,08,00,00,98,00,01,..." and ends with CRLF.
                    return String.Format("122,{0},{1},{2},{3},{4},{5},{6},{7},{8},{9},{10},{11},{12}\r\n", PLU, descriptor, linkGroup, price11, price12, price13, price21, price22, price23, price31, price32, price33, strForDX);
                }
                // Legacy fields are concatenated with no separators: "91", the 14-digit PLU, "R",
                // the group link, "M00", the function, HALO, "N" plus the name, the price, and a
                // closing CR.
                return String.Format("91{0}{1}{2}{3}{4}{5}{6}{7}\r", PLU, PLUCodeSet, linkGroup, linkSupplementMessage, Function, HALO, descriptor, price);
            }
        }

        public class Items : List<Item>
        {
            /// <summary>
            /// Reads the static groups list filled by SendGroupsRS or SendGroupsNA, so it must run
            /// after them. A good whose database group matches a group's oldGroupID gets that
            /// group's new number, e.g. "L02/00". Without a match the good keeps the constructor's
            /// "Lnn" link.
            /// </summary>
            public void ReAssignGroups()
            {
                Group group;
                for (int i = 0; i < this.Count; i++)
                {
                    group = groups.Find(item => item.oldGroupID == this[i].oldGroupID);
                    if (group != null)
                    {
                        this[i].linkGroup = String.Format("L{0:d2}/00", group.groupID);
                    }
                }
            }

            /// <summary>
            /// Parses the first two characters of the group's name, e.g. "05Drinks" gives 5 and the
            /// link "05". Values outside 0-48 and any exception, such as a short or non-numeric
            /// name, give "00".
            /// </summary>
            public void ReAssignGroupsDX()
            {
                for (int i = 0; i < this.Count; i++)
                {
                    try
                    {
                        String newgroup = GlobalData.WHPro.groups.GetGroupName(this[i].oldGroupID).Substring(0, 2);
                        this[i].oldGroupID = Convert.ToInt32(newgroup);
                        if (this[i].oldGroupID > 48 || this[i].oldGroupID < 0)
                            this[i].oldGroupID = 0;

                        this[i].linkGroup = String.Format("{0:d2}", this[i].oldGroupID);
                    }
                    catch (Exception)
                    {
                        this[i].oldGroupID = 0;
                        this[i].linkGroup = String.Format("{0:d2}", this[i].oldGroupID);
                    }
                }
            }
        }
    }
}
