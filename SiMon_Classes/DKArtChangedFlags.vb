''' <summary>
''' Four sequential states numbered zero to three; the values are not distinct bits.
''' </summary>
Public Enum DKArtChangedFlags
    NoChange
    Changed
    NewlyCreated
    NewlyCreatedWithValue
End Enum
