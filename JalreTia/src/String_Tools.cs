using System;
using System.Text;
using System.Web;
using System.Security;

namespace JalreTia
{
    public class String_Tools
    {
        /// <summary>
        /// Governs every text/byte conversion here, including key and ciphertext handling in
        /// RSA_Tools.
        /// </summary>
        public Encoding encode;

        /// <summary>
        /// Encoding.Default is the machine's ANSI code page on .NET Framework, so output can differ
        /// between machines unless set_encode is called.
        /// </summary>
        public String_Tools()
        {
            set_default_encode();
        }

        /// <summary>
        /// Converted string from base64
        /// </summary>
        /// <param name="text">Converted text</param>
        /// <param name="DecodeHTML">If true, the text will be decoded from the HTML format</param>
        /// <returns>Text decoded from the base64</returns>
        public string base64decode(string text, bool DecodeHTML)
        {
            // Throws FormatException on invalid Base64 and ArgumentNullException on null.
            byte[] tobyte = Convert.FromBase64String(text);
            string txt = byteToString(tobyte);
            // HTML decoding runs after byte decoding, the reverse of base64encode, so the two
            // round-trip.
            if (DecodeHTML) { txt = DecodeHTMLString(txt); };
            return txt;
        }

        /// <summary>
        /// Converted string to base64
        /// </summary>
        /// <param name="text">Converted text</param>
        /// <param name="EncodeHTML">If true, the text will switch to the format HTML</param>
        /// <returns>Text in the base64</returns>
        public string base64encode(string text, bool EncodeHTML)
        {
            if (EncodeHTML) { text = EncodeHTMLString(text); };
            return Convert.ToBase64String(stringToByte(text));
        }

        /// <summary>
        /// Converted byte array in the string
        /// </summary>
        /// <param name="text">Text</param>
        /// <returns>Text in the string</returns>
        public string byteToString(byte[] text)
        {
            return encode.GetString(text);
        }

        /// <summary>
        /// Converted string from one encoding to another
        /// </summary>
        /// <param name="text">Converted text</param>
        /// <param name="fromEncoding">Source encoding</param>
        /// <param name="toEncoding">Target encoding, empty for the current encoding</param>
        /// <returns>Converted string</returns>
        public string convertTextEncoding(string text, string fromEncoding, string toEncoding)
        {
            Encoding cod;
            Encoding cod1 = Encoding.GetEncoding(fromEncoding);
            // An empty toEncoding selects the current encoding. A null value reaches GetEncoding
            // and throws.
            if (toEncoding == "")
            {
                cod = encode;
            }
            else
            {
                cod = Encoding.GetEncoding(toEncoding);
            }
            byte[] ch = cod1.GetBytes(text);
            // Characters the target encoding cannot represent are replaced by its fallback
            // character.
            return cod.GetString(Encoding.Convert(cod1, cod, ch));
        }

        /// <summary>
        /// Set security string
        /// </summary>
        /// <param name="password">password</param>
        /// <returns>password as security string</returns>
        public SecureString createsecurestring(string password)
        {
            SecureString securestring = new SecureString();
            // An empty password gives an empty SecureString. The caller owns and disposes the
            // result.
            for (int i = 0; i < password.Length; i++) { securestring.AppendChar(password[i]); }
            return securestring;
        }

        /// <summary>
        /// Decoded data in the HTML format
        /// </summary>
        /// <param name="text">HTML text for decoded</param>
        /// <returns>Decoded text</returns>
        public string DecodeHTMLString(string text)
        {
            // A null input returns null instead of throwing.
            if (text == null) { return null; }
            return HttpUtility.HtmlDecode(text);
        }

        /// <summary>
        /// Encoded data in the HTML format
        /// </summary>
        /// <param name="text">HTML text for encoded</param>
        /// <returns>Encoded HTML text</returns>
        public string EncodeHTMLString(string text)
        {
            if (text == null) { return null; }
            return HttpUtility.HtmlEncode(text);
        }

        public void set_default_encode()
        {
            encode = Encoding.Default;
        }
        public void set_encode(string enc)
        {
            // Throws ArgumentException for an encoding name the platform does not know.
            encode = Encoding.GetEncoding(enc);
        }
        /// <summary>
        /// Converted string in the byte array
        /// </summary>
        /// <param name="text">Text</param>
        /// <returns>Text in the byte array</returns>
        public byte[] stringToByte(string text)
        {
            return encode.GetBytes(text);
        }

        /// <summary>
        /// Object control URL decoded
        /// </summary>
        /// <param name="text">text for decoded</param>
        /// <returns>Decoded text</returns>
        public string UrlDecodeString(string text)
        {
            if (text == null) { return null; }
            // Uses UTF-8 whatever the encode field holds, and turns '+' into a space.
            return HttpUtility.UrlDecode(text);
        }

        /// <summary>
        /// Object control URL encoded
        /// </summary>
        /// <param name="text">text for encoded</param>
        /// <returns>Encoded text</returns>
        public string UrlEncodeString(string text)
        {
            if (text == null) { return null; }
            // Spaces become '+'.
            return HttpUtility.UrlEncode(text);
        }

    }
}
