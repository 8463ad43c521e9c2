/*
 * Checks that CryptWithSalt gets non-ASCII text back intact, and that another password with the
 * same salt cannot decrypt it.
 */
using System.Security.Cryptography;
using CryptoLib;
using Xunit;

public class CryptWithSaltTests
{
    private static ICrypt Make(string pass, string salt) =>
        new CryptWithSalt(SecureStrings.ConvertToSecureString(pass), SecureStrings.ConvertToSecureString(salt));

    [Fact]
    public void EncryptedTextDecryptsWithTheSameKeyOnly()
    {
        var cipher = Make("pass", "saltsalt").Encrypt("Hällo Welt");
        Assert.NotEqual("Hällo Welt", cipher);
        Assert.Equal("Hällo Welt", Make("pass", "saltsalt").Decrypt(cipher));
        // Only the password differs here. ThrowsAny accepts any CryptographicException subtype.
        Assert.ThrowsAny<CryptographicException>(() => Make("other", "saltsalt").Decrypt(cipher));
    }
}
