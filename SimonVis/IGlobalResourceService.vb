Imports System.IO
Imports System.Text
Imports System.Windows
Imports System.Windows.Markup
Imports CommunityToolkit.Mvvm.ComponentModel
Imports CommunityToolkit.Mvvm.Messaging
Imports SiMon_Classes
Imports SiMon_Common
Imports SiMon_Common.Messages

''' <summary>
''' Entry point for loading the shared resources held in the cached layout definitions.
''' </summary>
Public Interface IGlobalResourceService
    Sub CheckForGlobalResources()
End Interface

''' <summary>
''' Copies the entries of the cached "_GlobalResources" schema into
''' Application.Current.Resources and repeats this whenever a ResourcesHaveBeenSavedMessage
''' arrives.
''' </summary>
Public Class GlobalResourceService
    Inherits ObservableRecipient
    Implements IGlobalResourceService
    Implements IRecipient(Of ResourcesHaveBeenSavedMessage)
    Private ReadOnly _Cache As clsCacheBase

    Public Sub New(cache As clsCacheBase, messenger As IMessenger)
        MyBase.New(messenger)
        _Cache = cache
        ' Activating the recipient registers it with the messenger, so Receive is called;
        ' without this a save would not reload the resources.
        IsActive = True
    End Sub

    Public Sub CheckForGlobalResources() Implements IGlobalResourceService.CheckForGlobalResources

        Try

            ' Suche nach einem Schema mit dem Namen "_GlobalResources"
            Dim globalResourcesSchema = _Cache.CachedSchemaXAML.FirstOrDefault(Function(s) String.Equals(s.sName, "_GlobalResources", StringComparison.InvariantCultureIgnoreCase))

            ' The name is matched case-insensitively and only the first match is used; with no
            ' match the application resources are left untouched.
            If globalResourcesSchema Is Nothing Then
                ' Nichts weiter zu tun
                Return
            End If

            If AppSettings._DebuggerVersion Then
                LogInfo(SiMon_Languages.Resources.found_schema_for_global_resources)
            End If

            ' XAML-Code verpacken, um sicherzustellen, dass es gültig ist
            Dim xamlContainerCode As String = $"<ResourceDictionary xmlns=""http://schemas.microsoft.com/winfx/2006/xaml/presentation""
                xmlns:x=""http://schemas.microsoft.com/winfx/2006/xaml""
                xmlns:SimonVis=""clr-namespace:SimonVis;assembly=SiMon_ViewerLibrary"">
                    {globalResourcesSchema.bXAML}
                </ResourceDictionary>"

            ' Ersatz-Code in Stream umwandeln, um daraus ein Objekt zu laden
            Dim stream As Stream = New MemoryStream(Encoding.UTF8.GetBytes(xamlContainerCode))

            ' Stream parsen und als Dictionary laden
            Dim loaded As Object = Nothing
            Dim dict As ResourceDictionary = Nothing
            Try
                ' The stored schema holds only the dictionary entries; the wrapper above
                ' supplies the root element and the WPF, x and SimonVis prefixes they may use.
                loaded = XamlReader.Load(stream)
                ' TryCast leaves dict Nothing both when loading throws and when the root is
                ' not a ResourceDictionary, and both cases take the not-parsed branch.
                dict = TryCast(loaded, ResourceDictionary)
            Catch ex As Exception
                ' Parse errors are logged in every build, not only debugger builds, and the
                ' current application resources stay as they are.
                LogError(ex)
            End Try

            If dict IsNot Nothing Then
                ' Es hat geklappt
                If AppSettings._DebuggerVersion Then
                    LogInfo(SiMon_Languages.Resources.dictionary_successfully_parsed)
                End If

                ' Durch alle Objekte im übergebenen Dictionary laufen und die Ressourcen nach
                ' Application.Current.Resources überführen
                For Each dictKey In dict.Keys
                    ' Removing first lets a reload overwrite a key from an earlier load; Add
                    ' alone would throw on a duplicate key.
                    If Application.Current.Resources.Contains(dictKey) Then
                        Application.Current.Resources.Remove(dictKey)
                    End If
                    ' Every key is copied back, whether a string or a type key such as an
                    ' implicit style.
                    Application.Current.Resources.Add(dictKey, dict(dictKey))
                Next

                If AppSettings._DebuggerVersion Then
                    ' The count covers every key of the parsed dictionary.
                    LogInfo(dict.Keys.Count & SiMon_Languages.Resources.resources_added_successfully)
                End If
            Else
                ' Code konnte nicht geparsed werden
                If AppSettings._DebuggerVersion Then
                    LogInfo(SiMon_Languages.Resources.dictionary_not_successfully_parsed)
                End If
            End If

        Catch ex As Exception
        End Try

    End Sub

    ''' <summary>
    ''' Each save reloads the whole dictionary; keys dropped from the schema stay in the
    ''' application resources, because only keys present in the new dictionary are removed.
    ''' </summary>
    Public Sub Receive(message As ResourcesHaveBeenSavedMessage) Implements IRecipient(Of ResourcesHaveBeenSavedMessage).Receive
        CheckForGlobalResources()
    End Sub
End Class
