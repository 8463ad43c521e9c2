/*
 * Credential handler that keeps nothing: writes are discarded, reads always fail with a null
 * password, deletes report false, and the ID list is always a new empty list.
 */
using System.Collections.Generic;
using System.Diagnostics.CodeAnalysis;
using SiMon_Common.Interfaces.Services;

namespace SiMon_Common.Services;

public class MemoryCredentialHandler : ICredentialHandler
{
    public bool DeleteCredential(string id)
    {
        var result = false;

        return result;
    }

    public List<string> GetCredentialIDs()
    {
        var result = new List<string>();

        return result;
    }

    public bool TryReadCredential(string id, [NotNullWhen(true)] out string password)
    {
        var result = false;

        password = null;

        return result;
    }

    public void WriteCredential(string id, string username, string password)
    {
    }
}
