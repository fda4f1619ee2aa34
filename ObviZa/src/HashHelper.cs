/*
 * Reduces bytes, or a string's UTF-8 bytes, to an int cut from their MD5 digest, so equal input
 * gives equal values across runs.
 */
using System.Security.Cryptography;
using System.Text;

namespace ObviZa.SynchronizationService
{
    /// <summary>
    /// Stable int fingerprints of image bytes or URIs (ImageInfo.GetHashCode); null gives 0.
    /// </summary>
    public static class HashHelper
    {
        public static int ComputeHash(byte[] data)
        {
            if (data == null)
                return 0;
            using (var md5 = MD5.Create())
            {
                byte[] hash = md5.ComputeHash(data);
                // Little-endian: digest bytes 01 02 03 04 give 0x04030201, and a fourth byte of
                // 0x80 or more makes the result negative.
                return hash[0] | (hash[1] << 8) | (hash[2] << 16) | (hash[3] << 24);
            }
        }

        public static int ComputeHash(string value)
        {
            return value == null ? 0 : ComputeHash(Encoding.UTF8.GetBytes(value));
        }
    }
}
