' Declares the steps for assembling an IHostInstance: resetting asynchronously, supplying database
' and startup settings, initialising services, then building the instance.
Imports SiMon_Classes

Public Interface IHostInstanceBuilder
    Function Reset() As Task
    Sub InitDatabaseSettings(iniOutput As clsIniOutput)
    Sub InitHostStartupSettings(startupSettings As HostStartupSettings)
    Sub InitialiseServices()
    Function BuildHostInstance() As IHostInstance


End Interface
