/*
 * Wraps TripleDES so strings can be encrypted to Base64 and back. The key and IV are both derived
 * from SHA-1 hashes of UTF-16 text. FrmUpdater uses DecryptData to read an encrypted connection
 * string.
 */
using Microsoft.VisualBasic;
using Microsoft.VisualBasic.CompilerServices;
using System;
using System.IO;
using System.Security.Cryptography;
using System.Text;

namespace Updater
{
    public sealed class Simple3Des
    {
        private TripleDESCryptoServiceProvider TripleDes;

        public Simple3Des(string key)
        {
            this.TripleDes = new TripleDESCryptoServiceProvider();
            // KeySize defaults to 192 bits, so 24 bytes are asked for. SHA-1 yields 20, so only
            // the first 20 key bytes come from the hash.
            this.TripleDes.Key = this.TruncateHash(key, checked(this.TripleDes.KeySize / 8));
            this.TripleDes.IV = this.TruncateHash("", checked(this.TripleDes.BlockSize / 8));
        }

        /// <summary>
        /// Copies the SHA-1 hash of the UTF-16 text into an array of the requested length.
        /// CopyArray copies only as many bytes as both arrays hold, so extra positions stay zero
        /// and a shorter length truncates the hash.
        /// </summary>
        private byte[] TruncateHash(string key, int length)
        {
            SHA1CryptoServiceProvider sHA1CryptoServiceProvider = new SHA1CryptoServiceProvider();
            byte[] bytes = Encoding.Unicode.GetBytes(key);
            return (byte[])Utils.CopyArray(sHA1CryptoServiceProvider.ComputeHash(bytes), new byte[checked(length - 1 + 1)]);
        }

        public string EncryptData(string plaintext)
        {
            byte[] bytes = Encoding.Unicode.GetBytes(plaintext);
            MemoryStream memoryStream = new MemoryStream();
            CryptoStream cryptoStream = new CryptoStream(memoryStream, this.TripleDes.CreateEncryptor(), CryptoStreamMode.Write);
            cryptoStream.Write(bytes, 0, bytes.Length);
            // Flushing writes the padded last block; without it the final bytes would be missing
            // from the output.
            cryptoStream.FlushFinalBlock();
            return Convert.ToBase64String(memoryStream.ToArray());
        }

        /// <summary>
        /// Reverses EncryptData using the same key and IV. A bad Base64 string or wrong padding
        /// shows a message box and returns an empty string instead of throwing.
        /// </summary>
        public string DecryptData(string encryptedtext)
        {
            string result;
            try
            {
                byte[] buffer = Convert.FromBase64String(encryptedtext);
                MemoryStream memoryStream = new MemoryStream();
                CryptoStream cryptoStream = new CryptoStream(memoryStream, this.TripleDes.CreateDecryptor(), CryptoStreamMode.Write);
                cryptoStream.Write(buffer, 0, buffer.Length);
                cryptoStream.FlushFinalBlock();
                result = Encoding.Unicode.GetString(memoryStream.ToArray());
            }
            catch (Exception ex)
            {
                ProjectData.SetProjectError(ex);
                Exception ex2 = ex;
                Interaction.MsgBox(ex.Message, MsgBoxStyle.OkOnly, null);
                ProjectData.ClearProjectError();
                result = "";
            }
            return result;
        }
    }
}
