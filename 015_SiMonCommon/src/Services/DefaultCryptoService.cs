/*
 * Decrypts byte data by reading it as ASCII text and handing the string to an injected ICrypt
 * implementation, which is also exposed directly through GetImplementation.
 */
using System;
using System.Text;

using CryptoLib;

using SiMon_Common.Interfaces.Services;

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
            // ASCIIEncoding turns bytes above 0x7F into '?' rather than throwing.
            var str = _Encoding.GetString(data);

            // Empty or whitespace-only text yields null without calling the decryptor.
            if(string.IsNullOrWhiteSpace(str))
            {
                return null;
            }

            return _CryptImplementation.Decrypt(str);
        }

        public string Encrypt(byte[] data)
        {
            throw new NotImplementedException();
        }
    }
}
