Imports System.Data.Common

''' <summary>
''' Release functions that clsDBCommandHolder calls for the objects it holds.
''' </summary>
Public Delegate Sub DelegateReleaseDBConnection(ByRef someConnection As DbConnection)
Public Delegate Sub DelegateReleaseDBCommand(ByRef someCommand As DbCommand)
Public Delegate Sub DelegateReleaseDBDataReader(ByRef someReader As DbDataReader)
