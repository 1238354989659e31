''' <summary>
''' Gives the folder of the assembly holding this module by reading its CodeBase URI, taking the
''' path part and unescaping it, so percent-encoded characters such as %20 for a space become plain
''' path text before the file name is stripped.
''' </summary>
Public Module modFilePathHelper

    Public ReadOnly Property AssemblyDirectory As String
        Get
            '****************************************************************************************************
            ' 04.02.2020 new: To find resources in subfolder of executing file.
            ' https://stackoverflow.com/a/1600990
            '****************************************************************************************************
            Dim codeBase As String = Reflection.Assembly.GetExecutingAssembly().CodeBase
            Dim builder As New UriBuilder(codeBase)
            Dim path As String = Uri.UnescapeDataString(builder.Path)
            Return IO.Path.GetDirectoryName(path)
        End Get
    End Property

End Module
