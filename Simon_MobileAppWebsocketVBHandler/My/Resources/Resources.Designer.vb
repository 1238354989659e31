Option Strict On
Option Explicit On

Imports System

Namespace My.Resources
    
    '''<summary>
    '''  Eine stark typisierte Ressourcenklasse zum Suchen von lokalisierten Zeichenfolgen usw.
    '''</summary>
    <Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Resources.Tools.StronglyTypedResourceBuilder", "4.0.0.0"),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.Runtime.CompilerServices.CompilerGeneratedAttribute()>  _
    Friend Class Resources
        
        Private Shared resourceMan As Global.System.Resources.ResourceManager
        
        Private Shared resourceCulture As Global.System.Globalization.CultureInfo
        
        <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1811:AvoidUncalledPrivateCode")>  _
        Friend Sub New()
            MyBase.New
        End Sub
        
        '''<summary>
        '''  Gibt die zwischengespeicherte ResourceManager-Instanz zurück, die von dieser Klasse verwendet wird.
        '''</summary>
        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)>  _
        Friend Shared ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If Object.ReferenceEquals(resourceMan, Nothing) Then
                    Dim temp As Global.System.Resources.ResourceManager = New Global.System.Resources.ResourceManager("Simon_MobileAppWebsocketHandler.Resources", GetType(Resources).Assembly)
                    resourceMan = temp
                End If
                Return resourceMan
            End Get
        End Property
        
        '''<summary>
        '''  Überschreibt die CurrentUICulture-Eigenschaft des aktuellen Threads für alle
        '''  Ressourcenzuordnungen, die diese stark typisierte Ressourcenklasse verwenden.
        '''</summary>
        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)>  _
        Friend Shared Property Culture() As Global.System.Globalization.CultureInfo
            Get
                Return resourceCulture
            End Get
            Set
                resourceCulture = value
            End Set
        End Property
        
        '''<summary>
        '''  Sucht eine lokalisierte Zeichenfolge, die {0}\{1} ähnelt.
        '''</summary>
        Friend Shared ReadOnly Property files_exists() As String
            Get
                Return ResourceManager.GetString("files_exists", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Sucht eine lokalisierte Zeichenfolge, die {0}.{1} is a non-backup-file while {0}.{2} is a backup-
        '''  file wurde gefunden. Die dazugehörige Info wird versucht zu laden und danach zu löschen.
        '''</summary>
        Friend Shared ReadOnly Property files_existB() As String
            Get
                Return ResourceManager.GetString("files_existB", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Sucht eine lokalisierte Zeichenfolge, die {0}.{1} is a backup-file while {0}.{2} is a non-
        '''  backup-file wurde gefunden. Die dazugehörige Info wird versucht zu laden und danach zu hollen.
        '''</summary>
        Friend Shared ReadOnly Property files_existNB() As String
            Get
                Return ResourceManager.GetString("files_existNB", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Sucht eine lokalisierte Zeichenfolge, die {0} ähnelt.
        '''</summary>
        Friend Shared ReadOnly Property itemsection() As String
            Get
                Return ResourceManager.GetString("itemsection", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Sucht eine lokalisierte Zeichenfolge, die [{0}] ähnelt.
        '''</summary>
        Friend Shared ReadOnly Property itemsectionclosed() As String
            Get
                Return ResourceManager.GetString("itemsectionclosed", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Sucht eine lokalisierte Zeichenfolge, die {{{0}}} ähnelt.
        '''</summary>
        Friend Shared ReadOnly Property itemsectionseparated() As String
            Get
                Return ResourceManager.GetString("itemsectionseparated", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Sucht eine lokalisierte Zeichenfolge, die {0}{1}.{2} ähnelt.
        '''</summary>
        Friend Shared ReadOnly Property itemsectionseparated_unclosed() As String
            Get
                Return ResourceManager.GetString("itemsectionseparated_unclosed", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Sucht eine lokalisierte Zeichenfolge, die Login to the main-program failed. Is it currently running? ähnelt.
        '''</summary>
        Friend Shared ReadOnly Property login_failed_main_program() As String
            Get
                Return ResourceManager.GetString("login_failed_main_program", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Sucht eine lokalisierte Zeichenfolge, die Main-program is currently running. Do you want to end all active viewer sessions? ähnelt.
        '''</summary>
        Friend Shared ReadOnly Property main_program_is_running() As String
            Get
                Return ResourceManager.GetString("main_program_is_running", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Sucht eine lokalisierte Zeichenfolge, die File {0} had improper data ähnelt.
        '''</summary>
        Friend Shared ReadOnly Property no_object_in_file() As String
            Get
                Return ResourceManager.GetString("no_object_in_file", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Sucht eine lokalisierte Zeichenfolge, die No xna was found für datakonfig {0} ähnelt.
        '''</summary>
        Friend Shared ReadOnly Property no_xna_found_for_dk() As String
            Get
                Return ResourceManager.GetString("no_xna_found_for_dk", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Sucht eine lokalisierte Zeichenfolge, die Oops! At the moment there is no diagram data saved by the main-program to display data ähnelt.
        '''</summary>
        Friend Shared ReadOnly Property no_xna_in_mainserver_viewer() As String
            Get
                Return ResourceManager.GetString("no_xna_in_mainserver_viewer", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Sucht eine lokalisierte Zeichenfolge, die No xna was found für server {0} with ID {1} ähnelt.
        '''</summary>
        Friend Shared ReadOnly Property no_xna_in_server() As String
            Get
                Return ResourceManager.GetString("no_xna_in_server", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Sucht eine lokalisierte Zeichenfolge, die No xna was found für sensor {0} with ID {1} from server {2} on port {3} ähnelt.
        '''</summary>
        Friend Shared ReadOnly Property no_xna_in_sensor() As String
            Get
                Return ResourceManager.GetString("no_xna_in_sensor", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Sucht eine lokalisierte Zeichenfolge, die Cannot find an xna für irgendein Objekt in der Datei {0}.{1} with ähnelt.
        '''</summary>
        Friend Shared ReadOnly Property noobjectinfile() As String
            Get
                Return ResourceManager.GetString("noobjectinfile", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Sucht eine lokalisierte Zeichenfolge, die NoValidClients in mainserverviewer?.CachedClients_CustomerPlan ähnelt.
        '''</summary>
        Friend Shared ReadOnly Property noValidClients() As String
            Get
                Return ResourceManager.GetString("noValidClients", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Sucht eine lokalisierte Zeichenfolge, die Waiting for answer for request {0} with value {1} ähnelt.
        '''</summary>
        Friend Shared ReadOnly Property received_answer_for_request() As String
            Get
                Return ResourceManager.GetString("received_answer_for_request", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Sucht eine lokalisierte Zeichenfolge, die Sending request {0} und waiting {1}s für answer ähnelt.
        '''</summary>
        Friend Shared ReadOnly Property request_value_for_datakonfig() As String
            Get
                Return ResourceManager.GetString("request_value_for_datakonfig", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Sucht eine lokalisierte Zeichenfolge, die Timeout: no answer for request {0} with value {1} after {2}s ähnelt.
        '''</summary>
        Friend Shared ReadOnly Property request_value_for_datakonfig_timed_out() As String
            Get
                Return ResourceManager.GetString("request_value_for_datakonfig_timed_out", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Sucht eine lokalisierte Zeichenfolge, die Responsecode ähnelt.
        '''</summary>
        Friend Shared ReadOnly Property responsecode() As String
            Get
                Return ResourceManager.GetString("responsecode", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Sucht eine lokalisierte Zeichenfolge, die - SimonSensorServerClientSocket.ConnectionObj is nothing, disconnectingsocket ähnelt.
        '''</summary>
        Friend Shared ReadOnly Property simonsensort_squared() As String
            Get
                Return ResourceManager.GetString("simonsensort_squared", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Sucht eine lokalisierte Zeichenfolge, die Received DiagramData for serverID {0} ähnelt.
        '''</summary>
        Friend Shared ReadOnly Property successfuldkdataservermessage() As String
            Get
                Return ResourceManager.GetString("successfuldkdataservermessage", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Sucht eine lokalisierte Zeichenfolge, die Successfully reconnected after {0}s ähnelt.
        '''</summary>
        Friend Shared ReadOnly Property successfulreconnection() As String
            Get
                Return ResourceManager.GetString("successfulreconnection", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Sucht eine lokalisierte Zeichenfolge, die Waiting for answer for request {0} and value {1} ähnelt.
        '''</summary>
        Friend Shared ReadOnly Property waiting_for_answer_for_request_value() As String
            Get
                Return ResourceManager.GetString("waiting_for_answer_for_request_value", resourceCulture)
            End Get
        End Property
    End Class
End Namespace
