Imports SiMon_Classes

''' <summary>
''' Request to open a schema in a new window. Only SchemaName is required; Replaces and
''' LoginInformation are Nothing and EditReplaces False when omitted, so handlers must accept
''' Nothing.
''' </summary>
Public Class OpenSchemaInNewWindowEventArgs
    Inherits System.EventArgs

#Region "Properties"

    Private _EditReplaces As Boolean
    Private _SchemaName As String
    Private _Replaces As String()
    Private _LoginInformation As clsSiMonLoginData

    Public ReadOnly Property EditReplaces() As Boolean
        Get
            Return _EditReplaces
        End Get
    End Property

    Public ReadOnly Property SchemaName() As String
        Get
            Return _SchemaName
        End Get
    End Property

    Public ReadOnly Property Replaces() As String()
        Get
            Return _Replaces
        End Get
    End Property

    ''' <summary>
    ''' Per the constructor notes, this only matters when the schema is loaded from a web
    ''' source.
    ''' </summary>
    Public ReadOnly Property LoginInformation() As clsSiMonLoginData
        Get
            Return _LoginInformation
        End Get
    End Property

#End Region

#Region "Methods"

    ''' <summary>
    ''' This event args will open a new window for the ui.
    ''' </summary>
    ''' <param name="schemaName">Schema name is allowed to be a schema name or xaml file name.</param>
    ''' <param name="replaces"></param>
    ''' <param name="editReplaces"></param>
    ''' <param name="loginInformation">Login information is only used when trying to load a schema from a web source.</param>
    Public Sub New(schemaName As String, Optional replaces As String() = Nothing, Optional editReplaces As Boolean = False, Optional loginInformation As clsSiMonLoginData = Nothing)
        _SchemaName = schemaName
        _Replaces = replaces
        _EditReplaces = editReplaces
        _LoginInformation = loginInformation
    End Sub


#End Region

End Class
