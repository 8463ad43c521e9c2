using SQLite;

namespace SiMon_Common.Utility
{
    /// <summary>
    /// Interface for SQLite data transaction handling.
    /// </summary>
    public interface ISqliteHandler : IReadOnlySqliteHandler
    {
        /// <summary>
        /// Gets a bool value for the given key in the profilebag database.
        /// </summary>
        /// <param name="key"></param>
        /// <param name="defaultValue"></param>
        /// <returns></returns>
        Task<bool> GetBool(string key, bool defaultValue);

        /// <summary>
        /// Gets a datetime object for the given key in the profilebag database.
        /// </summary>
        /// <param name="key"></param>
        /// <returns></returns>
        Task<DateTime> GetDateTime(string key, DateTime defaultValue);

        /// <summary>
        /// Gets a double value for the given key in the profilebag database.
        /// </summary>
        /// <param name="key"></param>
        /// <returns></returns>
        Task<double> GetDouble(string key, double defaultValue);

        /// <summary>
        /// Gets a int value for the given key in the profilebag database.
        /// </summary>
        /// <param name="key"></param>
        /// <param name="defaultValue"></param>
        /// <returns></returns>
        Task<int> GetInt(string key, int defaultValue);

        /// <summary>
        /// Gets a string value for the given key in the profilebag database.
        /// </summary>
        /// <param name="key"></param>
        /// <param name="defaultValue"></param>
        /// <returns></returns>
        Task<string?> GetString(string key, string? defaultValue);

        /// <summary>
        /// Sets a bool value for the given key in the profilebag database.
        /// </summary>
        /// <param name="key"></param>
        /// <param name="value"></param>
        /// <returns></returns>
        Task SetBool(string key, bool value);

        /// <summary>
        /// Sets a datetime object for the given key in the profilebag database.
        /// </summary>
        /// <param name="key"></param>
        /// <param name="value"></param>
        /// <returns></returns>
        Task SetDateTime(string key, DateTime value);

        /// <summary>
        /// Sets a double value for the given key in the profilebag database.
        /// </summary>
        /// <param name="key"></param>
        /// <param name="value"></param>
        /// <returns></returns>
        Task SetDouble(string key, double value);

        /// <summary>
        /// Sets a int value for the given key in the profilebag database.
        /// </summary>
        /// <param name="key"></param>
        /// <param name="value"></param>
        /// <returns></returns>
        Task SetInt(string key, int value);

        /// <summary>
        /// Sets a string value for the given key in the profilebag database.
        /// </summary>
        /// <param name="key"></param>
        /// <param name="value"></param>
        /// <returns></returns>
        Task SetString(string key, string? value);
    }
}
