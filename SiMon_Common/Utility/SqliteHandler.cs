/*
 * Adds read-write access and a key-value settings store to the read-only handler. The overridden
 * CreateConnection opens with Create, so a missing file is made; InitialiseDatabaseAsync then
 * creates five typed settings tables and calls a hook for subclasses. Each value type has its own
 * table keyed by SettingKey, so one key can hold an int and a string at once. Getters fall back to
 * the caller's default when there is no connection or no row, while setters throw unless the
 * connection is open, then update or insert the row with a UTC timestamp.
 */
using SiMon_Common.Exceptions;
using SQLite;
using System;
using System.Diagnostics.CodeAnalysis;
using System.Threading.Tasks;

namespace SiMon_Common.Utility;

// https://docs.microsoft.com/en-us/xamarin/xamarin-forms/data-cloud/data/databases
// https://docs.microsoft.com/en-us/xamarin/get-started/quickstarts/database?pivots=windows
public abstract class SqliteHandler : ReadOnlySqliteHandler, ISqliteHandler
{
    /// <summary>
    /// Create makes the file on first open; SharedCache matches the read-only flags.
    /// </summary>
    public const SQLiteOpenFlags ReadWriteFlags =
        SQLiteOpenFlags.Create |
        SQLiteOpenFlags.ReadWrite |
        SQLiteOpenFlags.SharedCache;

    protected SqliteHandler(string databasePath) : base(databasePath)
    {
    }

    /// <summary>
    /// With storeDateTimeAsTicks, DateTime columns such as Update and DateTimeSqliteSetting values
    /// are stored as tick counts.
    /// </summary>
    protected override SQLiteAsyncConnection CreateConnection() => new SQLiteAsyncConnection(DatabasePath, ReadWriteFlags, storeDateTimeAsTicks: true);

    public override async Task<bool> InitialiseDatabaseAsync()
    {
        // When OpenDatabaseConnection has not run, DBConn is null and false is returned without
        // touching any table.
        SQLiteAsyncConnection? conn = DBConn;

        if (conn is null)
            return false;

        try
        {
            await CreateDatabaseTables(conn);

            await AfterDatabaseTablesCreated();

            return true;
        }
        catch (Exception)
        {
            return false;
        }
    }

    /// <summary>
    /// An override that skips this base call leaves the settings tables uncreated.
    /// </summary>
    protected virtual async Task CreateDatabaseTables(SQLiteAsyncConnection connection)
    {
        await CreateSettingsTables(connection);
    }

    /// <summary>
    /// CreateTableAsync creates a table only when it is missing, so repeating this on each start
    /// keeps existing rows.
    /// </summary>
    protected static async Task CreateSettingsTables(SQLiteAsyncConnection connection)
    {
        await connection.CreateTableAsync<BooleanSqliteSetting>(CreateFlags.None);
        await connection.CreateTableAsync<IntegerSqliteSetting>(CreateFlags.None);
        await connection.CreateTableAsync<DoubleSqliteSetting>(CreateFlags.None);
        await connection.CreateTableAsync<StringSqliteSetting>(CreateFlags.None);
        await connection.CreateTableAsync<DateTimeSqliteSetting>(CreateFlags.None);
    }

    /// <summary>
    /// Runs only after every table above exists; the base version does nothing.
    /// </summary>
    protected virtual async Task AfterDatabaseTablesCreated()
    {
        await Task.CompletedTask;
    }

    /// <summary>
    /// Either returns true with a non-null connection or throws; NotNullWhen(true) lets callers use
    /// the connection without a null check.
    /// </summary>
    protected internal bool GetOpenConnectionThrowOtherwise([NotNullWhen(true)] out SQLiteAsyncConnection? openConnection)
    {
        openConnection = DBConn;

        if (IsOpen && openConnection is not null)
            return true;

        // Also thrown after CloseDatabaseConnection, since IsOpen is then false even though DBConn
        // is still set.
        throw new DatabaseConnectionException("Database connection was not open, open first");
    }

    public async Task<int> GetInt(string key, int defaultValue)
    {
        // Getters check DBConn, not IsOpen: before opening, GetInt("x", 5) returns 5 instead of
        // throwing.
        SQLiteAsyncConnection? connection = DBConn;

        if (connection is null)
            return defaultValue;

        // FindAsync looks up by the primary key SettingKey and yields null when no row matches.
        IntegerSqliteSetting? intSetting = await connection.FindAsync<IntegerSqliteSetting>(key);

        if (intSetting is null)
            return defaultValue;

        return intSetting.Value;
    }

    public async Task<bool> GetBool(string key, bool defaultValue)
    {
        SQLiteAsyncConnection? connection = DBConn;

        if (connection is null)
            return defaultValue;

        BooleanSqliteSetting? boolSetting = await connection.FindAsync<BooleanSqliteSetting>(key);

        if (boolSetting is null)
            return defaultValue;

        return boolSetting.Value;
    }

    public async Task<double> GetDouble(string key, double defaultValue)
    {
        SQLiteAsyncConnection? connection = DBConn;

        if (connection is null)
            return defaultValue;

        DoubleSqliteSetting? doubleSetting = await connection.FindAsync<DoubleSqliteSetting>(key);

        if (doubleSetting is null)
            return defaultValue;

        return doubleSetting.Value;
    }

    public async Task<DateTime> GetDateTime(string key, DateTime defaultValue)
    {
        SQLiteAsyncConnection? connection = DBConn;

        if (connection is null)
            return defaultValue;

        DateTimeSqliteSetting? dateTimeSetting = await connection.FindAsync<DateTimeSqliteSetting>(key);

        if (dateTimeSetting is null)
            return defaultValue;

        return dateTimeSetting.Value;
    }

    public async Task<string> GetString(string key, string defaultValue)
    {
        SQLiteAsyncConnection? connection = DBConn;

        if (connection is null)
            return defaultValue;

        StringSqliteSetting? setting = await connection.FindAsync<StringSqliteSetting>(key);

        if (setting is null)
            return defaultValue;

        // A row whose Value reads back null also yields defaultValue.
        return setting.Value ?? defaultValue;
    }

    public async Task SetInt(string key, int value)
    {
        // Throws DatabaseConnectionException when the connection is not open, so writes before
        // OpenDatabaseConnection fail loudly.
        if (!GetOpenConnectionThrowOtherwise(out var connection))
            return;

        // An existing row is changed in place, otherwise a new one is inserted, so each key has at
        // most one row in this table.
        IntegerSqliteSetting? setting = await connection.FindAsync<IntegerSqliteSetting>(key);

        // Update records UTC time, not local time.
        DateTime dateTimeNow = DateTime.UtcNow;

        if (setting is not null)
        {
            setting.Value = value;
            setting.Update = dateTimeNow;

            // UpdateAsync matches the row by its primary key, so SettingKey must stay unchanged.
            await connection.UpdateAsync(setting);
        }
        else
        {
            setting = new IntegerSqliteSetting { SettingKey = key, Value = value, Update = dateTimeNow };

            // Reached only when FindAsync found no row for key.
            await connection.InsertAsync(setting);
        }
    }

    /// <summary>
    /// Same find, then update or insert steps as SetInt, against the Boolean table.
    /// </summary>
    public async Task SetBool(string key, bool value)
    {
        if (!GetOpenConnectionThrowOtherwise(out var connection))
            return;

        BooleanSqliteSetting? setting = await connection.FindAsync<BooleanSqliteSetting>(key);

        DateTime dateTimeNow = DateTime.UtcNow;

        if (setting is not null)
        {
            setting.Value = value;
            setting.Update = dateTimeNow;

            await connection.UpdateAsync(setting);
        }
        else
        {
            setting = new BooleanSqliteSetting { SettingKey = key, Value = value, Update = dateTimeNow };

            await connection.InsertAsync(setting);
        }
    }

    /// <summary>
    /// Same steps as SetInt, against the Double table.
    /// </summary>
    public async Task SetDouble(string key, double value)
    {
        if (!GetOpenConnectionThrowOtherwise(out var connection))
            return;

        DoubleSqliteSetting? setting = await connection.FindAsync<DoubleSqliteSetting>(key);

        DateTime dateTimeNow = DateTime.UtcNow;

        if (setting is not null)
        {
            setting.Value = value;
            setting.Update = dateTimeNow;

            await connection.UpdateAsync(setting);
        }
        else
        {
            setting = new DoubleSqliteSetting { SettingKey = key, Value = value, Update = dateTimeNow };

            await connection.InsertAsync(setting);
        }
    }

    /// <summary>
    /// Same steps as SetInt; the stored value goes through the tick storage chosen in
    /// CreateConnection.
    /// </summary>
    public async Task SetDateTime(string key, DateTime value)
    {
        if (!GetOpenConnectionThrowOtherwise(out var connection))
            return;

        DateTimeSqliteSetting? setting = await connection.FindAsync<DateTimeSqliteSetting>(key);

        DateTime dateTimeNow = DateTime.UtcNow;

        if (setting is not null)
        {
            setting.Value = value;
            setting.Update = dateTimeNow;

            await connection.UpdateAsync(setting);
        }
        else
        {
            setting = new DateTimeSqliteSetting { SettingKey = key, Value = value, Update = dateTimeNow };

            await connection.InsertAsync(setting);
        }
    }

    /// <summary>
    /// Same steps as SetInt, against the String table.
    /// </summary>
    public async Task SetString(string key, string value)
    {
        if (!GetOpenConnectionThrowOtherwise(out var connection))
            return;

        StringSqliteSetting? setting = await connection.FindAsync<StringSqliteSetting>(key);

        DateTime dateTimeNow = DateTime.UtcNow;

        if (setting is not null)
        {
            setting.Value = value;
            setting.Update = dateTimeNow;

            await connection.UpdateAsync(setting);
        }
        else
        {
            setting = new StringSqliteSetting { SettingKey = key, Value = value, Update = dateTimeNow };

            await connection.InsertAsync(setting);
        }
    }
}

/// <summary>
/// Generic type used for querying 'Settings' table
/// </summary>
/// <typeparam name="T"></typeparam>
public class SqliteSetting<T>
{
    /// <summary>
    /// the key
    /// </summary>
    [PrimaryKey, SQLite.NotNull]
    public string SettingKey { get; set; } = null!;

    /// <summary>
    /// when this setting was last updated
    /// </summary>
    public DateTime Update { get; set; }

    /// <summary>
    /// generic type
    /// </summary>
    [SQLite.NotNull]
    public T Value { get; set; } = default!;
}

/// <summary>
/// sqlite-net names each table after its mapped class, so every closed subclass gets its own
/// settings table.
/// </summary>
public class BooleanSqliteSetting : SqliteSetting<bool>
{
}

/// <summary>
/// Integer settings table used by GetInt and SetInt.
/// </summary>
public class IntegerSqliteSetting : SqliteSetting<int>
{
}

/// <summary>
/// Double settings table used by GetDouble and SetDouble.
/// </summary>
public class DoubleSqliteSetting : SqliteSetting<double>
{
}

/// <summary>
/// String settings table used by GetString and SetString.
/// </summary>
public class StringSqliteSetting : SqliteSetting<string>
{
}

/// <summary>
/// DateTime settings table used by GetDateTime and SetDateTime.
/// </summary>
public class DateTimeSqliteSetting : SqliteSetting<DateTime>
{
}
