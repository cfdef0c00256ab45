using System;
using System.IO;
using System.Security.Cryptography;
using System.Text;

namespace Valtatia.PCS.Mobile.Helpers
{
    /// <summary>
    /// Decodes the configuration text other programs hand to the app (the launch bundle of
    /// connection strings, a scanned connection barcode): Base64 of AES (CBC, PKCS7) over UTF-8
    /// text, as the web service's Crypto class writes it. With an empty password the key and IV
    /// are Crypto's; a password gives the key SHA-256(password) with the same IV.
    /// </summary>
    public static class Security
    {
        #region Fields
        // Same values as Crypto in the web service; both sides must change them together.
        private static readonly byte[] ms_abytKey = new byte[16];
        private static readonly byte[] ms_abytIV = new byte[16];
        #endregion Fields

        #region Methods
        static byte[] GetKey(string strPassword)
        {
            if (string.IsNullOrEmpty(strPassword))
                return ms_abytKey;

            using (SHA256 shaHash = SHA256.Create())
            {
                return shaHash.ComputeHash(Encoding.UTF8.GetBytes(strPassword));
            }
        }

        public static string Decrypt(string strText, string strPassword)
        {
            byte[] abytCipherText = Convert.FromBase64String(strText.Trim());
            using (MemoryStream msDecrypted = new MemoryStream())
            {
                using (Aes alg = Aes.Create())
                using (CryptoStream csDecrypted = new CryptoStream(msDecrypted, alg.CreateDecryptor(GetKey(strPassword), ms_abytIV), CryptoStreamMode.Write))
                {
                    csDecrypted.Write(abytCipherText, 0, abytCipherText.Length);
                }
                return Encoding.UTF8.GetString(msDecrypted.ToArray());
            }
        }
        #endregion Methods
    }
}
