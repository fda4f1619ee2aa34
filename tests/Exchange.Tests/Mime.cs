/*
 * Returns the decoded text of a named attachment from a raw MIME mail. It splits the mail on the
 * boundary taken from the first boundary= parameter and decodes the first part that mentions the
 * file name; it throws when no part does.
 */
using System;
using System.Text;
using System.Text.RegularExpressions;

namespace Exchange.Tests
{
    /// <summary>Reads one attachment out of a mail as the SMTP stand-in keeps it.</summary>
    public static class Mime
    {
        public static string Attachment(string mail, string fileName)
        {
            string boundary = Regex.Match(mail, "boundary=\"?([^\";\\r\\n]+)").Groups[1].Value;
            foreach (string part in mail.Split(new[] { "--" + boundary }, StringSplitOptions.None))
            {
                if (!part.Contains(fileName)) continue;
                // The body begins after the first blank line. A CRLF mail contains no "\n\n", so
                // the search falls through to "\r\n\r\n".
                int body = part.IndexOf("\n\n") >= 0 ? part.IndexOf("\n\n") + 2 : part.IndexOf("\r\n\r\n") + 4;
                string content = part.Substring(body);
                if (Regex.IsMatch(part, "Content-Transfer-Encoding: base64", RegexOptions.IgnoreCase))
                    return Encoding.UTF8.GetString(Convert.FromBase64String(Regex.Replace(content, "\\s", "")));
                if (Regex.IsMatch(part, "Content-Transfer-Encoding: quoted-printable", RegexOptions.IgnoreCase))
                    content = Regex.Replace(Regex.Replace(content, "=\\r?\\n", ""), "=([0-9A-F]{2})", m => ((char)Convert.ToInt32(m.Groups[1].Value, 16)).ToString());
                return content;
            }
            throw new InvalidOperationException(fileName + " is not attached");
        }
    }
}
