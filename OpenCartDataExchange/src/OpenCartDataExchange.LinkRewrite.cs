/*
 * Builds URL-friendly slugs from free text and defines the catalog data classes that the exchange
 * fills from database rows, per-item text files and JSON answers. GetLinkRewrite runs one fixed
 * chain of string replacements (punctuation, then Latin, Greek and Cyrillic letters), lowercases
 * the result and hands it to GetUtf8String for a final re-encoding pass. CatalogItemBase copies
 * DataRow columns into same-named public fields by reflection, and ItemDescriptions loads
 * per-language names and meta texts from tab-separated files under the shared textFolder, keyed by
 * the values of the shared langDict. OCAnswer.SetObject deserializes a JSON result and stores it
 * in the shared catalog, in the field whose name is the lowercased type name; the Catalog
 * constructor pre-creates every list so that no field starts null. The static langID supplies the
 * default language of each new Order_Status.
 */
using System;
using System.Data;
using System.Collections.Generic;
using System.Text;
using System.IO;

using System.Windows.Forms;

using TelbebexRO;

using Telbebex.CommonLibrary;

using System.Reflection;

namespace OpenCartDataExchange
{
    public partial class OpenCartDataExchange : JalreTia.DeviceServer
    {
        /// <summary>
        /// Produces a slug by running one Replace call after another over the whole string, with no
        /// regex. Because each step sees the output of all earlier steps, the order of the calls
        /// decides the result: multi-character patterns such as ", " or " / " must come before
        /// their single-character parts, or they would never match. Characters missing from every
        /// table pass through untouched to the lowercasing and re-encoding steps at the end. Runs
        /// of hyphens are neither collapsed nor trimmed, so "A - B" ends up as "a---b".
        /// </summary>
        public static string GetLinkRewrite(string inputString)
        {
            string outputString = inputString;
            // RemoveAccents runs before every table below, so each later Replace works on its
            // output rather than on the raw input.
            outputString = RemoveAccents(outputString);
            // Punctuation followed by a space becomes a single hyphen before bare punctuation and
            // spaces are handled. For example, "Red, Blue" becomes "Red-Blue" here; if the bare
            // "," step (which yields "-") and the space step ran first, the result would be
            // "Red--Blue".
            outputString = outputString.Replace(", ", "-");
            outputString = outputString.Replace(". ", "-");
            // "& " is replaced before the bare "&", but the space in front of the ampersand is
            // left alone. So "Salt & Pepper" becomes "Salt -Pepper" here and "Salt--Pepper" once
            // the space step runs.
            outputString = outputString.Replace("& ", "-");
            outputString = outputString.Replace("&", "-");
            outputString = outputString.Replace("&amp;amp; ", "");
            outputString = outputString.Replace("&amp; ", "");
            outputString = outputString.Replace(": ", "-");
            // A slash with spaces on both sides collapses to one hyphen here. If the bare "/" and
            // space steps below handled it instead, "A / B" would become "A---B" rather than
            // "A-B".
            outputString = outputString.Replace(" / ", "-");
            outputString = outputString.Replace(" % ", "-");
            outputString = outputString.Replace("% ", "-");
            outputString = outputString.Replace(": ", "-");
            outputString = outputString.Replace(" : ", "-");
            outputString = outputString.Replace(":", "-");
            // A full stop followed by a space has already become a hyphen, so the remaining dots,
            // such as those inside numbers, are simply dropped. For example, "Ver. 1.5" becomes
            // "Ver-1.5" and then "Ver-15".
            outputString = outputString.Replace(".", "");
            outputString = outputString.Replace(",", "-");
            // Two spaces become one hyphen before single spaces are converted. Replace works left
            // to right on pairs that do not overlap, so three spaces give "A- B" here and "A--B"
            // after the next step.
            outputString = outputString.Replace("  ", "-");
            outputString = outputString.Replace(" ", "-");
            outputString = outputString.Replace(" ", "-");
            // The non-breaking space U+00A0 also becomes a separator, so text pasted from HTML
            // still splits into words.
            outputString = outputString.Replace("\u00A0", "-");
            outputString = outputString.Replace("/", "-");
            outputString = outputString.Replace("%", "-");
            outputString = outputString.Replace("%", "-");
            outputString = outputString.Replace("ñ", "n");
            outputString = outputString.Replace("'", "-");
            outputString = outputString.Replace("'", "-");
            outputString = outputString.Replace("ß", "b");
            // U+FFFD is the Unicode replacement character that failed decoding leaves in text; it
            // is turned into a separator instead of reaching the URL.
            outputString = outputString.Replace("\uFFFD", "-");
            outputString = outputString.Replace("&#39;", "-");

            // These symbols are removed without a separator. Spaces have already become hyphens by
            // this point, so "Wow! (New)" is "Wow!-(New)" here, then "Wow-New", and finally
            // "wow-new" after lowercasing.
            outputString = outputString.Replace("!", "");
            outputString = outputString.Replace("¡", "");
            outputString = outputString.Replace("¿", "");
            outputString = outputString.Replace("?", "");
            outputString = outputString.Replace("(", "");
            outputString = outputString.Replace(")", "");
            outputString = outputString.Replace("+", "");
            outputString = outputString.Replace("*", "");
            outputString = outputString.Replace("&#39;", "-");
            outputString = outputString.Replace("# ", "-");
            outputString = outputString.Replace("#", "");
            outputString = outputString.Replace("^", "");
            outputString = outputString.Replace("=", "");
            outputString = outputString.Replace("$", "");
            outputString = outputString.Replace("@", "");
            outputString = outputString.Replace("~", "");
            outputString = outputString.Replace("<", "");
            outputString = outputString.Replace(">", "");
            // The backtick is turned into a hyphen, unlike the neighbouring symbols, which are
            // deleted.
            outputString = outputString.Replace("`", "-");
            outputString = outputString.Replace("ß", "b");
            // The Latin tables map each accented or special letter to its base letter and keep its
            // case. Case is unified only by ToLowerInvariant at the end, so the uppercase and
            // lowercase entries both need to be here.
            outputString = outputString.Replace("Œ", "o");
            outputString = outputString.Replace("œ", "o");
            outputString = outputString.Replace("À", "A");
            outputString = outputString.Replace("Á", "A");
            outputString = outputString.Replace("Â", "A");
            outputString = outputString.Replace("Ã", "A");
            outputString = outputString.Replace("Ä", "A");
            outputString = outputString.Replace("Å", "A");
            outputString = outputString.Replace("à", "a");
            outputString = outputString.Replace("á", "a");
            outputString = outputString.Replace("â", "a");
            outputString = outputString.Replace("ã", "a");
            outputString = outputString.Replace("ä", "a");
            outputString = outputString.Replace("å", "a");
            outputString = outputString.Replace("Ā", "A");
            outputString = outputString.Replace("ā", "a");
            outputString = outputString.Replace("Ă", "A");
            outputString = outputString.Replace("ă", "a");
            outputString = outputString.Replace("Ą", "A");
            outputString = outputString.Replace("ą", "a");
            outputString = outputString.Replace("Ç", "C");
            outputString = outputString.Replace("ç", "c");
            outputString = outputString.Replace("Ć", "C");
            outputString = outputString.Replace("ć", "c");
            outputString = outputString.Replace("Ĉ", "C");
            outputString = outputString.Replace("ĉ", "c");
            outputString = outputString.Replace("Ċ", "C");
            outputString = outputString.Replace("ċ", "c");
            outputString = outputString.Replace("Č", "C");
            outputString = outputString.Replace("č", "c");
            outputString = outputString.Replace("Ð", "D");
            outputString = outputString.Replace("ð", "d");
            outputString = outputString.Replace("Ď", "D");
            outputString = outputString.Replace("ď", "d");
            outputString = outputString.Replace("Đ", "D");
            outputString = outputString.Replace("đ", "d");
            outputString = outputString.Replace("È", "E");
            outputString = outputString.Replace("É", "E");
            outputString = outputString.Replace("Ê", "E");
            outputString = outputString.Replace("Ë", "E");
            outputString = outputString.Replace("è", "e");
            outputString = outputString.Replace("é", "e");
            outputString = outputString.Replace("ê", "e");
            outputString = outputString.Replace("ë", "e");
            outputString = outputString.Replace("Ē", "E");
            outputString = outputString.Replace("ē", "e");
            outputString = outputString.Replace("Ĕ", "E");
            outputString = outputString.Replace("ĕ", "e");
            outputString = outputString.Replace("Ė", "E");
            outputString = outputString.Replace("ė", "e");
            outputString = outputString.Replace("Ę", "E");
            outputString = outputString.Replace("ę", "e");
            outputString = outputString.Replace("Ě", "E");
            outputString = outputString.Replace("ě", "e");
            outputString = outputString.Replace("Ĝ", "G");
            outputString = outputString.Replace("ĝ", "g");
            outputString = outputString.Replace("Ğ", "G");
            outputString = outputString.Replace("ğ", "g");
            outputString = outputString.Replace("Ġ", "G");
            outputString = outputString.Replace("ġ", "g");
            outputString = outputString.Replace("Ģ", "G");
            outputString = outputString.Replace("ģ", "g");
            outputString = outputString.Replace("Ĥ", "H");
            outputString = outputString.Replace("ĥ", "h");
            outputString = outputString.Replace("Ħ", "H");
            outputString = outputString.Replace("ħ", "h");
            outputString = outputString.Replace("Ì", "I");
            outputString = outputString.Replace("Í", "I");
            outputString = outputString.Replace("Î", "I");
            outputString = outputString.Replace("Ï", "I");
            outputString = outputString.Replace("ì", "i");
            outputString = outputString.Replace("í", "i");
            outputString = outputString.Replace("î", "i");
            outputString = outputString.Replace("ï", "i");
            outputString = outputString.Replace("Ĩ", "I");
            outputString = outputString.Replace("ĩ", "i");
            outputString = outputString.Replace("Ī", "I");
            outputString = outputString.Replace("ī", "i");
            outputString = outputString.Replace("Ĭ", "I");
            outputString = outputString.Replace("ĭ", "i");
            outputString = outputString.Replace("Į", "I");
            outputString = outputString.Replace("į", "i");
            outputString = outputString.Replace("İ", "I");
            outputString = outputString.Replace("ı", "i");
            outputString = outputString.Replace("Ĵ", "J");
            outputString = outputString.Replace("ĵ", "j");
            outputString = outputString.Replace("Ķ", "K");
            outputString = outputString.Replace("ķ", "k");
            outputString = outputString.Replace("ĸ", "k");
            outputString = outputString.Replace("Ĺ", "L");
            outputString = outputString.Replace("ĺ", "l");
            outputString = outputString.Replace("Ļ", "L");
            outputString = outputString.Replace("ļ", "l");
            outputString = outputString.Replace("Ľ", "L");
            outputString = outputString.Replace("ľ", "l");
            outputString = outputString.Replace("Ŀ", "L");
            outputString = outputString.Replace("ŀ", "l");
            outputString = outputString.Replace("Ł", "L");
            outputString = outputString.Replace("ł", "l");
            outputString = outputString.Replace("Ñ", "N");
            outputString = outputString.Replace("ñ", "n");
            outputString = outputString.Replace("Ń", "N");
            outputString = outputString.Replace("ń", "n");
            outputString = outputString.Replace("Ņ", "N");
            outputString = outputString.Replace("ņ", "n");
            outputString = outputString.Replace("Ň", "N");
            outputString = outputString.Replace("ň", "n");
            outputString = outputString.Replace("ŉ", "n");
            outputString = outputString.Replace("Ŋ", "N");
            outputString = outputString.Replace("ŋ", "n");
            outputString = outputString.Replace("Ò", "O");
            outputString = outputString.Replace("Ó", "O");
            outputString = outputString.Replace("Ô", "O");
            outputString = outputString.Replace("Õ", "O");
            outputString = outputString.Replace("Ö", "O");
            outputString = outputString.Replace("Ø", "O");
            outputString = outputString.Replace("ò", "o");
            outputString = outputString.Replace("ó", "o");
            outputString = outputString.Replace("ô", "o");
            outputString = outputString.Replace("õ", "o");
            outputString = outputString.Replace("ö", "o");
            outputString = outputString.Replace("ø", "o");
            outputString = outputString.Replace("Ō", "O");
            outputString = outputString.Replace("ō", "o");
            outputString = outputString.Replace("Ŏ", "O");
            outputString = outputString.Replace("ŏ", "o");
            outputString = outputString.Replace("Ő", "O");
            outputString = outputString.Replace("ő", "o");
            outputString = outputString.Replace("Ŕ", "R");
            outputString = outputString.Replace("ŕ", "r");
            outputString = outputString.Replace("Ŗ", "R");
            outputString = outputString.Replace("ŗ", "r");
            outputString = outputString.Replace("Ř", "R");
            outputString = outputString.Replace("ř", "r");
            outputString = outputString.Replace("Ś", "S");
            outputString = outputString.Replace("ś", "s");
            outputString = outputString.Replace("Ŝ", "S");
            outputString = outputString.Replace("ŝ", "s");
            outputString = outputString.Replace("Ş", "S");
            outputString = outputString.Replace("ş", "s");
            outputString = outputString.Replace("Š", "S");
            outputString = outputString.Replace("š", "s");
            outputString = outputString.Replace("ſ", "s");
            outputString = outputString.Replace("Ţ", "T");
            outputString = outputString.Replace("ţ", "t");
            outputString = outputString.Replace("Ť", "T");
            outputString = outputString.Replace("ť", "t");
            outputString = outputString.Replace("Ŧ", "T");
            outputString = outputString.Replace("ŧ", "t");
            outputString = outputString.Replace("Ù", "U");
            outputString = outputString.Replace("Ú", "U");
            outputString = outputString.Replace("Û", "U");
            outputString = outputString.Replace("Ü", "U");
            outputString = outputString.Replace("ù", "u");
            outputString = outputString.Replace("ú", "u");
            outputString = outputString.Replace("û", "u");
            outputString = outputString.Replace("ü", "u");
            outputString = outputString.Replace("Ũ", "U");
            outputString = outputString.Replace("ũ", "u");
            outputString = outputString.Replace("Ū", "U");
            outputString = outputString.Replace("ū", "u");
            outputString = outputString.Replace("Ŭ", "U");
            outputString = outputString.Replace("ŭ", "u");
            outputString = outputString.Replace("Ů", "U");
            outputString = outputString.Replace("ů", "u");
            outputString = outputString.Replace("Ű", "U");
            outputString = outputString.Replace("ű", "u");
            outputString = outputString.Replace("Ų", "U");
            outputString = outputString.Replace("ų", "u");
            outputString = outputString.Replace("Ŵ", "W");
            outputString = outputString.Replace("ŵ", "w");
            outputString = outputString.Replace("Ý", "Y");
            outputString = outputString.Replace("ý", "y");
            outputString = outputString.Replace("ÿ", "y");
            outputString = outputString.Replace("Ŷ", "Y");
            outputString = outputString.Replace("ŷ", "y");
            outputString = outputString.Replace("Ÿ", "Y");
            outputString = outputString.Replace("Ź", "Z");
            outputString = outputString.Replace("ź", "z");
            outputString = outputString.Replace("Ż", "Z");
            outputString = outputString.Replace("ż", "z");
            outputString = outputString.Replace("Ž", "Z");
            outputString = outputString.Replace("ž", "z");
            // Greek lowercase letters map to single Latin letters, except θ, χ and ψ, which become
            // the two-letter groups "th", "ch" and "ps".
            outputString = outputString.Replace("α", "a");
            outputString = outputString.Replace("β", "b");
            outputString = outputString.Replace("γ", "g");
            outputString = outputString.Replace("δ", "d");
            outputString = outputString.Replace("ε", "e");
            outputString = outputString.Replace("ζ", "z");
            outputString = outputString.Replace("η", "h");
            outputString = outputString.Replace("θ", "th");
            outputString = outputString.Replace("ι", "i");
            outputString = outputString.Replace("κ", "k");
            outputString = outputString.Replace("λ", "l");
            outputString = outputString.Replace("μ", "m");
            outputString = outputString.Replace("ν", "n");
            outputString = outputString.Replace("ξ", "x");
            outputString = outputString.Replace("ο", "o");
            outputString = outputString.Replace("π", "p");
            outputString = outputString.Replace("ρ", "r");
            outputString = outputString.Replace("σ", "s");
            outputString = outputString.Replace("τ", "t");
            outputString = outputString.Replace("υ", "y");
            outputString = outputString.Replace("φ", "f");
            outputString = outputString.Replace("χ", "ch");
            outputString = outputString.Replace("ψ", "ps");
            outputString = outputString.Replace("ω", "w");
            // Greek capitals map to Latin capitals; the digraphs come out in mixed case, such as
            // "Th", and are lowercased later.
            outputString = outputString.Replace("Α", "A");
            outputString = outputString.Replace("Β", "B");
            outputString = outputString.Replace("Γ", "G");
            outputString = outputString.Replace("Δ", "D");
            outputString = outputString.Replace("Ε", "E");
            outputString = outputString.Replace("Ζ", "Z");
            outputString = outputString.Replace("Η", "H");
            outputString = outputString.Replace("Θ", "Th");
            outputString = outputString.Replace("Ι", "I");
            outputString = outputString.Replace("Κ", "K");
            outputString = outputString.Replace("Λ", "L");
            outputString = outputString.Replace("Μ", "M");
            outputString = outputString.Replace("Ξ", "X");
            outputString = outputString.Replace("Ο", "O");
            outputString = outputString.Replace("Π", "P");
            outputString = outputString.Replace("Ρ", "R");
            outputString = outputString.Replace("Σ", "S");
            outputString = outputString.Replace("Τ", "T");
            outputString = outputString.Replace("Υ", "Y");
            outputString = outputString.Replace("Φ", "F");
            outputString = outputString.Replace("Χ", "Ch");
            outputString = outputString.Replace("Ψ", "Ps");
            outputString = outputString.Replace("Ω", "W");
            // Greek vowels with an accent, and the forms with a diaeresis and the final sigma
            // below, are listed separately, because Replace matches exact characters and the
            // plain-vowel entries above do not cover them.
            outputString = outputString.Replace("ά", "a");
            outputString = outputString.Replace("έ", "e");
            outputString = outputString.Replace("ή", "h");
            outputString = outputString.Replace("ί", "i");
            outputString = outputString.Replace("ό", "o");
            outputString = outputString.Replace("ύ", "y");
            outputString = outputString.Replace("ώ", "w");
            outputString = outputString.Replace("Ά", "A");
            outputString = outputString.Replace("Έ", "E");
            outputString = outputString.Replace("Ή", "H");
            outputString = outputString.Replace("Ί", "I");
            outputString = outputString.Replace("Ό", "O");
            outputString = outputString.Replace("Ύ", "Y");
            outputString = outputString.Replace("Ώ", "W");
            outputString = outputString.Replace("ϊ", "i");
            outputString = outputString.Replace("ΐ", "i");
            outputString = outputString.Replace("ϋ", "y");
            outputString = outputString.Replace("ς", "s");
            // The Cyrillic capitals, including letters used outside Russian, map to uppercase
            // Latin, some of them to several letters. For example, "Щ" becomes "SHT" and "Я"
            // becomes "YA"; the final lowercasing turns these into "sht" and "ya".
            outputString = outputString.Replace("А", "A");
            outputString = outputString.Replace("Ӑ", "A");
            outputString = outputString.Replace("Ӓ", "A");
            outputString = outputString.Replace("Ә", "E");
            outputString = outputString.Replace("Ӛ", "E");
            outputString = outputString.Replace("Ӕ", "E");
            outputString = outputString.Replace("Б", "B");
            outputString = outputString.Replace("В", "V");
            outputString = outputString.Replace("Г", "G");
            outputString = outputString.Replace("Ґ", "G");
            outputString = outputString.Replace("Ѓ", "G");
            outputString = outputString.Replace("Ғ", "G");
            outputString = outputString.Replace("Ӷ", "G");
            outputString = outputString.Replace("y", "Y");
            outputString = outputString.Replace("Д", "D");
            outputString = outputString.Replace("Е", "E");
            outputString = outputString.Replace("Ѐ", "E");
            outputString = outputString.Replace("Ё", "YO");
            outputString = outputString.Replace("Ӗ", "E");
            outputString = outputString.Replace("Ҽ", "E");
            outputString = outputString.Replace("Ҿ", "E");
            outputString = outputString.Replace("Є", "YE");
            outputString = outputString.Replace("Ж", "ZH");
            outputString = outputString.Replace("Ӂ", "DZH");
            outputString = outputString.Replace("Җ", "ZH");
            outputString = outputString.Replace("Ӝ", "DZH");
            outputString = outputString.Replace("З", "Z");
            outputString = outputString.Replace("Ҙ", "Z");
            outputString = outputString.Replace("Ӟ", "DZ");
            outputString = outputString.Replace("Ӡ", "DZ");
            outputString = outputString.Replace("Ѕ", "DZ");
            outputString = outputString.Replace("И", "I");
            outputString = outputString.Replace("Ѝ", "I");
            outputString = outputString.Replace("Ӥ", "I");
            outputString = outputString.Replace("Ӣ", "I");
            outputString = outputString.Replace("І", "I");
            outputString = outputString.Replace("Ї", "JI");
            outputString = outputString.Replace("Ӏ", "I");
            outputString = outputString.Replace("Й", "Y");
            outputString = outputString.Replace("Ҋ", "Y");
            outputString = outputString.Replace("Ј", "J");
            outputString = outputString.Replace("К", "K");
            outputString = outputString.Replace("Қ", "Q");
            outputString = outputString.Replace("Ҟ", "Q");
            outputString = outputString.Replace("Ҡ", "K");
            outputString = outputString.Replace("Ӄ", "Q");
            outputString = outputString.Replace("Ҝ", "K");
            outputString = outputString.Replace("Л", "L");
            outputString = outputString.Replace("Ӆ", "L");
            outputString = outputString.Replace("Љ", "L");
            outputString = outputString.Replace("М", "M");
            outputString = outputString.Replace("Ӎ", "M");
            outputString = outputString.Replace("Н", "N");
            outputString = outputString.Replace("Ӊ", "N");
            outputString = outputString.Replace("Ң", "N");
            outputString = outputString.Replace("Ӈ", "N");
            outputString = outputString.Replace("Ҥ", "N");
            outputString = outputString.Replace("Њ", "N");
            outputString = outputString.Replace("О", "O");
            outputString = outputString.Replace("Ӧ", "O");
            outputString = outputString.Replace("Ө", "O");
            outputString = outputString.Replace("Ӫ", "O");
            outputString = outputString.Replace("Ҩ", "O");
            outputString = outputString.Replace("П", "P");
            outputString = outputString.Replace("Ҧ", "PF");
            outputString = outputString.Replace("Р", "R");
            outputString = outputString.Replace("Ҏ", "R");
            outputString = outputString.Replace("С", "S");
            outputString = outputString.Replace("Ҫ", "S");
            outputString = outputString.Replace("Т", "T");
            outputString = outputString.Replace("Ҭ", "TH");
            outputString = outputString.Replace("Ћ", "T");
            outputString = outputString.Replace("Ќ", "K");
            outputString = outputString.Replace("У", "U");
            outputString = outputString.Replace("Ў", "U");
            outputString = outputString.Replace("Ӳ", "U");
            outputString = outputString.Replace("Ӱ", "U");
            outputString = outputString.Replace("Ӯ", "U");
            outputString = outputString.Replace("Ү", "U");
            outputString = outputString.Replace("Ұ", "U");
            outputString = outputString.Replace("Ф", "F");
            outputString = outputString.Replace("Х", "H");
            outputString = outputString.Replace("Ҳ", "H");
            outputString = outputString.Replace("Һ", "H");
            outputString = outputString.Replace("Ц", "TS");
            outputString = outputString.Replace("Ҵ", "TS");
            outputString = outputString.Replace("Ч", "CH");
            outputString = outputString.Replace("Ӵ", "CH");
            outputString = outputString.Replace("Ҷ", "CH");
            outputString = outputString.Replace("Ӌ", "CH");
            outputString = outputString.Replace("Ҹ", "CH");
            outputString = outputString.Replace("Џ", "DZ");
            outputString = outputString.Replace("Ш", "SH");
            outputString = outputString.Replace("Щ", "SHT");
            outputString = outputString.Replace("Ъ", "A");
            outputString = outputString.Replace("Ы", "Y");
            outputString = outputString.Replace("Ӹ", "Y");
            outputString = outputString.Replace("Ь", "Y");
            outputString = outputString.Replace("Ҍ", "Y");
            outputString = outputString.Replace("Э", "E");
            outputString = outputString.Replace("Ӭ", "E");
            outputString = outputString.Replace("Ю", "YU");
            outputString = outputString.Replace("Я", "YA");
            // The Cyrillic lowercase table mirrors the capitals above with lowercase output. For
            // example, "Жук" becomes "ZH" (from the capitals table), then "u" and "k" here, giving
            // "ZHuk".
            outputString = outputString.Replace("а", "a");
            outputString = outputString.Replace("ӑ", "a");
            outputString = outputString.Replace("ӓ", "a");
            outputString = outputString.Replace("ә", "e");
            outputString = outputString.Replace("ӛ", "e");
            outputString = outputString.Replace("ӕ", "e");
            outputString = outputString.Replace("б", "b");
            outputString = outputString.Replace("в", "v");
            outputString = outputString.Replace("г", "g");
            outputString = outputString.Replace("ґ", "g");
            outputString = outputString.Replace("ѓ", "g");
            outputString = outputString.Replace("ғ", "g");
            outputString = outputString.Replace("ӷ", "g");
            outputString = outputString.Replace("y", "y");
            outputString = outputString.Replace("д", "d");
            outputString = outputString.Replace("е", "e");
            outputString = outputString.Replace("ѐ", "e");
            outputString = outputString.Replace("ё", "yo");
            outputString = outputString.Replace("ӗ", "e");
            outputString = outputString.Replace("ҽ", "e");
            outputString = outputString.Replace("ҿ", "e");
            outputString = outputString.Replace("є", "ye");
            outputString = outputString.Replace("ж", "zh");
            outputString = outputString.Replace("ӂ", "dzh");
            outputString = outputString.Replace("җ", "zh");
            outputString = outputString.Replace("ӝ", "dzh");
            outputString = outputString.Replace("з", "z");
            outputString = outputString.Replace("ҙ", "z");
            outputString = outputString.Replace("ӟ", "dz");
            outputString = outputString.Replace("ӡ", "dz");
            outputString = outputString.Replace("ѕ", "dz");
            outputString = outputString.Replace("и", "i");
            outputString = outputString.Replace("ѝ", "i");
            outputString = outputString.Replace("ӥ", "i");
            outputString = outputString.Replace("ӣ", "i");
            outputString = outputString.Replace("і", "i");
            outputString = outputString.Replace("ї", "ji");
            outputString = outputString.Replace("Ӏ", "i");
            outputString = outputString.Replace("й", "y");
            outputString = outputString.Replace("ҋ", "y");
            outputString = outputString.Replace("ј", "j");
            outputString = outputString.Replace("к", "k");
            outputString = outputString.Replace("қ", "q");
            outputString = outputString.Replace("ҟ", "q");
            outputString = outputString.Replace("ҡ", "k");
            outputString = outputString.Replace("ӄ", "q");
            outputString = outputString.Replace("ҝ", "k");
            outputString = outputString.Replace("л", "l");
            outputString = outputString.Replace("ӆ", "l");
            outputString = outputString.Replace("љ", "l");
            outputString = outputString.Replace("м", "m");
            outputString = outputString.Replace("ӎ", "m");
            outputString = outputString.Replace("н", "n");
            outputString = outputString.Replace("ӊ", "n");
            outputString = outputString.Replace("ң", "n");
            outputString = outputString.Replace("ӈ", "n");
            outputString = outputString.Replace("ҥ", "n");
            outputString = outputString.Replace("њ", "n");
            outputString = outputString.Replace("о", "o");
            outputString = outputString.Replace("ӧ", "o");
            outputString = outputString.Replace("ө", "o");
            outputString = outputString.Replace("ӫ", "o");
            outputString = outputString.Replace("ҩ", "o");
            outputString = outputString.Replace("п", "p");
            outputString = outputString.Replace("ҧ", "pf");
            outputString = outputString.Replace("р", "r");
            outputString = outputString.Replace("ҏ", "r");
            outputString = outputString.Replace("с", "s");
            outputString = outputString.Replace("ҫ", "s");
            outputString = outputString.Replace("т", "t");
            outputString = outputString.Replace("ҭ", "th");
            outputString = outputString.Replace("ћ", "t");
            outputString = outputString.Replace("ќ", "k");
            outputString = outputString.Replace("у", "u");
            outputString = outputString.Replace("ў", "u");
            outputString = outputString.Replace("ӳ", "u");
            outputString = outputString.Replace("ӱ", "u");
            outputString = outputString.Replace("ӯ", "u");
            outputString = outputString.Replace("ү", "u");
            outputString = outputString.Replace("ұ", "u");
            outputString = outputString.Replace("ф", "f");
            outputString = outputString.Replace("х", "h");
            outputString = outputString.Replace("ҳ", "h");
            outputString = outputString.Replace("һ", "h");
            outputString = outputString.Replace("ц", "ts");
            outputString = outputString.Replace("ҵ", "ts");
            outputString = outputString.Replace("ч", "ch");
            outputString = outputString.Replace("ӵ", "ch");
            outputString = outputString.Replace("ҷ", "ch");
            outputString = outputString.Replace("ӌ", "ch");
            outputString = outputString.Replace("ҹ", "ch");
            outputString = outputString.Replace("џ", "dz");
            outputString = outputString.Replace("ш", "sh");
            outputString = outputString.Replace("щ", "sht");
            outputString = outputString.Replace("ъ", "a");
            outputString = outputString.Replace("ы", "y");
            outputString = outputString.Replace("ӹ", "y");
            outputString = outputString.Replace("ь", "y");
            outputString = outputString.Replace("ҍ", "y");
            outputString = outputString.Replace("э", "e");
            outputString = outputString.Replace("ӭ", "e");
            outputString = outputString.Replace("ю", "yu");
            outputString = outputString.Replace("я", "ya");

            // Lowercasing runs after every table, so the multi-letter capitals fold too. For
            // example, "ZHuk" becomes "zhuk". The invariant culture keeps the result independent
            // of the machine's locale settings.
            outputString = outputString.ToLowerInvariant();
            
            // The final pass through GetUtf8String leaves pure ASCII output unchanged. Only
            // characters that no table handled can still be altered or dropped there.
            outputString = GetUtf8String(outputString);
            return outputString;
        }
        /// <summary>
        /// Turns the string into bytes using Encoding.Default and reads those bytes back as UTF-8.
        /// What Encoding.Default means depends on the runtime and the system settings. ASCII
        /// characters have the same bytes in both encodings, so ASCII-only text round-trips
        /// unchanged. A null input returns "".
        /// </summary>
        public static string GetUtf8String(string inputString)
        {
            string outputString = "";
            if (inputString != null)
            {
                outputString = inputString;
                // Characters that the default encoding cannot represent may come out here as "?";
                // bytes that are not valid UTF-8 decode to U+FFFD in the next line.
                byte[] bytes = Encoding.Default.GetBytes(outputString);
                outputString = Encoding.UTF8.GetString(bytes);
                // Every "?" is removed, both the ones left by the encoding round trip and any that
                // were already in the input; GetLinkRewrite has already removed literal question
                // marks before calling this.
                outputString = outputString.Replace("?", "");
            }
            return outputString;
        }
        /// <summary>
        /// Default language for new Order_Status objects; the field initializer there reads this
        /// value each time an object is created, so changing it affects only objects created
        /// afterwards. It is a different thing from the string local named langID inside
        /// ItemDescriptions.
        /// </summary>
        public static int langID = 1;
        /// <summary>
        /// Base class for catalog rows that can be built straight from a DataRow. A derived class
        /// only declares public fields named like the table columns, and this constructor fills
        /// them.
        /// </summary>
        public class CatalogItemBase
        {
            public CatalogItemBase(DataRow row)
            {
                // GetType() returns the runtime type, so the public fields of a derived class such
                // as SeoWord are included. Properties are not read, only fields.
                FieldInfo[] elements = GetType().GetFields();
                foreach (FieldInfo field in elements)
                {
                    // A field without a column of the same name keeps its initial value, and a
                    // column without a matching field is ignored.
                    if (row.Table.Columns.Contains(field.Name))
                    {
                        // A database NULL is skipped, so the field keeps its default: 0 for
                        // numbers, null for strings, or whatever the field initializer set.
                        if (row[field.Name] is DBNull) continue;
                        // The switch uses the field's CLR type name, so only int, string, DateTime
                        // and double fields are filled; fields of any other type are skipped. A
                        // value that the Convert call cannot parse throws, and the object is not
                        // built.
                        switch (field.FieldType.Name)
                        {
                            case "Int32":
                                GetType().GetField(field.Name).SetValue(this, Convert.ToInt32(row[field.Name]));
                                break;
                            case "String":
                                // Strings pass through Escape before they are stored, so these
                                // fields hold the escaped form rather than the raw column text.
                                GetType().GetField(field.Name).SetValue(this, Escape(Convert.ToString(row[field.Name])));
                                break;
                            case "DateTime":
                                GetType().GetField(field.Name).SetValue(this, Convert.ToDateTime(row[field.Name]));
                                break;
                            case "Double":
                                GetType().GetField(field.Name).SetValue(this, Convert.ToDouble(row[field.Name]));
                                break;
                        }
                    }
                }
            }
            /// <summary>
            /// Parameterless constructor for objects built without a row; the fields then keep
            /// their defaults.
            /// </summary>
            public CatalogItemBase() { }
        }
        /// <summary>
        /// Row type whose fields url_alias_id, query and keyword are filled from the columns of the
        /// same names when it is built from a DataRow.
        /// </summary>
        public class SeoWord : CatalogItemBase
        {
            public int url_alias_id;
            public string query;
            public string keyword;
            public SeoWord() { }
            public SeoWord(DataRow row) : base(row) { }
        }
        /// <summary>
        /// List of SeoWord. Its type name lowercased is "url_alias", which must match the Catalog
        /// field so that OCAnswer.SetObject can assign it.
        /// </summary>
        public class Url_Alias : List<SeoWord>
        {
        }
        /// <summary>
        /// Per-language text fields of an item. Each one starts as "", so a field the text file
        /// never sets reads as an empty string instead of null.
        /// </summary>
        public class Descriptions
        {
            public string name = "";
            public string description = "";
            public string meta_description = "";
            public string meta_keyword = "";
            public string meta_title = "";
            public string tag = "";
        }
        /// <summary>
        /// Loads an item's per-language texts from "&lt;itemKey&gt;.txt" in textFolder. If that
        /// file is missing and the key contains hyphens, only the name is built, from the files of
        /// each hyphen-separated part.
        /// </summary>
        public class ItemDescriptions
        {
            /// <summary>
            /// Keyed by the string values of langDict; file lines whose first column matches one of
            /// these keys fill that language's entry.
            /// </summary>
            public Dictionary<string, Descriptions> descriptionDict;
            public ItemDescriptions(string itemKey)
            {
                descriptionDict = new Dictionary<string, Descriptions>();
                string path = "";
                // Every language gets an empty entry before any check that can return early, so
                // callers can always index descriptionDict by any langDict value.
                foreach (KeyValuePair<int, string> kvp in langDict)
                {
                    descriptionDict.Add(kvp.Value, new Descriptions());
                }
                // Loading stops, leaving the empty entries, when textFolder is blank or missing or
                // itemKey is blank. A null itemKey or textFolder throws at the Trim calls.
                if (string.IsNullOrEmpty(textFolder.Trim()) || !Directory.Exists(textFolder) || string.IsNullOrEmpty(itemKey.Trim())) return;
                path = Path.Combine(textFolder, itemKey + ".txt");
                if (File.Exists(path))
                {
                    // File.ReadAllText detects a byte-order mark and otherwise reads the file as
                    // UTF-8.
                    string allText = File.ReadAllText(path);
                    // Splitting on '\n' alone leaves a trailing '\r' on lines with Windows line
                    // endings; the Trim calls on each field below remove it.
                    foreach (string line in allText.Split('\n'))
                    {
                        // Lines of three characters or fewer, including blank ones, are skipped.
                        if (line.Length > 3)
                        {
                            // Expects language, field name and value separated by tabs, such as
                            // "<lang>\tname\tRed Shirt", where <lang> equals a langDict value. A
                            // value that itself contains a tab is cut at the first tab, and
                            // columns after the third are ignored.
                            string[] record = line.Split('\t');
                            if (record.Length < 3) continue;
                            string langID = record[0].Trim();
                            string fieldName = record[1].Trim(); 
                            string fieldValue = record[2].Trim(); 
                            // A line for a language not in langDict is ignored.
                            if (descriptionDict.ContainsKey(langID))
                            {
                                // The field names in the file are written without underscores and
                                // map to the Descriptions fields: for example, "metadescription"
                                // fills meta_description. Unknown names are ignored, and a later
                                // line for the same language and field overwrites an earlier one.
                                switch (fieldName)
                                {
                                    case "description":
                                            descriptionDict[langID].description = Escape(fieldValue);
                                        break;
                                    case "metadescription":
                                            descriptionDict[langID].meta_description = Escape(fieldValue);
                                        break;
                                    case "metakeyword":
                                            descriptionDict[langID].meta_keyword = Escape(fieldValue);
                                        break;
                                    case "name":
                                            descriptionDict[langID].name = Escape(fieldValue);
                                        break;
                                    case "tag":
                                            descriptionDict[langID].tag = Escape(fieldValue);
                                        break;
                                    case "metatitle":
                                            descriptionDict[langID].meta_title = Escape(fieldValue);
                                        break;
                                }
                            }
                        }
                    }
                }
                else
                {
                    // This fallback runs only when the file for the whole key is absent; a key
                    // without a hyphen simply keeps its empty texts.
                    if (itemKey.Contains("-"))
                    {
                        // Each part of the key is looked up as its own file, in key order; parts
                        // without a file are skipped.
                        List<string> suppliers = new List<string>(itemKey.Split('-'));
                        foreach (string supplier in suppliers)
                        {
                            path = Path.Combine(textFolder, supplier + ".txt");
                            if (File.Exists(path))
                            {
                                string allText = File.ReadAllText(path);
                                foreach (string line in allText.Split('\n'))
                                {
                                    if (line.Length > 3)
                                    {
                                        string[] record = line.Split('\t');
                                        if (record.Length < 3) continue;
                                        string langID = record[0].Trim();
                                        string fieldName = record[1].Trim();
                                        string fieldValue = record[2].Trim();
                                        if (descriptionDict.ContainsKey(langID))
                                        {
                                            switch (fieldName)
                                            {
                                                // Only "name" lines are used in the fallback, so
                                                // description, meta and tag fields stay empty.
                                                case "name":
                                                        // Names are appended with a hyphen separator. For
                                                        // example, key "A-B" with name lines "Foo" in A.txt
                                                        // and "Bar" in B.txt gives "-Foo", then "Foo", then
                                                        // "Foo-Bar". Several name lines in one file are all
                                                        // appended.
                                                        descriptionDict[langID].name = descriptionDict[langID].name + "-" + Escape(fieldValue);
                                                        // Trim('-') removes the leading hyphen left by the
                                                        // first append, but it also strips any hyphens at
                                                        // the ends of the joined values themselves.
                                                        descriptionDict[langID].name = descriptionDict[langID].name.Trim('-');                                                   
                                                    break;
                                            }
                                        }
                                    }
                                }
                            }

                        }
                    }
                }
            }
        }
        /// <summary>
        /// Orders two Option_Value objects by name, with the signature that List.Sort accepts as a
        /// Comparison. string.CompareTo compares using the current culture, and a null name on the
        /// first item throws.
        /// </summary>
        private static int ab(OpenCartDataExchange.Option_Value item, OpenCartDataExchange.Option_Value item1)
        {
            return item.name.CompareTo(item1.name);
        }
        /// <summary>
        /// Holds an answer whose result is later turned into a typed catalog list by SetObject.
        /// </summary>
        public class OCAnswer
        {
            public bool secretStatus;
            public object result;
            public Type type;
            public object resultError;
            /// <summary>
            /// obj is used only for its runtime type; its contents are ignored. result must be
            /// non-null, and its ToString() must be JSON text for that type.
            /// </summary>
            public void SetObject(Object obj)
            {
                // result is replaced by the deserialized object, so after this call it no longer
                // holds the raw text.
                result = JalreTia.Json.JsonConvert.DeserializeObject(result.ToString(), obj.GetType());
                // Stores the list in the shared catalog, in the field named by the lowercased type
                // name. For example, Products goes to "products" and Order_Statuses to
                // "order_statuses". A type without such a field makes GetField return null and
                // throw, and a value of the wrong type makes SetValue throw ArgumentException.
                catalog.GetType().GetField(obj.GetType().Name.ToLower()).SetValue(catalog, result);
            }
        }
        /// <summary>
        /// One list per table of the data exchange. Each field name is its type name in lowercase,
        /// and OCAnswer.SetObject depends on that naming to find the target field by reflection.
        /// </summary>
        public class Catalog
        {
            public Manufacturers manufacturers;
            public Categories categories;
            public Category_Descriptions category_descriptions;
            public Products products;
            public Product_Descriptions product_descriptions;
            public Options options;
            public Option_Descriptions option_descriptions;
            public Option_Values option_values;
            public Option_Value_Descriptions option_value_descriptions;
            public Product_Options product_options;
            public Product_Option_Values product_option_values;
            public Customers customers;
            public Addresses addresses;
            public Customer_Groups customer_groups;
            public Customer_Group_Descriptions customer_group_descriptions;
            public Product_Specials product_specials;
            public Orders orders;
            public Order_Products order_products;
            public Order_Options order_options;
            public Order_Statuses order_statuses;
            public Order_Totals order_totals;
            public Url_Alias url_alias;
            /// <summary>
            /// Every list is created empty, so code that reads or adds to any catalog field never
            /// meets null before data arrives.
            /// </summary>
            public Catalog()
            {
                manufacturers = new Manufacturers();
                categories = new Categories();
                category_descriptions = new Category_Descriptions();
                products = new Products();
                product_descriptions = new Product_Descriptions();
                options = new Options();
                option_descriptions = new Option_Descriptions();
                option_values = new Option_Values();
                option_value_descriptions = new Option_Value_Descriptions();
                product_options = new Product_Options();
                product_option_values = new Product_Option_Values();
                customers = new Customers();
                addresses = new Addresses();
                customer_groups = new Customer_Groups();
                customer_group_descriptions = new Customer_Group_Descriptions();
                orders = new Orders();
                order_products = new Order_Products();
                order_options = new Order_Options();
                order_statuses = new Order_Statuses();
                order_totals = new Order_Totals();
                product_specials = new Product_Specials();
                url_alias = new Url_Alias();
            }
        }
        /// <summary>
        /// One row of order totals: code, title and display text, plus the numeric value as a
        /// double.
        /// </summary>
        public class Order_Total
        {
            public int order_total_id;
            public int order_id;
            public string code;
            public string title;
            public string text;
            public double value;
            public int sort_order;
        }
        /// <summary>
        /// Typed list wrappers; their names lowercase to the matching Catalog fields.
        /// </summary>
        public class Order_Totals : List<Order_Total>
        {
        }
        /// <summary>
        /// An order status name in one language.
        /// </summary>
        public class Order_Status
        {
            public int order_status_id;
            public string name;
            /// <summary>
            /// Takes the static langID as it is when the object is created.
            /// </summary>
            public int language_id = langID;
        }
        public class Order_Statuses : List<Order_Status>
        {
        }
        /// <summary>
        /// An option chosen in an order; it links to the order, the ordered product and the product
        /// option and option value by their ids, and also keeps its own name, value and type as
        /// text.
        /// </summary>
        public class Order_Option
        {
            public int order_option_id;
            public int order_id;
            public int order_product_id;
            public int product_option_id;
            public int product_option_value_id;
            public string name;
            public string value;
            public string type;
        }
        public class Order_Options : List<Order_Option>
        {
        }
    }
}
