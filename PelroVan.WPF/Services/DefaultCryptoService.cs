/*
 * Wraps an ICrypt implementation for byte input. Decrypt reads the bytes as ASCII text and
 * forwards non-blank text to the implementation, while Encrypt is not supported and always throws
 * NotSupportedException.
 */
using CryptoLib;
using PelroVan.WPF.Interfaces.Services;
using System;
using System.Text;

namespace PelroVan.WPF.Services
{
    public class DefaultCryptoService : ICryptoService
    {
        #region Fields

        private readonly ICrypt _CryptImplementation;

        private readonly ASCIIEncoding _Encoding;

        #endregion

        #region CTOR

        public DefaultCryptoService(ICrypt cryptImplementation)
        {
            _CryptImplementation = cryptImplementation;
            _Encoding = new ASCIIEncoding();
        }

        #endregion

        public ICrypt GetImplementation()
        {
            return _CryptImplementation;
        }

        public string? Decrypt(byte[] data)
        {
            // ASCIIEncoding turns bytes above 0x7F into '?', so only ASCII ciphertext survives
            // this step unchanged; blank text returns null without calling the implementation.
            string? textEncrypted = _Encoding.GetString(data);
            if (string.IsNullOrWhiteSpace(textEncrypted))
            {
                return null;
            }
            return _CryptImplementation.Decrypt(textEncrypted);
        }

        public string Encrypt(byte[] data)
        {
            throw new NotSupportedException();
        }
    }
}
