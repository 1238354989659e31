Option Strict On
Option Explicit On

''' <summary>
''' Shows you how a value might have changed when used in something like a audit log
''' </summary>
Public Enum DKValueChangeType
    ''' <summary>
    ''' Should really never happen. No change
    ''' </summary>
    NoChange
    ''' <summary>
    ''' The value/ DK itself was initially created and set with a specific value (thus having a change from not existing to existing)
    ''' </summary>
    InitialCreationAndValueSet
    ''' <summary>
    ''' The value was additional set after the initial creation.
    ''' Used when the DK was first created and then a value set
    ''' </summary>
    InitialValueSet
    ''' <summary>
    ''' The value changed.
    ''' Used when we already have a value and just set a new value
    ''' </summary>
    ValueChange
    ''' <summary>
    ''' The DK was set to nothing.
    ''' Used when we set a value to a specific string, which can then also be set to ""
    ''' </summary>
    ClearValue
    ''' <summary>
    ''' The DK was set to nothing from something which has no visible string representation.
    ''' Used when we set a value to eaither bool/integer/long/TimeSpan/... and "clear" the value.
    ''' But when checking, the value would be empty because the last full occured against "".
    ''' </summary>
    InitialClearValueFallback
    ''' <summary>
    ''' Changed from Old Value to new Value where we did not have the Value nor the old value in some form of stirng representation
    ''' </summary>
    ValueClearedFromUnknownOldValue
    ''' <summary>
    ''' A DK with a value was set to nothing (completly delete the DK)
    ''' Used when a value was set to null (which is equal to the DK not existing, so a DK removal)
    ''' </summary>
    DKRemoval

    ''' <summary>
    ''' Should really never happen. No change
    ''' </summary>
    <Obsolete("StillOnDefault is unused and I would recommend not to use it")>
    StillOnDefault
End Enum
