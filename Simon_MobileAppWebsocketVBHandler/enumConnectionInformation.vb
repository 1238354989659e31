Imports System.ComponentModel

''' <summary>
''' How a websocket is connected to its partner: directly, through the router or by punch-through.
''' The description is the text shown to the user.
''' </summary>
Public Enum enumConnectionInformation
    <Description("Not set")> NotSet = 0
    <Description("Not connected")> IsNotConnected
    <Description("Trying to connect")> TryingToConnect
    <Description("Trying to connect locally")> TryingLocallyConnect
    <Description("Trying to connect through the router")> TryingRouterConnection
    <Description("Trying a punch-through connection")> TryingPunchThroughConnection
    <Description("Connected")> IsConnected
    <Description("Connected locally")> LocallyConnected
    <Description("Connected through the router")> RouterConnected
    <Description("Connected by punch-through")> PunchThroughConnected
End Enum
