using System;
using System.Security.Cryptography;


namespace JalreTia
{
    /// <summary>
    /// this class represent a easy way to 
    /// crypt/uncrypt a string using specified key
    /// by default use CBC transformation
    /// </summary>
    public class DES_CRYPT
    {
        private String_Tools strtools;

        /// <summary>
        /// DES provider to crypt and uncrypt text
        /// </summary>
        private DESCryptoServiceProvider des_tool = new DESCryptoServiceProvider();


         public DES_CRYPT()
        {
            des_tool.Padding = PaddingMode.Zeros;
            strtools = new String_Tools();
            clear(); 
            setDefaultMode();
        }
         public void clear()
         {
             des_tool.Clear();
         }
        /// <summary>
        /// crypt text using KEY and IV
        /// </summary>
        /// <param name="text"></param>
        /// <returns></returns>
        public string crypt_text_tobase64(string text)
        {

            des_tool.GenerateIV();
            des_tool.GenerateKey();
            
            ICryptoTransform enctransformer = des_tool.CreateEncryptor(des_tool.Key,des_tool.IV);

            // convert original string to a byte array
            Byte[] originalStringAsBytes = strtools.stringToByte(text);

            // Create the final Byte array and perform the encryption of the original data
            Byte[] cipheredBytes = enctransformer.TransformFinalBlock(originalStringAsBytes, 0, originalStringAsBytes.Length);

            return Convert.ToBase64String(cipheredBytes);
        }


        /// <summary>
        /// uncrypt text using KEY and IV
        /// </summary>
        /// <param name="Crypt_Base64"></param>
        /// <returns></returns>
        public string decrypt_text_frombase64(string Crypt_Base64)
        {

            string s = Crypt_Base64;

            byte[] conv = Convert.FromBase64String(s);
            ICryptoTransform dectransformer = des_tool.CreateDecryptor(des_tool.Key, des_tool.IV);
            byte[] decrypted = dectransformer.TransformFinalBlock(conv, 0, conv.Length);

            return strtools.byteToString(decrypted).TrimEnd('\0');
        }

        public string get_cipher()
        {
            return "des"; 
        }

        /// <summary>
        /// IV getter
        /// </summary>
        /// <returns></returns>
        public String get_iv_tobase64()
        {
            return Convert.ToBase64String(des_tool.IV);
            
        }

        public String get_key_tobase64()
        {
            return Convert.ToBase64String(des_tool.Key);
        }
        /// <summary>
        /// DES mode getter
        /// </summary>
        /// <returns></returns>
        public String get_mode()
        {
            return des_tool.Mode.ToString();
        }

        public void set_encode(string enc)
        {
            strtools.set_encode(enc);
        }
        /// <summary>
        /// set default DES transformation mode: CBC
        /// </summary>
        public void setDefaultMode()
        {
            des_tool.Mode = System.Security.Cryptography.CipherMode.CBC;
        }

        public void setIVFromBase64(string IV_Base64)
        {
           
            des_tool.IV = Convert.FromBase64String(IV_Base64);
        }

        public void setKeyFromBase64(string Key_Base64)
        { 
            des_tool.Key = Convert.FromBase64String(Key_Base64);
        }

        /// <summary>
        /// select DES transformation mode<br/> 
        /// CBC CFB ECB OFB only
        /// </summary>
        /// <param name="Mode"></param>
        public void setMode(String Mode)
        {
            Mode = Mode.ToUpper();

            if (Mode == ((CipherMode.CBC)).ToString())
            {
                des_tool.Mode = System.Security.Cryptography.CipherMode.CBC;
            }
            else
            if (Mode == ((CipherMode.CFB)).ToString())
            {
                des_tool.Mode = System.Security.Cryptography.CipherMode.CFB;
            }
            else
            if (Mode == ((CipherMode.ECB)).ToString())
            {
                des_tool.Mode = System.Security.Cryptography.CipherMode.ECB;
            }
            else
            if (Mode == ((CipherMode.OFB)).ToString())
            {
                des_tool.Mode = System.Security.Cryptography.CipherMode.OFB;
            }
            else
            {
                setDefaultMode();
            }
        }
      
    }

}
