Option Strict On
Option Explicit On

''' <summary>
''' Values are implicit and sequential from LookupTriggerRaised at 0, with SkipReturnValue last.
''' Inserting a member shifts every later value. LookupTriggerRaised, not a neutral member, is
''' what an unset field holds.
''' </summary>
Public Enum TriggerOperations
    ''' <summary>
    ''' If a Lookup Trigger occured, Auto Dk Trigger off
    ''' </summary>
    LookupTriggerRaised

    ''' <summary>
    ''' Lookup/DK Trigger is DISABLED
    ''' </summary>
    DKTriggerDisabled

    ''' <summary>
    ''' Lookup/DK Trigger Is ENABLED
    ''' </summary>
    DKTriggerEnabled


    ''' <summary>
    ''' Value => Werte Verteil -> Zeiten und Plan speichern
    ''' </summary>
    GetNewest_or_JSON

    ''' <summary>
    ''' PrevValue => Für Grüne Linie bei Charts
    ''' </summary>
    GetLatest_AtBefore

    ''' <summary>
    ''' PrevValueBefore => Für Grüne Linie bei Charts
    ''' </summary>
    GetPrevious_AtBefore

    ''' <summary>
    ''' DK used in Lookup Function -> Invalid Value
    ''' </summary>
    GetDKValue

    ''' <summary>
    '''  saves the current time as ErledigtZum
    ''' </summary>
    DK_Spezial__ReturnCurrentDateTime


    ''' <summary>
    ''' DK is simply deleted
    ''' </summary>
    DK_Spezial__Delete

    ''' <summary>
    ''' DK is not found and the Search path should fail
    ''' </summary>
    DK_Spezial__Fail

    ''' <summary>
    ''' To be used when a Search &amp; Replace should occur before a normal request 
    ''' </summary>
    RequestDokumenten_Spezial__Delete

    ''' <summary>
    ''' No Trigger must be executed
    ''' </summary>
    SkipReturnValue
End Enum
