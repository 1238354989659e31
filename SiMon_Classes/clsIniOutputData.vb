''' <summary>
''' Flat record of database and logging settings, filled either by IniRegexParser's object
''' initializer or by JSON deserialization. Server, name, user and password each come in C, H and D
''' variants. Only the three DBPass properties use IniOutputAttribute(True), so they alone are
''' decrypted in place by the JSON parser. Crypt is filled only from JSON.
''' </summary>
Public Class clsIniOutputData

    Public Sub New()

    End Sub


#Region "Properties"


    <IniOutputAttribute()>
    Public Property DBType As enumDBType


    <IniOutputAttribute()>
    Public Property DBSubType As String


    <IniOutputAttribute()>
    Public Property Crypt As String


    <IniOutputAttribute()>
    Public Property DBServerC As String


    <IniOutputAttribute()>
    Public Property DBServerH As String


    <IniOutputAttribute()>
    Public Property DBServerD As String


    <IniOutputAttribute()>
    Public Property DBNameC As String


    <IniOutputAttribute()>
    Public Property DBNameH As String


    <IniOutputAttribute()>
    Public Property DBNameD As String


    <IniOutputAttribute()>
    Public Property DBUserH As String


    <IniOutputAttribute()>
    Public Property DBUserC As String


    <IniOutputAttribute()>
    Public Property DBUserD As String


    <IniOutputAttribute(True)>
    Public Property DBPassH As String


    <IniOutputAttribute(True)>
    Public Property DBPassC As String


    <IniOutputAttribute(True)>
    Public Property DBPassD As String


    <IniOutputAttribute()>
    Public Property LoggingDirectory As String

#End Region

End Class
