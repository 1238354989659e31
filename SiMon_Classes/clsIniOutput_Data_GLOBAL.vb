''' <summary>
''' Global settings record holding server, database name, user and password for three database sets
''' suffixed C, H and D, plus database type and subtype, Crypt and logging directory. Every property
''' carries IniOutputAttribute; only the three password properties pass True, all others False.
''' DBSubType and LoggingDirectory start as empty strings, while the rest start as Nothing or the
''' enum default.
''' </summary>
Public Class clsIniOutput_Data_GLOBAL
    Public Sub New()

    End Sub

    <IniOutputAttribute(False)> Public Property DBServerC As String

    <IniOutputAttribute(False)> Public Property DBServerH As String

    <IniOutputAttribute(False)> Public Property DBServerD As String

    <IniOutputAttribute(False)> Public Property DBNameC As String

    <IniOutputAttribute(False)> Public Property DBNameH As String

    <IniOutputAttribute(False)> Public Property DBNameD As String

    <IniOutputAttribute(False)> Public Property DBUserH As String

    <IniOutputAttribute(False)> Public Property DBUserC As String

    <IniOutputAttribute(False)> Public Property DBUserD As String

    <IniOutputAttribute(True)> Public Property DBPassH As String

    <IniOutputAttribute(True)> Public Property DBPassC As String

    <IniOutputAttribute(True)> Public Property DBPassD As String

    <IniOutputAttribute(False)> Public Property DBType As enumDBType

    <IniOutputAttribute(False)> Public Property DBSubType As String = ""
    <IniOutputAttribute(False)> Public Property Crypt As String

    <IniOutputAttribute(False)> Public Property LoggingDirectory As String = ""



End Class
