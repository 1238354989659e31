' Raises an event by calling each handler in a delegate's invocation list with the given sender
' and arguments, and returns only the last handler's result, or Nothing when the delegate is
' Nothing.
Imports System.ComponentModel

Module EventExtensions

    ''' <summary>
    ''' Raise the event as they probably should be done.
    ''' </summary>
    ''' <param name="multicastDelegate"></param>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <returns></returns>
    Public Function Raise(ByVal multicastDelegate As MulticastDelegate, ByVal sender As Object, ByVal e As EventArgs) As Object
        Dim result As Object = Nothing

        Dim threadSafeMulticastDelegate = multicastDelegate
        If threadSafeMulticastDelegate IsNot Nothing Then
            For Each del As [Delegate] In threadSafeMulticastDelegate.GetInvocationList()
                Dim async As ISynchronizeInvoke = TryCast(del.Target, ISynchronizeInvoke)
                If async IsNot Nothing AndAlso async.InvokeRequired Then
                    ' When the target is a synchronizing object that needs a thread switch,
                    ' BeginInvoke then EndInvoke blocks until the handler has run there, which
                    ' keeps the calls in list order.
                    result = async.EndInvoke(async.BeginInvoke(del, New Object() {sender, e}))
                Else
                    result = del.DynamicInvoke(New Object() {sender, e})
                End If
            Next
        End If

        Return result
    End Function

End Module
