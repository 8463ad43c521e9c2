/*
 * Encrypts and decrypts byte data; Decrypt may return null.
 */
using CryptoLib;

namespace SiMon_Common.Interfaces.Services;

public interface ICryptoService
{
    ICrypt GetImplementation();

    string? Decrypt(byte[] data);

    string Encrypt(byte[] data);
}
