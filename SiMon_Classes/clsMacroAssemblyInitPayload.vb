''' <summary>
''' Three flags whose defaults are CallInit and CallDispose True and LoadDataFromDB False.
''' </summary>
Public Class clsMacroAssemblyInitPayload

    Sub New()
        CallInit = True
        CallDispose = True
        LoadDataFromDB = False
    End Sub

    Public Property CallInit As Boolean

    Public Property CallDispose As Boolean

    Public Property LoadDataFromDB As Boolean

End Class
