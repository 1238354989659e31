' Holds a database connection, command and reader, each paired with a release flag that starts as
' True.
Imports System.Data.Common

Public Class clsDBCommandObjects

    Property Connection As DbConnection = Nothing
    Property ReleaseConnection As Boolean = True


    Property Command As DbCommand = Nothing
    Property ReleaseCommand As Boolean = True

    Property Reader As DbDataReader = Nothing
    Property ReleaseReader As Boolean = True
End Class
