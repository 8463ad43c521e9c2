using System.Diagnostics.CodeAnalysis;
using SiMon_Classes;

namespace SiMon_Common.Interfaces.Services;

/// <summary>
/// Stores and reads the passwords of user profiles.
/// </summary>
public interface ICredentialService
{
    void WriteCredentials(clsUserProfile profile, string password);

    bool TryReadCredentials(clsUserProfile profile, [NotNullWhen(true)] out string? password);

    string? ReadCredentials(clsUserProfile profile);

    void RemoveStoredCredentials(clsUserProfile profile);

    void RemoveStoredCredentials();
}
