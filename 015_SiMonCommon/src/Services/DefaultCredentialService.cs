/*
 * Stores, reads and deletes a user profile's password through an injected credential handler,
 * keyed by an ID built from AppIDFormat and a hash of the profile. Each profile has two keys, one
 * from GetAdvancedHash and one from GetSimpleHash, and writes and per-profile deletes touch both.
 * Reads try the advanced key first. If only the simple key holds a password, the password is
 * rewritten under both keys so later reads succeed on the first lookup.
 */
using System;
using System.Diagnostics.CodeAnalysis;
using System.Linq;

using SiMon_Classes;
using SiMon_Common.Interfaces.Services;

namespace SiMon_Common.Services
{
    public class DefaultCredentialService : ICredentialService
    {
        /// <summary>
        /// The {0} slot takes a profile hash; the parameterless RemoveStoredCredentials matches on
        /// the literal text before {0}, so the two must stay in step.
        /// </summary>
        public const string AppIDFormat = "SiMonEnv//{0}";

        private readonly ICredentialHandler _CredentialHandler;

        public DefaultCredentialService(ICredentialHandler credentialHandler)
        {
            _CredentialHandler = credentialHandler;
        }

        public void WriteCredentials(clsUserProfile profile, string password)
        {
            // Hack: The hash needs to be computed just like trade-assistant
            // So we just write the credential twice
            var hash = profile.GetAdvancedHash();
            var id = string.Format(AppIDFormat, hash);

            var oldHash = profile.GetSimpleHash();
            var oldID = string.Format(AppIDFormat, oldHash);

            // The hash is passed both inside the ID and as its own argument to the handler.
            _CredentialHandler.WriteCredential(id, hash, password);
            _CredentialHandler.WriteCredential(oldID, oldHash, password);
        }

        public bool TryReadCredentials(clsUserProfile profile, [NotNullWhen(true)] out string? password)
        {
            var hash = profile.GetAdvancedHash();
            var id = string.Format(AppIDFormat, hash);

            var success = _CredentialHandler.TryReadCredential(id, out password);

            if (success == true)
            {
                // Password found for new format
                return true;
            }

            var oldHash = profile.GetSimpleHash();
            var oldID = string.Format(AppIDFormat, oldHash);

            success = _CredentialHandler.TryReadCredential(oldID, out password);

            if (success == true)
            {
                // Password found for old format: Convert the password
                System.Diagnostics.Trace.TraceInformation("Migrating the profile password to the new hash");
                // Rewrites the password under both keys, so the next read succeeds on the
                // advanced-hash lookup.
                WriteCredentials(profile, password);
                return true;
            }

            // Passwords don't exist
            password = null;

            return false;
        }

        /// <summary>
        /// Returns null when neither key holds a password; the success flag is discarded.
        /// </summary>
        public string? ReadCredentials(clsUserProfile profile)
        {
            TryReadCredentials(profile, out var password);
            return password;
        }

        public void RemoveStoredCredentials(clsUserProfile profile)
        {
            // Hack: The hash needs to be computed just like trade-assistant
            // So we just remove the credential twice
            var hash = profile.GetAdvancedHash();
            var id = string.Format(AppIDFormat, hash);

            var oldHash = profile.GetSimpleHash();
            var oldID = string.Format(AppIDFormat, oldHash);

            // Both keys are deleted whether or not they exist, and the outcome of each delete is
            // not checked here.
            _CredentialHandler.DeleteCredential(id);
            _CredentialHandler.DeleteCredential(oldID);
        }

        public void RemoveStoredCredentials()
        {
            var ids = _CredentialHandler.GetCredentialIDs();
            // Matches every credential carrying the AppIDFormat prefix, across all profiles;
            // ToList takes a snapshot of the IDs before any deletion starts.
            var credsToRemove = ids.Where(name => name.StartsWith("SiMonEnv//")).ToList();

            foreach (var id in credsToRemove)
            {
                _CredentialHandler.DeleteCredential(id);
                System.Diagnostics.Debug.WriteLine("Removed credential " + id);
            }
        }
    }
}
