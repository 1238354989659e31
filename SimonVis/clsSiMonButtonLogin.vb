Imports System.Threading
Imports SiMon_Classes
Imports SiMon_Common
Imports SiMon_Common.Interfaces.Services

''' <summary>
''' Shared entry point for the login check. Callers build a clsSiMonLoginData, and every failure
''' path returns False instead of throwing.
''' </summary>
Public Class clsSiMonButtonLogin

    ' Try to see if we are already logged in. If yes then return true.
    ' If no then try it with usernames/password and/or numpad password

    ' Returns True if either the caller is logged in or the user was successfully logged in by the function
    ' Returns false if the inputted login or password were wrong, the dialog exits or there is some unexpected error
    Public Shared Async Function CheckIfLoginNecessaryAndSuccessful(LoginInfo As clsSiMonLoginData) As Task(Of Boolean)
        ' An empty or missing names string means the action is not protected, so it passes without
        ' looking up any user.
        If String.IsNullOrEmpty(LoginInfo.LoginNames) Then
            Return True
        End If

        'It can happen that "?" is the loginnames. That simply means that no IP address is known and that we want to ask
        ' for a username + password with a different dialogservice anyway. Since that dialog can be prepared we need to
        ' reset the tempusername as caller wants a new login
        If String.Equals(LoginInfo.LoginNames, "?") Then
            ' "?" also returns True, but first clears the temp user so the follow-up dialog starts
            ' with a fresh login.
            LoginInfo.CacheInstance.TempUserName = "None"
            Trace.WriteLine("Resetting temp username")
            Return True
        End If

        ' Else we have to see if we have to ask for the password. Usually used for trainventory component as we only except
        ' request for resetbutton when we have the correct password
        Return Await WasLoginSuccessful(LoginInfo)
    End Function

    ''' <summary>
    ''' Returns the expected numpad password, which is the login names string without its leading "@"
    ''' </summary>
    Private Shared Function GetExpectedNumpadPassword(loginNameString As String) As String
        If String.IsNullOrWhiteSpace(loginNameString) Then
            Return Nothing
        End If

        If loginNameString.StartsWith("@") = False Then
            Return Nothing
        End If

        Return loginNameString.Substring(1)
    End Function

    Private Shared Function ShouldNumpadCodeInputBeDisplayed(LoginInfo As clsSiMonLoginData) As Boolean
        ' Any non-zero DisplayInput shows the typed digits, and zero hides them.
        Return Equals(LoginInfo.DisplayInput, 0) = False
    End Function

    ' Returns True if either the caller is logged in or the user was successfully logged in by the function
    ' Returns false if the inputted login or password were wrong, the dialog exits or there is some unexpected error
    Private Shared Async Function WasLoginSuccessful(LoginInfo As clsSiMonLoginData) As Task(Of Boolean)

        ' First check if we are an admin or if we already have a temp username, in that case no need to enter login data
        ' This handles the case when an admin resets an alarm
        Dim CurrentUserName As String = LoginInfo.CacheInstance.UserName
        ' Users are matched by exact Benutzername in the cached list. If the current user is not
        ' cached, the checks below and their dialogs decide the result.
        Dim CurrentUser As clsUser = LoginInfo.CacheInstance.CachedUser.FirstOrDefault(Function(x) x.Benutzername = CurrentUserName)

        ' Administrators skip both the numpad code and the allowed-names list.
        If CurrentUser IsNot Nothing AndAlso CurrentUser.IsAtLeastAdministrator Then
            Return True
        End If

        ' If the LoginNames string starts with a "@" it means that require numpad input from the user
        ' In that case we directly ask for the password via a dialog, compare it and return the result directly
        ' If it does not start with a "@", we ignore the allowedUserNames and context and see if we are already logged in
        ' and if the logged in user is part of the allowed user names. 
        ' If not we open the login dialog, ask for password and if correct promote to temp user.

        If LoginInfo.LoginNames.StartsWith("@"c) Then
            ' With a "@" prefix the rest of the string is the code, for example "@1234" expects
            ' "1234", and no user names are checked.
            Return Await AskAndCheckForCorrectNumpadPassword(LoginInfo)
        End If

        ' Get a list of all usernames which are allowed, multiple names can be inputted separated by |
        Dim allowedUserNames As List(Of String) = LoginInfo.LoginNames.Split("|").ToList()

        ' First check if we are already logged in and the person logged in is one of the allowed usernames
        If LoginInfo.CacheInstance IsNot Nothing Then
            If Not String.IsNullOrWhiteSpace(CurrentUserName) AndAlso allowedUserNames.Contains(CurrentUserName) Then
                Return True
            End If
        End If

        ' The user was not already logged in, we have to ask via dialog
        ' The dialog function returns False if the inserted login/password combination were not overridden be the viewer or were not correct
        Return Await AskAndCheckForCorrectLoginAndPassword(allowedUserNames, LoginInfo)
    End Function


    ''' <summary>
    ''' A dialog service is required. Without one the result is False and no failed attempt is
    ''' reported.
    ''' </summary>
    Private Shared Async Function AskAndCheckForCorrectLoginAndPassword(allowedUserNames As List(Of String), LoginInfo As clsSiMonLoginData) As Task(Of Boolean)
        If LoginInfo.DialogService Is Nothing Then
            Trace.WriteLine("DialogService was null")
            Return False
        End If

        ' Pop up input username and password dialog
        Dim title As String = SiMon_Languages.Resources.user_password_request_title
        Dim content As String = SiMon_Languages.Resources.user_password_request_message
        Dim usernamePassword = Await LoginInfo.DialogService.SendLoginRequest(title, content)
        Dim username As String = usernamePassword.Item1
        Dim password As String = usernamePassword.Item2

        ' Ignore the username and password if only either of them is filled, we expect there to be both 
        If String.IsNullOrWhiteSpace(username) OrElse String.IsNullOrWhiteSpace(password) Then
            Trace.WriteLine("Username or password were empty or null")
            Return False
        End If

        ' Attempts to login via Websocket Sender
        Dim sender As IViewerWebsocketSender = LoginInfo.CacheInstance.WebsocketSender

        Dim dummycancelationToken As CancellationToken

        ' Messenger used to show the busy indicator on top of the viewer
        Dim messenger As CommunityToolkit.Mvvm.Messaging.IMessenger = LoginInfo.DialogService.GetMessenger()

        ' The busy indicator is shown before the checks below, so the Finally block hides it on
        ' every exit, including the early return and exceptions.
        Try
            Dim busyMessage As New SiMon_Common.Messages.BusyMessage(True, "Please wait, checking credentials", False, "")
            messenger.Send(busyMessage)

            ' A name outside the allowed list is reported and rejected without contacting the
            ' server.
            If Not allowedUserNames.Contains(username) Then
                LoginInfo.RaiseUnsuccessfulLoginCallback(username)
                Return False
            End If

            ' The credential check runs on a worker thread so the UI thread stays free while it
            ' waits.
            Dim givenPasswordCorrect As Boolean = Await Task.Run(Function() sender.CheckLoginDataAndWaitForAnswer(username, password, dummycancelationToken, 10))
            ' If both the password and the username are correct promote username to tempuser
            ' and return true

            If givenPasswordCorrect Then
                ' On success the entered name becomes the temp user, so the viewer knows who
                ' triggered the action.
                LoginInfo.CacheInstance.TempUserName = username
            Else
                LoginInfo.RaiseUnsuccessfulLoginCallback(username)
            End If

            Return givenPasswordCorrect
        Finally
            ' Cancel waiting highlight after login Return was detected
            Dim busyMessage As New SiMon_Common.Messages.BusyMessage(False, "", False, "")
            messenger.Send(busyMessage)
        End Try

    End Function

    Private Shared Async Function OpenNumpadPasswordDialog(LoginInfo As clsSiMonLoginData, Optional showNumpadPassword As Boolean = False) As Task(Of String)


        Dim numpadPassword As String = GetExpectedNumpadPassword(LoginInfo.LoginNames)
        ' The dialog receives the same exact-match check against the code taken from LoginNames.
        Dim enteredPasswordIsValid As Func(Of String, Boolean) = (Function(enteredPassword) String.Equals(enteredPassword, numpadPassword))

        If LoginInfo.DialogService Is Nothing Then
            Trace.WriteLine("DialogService was null")
            Return Nothing
        End If

        Dim password As String = Await LoginInfo.DialogService.SendNumpadPasswordRequest(showNumpadPassword, enteredPasswordIsValid, SiMon_Languages.Resources.password_not_correct)

        ' Nothing means the dialog was cancelled. Callers treat that as a plain failure, not a
        ' wrong code.
        If password Is Nothing Then
            Trace.WriteLine("Numpad password dialog was cancelled")
            Return Nothing
        End If

        Return password
    End Function


    Private Shared Async Function AskAndCheckForCorrectNumpadPassword(LoginInfo As clsSiMonLoginData) As Task(Of Boolean)
        Dim expectedNumpadPassword As String = GetExpectedNumpadPassword(LoginInfo.LoginNames)
        Dim displayNumpadPassword As Boolean = ShouldNumpadCodeInputBeDisplayed(LoginInfo)
        Dim enteredPassword As String = Await OpenNumpadPasswordDialog(LoginInfo, displayNumpadPassword)

        ' A cancelled dialog is not reported through the failed-login callback.
        If enteredPassword Is Nothing Then
            Return False
        End If

        Dim success As Boolean = String.Equals(expectedNumpadPassword, enteredPassword)

        If success = False Then
            ' The wrongly entered code itself is passed to the callback.
            LoginInfo.RaiseUnsuccessfulLoginCallback(enteredPassword)
        End If

        Return success
    End Function
End Class

''' <summary>
''' Carries one login request: the allowed names or "@" code, the cache holding user state, the
''' dialog service, and the failure callback.
''' </summary>
Public Class clsSiMonLoginData

    Public Sub New(loginNames As String, cacheInstance As clsCache, dialogService As ISimonDialogService, displayInput As Integer, unsuccessfulLoginCallback As delUnsuccessfulLoginCallback)
        Me.LoginNames = loginNames
        Me.CacheInstance = cacheInstance
        Me.DialogService = dialogService
        Me.DisplayInput = displayInput
        Me.UnsuccessfulLoginCallback = unsuccessfulLoginCallback
    End Sub

    ' Defines a delegate used to report unsuccess attempts to login with either a wrong password or username
    ' If there is a failure with atteming to report the failed login this function will deal with it
    Public Delegate Sub delUnsuccessfulLoginCallback(input As String)

    Public Property LoginNames As String
    Public Property CacheInstance As clsCache
    Public Property DialogService As ISimonDialogService
    Public Property DisplayInput As Integer
    Public Property UnsuccessfulLoginCallback As delUnsuccessfulLoginCallback

    ' Triggers the login failed reporting if there are any listeners attached
    Public Sub RaiseUnsuccessfulLoginCallback(input As String)
        ' If no callback is set, failed attempts go unreported.
        UnsuccessfulLoginCallback?.Invoke(input)
    End Sub
End Class
