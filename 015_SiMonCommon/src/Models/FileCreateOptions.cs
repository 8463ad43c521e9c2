namespace SiMon_Common.Models
{
    public class FileCreateOptions
    {
        /// <summary>
        /// Instructs the tool to just do a dry run and do not create any files or directories
        /// </summary>
        public bool DryRun { get; set; }

        /// <summary>
        /// Instructs the tool to overwrite existing file targets in case the file already exists
        /// </summary>
        public bool OverwriteExistingFiles { get; set; }

        /// <summary>
        /// Instructs the tool to abort on the first conflict it finds
        /// </summary>
        public bool StopOnFirstConflict { get; set; }
        /// <summary>
        /// Token the creation run checks for cancellation. When left unset it is the default token,
        /// which can never be cancelled.
        /// </summary>
        public System.Threading.CancellationToken Token { get; set; }
    }
}
