' Reflection helpers that report the folder and version of this library's assembly or of any given
' assembly.
Imports System.Reflection

Public Module modAssembly

    Public Property AssemblyAnchor As Integer

    ''' <summary>
    ''' Location is the full file path of the assembly holding this module; only its directory part
    ''' is returned.
    ''' </summary>
    Public Function GetAssemblyPath() As String
        '**********************************************************
        ' References in Forums. Works perfect!
        '**********************************************************
        GetAssemblyPath = IO.Path.GetDirectoryName(System.Reflection.Assembly.GetExecutingAssembly().Location)
    End Function

    Public Function GetAssemblyVersion() As System.Version
        GetAssemblyVersion = System.Reflection.Assembly.GetExecutingAssembly().GetName().Version
    End Function

    ''' <summary>
    ''' Reads the version from the assembly name metadata; a Nothing argument fails on GetName.
    ''' </summary>
    Public Function GetAssemblyVersion(assembly As Assembly) As System.Version
        GetAssemblyVersion = assembly.GetName().Version
    End Function

    ''' <summary>
    ''' Reaches this module's own assembly through its type, the same assembly GetExecutingAssembly
    ''' returns in the parameterless overload.
    ''' </summary>
    Public Function GetSimonAssemblyVersion() As System.Version
        GetSimonAssemblyVersion = GetAssemblyVersion(GetType(modAssembly).Assembly)
    End Function

End Module
