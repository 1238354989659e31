using SQLite;

namespace SiMon_Common.Utility;

/// <summary>
/// A SQLite database that is opened for queries only.
/// </summary>
public interface IReadOnlySqliteHandler
{
    SQLiteAsyncConnection? DBConn { get; }
    bool IsOpen { get; }
    string DatabasePath { get; }
    void OpenDatabaseConnection();
    Task CloseDatabaseConnection();
    Task<bool> InitialiseDatabaseAsync();
}

/// <summary>
/// A SQLite database with typed settings tables that can be read and written by key.
/// </summary>
public interface ISqliteHandler : IReadOnlySqliteHandler
{
    Task<int> GetInt(string key, int defaultValue);
    Task<bool> GetBool(string key, bool defaultValue);
    Task<double> GetDouble(string key, double defaultValue);
    Task<DateTime> GetDateTime(string key, DateTime defaultValue);
    Task<string> GetString(string key, string defaultValue);
    Task SetInt(string key, int value);
    Task SetBool(string key, bool value);
    Task SetDouble(string key, double value);
    Task SetDateTime(string key, DateTime value);
    Task SetString(string key, string value);
}
