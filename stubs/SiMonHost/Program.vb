' Start of the SiMon host stand-in (see HostStandIn.vb): it stands in for the SiMon host program.

Imports System.IO
Imports System.Threading

Module Program

    ''' <summary>
    ''' Arguments, each optional and overriding the settings file:
    ''' --settings file (default hostsettings.json beside the program), --port n,
    ''' --router-url host, --router-port n, --network name. Runs until Ctrl+C.
    ''' </summary>
    Sub Main(args As String())
        Dim settingsFile = Argument(args, "--settings", Path.Combine(AppContext.BaseDirectory, "hostsettings.json"))
        Dim settings = HostSettings.Load(settingsFile)
        settings.Port = CInt(Argument(args, "--port", settings.Port.ToString()))
        settings.RouterUrl = Argument(args, "--router-url", settings.RouterUrl)
        settings.RouterPort = CInt(Argument(args, "--router-port", settings.RouterPort.ToString()))
        settings.Network = Argument(args, "--network", settings.Network)

        Using host As New HostStandIn(settings, settingsFile)
            host.Start()
            Console.WriteLine($"SiMon host stand-in: ws://127.0.0.1:{settings.Port}/simon")
            If Not host.AnswerHelloRequests() Then Console.WriteLine("UDP port 18977 is taken: Find connections gets no answer")
            If Not String.IsNullOrEmpty(settings.RouterUrl) Then
                Dim registered = host.RegisterAtRouterAsync().GetAwaiter().GetResult()
                Console.WriteLine(If(registered,
                                     $"Registered at ws://{settings.RouterUrl}:{settings.RouterPort}/router as host of '{settings.Network}'",
                                     "Could not register at the router"))
            End If
            Dim stopped As New ManualResetEventSlim()
            AddHandler Console.CancelKeyPress, Sub(sender, e)
                                                   e.Cancel = True
                                                   stopped.Set()
                                               End Sub
            stopped.Wait()
        End Using
    End Sub

    Private Function Argument(args As String(), name As String, defaultValue As String) As String
        Dim index = Array.IndexOf(args, name)
        Return If(index >= 0 AndAlso index + 1 < args.Length, args(index + 1), defaultValue)
    End Function

End Module
