// The tests open the local store on a database file of their own (SQLiteLocalStorageHandler.InitialiseDatabaseAsync).
[assembly: System.Runtime.CompilerServices.InternalsVisibleTo("CSharpTests")]
