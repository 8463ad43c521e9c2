using SQLite;

namespace SiMon_Common.Utility
{
    /// <summary>
    /// Interface for a read only variant of an SQLiteHandler.
    /// </summary>
    public interface IReadOnlySqliteHandler
    {
        /// <summary>
        /// Returns the current database connection.
        /// </summary>
        /// <returns></returns>
        SQLiteAsyncConnection DBConn { get; }

        /// <summary>
        /// Returns if the connection is current open.
        /// </summary>
        bool IsOpen { get; }

        /// <summary>
        /// Opens the connection to the database. Use this only to open new connections and not gain access to the current database connection.
        /// If you need the current database connection, just access <see cref="DBConn"/>.
        /// DBConn does not really reopen a new connection, but returns the current connection and can be used to execuate raw sql.
        /// Opening a new connection inside <see cref="ISqliteHandler"/> will corrupt this instances connection.
        /// </summary>
        void OpenDatabaseConnection();

        /// <summary>
        /// Closes the databse connection.
        /// </summary>
        Task CloseDatabaseConnection();

        /// <summary>
        /// Initialises the database connection by either creating the database or migrating it.
        /// If migration fails, it will re-create the database.
        /// </summary>
        /// <returns></returns>
        Task<bool> InitialiseDatabaseAsync();
    }
}
