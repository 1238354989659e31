''' <summary>
''' Memberless event data; the event being raised is itself the signal.
''' </summary>
Public Class WantsToCloseEventArgs
    Inherits System.EventArgs

End Class
