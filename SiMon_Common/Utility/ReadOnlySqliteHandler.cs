/*
 * Holds a SQLite async connection to one file path, opened read-only with a shared cache;
 * subclasses change the open mode by overriding CreateConnection. The constructor only records the
 * path and tries to create its folder. DBConn stays null until OpenDatabaseConnection runs, and
 * InitialiseDatabaseAsync here only reports success.
 */
using SiMon_Common.Exceptions;
using SQLite;
using System;
using System.Diagnostics;
using System.IO;
using System.Threading.Tasks;

namespace SiMon_Common.Utility;

/// <summary>
/// ReadOnly/querying only abstraction of the SqliteHandler.
/// </summary>
public abstract class ReadOnlySqliteHandler : IReadOnlySqliteHandler
{
    /// <summary>
    /// Without Create, opening fails if the database file does not exist yet.
    /// </summary>
    public const SQLiteOpenFlags ReadOnlyFlags =
        SQLiteOpenFlags.ReadOnly |
        SQLiteOpenFlags.SharedCache;

    /// <summary>
    /// The database connection
    /// </summary>
    public SQLiteAsyncConnection? DBConn { get; protected set; }

    public bool IsOpen { get; protected set; } = false;

    public string DatabasePath { get; protected set; } = string.Empty;

    protected ReadOnlySqliteHandler(string databasePath)
    {
        DatabasePath = databasePath;

        TryCreateDirectory(databasePath);
    }

    public void OpenDatabaseConnection()
    {
        // A repeat call returns early, so an open connection is never replaced.
        if (IsOpen)
            return;

        DBConn = CreateConnection();

        IsOpen = true;
    }

    protected virtual SQLiteAsyncConnection CreateConnection() => new SQLiteAsyncConnection(DatabasePath, ReadOnlyFlags, storeDateTimeAsTicks: true);

    /// <summary>
    /// Errors such as an invalid path or denied access are only traced, so the constructor still
    /// succeeds.
    /// </summary>
    protected static void TryCreateDirectory(string databaseFilePath)
    {
        if (string.IsNullOrWhiteSpace(databaseFilePath))
            return;

        try
        {
            string? folder = Path.GetDirectoryName(databaseFilePath);

            if (folder is null)
                return;

            Directory.CreateDirectory(folder);
        }
        catch (Exception e)
        {
            Trace.TraceError(e.ToString());
        }
    }

    public async Task CloseDatabaseConnection()
    {
        if (DBConn is not null)
        {
            await DBConn.CloseAsync();
        }

        // IsOpen is cleared even when no connection exists, while DBConn keeps its old reference.
        IsOpen = false;
    }

    public virtual async Task<bool> InitialiseDatabaseAsync()
    {
        // doesn't initialise anything in realtime querying version (readonly) - tables would exist already seeing as it doesn't create db
        await Task.CompletedTask;
        return true;
    }
}
