Public Module modHostCrypt

    ''' <summary>
    ''' XNSystemItems, that need to be crypted before sending to a client.
    ''' </summary>
    ''' <remarks></remarks>
    Public ReadOnly XNSystemToCrypt As New List(Of String) From {"email_pass", "sms_pwd", "macrocode"}

    ''' <summary>
    ''' XNSystemItems, that need to be decrypted before sending to a client.
    ''' </summary>
    ''' <remarks>At the moment only macrocode. We want that avisitedmacrocodes secured XYZ. But not from all clients.</remarks>
    Public ReadOnly XNSystemToDecryptBeforeSendToClient As New List(Of String) From {"macrocode"}

    ''' <summary>
    ''' Items are changed in place. Each item catches and logs its own errors, so one failure does
    ''' not stop the rest.
    ''' </summary>
    Public Sub CryptSpecifiedXNSystemValues(ByRef input As ObjectModel.ObservableCollection(Of clsXNSystem),
                                                    initInfo As clsIniOutput)

        Try
            For Each item As clsXNSystem In input
                Call EncryptXNSystemValue(item, initInfo)
            Next
            '**************************************
        Catch ex As Exception
            LogError(ex)
        End Try

    End Sub

    Public Sub DecryptSpecifiedXNSystemValues(ByRef input As ObjectModel.ObservableCollection(Of clsXNSystem),
                                                        initInfo As clsIniOutput)

        Try
            For Each item As clsXNSystem In input
                Call DecryptXNSystemValue(item, initInfo)
            Next

        Catch ex As Exception
            LogError(ex)
        End Try

    End Sub

    ''' <summary>
    ''' Only BEZ names listed in XNSystemToCrypt with non-blank WERTTEXT are changed. Items already
    ''' flagged IsCrypted are left as they are.
    ''' </summary>
    Private Sub EncryptXNSystemValue(item As clsXNSystem, initInfo As clsIniOutput)
        '********************************************************************************************
        If Not XNSystemToCrypt.Contains(item.BEZ) Then Return
        If String.IsNullOrWhiteSpace(item.WERTTEXT) Then Return
        If item.IsCrypted Then Return

        Try
            '*** crypt value and replace in object to send
            item.WERTTEXT = BasicSiMonCrypt.EncryptWithParameters(item.WERTTEXT, initInfo.CryptPW, Nothing)
        Catch ex As Exception
            LogError(ex)
        End Try

    End Sub

    ''' <summary>
    ''' Uses the same list and CryptPW as encryption. A value that fails to decrypt is logged and
    ''' left unchanged.
    ''' </summary>
    Private Sub DecryptXNSystemValue(item As clsXNSystem, initInfo As clsIniOutput)
        '********************************************************************************************

        If Not XNSystemToCrypt.Contains(item.BEZ) Then Return

        If String.IsNullOrWhiteSpace(item.WERTTEXT) Then Return

        Try
            '*** decrypt value and replace 
            item.WERTTEXT = BasicSiMonCrypt.DecryptWithParameters(item.WERTTEXT, initInfo.CryptPW, Nothing)
        Catch ex As Exception
            LogError(ex)
        End Try

    End Sub

End Module
