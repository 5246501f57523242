// Stands in for the DotNetNuke platform's DotNetNuke.Security.PortalSecurity (its encryption part only).
using System;
using System.IO;
using System.Security.Cryptography;
using System.Text;

namespace DotNetNuke.Security
{
    public class PortalSecurity
    {
        /// <summary>AES with a key derived from <paramref name="key"/> by SHA-256; random IV first, all Base64.</summary>
        public string Encrypt(string key, string text)
        {
            using (var aes = CreateAes(key))
            {
                aes.GenerateIV();
                using (var ms = new MemoryStream())
                {
                    ms.Write(aes.IV, 0, aes.IV.Length);
                    using (var cs = new CryptoStream(ms, aes.CreateEncryptor(), CryptoStreamMode.Write))
                    {
                        byte[] plain = Encoding.UTF8.GetBytes(text ?? "");
                        cs.Write(plain, 0, plain.Length);
                    }
                    return Convert.ToBase64String(ms.ToArray());
                }
            }
        }

        /// <summary>Returns "" for text that was not encrypted with this key.</summary>
        public string Decrypt(string key, string text)
        {
            try
            {
                byte[] data = Convert.FromBase64String(text ?? "");
                using (var aes = CreateAes(key))
                {
                    byte[] iv = new byte[aes.BlockSize / 8];
                    if (data.Length <= iv.Length) return "";
                    Array.Copy(data, iv, iv.Length);
                    aes.IV = iv;
                    using (var dec = aes.CreateDecryptor())
                    {
                        byte[] plain = dec.TransformFinalBlock(data, iv.Length, data.Length - iv.Length);
                        return Encoding.UTF8.GetString(plain);
                    }
                }
            }
            catch (Exception)
            {
                // Not Base64, wrong length, wrong key or padding: not text encrypted with this key.
                return "";
            }
        }

        private static Aes CreateAes(string key)
        {
            var aes = Aes.Create();
            using (var sha = SHA256.Create())
            {
                aes.Key = sha.ComputeHash(Encoding.UTF8.GetBytes(key ?? ""));
            }
            return aes;
        }
    }
}
