' Platform checks through RuntimeInformation.IsOSPlatform. modNetwork uses IsLinux to pick address
' discovery and treats every other system, macOS included, as Windows.
Imports System.Runtime.InteropServices

Public Module modOSPlatform
    Public Function IsWindows() As Boolean
        ' create function based on https://docs.microsoft.com/en-us/dotnet/api/system.runtime.interopservices.runtimeinformation.isosplatform?view=netcore-3.1
        Return RuntimeInformation.IsOSPlatform(OSPlatform.Windows)
    End Function

    Public Function IsLinux() As Boolean
        ' create function based on https://docs.microsoft.com/en-us/dotnet/api/system.runtime.interopservices.runtimeinformation.isosplatform?view=netcore-3.1
        Return RuntimeInformation.IsOSPlatform(OSPlatform.Linux)
    End Function

    ''' <summary>
    ''' OSPlatform.OSX is the runtime's identifier for macOS.
    ''' </summary>
    Public Function IsMacOS() As Boolean
        ' create function based on https://docs.microsoft.com/en-us/dotnet/api/system.runtime.interopservices.runtimeinformation.isosplatform?view=netcore-3.1
        Return RuntimeInformation.IsOSPlatform(OSPlatform.OSX)
    End Function

End Module
