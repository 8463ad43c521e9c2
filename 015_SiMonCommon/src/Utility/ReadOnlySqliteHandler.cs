using System;
using System.Diagnostics;
using System.IO;
using System.Threading.Tasks;
using Microsoft.Extensions.Configuration;
using SQLite;

namespace SiMon_Common.Utility;

public abstract class ReadOnlySqliteHandler : IReadOnlySqliteHandler
{
	/// <summary>
	/// ReadOnly without Create means the database file must already exist when the connection
	/// opens.
	/// </summary>
	public const SQLiteOpenFlags ReadOnlyFlags = SQLiteOpenFlags.ReadOnly | SQLiteOpenFlags.SharedCache;

	public SQLiteAsyncConnection DBConn { get; protected set; }
	public bool IsOpen { get; protected set; }
	public string DatabasePath { get; protected set; }

	/// <summary>
	/// Creates the item with the given filepath
	/// </summary>
	/// <param name="databasePath"></param>
	protected ReadOnlySqliteHandler(string databasePath)
	{
		DatabasePath = databasePath;
		// Creates only the parent folder, never the database file. Failures are logged, not
		// thrown.
		TryCreateDirectory(databasePath);
	}

	/// <summary>
	/// Opens a connection to the database
	/// </summary>
	public void OpenDatabaseConnection()
	{
		// Repeated calls keep the existing connection instead of opening a second one.
		if (IsOpen) return;

		DBConn = CreateConnection();
		IsOpen = true;
	}

	protected virtual SQLiteAsyncConnection CreateConnection()
	{
		return new SQLiteAsyncConnection(DatabasePath, ReadOnlyFlags);
	}

	/// <summary>
	/// Attempts to create the directory that will be assigned to the database
	/// </summary>
	/// <param name="databaseFilePath"></param>
	protected static void TryCreateDirectory(string databaseFilePath)
	{
		if (string.IsNullOrWhiteSpace(databaseFilePath)) return;
		try
		{
			string? directory = Path.GetDirectoryName(databaseFilePath);
			// A bare file name gives an empty directory, which CreateDirectory rejects. The catch
			// below logs that.
			if (directory is null) return;
			Directory.CreateDirectory(directory);
		}
		catch (Exception exception)
		{
			Trace.TraceError(exception.ToString());
		}
	}

	/// <summary>
	/// Closes the connection to the database
	/// </summary>
	public async Task CloseDatabaseConnection()
	{
		if (DBConn is not null)
			await DBConn.CloseAsync();
		// DBConn stays assigned, but with IsOpen false the next OpenDatabaseConnection creates a
		// new connection.
		IsOpen = false;
	}

	/// <summary>
	/// Sets up the database
	/// </summary>
	/// <returns></returns>
	public virtual async Task<bool> InitialiseDatabaseAsync()
	{
		await Task.CompletedTask;
		return true;
	}
}
