/*
 * Announces a created temporary directory, which is flagged for deletion at shutdown unless told
 * otherwise.
 */
using System.IO;

namespace SiMon_Common.Messages;

public record TemporaryDirectoryCreatedMessage(DirectoryInfo Directory, bool DeleteOnShutdown = true);
