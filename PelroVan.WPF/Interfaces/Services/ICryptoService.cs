using CryptoLib;

namespace PelroVan.WPF.Interfaces.Services
{
    /// <summary>
    /// Service to handle encryption and decryption of strings
    /// </summary>
    public interface ICryptoService
    {
        ICrypt GetImplementation();
        string Decrypt(byte[] data);
        string Encrypt(byte[] data);
    }
}
