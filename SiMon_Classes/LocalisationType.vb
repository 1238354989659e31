Imports System.ComponentModel

''' <summary>
''' The languages of the client. The description is the text stored as the "Localisation" setting.
''' </summary>
Public Enum LocalisationType
    <Description("en-US")>
    English = 0
    <Description("de-DE")>
    German = 1
    <Description("en-GB")>
    en_GB = 2
End Enum
