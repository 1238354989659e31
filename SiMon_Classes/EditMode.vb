' Editing modes with implicit values from Add at zero to Undefined at four.
Option Strict On
Option Explicit On

Public Enum EditMode
    Add
    ''' <summary>
    ''' Unused
    ''' </summary>
    Edit
    NotSupportedOnBaseModel
    RemoveItem
    Undefined
End Enum
