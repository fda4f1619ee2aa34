/*
 * Converts a text line into single-byte glyph codes, choosing each Arabic letter's code from one
 * of four tables according to its position in its word. GetBytes splits the trimmed line on spaces
 * and passes each word to GetWordBytes. GetWordBytes first collapses lam-alef pairs to "|", then
 * sets the shared position field for each character before GetSymbol looks it up. Any successful
 * lookup sets needReverse, which reverses that word and, from then on, makes GetBytes add words to
 * the front of the line. The result is cut to the trimmed length and padded with zero bytes to the
 * original length.
 */
namespace UniwellECR
{
    using System;
    using System.Collections.Generic;
    using System.Linq;

    public partial class UniwellECR
    {
        /// <summary>
        /// Helper Class for printing arabic texts
        /// </summary>
        internal class Arabic
        {
            /// <summary>
            /// contains arabic chars in normal form
            /// </summary>
            private Dictionary<string, byte> last;

            /// <summary>
            /// contains arabic chars in middle form
            /// </summary>
            private Dictionary<string, byte> middle;

            /// <summary>
            /// contains arabic chars in first form
            /// </summary>
            private Dictionary<string, byte> first;

            /// <summary>
            /// contains arabic chars in independent form
            /// </summary>
            private Dictionary<string, byte> indep;

            /// <summary>
            /// Position in the word
            /// </summary>
            private Position position;

            /// <summary>
            /// Init dictionaries
            /// </summary>
            public Arabic()
            {
                // Dictionary.Add throws on a duplicate key, so each table must list a key only
                // once. GetSymbol uses 0 to mean "not found", so no entry may map to 0.
                last = new Dictionary<string, byte>();
                middle = new Dictionary<string, byte>();
                first = new Dictionary<string, byte>();
                indep = new Dictionary<string, byte>();

                #region init arrays

                //
                //Last chars
                //

                last.Add("آ", 202);
                last.Add("أ", 194);
                last.Add("ؤ", 220);
                last.Add("إ", 201);
                last.Add("ئ", 253);
                last.Add("ا", 222);
                last.Add("ب", 223);
                last.Add("ة", 203);
                last.Add("ت", 224);
                last.Add("ث", 225);
                last.Add("ج", 226);
                last.Add("ح", 227);
                last.Add("خ", 228);
                last.Add("د", 229);
                last.Add("ذ", 230);
                last.Add("ر", 231);
                last.Add("ز", 232);
                last.Add("س", 233);
                last.Add("ش", 234);
                last.Add("ص", 235);
                last.Add("ض", 236);
                last.Add("ط", 237);
                last.Add("ظ", 238);
                last.Add("ع", 239);
                last.Add("غ", 240);
                last.Add("ف", 241);
                last.Add("ق", 242);
                last.Add("ك", 243);
                last.Add("ل", 244);
                last.Add("م", 245);
                last.Add("ن", 246);
                last.Add("ه", 247);
                last.Add("و", 248);
                last.Add("ى", 204);
                last.Add("ي", 249);
                // The Arabic-Indic digits have the same code in all four tables, so position does
                // not affect them. They still set needReverse, so "١٢" comes out as the code for ٢
                // followed by the code for ١.
                last.Add("٠", 128);
                last.Add("١", 129);
                last.Add("٢", 130);
                last.Add("٣", 131);
                last.Add("٤", 132);
                last.Add("٥", 133);
                last.Add("٦", 134);
                last.Add("٧", 135);
                last.Add("٨", 136);
                last.Add("٩", 137);
                last.Add("،", 255);
                last.Add("ء", 254);
                // GetSymbol is only ever given one character, so these two-character keys are not
                // matched by lookups. The "|" entry below is what receives the collapsed pairs.
                last.Add("لا", 126);
                last.Add("لإ", 126);
                last.Add("لأ", 126);
                last.Add("لآ", 126);

                // This key is the placeholder that GetWordBytes substitutes for every lam-alef
                // pair. In the first and independent tables the same placeholder has a different
                // code.
                last.Add("|", 126);


                //
                //Middle chars
                //

                middle.Add("آ", 202);
                middle.Add("أ", 194);
                middle.Add("ؤ", 220);
                middle.Add("إ", 201);
                middle.Add("ئ", 252);
                middle.Add("ا", 222);
                middle.Add("ب", 195);
                middle.Add("ة", 203);
                middle.Add("ت", 196);
                middle.Add("ث", 197);
                middle.Add("ج", 198);
                middle.Add("ح", 199);
                middle.Add("خ", 200);
                middle.Add("د", 229);
                middle.Add("ذ", 230);
                middle.Add("ر", 231);
                middle.Add("ز", 232);
                middle.Add("س", 205);
                middle.Add("ش", 206);
                middle.Add("ص", 207);
                middle.Add("ض", 208);
                middle.Add("ط", 209);
                middle.Add("ظ", 210);
                middle.Add("ع", 211);
                middle.Add("غ", 212);
                middle.Add("ف", 213);
                middle.Add("ق", 214);
                middle.Add("ك", 215);
                middle.Add("ل", 216);
                middle.Add("م", 217);
                middle.Add("ن", 218);
                middle.Add("ه", 219);
                middle.Add("و", 248);
                middle.Add("ى", 204);
                middle.Add("ي", 221);
                middle.Add("٠", 128);
                middle.Add("١", 129);
                middle.Add("٢", 130);
                middle.Add("٣", 131);
                middle.Add("٤", 132);
                middle.Add("٥", 133);
                middle.Add("٦", 134);
                middle.Add("٧", 135);
                middle.Add("٨", 136);
                middle.Add("٩", 137);
                middle.Add("،", 255);
                middle.Add("ء", 254);
                middle.Add("لا", 126);
                middle.Add("لإ", 126);
                middle.Add("لأ", 126);
                middle.Add("لآ", 126);

                middle.Add("|", 126);


                //
                //First chars
                //

                first.Add("آ", 174);
                first.Add("أ", 166);
                first.Add("ؤ", 192);
                first.Add("إ", 173);
                first.Add("ئ", 251);
                first.Add("ا", 138);
                first.Add("ب", 167);
                first.Add("ة", 175);
                first.Add("ت", 168);
                first.Add("ث", 169);
                first.Add("ج", 170);
                first.Add("ح", 171);
                first.Add("خ", 172);
                first.Add("د", 145);
                first.Add("ذ", 146);
                first.Add("ر", 147);
                first.Add("ز", 148);
                first.Add("س", 177);
                first.Add("ش", 178);
                first.Add("ص", 179);
                first.Add("ض", 180);
                first.Add("ط", 181);
                first.Add("ظ", 182);
                first.Add("ع", 183);
                first.Add("غ", 184);
                first.Add("ف", 185);
                first.Add("ق", 186);
                first.Add("ك", 187);
                first.Add("ل", 188);
                first.Add("م", 189);
                first.Add("ن", 190);
                first.Add("ه", 191);
                first.Add("و", 164);
                first.Add("ى", 176);
                first.Add("ي", 193);
                first.Add("٠", 128);
                first.Add("١", 129);
                first.Add("٢", 130);
                first.Add("٣", 131);
                first.Add("٤", 132);
                first.Add("٥", 133);
                first.Add("٦", 134);
                first.Add("٧", 135);
                first.Add("٨", 136);
                first.Add("٩", 137);
                first.Add("،", 255);
                first.Add("ء", 254);
                first.Add("لا", 127);
                first.Add("لإ", 127);
                first.Add("لأ", 127);
                first.Add("لآ", 127);

                first.Add("|", 127);


                //
                //Independent chars
                //

                indep.Add("آ", 174);
                indep.Add("أ", 166);
                indep.Add("ؤ", 192);
                indep.Add("إ", 173);
                indep.Add("ئ", 250);
                indep.Add("ا", 138);
                indep.Add("ب", 139);
                indep.Add("ة", 175);
                indep.Add("ت", 140);
                indep.Add("ث", 141);
                indep.Add("ج", 142);
                indep.Add("ح", 143);
                indep.Add("خ", 144);
                indep.Add("د", 145);
                indep.Add("ذ", 146);
                indep.Add("ر", 147);
                indep.Add("ز", 148);
                indep.Add("س", 149);
                indep.Add("ش", 150);
                indep.Add("ص", 151);
                indep.Add("ض", 152);
                indep.Add("ط", 153);
                indep.Add("ظ", 154);
                indep.Add("ع", 155);
                indep.Add("غ", 156);
                indep.Add("ف", 157);
                indep.Add("ق", 158);
                indep.Add("ك", 159);
                indep.Add("ل", 160);
                indep.Add("م", 161);
                indep.Add("ن", 162);
                indep.Add("ه", 163);
                indep.Add("و", 164);
                indep.Add("ى", 176);
                indep.Add("ي", 165);
                indep.Add("٠", 128);
                indep.Add("١", 129);
                indep.Add("٢", 130);
                indep.Add("٣", 131);
                indep.Add("٤", 132);
                indep.Add("٥", 133);
                indep.Add("٦", 134);
                indep.Add("٧", 135);
                indep.Add("٨", 136);
                indep.Add("٩", 137);
                indep.Add("،", 255);
                indep.Add("ء", 254);
                indep.Add("لا", 127);
                indep.Add("لإ", 127);
                indep.Add("لأ", 127);
                indep.Add("لآ", 127);

                indep.Add("|", 127);




                #endregion
            }

            /// <summary>
            /// Need reverse the word before it will be printed
            /// </summary>
            private bool needReverse = false;

            /// <summary>
            /// Word need global reverse
            /// </summary>
            private bool needGlobalReverse = false;

            /// <summary>
            /// convert arabic text to bytes
            /// </summary>
            /// <param name="text">arabic text</param>
            /// <returns>array of bytes</returns>
            public byte[] GetBytes(string text)
            {
                // The original length is kept so that the output can be padded back to it with
                // zero bytes.
                int len = text.Length;
                // Leading and trailing spaces are dropped here, but len still counts them. For
                // example, "  ab" gives [a, b] and then two zero bytes of padding.
                text = text.Trim();
                // Consecutive spaces produce empty words. GetWordBytes("") returns an empty array,
                // so each extra space still contributes one separator byte 32.
                string[] words = text.Split(' ');
                List<byte> bts = new List<byte>();
                // needGlobalReverse is reset once per line and needReverse once per word. Both are
                // instance fields, so one instance must not run two conversions at the same time.
                needGlobalReverse = false;
                byte[] bytes;
                foreach (string word in words)
                {
                    needReverse = false;

                    bytes = GetWordBytes(word);

                    if (needReverse)
                        needGlobalReverse = true;

                    // Once any word maps to Arabic glyphs, this word and every later word are
                    // added to the front, so the line reads right to left.
                    if (needGlobalReverse)
                    {
                        // The separator is inserted first and the word is then inserted in front
                        // of it, giving [word, 32, earlier words...]. For example, "abc بيت" gives
                        // [reversed بيت codes, 32, a, b, c, 32]. The count of 8 is then cut to the
                        // trimmed length of 7.
                        bts.Insert(0, 32);
                        // The word is converted a second time here. The earlier result only sets
                        // needReverse.
                        bts.InsertRange(0, GetWordBytes(word));
                    }
                    else
                    {
                        // Words before the first Arabic word keep their left-to-right order, each
                        // followed by a separator.
                        bts.AddRange(GetWordBytes(word));
                        bts.Add(32);
                    }
                }
                // Cuts the output back to the trimmed text length, which removes the trailing
                // space. If the ligature "|" substitution makes the output shorter than that
                // length, nothing is cut.
                if (bts.Count > text.Length)
                    bts.RemoveRange(text.Length, bts.Count - text.Length);
                // This pads the output with zero bytes up to the untrimmed input length. In the
                // common case the result is exactly that long.
                bts.AddRange(new byte[len - bts.Count]);
                return bts.ToArray();
            }

            /// <summary>
            /// Convert word to bytes
            /// </summary>
            /// <param name="text">text</param>
            /// <returns>array of bytes</returns>
            public byte[] GetWordBytes(string text)
            {
                string s = "";

                // Lam-alef pairs become the single placeholder "|", which maps to the shared
                // ligature glyph in each table.
                text = text.Replace("لا", "|");
                text = text.Replace("لإ", "|");
                text = text.Replace("لأ", "|");
                text = text.Replace("لآ", "|");

                byte[] b = new byte[text.Length];

                List<byte> lst = new List<byte>();

                // st is always 0 and e is the last index. An empty word gives e = -1, so the loop
                // body never runs.
                int e = text.Length - 1;
                int st = 0;
                byte bt;

                #region define position in word

                for (int j = st; j <= e; j++)
                {
                    if (j == st)
                    {
                        // Positions are judged only by the neighbouring chars. A single-character
                        // word takes the independent form.
                        position = (j == e || text[j + 1] == ' ') ? Position.Indep : Position.First;
                    }
                    else if (j == e)
                    {
                        // A final letter after one of the IsGhost characters cannot connect
                        // backwards, so it takes the independent form. In "دار", the final ر
                        // follows ا and becomes Indep, while ا, which follows د, becomes First.
                        position = (text[j - 1] == ' ' || IsGhost(text[j - 1])) ? Position.Indep : Position.Last;
                    }
                    else
                    {
                        // After GetBytes has split on spaces, a word contains no spaces, so only
                        // the last of these four tests can match. The space cases apply only when
                        // GetWordBytes is called directly with a multi-word string.
                        if ((text[j + 1] == ' ') && (text[j - 1] == ' '))
                        {
                            position = Position.Indep;
                        }
                        if ((text[j - 1] != ' ') && (text[j + 1] == ' '))
                        {
                            // After a letter that does not join forward, the next letter takes its
                            // initial form.
                            if (this.IsGhost(text[j - 1]))
                                position = Position.First;
                            else
                                position = Position.Last;
                        }
                        if ((text[j - 1] == ' ') && (text[j + 1] != ' '))
                        {
                            position = Position.First;
                        }
                        // Of the four tests, the one that matches last wins. For "بيت", the middle
                        // ي follows a joining letter, so it takes the Middle form, between First
                        // for ب and Last for ت.
                        if ((text[j - 1] != ' ') && (text[j + 1] != ' '))
                        {
                            if (IsGhost(text[j - 1]))
                                position = Position.First;
                            else
                                position = Position.Middle;
                        }
                    }


                    // GetSymbol reads the position field set just above, so the position must be
                    // decided before each lookup.
                    bt = GetSymbol(text[j].ToString());
                    if (bt != 0)
                    {
                        lst.Add(bt);
                    }
                    else
                    {
                        // Characters missing from the table pass through as their low byte.
                        lst.Add((byte)text[j]);
                    }

                }

                #endregion

                // Any mapped glyph reverses the whole word so it prints visually right to left.
                if (needReverse)
                    lst.Reverse();

                // A word with no table hits, such as Latin text, returns its characters' low bytes
                // in their original order.
                return lst.ToArray();
            }

            /// <summary>
            /// Convert symbol to bytes
            /// </summary>
            /// <param name="s">char</param>
            /// <returns>symbol in bytes</returns>
            private byte GetSymbol(string s)
            {
                // Every successful lookup sets needReverse, which GetBytes then also uses to
                // detect Arabic text.
                switch (position)
                {
                    // Every case follows the same pattern: on a hit it sets needReverse and
                    // returns the table value; on a miss it breaks through to the 0 result.
                    case Position.Last:
                        if (last.ContainsKey(s))
                        {
                            needReverse = true;
                            return last[s];
                        }
                        break;
                    case Position.Middle:
                        if (middle.ContainsKey(s))
                        {
                            needReverse = true;
                            return middle[s];
                        }
                        break;
                    case Position.First:
                        if (first.ContainsKey(s))
                        {
                            needReverse = true;
                            return first[s];
                        }
                        break;
                    case Position.Indep:
                        if (indep.ContainsKey(s))
                        {
                            needReverse = true;
                            return indep[s];
                        }
                        break;
                }
                // 0 signals a miss. GetWordBytes then writes the character's own low byte instead.
                return 0;
            }

            /// <summary>
            /// Chars that looks like arabic chars, but it is not
            /// </summary>
            /// <param name="c">char that is followed by the required one</param>
            /// <returns>true if char isn't arabic</returns>
            private bool IsGhost(char c)
            {
                // The listed letters do not join to the following letter, so the next letter
                // restarts in its first or independent form. Spaces are part of the searched
                // string, so a space character also returns true.
                return "د ذ ر ز و ؤ آ أ إ ا |".Contains(c.ToString());
            }

            /// <summary>
            /// Position in word
            /// </summary>
            private enum Position
            { Last, Middle, First, Indep };
        }
    }
}
