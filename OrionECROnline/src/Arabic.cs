/*
 * Turns text into one byte per character for a device, choosing for each Arabic letter,
 * Arabic-Indic digit, comma, hamza and lam-alef pair one of four byte tables by where the letter
 * stands in its word. GetBytes splits the trimmed text into words and passes each to GetWordBytes.
 * GetWordBytes picks a Position for each character from its neighbours, and GetSymbol looks the
 * character up in the matching table; the two share the position and needReverse fields. A word
 * with any table hit is reversed, and from the first such word on, later words go in front of
 * earlier ones. Characters outside the tables pass through as their low byte.
 */
using System;
using System.Collections.Generic;
using System.Linq;

namespace OrionECROnline
{
    public partial class OrionECROnline
    {
        /// <summary>
        /// One instance keeps per-call state in position and the two reverse flags, so calls on the
        /// same instance must not overlap.
        /// </summary>
        internal class Arabic
        {
            /// <summary>
            /// Forms for a letter that ends a run joined to the letter before it; the keys also
            /// include the lam-alef pairs and the '|' that GetWordBytes puts in their place.
            /// </summary>
            private Dictionary<string, byte> last;
            /// <summary>
            /// Forms for a letter joined to letters on both sides.
            /// </summary>
            private Dictionary<string, byte> middle;
            /// <summary>
            /// Forms for a letter that starts a joined run, which GetWordBytes also chooses after a
            /// letter in IsGhost's list.
            /// </summary>
            private Dictionary<string, byte> first;
            /// <summary>
            /// Forms for a letter that stands alone.
            /// </summary>
            private Dictionary<string, byte> indep;
            /// <summary>
            /// Set by GetWordBytes for the current character just before GetSymbol reads it; it is
            /// GetSymbol's only input for choosing a table.
            /// </summary>
            private Position position;
            /// <summary>
            /// Set by GetSymbol on any table hit and cleared by GetBytes before each word;
            /// GetWordBytes reverses the word's bytes when it is set.
            /// </summary>
            private bool needReverse = false;
            /// <summary>
            /// Once true within a GetBytes call, every later word goes to the front of the result
            /// instead of the end.
            /// </summary>
            private bool needGlobalReverse = false;

            /// <summary>
            /// All four tables get the same keys. Digits, comma and hamza map to the same byte in
            /// every table, so only letters and the lam-alef entries change with position. Add
            /// throws on a duplicate key, so each key may appear once per table.
            /// </summary>
            public Arabic()
            {
                last = new Dictionary<string, byte>();
                middle = new Dictionary<string, byte>();
                first = new Dictionary<string, byte>();
                indep = new Dictionary<string, byte>();

                // Последняя буква
                last.Add("آ", 0xca); last.Add("أ", 0xc2); last.Add("ؤ", 0xdc); last.Add("إ", 0xc9);
                last.Add("ئ", 0xfd); last.Add("ا", 0xde); last.Add("ب", 0xdf); last.Add("ة", 0xcb);
                last.Add("ت", 0xe0); last.Add("ث", 0xe1); last.Add("ج", 0xe2); last.Add("ح", 0xe3);
                last.Add("خ", 0xe4); last.Add("د", 0xe5); last.Add("ذ", 0xe6); last.Add("ر", 0xe7);
                last.Add("ز", 0xe8); last.Add("س", 0xe9); last.Add("ش", 0xea); last.Add("ص", 0xeb);
                last.Add("ض", 0xec); last.Add("ط", 0xed); last.Add("ظ", 0xee); last.Add("ع", 0xef);
                last.Add("غ", 0xf0); last.Add("ف", 0xf1); last.Add("ق", 0xf2); last.Add("ك", 0xf3);
                last.Add("ل", 0xf4); last.Add("م", 0xf5); last.Add("ن", 0xf6); last.Add("ه", 0xf7);
                last.Add("و", 0xf8); last.Add("ى", 0xcc); last.Add("ي", 0xf9);
                last.Add("٠", 0x80); last.Add("١", 0x81); last.Add("٢", 0x82); last.Add("٣", 0x83);
                last.Add("٤", 0x84); last.Add("٥", 0x85); last.Add("٦", 0x86); last.Add("٧", 0x87);
                last.Add("٨", 0x88); last.Add("٩", 0x89); last.Add("،", 0xff); last.Add("ء", 0xfe);
                last.Add("لا", 0x7e); last.Add("لإ", 0x7e); last.Add("لأ", 0x7e); last.Add("لآ", 0x7e);
                // The '|' key is the one a lam-alef pair reaches, because GetWordBytes swaps each
                // pair for '|' and then looks up one character at a time.
                last.Add("|", 0x7e);

                // Средняя буква
                middle.Add("آ", 0xca); middle.Add("أ", 0xc2); middle.Add("ؤ", 0xdc); middle.Add("إ", 0xc9);
                middle.Add("ئ", 0xfc); middle.Add("ا", 0xde); middle.Add("ب", 0xc3); middle.Add("ة", 0xcb);
                middle.Add("ت", 0xc4); middle.Add("ث", 0xc5); middle.Add("ج", 0xc6); middle.Add("ح", 0xc7);
                middle.Add("خ", 0xc8); middle.Add("د", 0xe5); middle.Add("ذ", 0xe6); middle.Add("ر", 0xe7);
                middle.Add("ز", 0xe8); middle.Add("س", 0xcd); middle.Add("ش", 0xce); middle.Add("ص", 0xcf);
                middle.Add("ض", 0xd0); middle.Add("ط", 0xd1); middle.Add("ظ", 0xd2); middle.Add("ع", 0xd3);
                middle.Add("غ", 0xd4); middle.Add("ف", 0xd5); middle.Add("ق", 0xd6); middle.Add("ك", 0xd7);
                middle.Add("ل", 0xd8); middle.Add("م", 0xd9); middle.Add("ن", 0xda); middle.Add("ه", 0xdb);
                middle.Add("و", 0xf8); middle.Add("ى", 0xcc); middle.Add("ي", 0xdd);
                middle.Add("٠", 0x80); middle.Add("١", 0x81); middle.Add("٢", 0x82); middle.Add("٣", 0x83);
                middle.Add("٤", 0x84); middle.Add("٥", 0x85); middle.Add("٦", 0x86); middle.Add("٧", 0x87);
                middle.Add("٨", 0x88); middle.Add("٩", 0x89); middle.Add("،", 0xff); middle.Add("ء", 0xfe);
                middle.Add("لا", 0x7e); middle.Add("لإ", 0x7e); middle.Add("لأ", 0x7e); middle.Add("لآ", 0x7e);
                middle.Add("|", 0x7e);

                // Первая буква
                first.Add("آ", 0xae); first.Add("أ", 0xa6); first.Add("ؤ", 0xc0); first.Add("إ", 0xad);
                first.Add("ئ", 0xfb); first.Add("ا", 0x8a); first.Add("ب", 0xa7); first.Add("ة", 0xaf);
                first.Add("ت", 0xa8); first.Add("ث", 0xa9); first.Add("ج", 0xaa); first.Add("ح", 0xab);
                first.Add("خ", 0xac); first.Add("د", 0x91); first.Add("ذ", 0x92); first.Add("ر", 0x93);
                first.Add("ز", 0x94); first.Add("س", 0xb1); first.Add("ش", 0xb2); first.Add("ص", 0xb3);
                first.Add("ض", 0xb4); first.Add("ط", 0xb5); first.Add("ظ", 0xb6); first.Add("ع", 0xb7);
                first.Add("غ", 0xb8); first.Add("ف", 0xb9); first.Add("ق", 0xba); first.Add("ك", 0xbb);
                first.Add("ل", 0xbc); first.Add("م", 0xbd); first.Add("ن", 0xbe); first.Add("ه", 0xbf);
                first.Add("و", 0xa4); first.Add("ى", 0xb0); first.Add("ي", 0xc1);
                first.Add("٠", 0x80); first.Add("١", 0x81); first.Add("٢", 0x82); first.Add("٣", 0x83);
                first.Add("٤", 0x84); first.Add("٥", 0x85); first.Add("٦", 0x86); first.Add("٧", 0x87);
                first.Add("٨", 0x88); first.Add("٩", 0x89); first.Add("،", 0xff); first.Add("ء", 0xfe);
                first.Add("لا", 0x7f); first.Add("لإ", 0x7f); first.Add("لأ", 0x7f); first.Add("لآ", 0x7f);
                first.Add("|", 0x7f);

                // Отдельная (Индивидуальная) буква
                indep.Add("آ", 0xae); indep.Add("أ", 0xa6); indep.Add("ؤ", 0xc0); indep.Add("إ", 0xad);
                indep.Add("ئ", 0xfa); indep.Add("ا", 0x8a); indep.Add("ب", 0x8b); indep.Add("ة", 0xaf);
                indep.Add("ت", 0x8c); indep.Add("ث", 0x8d); indep.Add("ج", 0x8e); indep.Add("ح", 0x8f);
                indep.Add("خ", 0x90); indep.Add("د", 0x91); indep.Add("ذ", 0x92); indep.Add("ر", 0x93);
                indep.Add("ز", 0x94); indep.Add("س", 0x95); indep.Add("ش", 0x96); indep.Add("ص", 0x97);
                indep.Add("ض", 0x98); indep.Add("ط", 0x99); indep.Add("ظ", 0x9a); indep.Add("ع", 0x9b);
                indep.Add("غ", 0x9c); indep.Add("ف", 0x9d); indep.Add("ق", 0x9e); indep.Add("ك", 0x9f);
                indep.Add("ل", 0xa0); indep.Add("م", 0xa1); indep.Add("ن", 0xa2); indep.Add("ه", 0xa3);
                indep.Add("و", 0xa4); indep.Add("ى", 0xb0); indep.Add("ي", 0xa5);
                indep.Add("٠", 0x80); indep.Add("١", 0x81); indep.Add("٢", 0x82); indep.Add("٣", 0x83);
                indep.Add("٤", 0x84); indep.Add("٥", 0x85); indep.Add("٦", 0x86); indep.Add("٧", 0x87);
                indep.Add("٨", 0x88); indep.Add("٩", 0x89); indep.Add("،", 0xff); indep.Add("ء", 0xfe);
                indep.Add("لا", 0x7f); indep.Add("لإ", 0x7f); indep.Add("لأ", 0x7f); indep.Add("لآ", 0x7f);
                indep.Add("|", 0x7f);
            }

            /// <summary>
            /// Returns exactly as many bytes as the untrimmed input has characters. The trimmed
            /// words are encoded, one extra separator is dropped, and the rest is filled with zero
            /// bytes. A null text throws at the first line.
            /// </summary>
            public byte[] GetBytes(string text)
            {

                // The length is taken before trimming so the zero padding below restores the
                // caller's full field width; a 40-character padded name gives 40 bytes.
                int len = text.Length;
                text = text.Trim();
                // Splitting on single spaces yields empty words for runs of spaces, and each empty
                // word still adds a separator, so inner spacing is kept.
                var words = text.Split(' ');
                List<byte> result = new List<byte>();
                // Цикл по словам
                needGlobalReverse = false;

                foreach (string word in words)
                {
                    // Reset for each word so the check below sees only this word's table hits.
                    needReverse = false;
                    // This first encoding only decides whether the word has mapped characters; the
                    // branches below encode the word again.
                    byte[] data = GetWordBytes(word);
                    if (needReverse)
                        needGlobalReverse = true;

                    // From the first word with a mapped character on, each word and a separator go
                    // to the front; plain words before it stay in order. Example: words A, then
                    // Arabic B, then C give C, space, B, space, A, space, and the trailing space
                    // is then dropped.
                    if (needGlobalReverse)
                    {
                        result.Insert(0, (byte)' ');
                        result.InsertRange(0, GetWordBytes(word));

                    }
                    else
                    {
                        result.AddRange(GetWordBytes(word));
                        result.Add((byte)' ');
                    }
                }
                // Drops the extra trailing separator so the result is as long as the trimmed text.
                // A lam-alef ligature takes one byte for two characters, so the list can be
                // shorter, and then nothing is removed.
                if (result.Count > text.Length)
                    result.RemoveRange(text.Length, result.Count - text.Length);
                // Zero bytes fill the result up to the original length, standing in for trimmed
                // spaces and for the bytes saved by lam-alef pairs.
                result.AddRange(new byte[len - result.Count]);
                return result.ToArray();
            }

            /// <summary>
            /// Encodes one word. Lam-alef pairs become '|', each character gets a Position from its
            /// neighbours, and the bytes are reversed if any character was found in a table.
            /// Example 'باب': the first ب is First and ا is Middle. The last ب is Indep, because ا
            /// is in IsGhost's list.
            /// </summary>
            public byte[] GetWordBytes(string text)
            {
                // Pairs are replaced before positions are worked out. The '|' then counts as one
                // character, and because it is in IsGhost's list, the letter after it starts a new
                // run.
                text = text.Replace("لا", "|");
                text = text.Replace("لإ", "|");
                text = text.Replace("لأ", "|");
                text = text.Replace("لآ", "|");

                // Inside this method last and first are indexes; they hide the tables of the same
                // names, which only GetSymbol reads.
                int last = text.Length - 1;
                int first = 0;
                byte result;

                List<byte> list = new List<byte>();

                for (int i = first; i <= last; i++)
                {
                    // A one-character word, or a character followed by a space, stands alone.
                    if (i == first)
                    {
                        position = (i == last || text[i + 1] == ' ') ? Position.Indep : Position.First;
                    }
                    else if (i == last)
                    {
                        // The final character takes the Last form only if the character before it
                        // is neither a space nor in IsGhost's list.
                        position = (text[i - 1] == ' ' || IsGhost(text[i - 1])) ? Position.Indep : Position.Last;
                    }
                    else
                    {
                        // The four tests below cover every combination of a space or a non-space
                        // on each side, so position is always set before GetSymbol reads it.
                        if (text[i + 1] == ' ' && text[i - 1] == ' ')
                        {
                            position = Position.Indep;
                        }
                        // With a space after it, a letter that follows an IsGhost character gets
                        // the First form; otherwise it gets Last.
                        if (text[i - 1] != ' ' && text[i + 1] == ' ')
                        {
                            if (IsGhost(text[i - 1]))
                                position = Position.First;
                            else
                                position = Position.Last;
                        }
                        if (text[i - 1] == ' ' && text[i + 1] != ' ')
                        {
                            position = Position.First;
                        }
                        // Between two non-space characters a letter is Middle, or First when the
                        // previous character is in IsGhost's list.
                        if (text[i - 1] != ' ' && text[i + 1] != ' ')
                        {
                            if (IsGhost(text[i - 1]))
                                position = Position.First;
                            else
                                position = Position.Middle;
                        }
                    }

                    // GetSymbol returns 0 on a miss, and no table holds 0, so a 0 here always
                    // means the character is not in the table.
                    result = GetSymbol(text[i].ToString());
                    if (result != 0)
                    {
                        list.Add(result);
                    }
                    else
                    {
                        // Characters outside the tables, such as Latin letters and digits, are
                        // cast to their low byte, which leaves ASCII unchanged.
                        list.Add((byte)text[i]);
                    }
                }
                // Only words with a table hit are reversed. 'abc' stays as it is, while a word
                // mixing Latin letters with an Arabic-Indic digit is reversed as a whole.
                if (needReverse)
                    list.Reverse();
                return list.ToArray();
            }

            /// <summary>
            /// Looks the one-character string up in the table chosen by the position field. Every
            /// hit also sets needReverse as a side effect, which the callers read after the call.
            /// </summary>
            private byte GetSymbol(string s)
            {
                byte res;
                switch (position)
                {
                    case Position.Last:
                        if (last.TryGetValue(s, out res))
                        {
                            needReverse = true;
                            return res;
                        }
                        break;
                    case Position.Middle:
                        if (middle.TryGetValue(s, out res))
                        {
                            needReverse = true;
                            return res;
                        }
                        break;
                    case Position.First:
                        if (first.TryGetValue(s, out res))
                        {
                            needReverse = true;
                            return res;
                        }
                        break;
                    case Position.Indep:
                        if (indep.TryGetValue(s, out res))
                        {
                            needReverse = true;
                            return res;
                        }
                        break;
                }
                return 0x0;
            }

            /// <summary>
            /// Characters after which the next letter starts a new run: the listed letters and the
            /// lam-alef marker '|'. Because the list separates its entries with spaces, the space
            /// also counts.
            /// </summary>
            private bool IsGhost(char c)
            {
                return ("د ذ ر ز و ؤ آ أ إ ا |".Contains(c));
            }

            /// <summary>
            /// Last, Middle, First and Indep select the last, middle, first and indep tables in
            /// GetSymbol.
            /// </summary>
            private enum Position
            {
                Last, Middle, First, Indep
            }
        }
    }
}
