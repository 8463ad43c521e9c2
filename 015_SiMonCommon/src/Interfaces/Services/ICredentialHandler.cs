using System.Diagnostics.CodeAnalysis;

namespace SiMon_Common.Interfaces.Services;

/// <summary>
/// A store of credentials by id.
/// </summary>
public interface ICredentialHandler
{
    bool DeleteCredential(string id);

    List<string> GetCredentialIDs();

    bool TryReadCredential(string id, [NotNullWhen(true)] out string password);

    void WriteCredential(string id, string username, string password);
}
