using OneOf;
using OneOf.Types;
using SiMon_Classes;

namespace SiMon_Common.Interfaces.Services;

/// <summary>
/// Tries a connection to a database with the given settings.
/// </summary>
public interface IDBConnectionTest
{
    OneOf<Success<DBConnectionTestParameter>, Error, Exception> TestDBConnection(enumDBType dbType, string server, string database, string user, string password);
}
