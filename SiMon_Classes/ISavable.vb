''' <summary>
''' An item that knows whether it has changes not yet saved.
''' </summary>
Public Interface ISavable
    Property HasUnsavedChanges As Boolean
End Interface
