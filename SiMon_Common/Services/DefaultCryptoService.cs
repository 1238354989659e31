/*
 * Decrypts stored bytes by reading them as ASCII base64 text and passing that text to the injected
 * ICrypt implementation.
 */
using CryptoLib;
using SiMon_Common.Interfaces.Services;
using System.Text;

namespace SiMon_Common.Services
{
    public class DefaultCryptoService : ICryptoService
    {
        private readonly ICrypt _CryptImplementation;
        private readonly ASCIIEncoding _Encoding;

        public DefaultCryptoService(ICrypt cryptImplementation)
        {
            _CryptImplementation = cryptImplementation;
            _Encoding = new ASCIIEncoding();
        }

        public ICrypt GetImplementation()
        {
            return _CryptImplementation;
        }

        public string? Decrypt(byte[] data)
        {
            string encrypted_base64 = _Encoding.GetString(data);
            // Empty or whitespace-only text, as from an empty array, returns null without calling
            // the implementation.
            if (string.IsNullOrWhiteSpace(encrypted_base64))
            {
                return null;
            }

            return _CryptImplementation.Decrypt(encrypted_base64);
        }
    }
}
