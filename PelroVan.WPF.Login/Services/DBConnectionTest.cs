using System.Data.Common;
using FirebirdSql.Data.FirebirdClient;
using Microsoft.Data.SqlClient;
using OneOf;
using OneOf.Types;
using SiMon_Classes;
using SiMon_Common.Interfaces.Services;

namespace PelroVan.WPF.Login.Services;

/// <summary>
/// Tells whether a database can be reached by opening a connection with the given settings.
/// Firebird and SQL Server are supported; any other type gives an Error, a failed connection the
/// exception it threw.
/// </summary>
public class DBConnectionTest : IDBConnectionTest
{
    public OneOf<Success<DBConnectionTestParameter>, Error, Exception> TestDBConnection(enumDBType dbType, string server, string database, string user, string password)
    {
        try
        {
            DbConnection connection;
            int port;
            switch (dbType)
            {
                case enumDBType.firebird:
                    var firebirdSettings = new FbConnectionStringBuilder { DataSource = server, Database = database, UserID = user, Password = password };
                    connection = new FbConnection(firebirdSettings.ConnectionString);
                    port = firebirdSettings.Port;
                    break;
                case enumDBType.sqlserver:
                case enumDBType.MSSQLXPress:
                    var sqlServerSettings = new SqlConnectionStringBuilder { DataSource = server, InitialCatalog = database, UserID = user, Password = password, TrustServerCertificate = true };
                    connection = new SqlConnection(sqlServerSettings.ConnectionString);
                    // A server given as "host,port" names its port; SQL Server listens on 1433 otherwise.
                    port = int.TryParse(server?.Split(',').ElementAtOrDefault(1), out var serverPort) ? serverPort : 1433;
                    break;
                default:
                    return new Error();
            }

            using (connection)
            {
                connection.Open();
            }
            return new Success<DBConnectionTestParameter>(new DBConnectionTestParameter(dbType, server, database, user, port));
        }
        catch (Exception ex)
        {
            return ex;
        }
    }
}
