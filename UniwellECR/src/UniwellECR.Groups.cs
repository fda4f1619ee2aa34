/*
 * Turns rows of the goods-group table into group records for the register and numbers them for
 * sending. A Group reads ID, Name and Code from a DataRow. A three-character code marks a main
 * group; a longer code names its parent by dropping its last three characters. Groups then assigns
 * numbers and resolves each parentID from those parent codes, after which Group.ToString renders
 * the record. Both the constructor and ToString read the outer static driverID, so it must be set
 * for the target register before groups are built or rendered.
 */
namespace UniwellECR
{
    using System;
    using System.Collections.Generic;
    using System.Data;
    using JalreTia;

    public partial class UniwellECR
    {
        public class Group
        {
            public string groupNumber = "00";
            public int groupID = 0;
            public string descriptor = "Name 10";
            /// <summary>
            /// Keeps the database ID after ReAssignID overwrites groupID; Items.ReAssignGroups
            /// matches goods to their group through this field.
            /// </summary>
            public int oldGroupID = 0;

            public string groupCode = "";
            public string linkMainGroup = "L00";
            public int isMain = 0;
            public string parent = "";
            public int parentID = 0;

            public Group(DataRow row)
            {
                groupID = Convert.ToInt32(row["ID"]);
                oldGroupID = groupID;

                int descriptLength = 10;
                // Every listed driver gives 10, so the name width is 10 whatever driverID holds.
                switch (driverID)
                {
                    case 1: descriptLength = 10; break;
                    case 2: descriptLength = 10; break;
                    case 3: descriptLength = 10; break;
                    case 4: descriptLength = 10; break;
                    case 5: descriptLength = 10; break;
                    case 6: descriptLength = 10; break;
                    case 7: descriptLength = 10; break;
                    case 8: descriptLength = 10; break;
                    case 9: descriptLength = 10; break;
                    case 10: descriptLength = 10; break;

                }

                // Pads and then cuts to exactly 10 characters: "Bakery" becomes "Bakery" plus four
                // spaces, and a 14-character name loses its last 4.
                descriptor = row["Name"].ToString().PadRight(descriptLength).Substring(0, descriptLength);
                groupCode = row["Code"].ToString();
                isMain = (groupCode.Length == 3) ? 1 : 0;
                if (isMain != 1)
                {
                    // E.g. code "001004" gives parent "001". Codes of one or two characters are
                    // neither main nor child, so their parentID stays 0.
                    if (groupCode.Length > 3) parent = groupCode.Substring(0, groupCode.Length - 3);

                }
                if (driverID == 9 || driverID == 10)
                {
                    // The first two characters of the 10-character name carry the group number:
                    // "05Drinks  " gives groupNumber "05", groupID 5 and descriptor "Drinks". A
                    // non-numeric prefix leaves groupID 0.
                    groupNumber = descriptor.Substring(0, 2);
                    descriptor = descriptor.Substring(2).Trim();
                    if (!Int32.TryParse(groupNumber, out groupID))
                        groupID = 0;
                }
            }

            /// <summary>
            /// Declared without override, so it is reached through Group-typed references such as
            /// the senders' groups[item]. Example: main group 3 named "Drinks" gives "8303NDrinks"
            /// plus padding and CR; sub-group 7 under group 3 gives "8107L03N" followed by the
            /// name.
            /// </summary>
            public string ToString()
            {
                string retStr = "";
                if (isMain == 1)
                {
                    retStr = String.Format("83{0:d2}N{1}\r", groupID, descriptor);
                }
                else
                {
                    retStr = String.Format("81{0:d2}L{1:d2}N{2}\r", groupID, parentID, descriptor);
                }
                if (driverID == 9 || driverID == 10)
                {
                    if (isMain == 1)
                    {
                        retStr = String.Format("120,{0},{1},00\r\n", groupID, descriptor);
                    }
                    else
                    {
                        retStr = String.Format("121,{0},{1},00,{2},00,0000,00000000,00000000\r\n", groupID, descriptor, parentID);
                    }
                }

                return retStr;
            }
        }

        public class Groups : List<Group>
        {
            /// <summary>
            /// Numbers the groups 1..n in list order, then resolves parents in a second pass, so a
            /// parent listed later still hands over its new number. E.g. [sub-group 001002, main
            /// 001] gives the sub-group 1, the main group 2 and the sub-group a parentID of 2. Find
            /// takes the first group with a matching code; no match leaves parentID 0.
            /// </summary>
            public void ReAssignID()
            {
                for (int i = 0; i < this.Count; i++)
                {
                    this[i].groupID = i + 1;
                }

                for (int i = 0; i < this.Count; i++)
                {
                    int parID = 0;
                    var par = this.Find(item => item.groupCode == this[i].parent);
                    if (par != null)
                        parID = par.groupID;

                    this[i].parentID = parID;
                }
            }

            /// <summary>
            /// Keeps groupID as parsed from the name prefix for drivers 9 and 10 and only resolves
            /// parentID from the parent code.
            /// </summary>
            public void ReAssignIDDX()
            {
                for (int i = 0; i < this.Count; i++)
                {
                    int parID = 0;
                    var par = this.Find(item => item.groupCode == this[i].parent);
                    if (par != null)
                        parID = par.groupID;

                    this[i].parentID = parID;
                }
            }
        }

        public class Cashier
        {
            public string cashierNumber = "00";
            public string descriptor = "Name 16";
            public string code = "R4";
        }

        public class Cashiers : List<Cashier> { }
    }
}
