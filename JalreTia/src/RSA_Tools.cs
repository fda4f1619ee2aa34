using System;
using System.Text;
using System.Security.Cryptography;
using System.Security;

namespace JalreTia
{
    /// <summary>
    /// Holds one RSA key used for both directions. One of the set_rsa_* methods must run first, or
    /// the encrypt and decrypt methods fail on a null reference.
    /// </summary>
    public class RSA_Tools
    {

        /// <summary>
        /// Replaced by each key setter. The last PEM loaded wins.
        /// </summary>
        private RSACryptoServiceProvider rsaintern;
        private opensslkey openssl_key = new opensslkey();
        private String_Tools strtools = new String_Tools();

        public RSA_Tools()
        { }
        /// <summary>
        /// Decrypt data using the RSA key
        /// </summary>
        /// <param name="data">encrypted data to decrypt</param>
        /// <param name="use_priv_key">using the private key for decrypt data</param>
        /// <returns>decrypted data</returns>
        public string decryp_data_frombase64(string data, bool use_priv_key)
        {
            byte[] ch5 = Convert.FromBase64String(data);
            // Uses PKCS#1 v1.5 padding, not OAEP, so the encrypting side must do the same.
            // Decrypting needs the private key, so passing false makes the call return null.
            byte[] ch6 = RSADecrypt(ch5, use_priv_key, false);
            return strtools.byteToString(ch6);
        }

        /// <summary>
        /// Encrypt data using the RSA key
        /// </summary>
        /// <param name="data">data to crypt</param>
        /// <param name="use_priv_key">using the private key for crypt data</param>
        /// <returns>crypted data</returns>
        public string encryp_data_tobase64(string data, bool use_priv_key)
        {
            byte[] ch1 = strtools.stringToByte(data);
            // PKCS#1 v1.5 limits the input to the key size in bytes minus 11. For example, a
            // 2048-bit key takes at most 256 - 11 = 245 bytes of encoded text.
            byte[] ch2 = RSAEncrypt(ch1, use_priv_key, false);
            return Convert.ToBase64String(ch2);
        } 

        /// <summary>
        /// Decrypt the data using the RSA key
        /// </summary>
        /// <param name="DataToDecrypt">encrypted data to decrypt</param>
        /// <param name="usePrivateKey">using the private key for decrypt data</param>
        /// <param name="DoOAEPPadding">use OAEP padding</param>
        /// <returns>decrypted data</returns>
        public byte[] RSADecrypt(byte[] DataToDecrypt, bool usePrivateKey,
            bool DoOAEPPadding)
        {
            // Sits outside the try. Asking for private parameters when only a public key is loaded
            // throws to the caller instead of returning null.
            RSAParameters paramet = rsaintern.ExportParameters(usePrivateKey);
            try
            {
                // Importing the parameters replaces the key this constructor generates, so the
                // size given here does not limit the key in use.
                using (RSACryptoServiceProvider rsa = new RSACryptoServiceProvider(2048))
                {
                    rsa.ImportParameters(paramet);
                    return rsa.Decrypt(DataToDecrypt, DoOAEPPadding);
                }
            }
            catch (CryptographicException ex)
            {
                Console.WriteLine(ex.ToString());
                return null;
            }
        }

        /// <summary>
        /// Encrypt the data using the RSA key
        /// </summary>
        /// <param name="DataToEncrypt">data to crypt</param>
        /// <param name="usePrivateKey">using the private key for crypt data</param>
        /// <param name="DoOAEPPadding">use OAEP padding</param>
        /// <returns>crypted data</returns>
        public byte[] RSAEncrypt(byte[] DataToEncrypt, bool usePrivateKey,
            bool DoOAEPPadding)
        {
            RSAParameters paramet = rsaintern.ExportParameters(usePrivateKey);
            try
            {
                using (RSACryptoServiceProvider rsa = new RSACryptoServiceProvider(2048))
                {
                    rsa.ImportParameters(paramet);
                    return rsa.Encrypt(DataToEncrypt, DoOAEPPadding);
                }
            }
            catch (CryptographicException ee)
            {
                Console.WriteLine(ee.Message);
                return null;
            }
        }

        /// <summary>
        /// Encoding setup
        /// </summary>
        /// <param name="enc">Encoding string</param>
        public void set_encode(string enc)
        {
            strtools.set_encode(enc);
        }
        /// <summary>
        /// Setting RSA key ( set private key string as PEM )
        /// </summary>
        /// <param name="pemString">RSA private PEM key</param>
        public void set_rsa_frompriv_key(string pemString)
        {
            // An empty password is used for unprotected PEM text.
            rsaintern = openssl_key.DecodePEMKey(pemString, strtools.createsecurestring(""));
        }

        /// <summary>
        /// Setting RSA key ( set crypted with base64 private key string as PEM )
        /// </summary>
        /// <param name="pemString">RSA private PEM key crypted with base64</param>
        public void set_rsa_frompriv_key_base64(string pemString)
        {
            // The Base64 layer is decoded with the current encoding before the PEM is parsed.
            set_rsa_frompriv_key(strtools.base64decode(pemString, false));
        }

        /// <summary>
        /// Setting RSA key ( set private key string as PEM ) with paswword
        /// </summary>
        /// <param name="pemString">RSA private PEM key</param>
        /// <param name="password">password for private RSA key</param>
        public void set_rsa_frompriv_key_crypted(string pemString, string password)
        {
            rsaintern = openssl_key.DecodePEMKey(pemString, strtools.createsecurestring(password));
        }

        /// <summary>
        /// Setting RSA key ( set crypted with base64 private key string as PEM ) with paswword
        /// </summary>
        /// <param name="pemString">RSA private PEM key crypted with base64</param>
        /// <param name="password">password for private RSA key</param>
        public void set_rsa_frompriv_key_crypted_base64(string pemString, string password)
        {
            set_rsa_frompriv_key_crypted(strtools.base64decode(pemString, false), password);
        }

        /// <summary>
        /// Setting RSA key ( set public key string as PEM )
        /// </summary>
        /// <param name="pemString">RSA public PEM key</param>
        public void set_rsa_frompub_key(string pemString)
        {
            // Same call as for a private key; the decoder works out the key type from the PEM
            // text.
            rsaintern = openssl_key.DecodePEMKey(pemString, strtools.createsecurestring(""));
        }

        /// <summary>
        /// Setting RSA key ( set crypted with base64 public key string as PEM )
        /// </summary>
        /// <param name="pemString">RSA public PEM key crypted with base64</param>
        public void set_rsa_frompub_key_base64(string pemString)
        {
            set_rsa_frompub_key(strtools.base64decode(pemString, false));
        }
    }
}
