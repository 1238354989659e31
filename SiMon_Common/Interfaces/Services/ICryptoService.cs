using CryptoLib;

namespace SiMon_Common.Interfaces.Services;

/// <summary>
/// Service to handle decryption of received data
/// </summary>
public interface ICryptoService
{
    ICrypt GetImplementation();
    string? Decrypt(byte[] data);
}
