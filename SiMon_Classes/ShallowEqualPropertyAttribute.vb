''' <summary>
''' Property attribute holding two read-only flags, text diffing (on by default) and whitespace
''' normalisation (off by default), fixed in the constructor.
''' </summary>
<AttributeUsage(AttributeTargets.Property)>
Public Class ShallowEqualPropertyAttribute
    Inherits Attribute

    Sub New(Optional enableTextDiff As Boolean = True, Optional normaliseWhitespace As Boolean = False)
        _EnableTextDiff = enableTextDiff
        _NormaliseWhitespace = normaliseWhitespace
    End Sub

    ReadOnly Property EnableTextDiff As Boolean
    ReadOnly Property NormaliseWhitespace As Boolean

End Class
