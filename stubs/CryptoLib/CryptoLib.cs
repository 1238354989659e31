// Stand-in for CryptoLib, the maker's encryption library, which is not in this repository and not served.
// Written from its callers (SiMon_Classes' modNetwork, IniParsers and modHostCrypt, Simon_MobileAppWebsocketVBHandler's clsLogin, the crypto services of SiMon_Common and PelroVan.WPF.Login):
// AES-256-CBC with a PBKDF2 key; the cipher text is Base64 of IV followed by the encrypted bytes.
using System;
using System.IO;
using System.Runtime.InteropServices;
using System.Security;
using System.Security.Cryptography;
using System.Text;

namespace CryptoLib
{
    public interface ICrypt
    {
        string Encrypt(string plainText);
        string Decrypt(string encryptedBase64);
    }

    public class CryptWithSalt : ICrypt
    {
        private readonly byte[] _Key;

        public CryptWithSalt(string pass, string salt)
        {
            _Key = BasicSiMonCrypt.DeriveKey(pass, salt);
        }

        public string Encrypt(string plainText) => BasicSiMonCrypt.Encrypt(plainText, _Key);

        public string Decrypt(string encryptedBase64) => BasicSiMonCrypt.Decrypt(encryptedBase64, _Key);
    }

    public static class BasicSiMonCrypt
    {
        private const string DefaultSalt = "SiMon.BasicSiMonCrypt";

        public static string EncryptWithParameters(string plainText, SecureString password, string salt)
            => Encrypt(plainText, DeriveKey(SecureStrings.ConvertToUnsecureString(password), salt ?? DefaultSalt));

        public static string DecryptWithParameters(string encryptedBase64, SecureString password, string salt)
            => Decrypt(encryptedBase64, DeriveKey(SecureStrings.ConvertToUnsecureString(password), salt ?? DefaultSalt));

        internal static byte[] DeriveKey(string pass, string salt)
            => Rfc2898DeriveBytes.Pbkdf2(Encoding.UTF8.GetBytes(pass ?? ""), Encoding.UTF8.GetBytes(salt ?? ""), 10000, HashAlgorithmName.SHA256, 32);

        internal static string Encrypt(string plainText, byte[] key)
        {
            using var aes = Aes.Create();
            aes.Key = key;
            aes.GenerateIV();
            byte[] plain = Encoding.UTF8.GetBytes(plainText ?? "");
            byte[] cipher = aes.EncryptCbc(plain, aes.IV);
            byte[] result = new byte[aes.IV.Length + cipher.Length];
            aes.IV.CopyTo(result, 0);
            cipher.CopyTo(result, aes.IV.Length);
            return Convert.ToBase64String(result);
        }

        internal static string Decrypt(string encryptedBase64, byte[] key)
        {
            byte[] data = Convert.FromBase64String(encryptedBase64);
            using var aes = Aes.Create();
            aes.Key = key;
            byte[] iv = data.AsSpan(0, 16).ToArray();
            byte[] plain = aes.DecryptCbc(data.AsSpan(16).ToArray(), iv);
            return Encoding.UTF8.GetString(plain);
        }
    }

    public static class SecureStrings
    {
        public static SecureString ConvertToSecureString(string value)
        {
            var secure = new SecureString();
            foreach (char c in value ?? "")
                secure.AppendChar(c);
            secure.MakeReadOnly();
            return secure;
        }

        public static string ConvertToUnsecureString(SecureString value)
        {
            if (value == null) return null;
            IntPtr ptr = Marshal.SecureStringToGlobalAllocUnicode(value);
            try { return Marshal.PtrToStringUni(ptr); }
            finally { Marshal.ZeroFreeGlobalAllocUnicode(ptr); }
        }
    }
}
