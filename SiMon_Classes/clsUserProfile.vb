' Defines a login profile that binds through CommunityToolkit's ObservableObject, with each setter
' going through SetProperty so that changes raise notifications, and that is stored through SQLite
' and Json.NET except for members marked Ignore or JsonIgnore. A profile's identity is its profile
' type, host, port and login name: Equals compares these exactly and GetAdvancedHash encodes the
' same four, while GetSimpleHash leaves out the port. Runtime state (IsSelected, IsProfileVisible)
' is set by ApplyFilterString, which the bag's filter methods call for each profile, and is
' cleared by ResetFilterProperty and ResetStatusVariables. Shared factory and parser methods build
' profiles from arguments or from pipe-separated text lines.
Imports System.Text
Imports CommunityToolkit.Mvvm.ComponentModel
Imports Newtonsoft.Json
Imports SQLite

<JsonObject>
Public Class clsUserProfile
    Inherits ObservableObject
    Implements IEquatable(Of clsUserProfile)

    ''' <summary>
    ''' Auto-incremented SQLite key; Equals and both hash methods ignore it, so profiles are matched
    ''' by their content and not by their row.
    ''' </summary>
    <PrimaryKey>
    <AutoIncrement>
    Public Property ID As Integer

    <JsonProperty()>
    Public Property ProfileGroup As String
        Get
            Return _ProfileGroup
        End Get
        Set(value As String)
            SetProperty(_ProfileGroup, value)
        End Set
    End Property
    Private _ProfileGroup As String

    <JsonProperty()>
    Public Property LoginName As String
        Get
            Return _LoginName
        End Get
        Set(value As String)
            SetProperty(_LoginName, value)
        End Set
    End Property
    Private _LoginName As String

    <JsonProperty()>
    Public Property DisplayName As String
        Get
            Return _DisplayName
        End Get
        Set(value As String)
            SetProperty(_DisplayName, value)
        End Set
    End Property
    Private _DisplayName As String

    <JsonProperty()>
    Public Property HostIdentifier As String
        Get
            Return _HostIdentifier
        End Get
        Set(value As String)
            SetProperty(_HostIdentifier, value)
        End Set
    End Property
    Private _HostIdentifier As String

    <JsonProperty()>
    Public Property ForceRouterConnection As Boolean
        Get
            Return _ForceRouterConnection
        End Get
        Set(value As Boolean)
            SetProperty(_ForceRouterConnection, value)
        End Set
    End Property
    Private _ForceRouterConnection As Boolean

    <JsonProperty()>
    Public Property UseQuickSave As Boolean
        Get
            Return _UseQuickSave
        End Get
        Set(value As Boolean)
            SetProperty(_UseQuickSave, value)
        End Set
    End Property
    Private _UseQuickSave As Boolean

    <JsonProperty()>
    Public Property Port As Integer
        Get
            Return _Port
        End Get
        Set(value As Integer)
            SetProperty(_Port, value)
        End Set
    End Property
    ''' <summary>
    ''' New profiles default to port 80, the same default CreateUser uses; the file parsers never
    ''' set Port, so parsed profiles keep 80.
    ''' </summary>
    Private _Port As Integer = 80

    <JsonProperty()>
    Public Property ProfileType As UserProfileType
        Get
            Return _ProfileType
        End Get
        Set(value As UserProfileType)
            SetProperty(_ProfileType, value)
        End Set
    End Property
    Private _ProfileType As UserProfileType

    <JsonProperty()>
    Public Property IsFavorited As Boolean
        Get
            Return _IsFavorited
        End Get
        Set(value As Boolean)
            SetProperty(_IsFavorited, value)
        End Set
    End Property
    Private _IsFavorited As Boolean

    <JsonProperty()>
    Public Property IsStartupProfile As Boolean
        Get
            Return _IsStartupProfile
        End Get
        Set(value As Boolean)
            SetProperty(_IsStartupProfile, value)
        End Set
    End Property
    Private _IsStartupProfile As Boolean

    ''' <summary>
    ''' Ignored by SQLite; holds only the result of the last filter applied, and starts True so an
    ''' unfiltered profile counts as shown.
    ''' </summary>
    <JsonProperty()>
    <JsonIgnore>
    <Ignore>
    Public Property IsProfileVisible As Boolean
        Get
            Return _IsProfileVisible
        End Get
        Set(value As Boolean)
            SetProperty(_IsProfileVisible, value)
        End Set
    End Property
    Private _IsProfileVisible As Boolean = True

    ''' <summary>
    ''' Runtime selection state, ignored by SQLite and cleared by ResetStatusVariables.
    ''' </summary>
    <JsonProperty()>
    <JsonIgnore>
    <Ignore>
    Public Property IsSelected As Boolean
        Get
            Return _IsSelected
        End Get
        Set(value As Boolean)
            SetProperty(_IsSelected, value)
        End Set
    End Property
    Private _IsSelected As Boolean

    <JsonProperty()>
    Public Property LastProfileLogin As Date
        Get
            Return _LastProfileLogin
        End Get
        Set(value As Date)
            SetProperty(_LastProfileLogin, value)
        End Set
    End Property
    ''' <summary>
    ''' Date.MinValue is the unset value, and ResetStatusVariables restores it.
    ''' </summary>
    Private _LastProfileLogin As Date = Date.MinValue

    Public ReadOnly Property IsOnlineProfile As Boolean
        Get
            Return Me.ProfileType = UserProfileType.Online
        End Get
    End Property

    Public ReadOnly Property IsLocalProfile As Boolean
        Get
            Return Me.ProfileType = UserProfileType.Lokal
        End Get
    End Property



#Region "IEquatable implementing"

    ''' <summary>
    ''' Matches exactly and case-sensitively on type, host, port and login name; display name, group
    ''' and flags are not compared. List.Remove uses this through IEquatable, and that is how
    ''' clsUserProfileBag.Equals pairs profiles. Example: hosts "PC1" and "pc1" with the same login
    ''' and port are not equal here.
    ''' </summary>
    Public Overloads Function Equals(other As clsUserProfile) As Boolean Implements IEquatable(Of clsUserProfile).Equals
        Return (other IsNot Nothing AndAlso
                Me.ProfileType = other.ProfileType AndAlso
                String.Equals(Me.HostIdentifier, other.HostIdentifier) AndAlso
                Me.Port = other.Port AndAlso
                String.Equals(Me.LoginName, other.LoginName))
    End Function


    ''' <summary>
    ''' Compares type, host, login, display name and group without regard to case, and leaves out
    ''' port: unlike Equals, "PC1" and "pc1" match, and two profiles that differ only in port also
    ''' match.
    ''' </summary>
    Public Function Equals_Xamarin(other As clsUserProfile) As Boolean
        Return (Me.ProfileType = other.ProfileType AndAlso
                String.Equals(Me.HostIdentifier, other.HostIdentifier, StringComparison.InvariantCultureIgnoreCase) AndAlso
                String.Equals(Me.LoginName, other.LoginName, StringComparison.InvariantCultureIgnoreCase) AndAlso
                String.Equals(Me.DisplayName, other.DisplayName, StringComparison.InvariantCultureIgnoreCase) AndAlso
                String.Equals(Me.ProfileGroup, other.ProfileGroup, StringComparison.InvariantCultureIgnoreCase)
                )
    End Function

    ''' <summary>
    ''' Builds "type|host|login" in lower case and returns its UTF-8 bytes as Base64. Example: an
    ''' Online profile for host "PC1" and login "Bob" encodes "online|pc1|bob". Port is not
    ''' included, so profiles on different ports give the same value.
    ''' </summary>
    Public Function GetSimpleHash() As String
        Dim hashString As New StringBuilder()
        ' Returns Nothing when host or login is missing, so callers get a null hash instead of an
        ' exception.
        If Me.HostIdentifier Is Nothing Or Me.LoginName Is Nothing Then
            Return Nothing
        End If

        hashString.Append(Me.ProfileType.ToString.ToLower).Append("|").
                   Append(Me.HostIdentifier.ToLower).Append("|").
                   Append(Me.LoginName.ToLower)

        Dim s As String = hashString.ToString

        Return Convert.ToBase64String(System.Text.Encoding.UTF8.GetBytes(s))
    End Function

    ''' <summary>
    ''' Uses the same encoding as GetSimpleHash with the port inserted: Online, "PC1", 8080, "Bob"
    ''' gives the Base64 of "online|pc1|8080|bob", which covers the same fields Equals compares.
    ''' HostIdentifier and LoginName must not be Nothing here, since ToLower is called on both.
    ''' </summary>
    Public Function GetAdvancedHash() As String
        Dim hashString As New StringBuilder()
        hashString.Append(Me.ProfileType.ToString.ToLower).Append("|").
                   Append(Me.HostIdentifier.ToLower).Append("|").
                   Append(Me.Port).Append("|").
                   Append(Me.LoginName.ToLower)

        Dim s As String = hashString.ToString
        Return Convert.ToBase64String(System.Text.Encoding.UTF8.GetBytes(s))
    End Function

    ''' <summary>
    ''' Copies identity and user-editable fields from other, including its ID, through the setters
    ''' so each change notifies; UseQuickSave, IsStartupProfile, LastProfileLogin and runtime state
    ''' keep their current values.
    ''' </summary>
    Public Sub UpdateProfileData(other As clsUserProfile)
        Me.ID = other.ID
        Me.ProfileType = other.ProfileType
        Me.HostIdentifier = other.HostIdentifier
        Me.LoginName = other.LoginName
        Me.DisplayName = other.DisplayName
        Me.ProfileGroup = other.ProfileGroup
        Me.IsFavorited = other.IsFavorited
        Me.ForceRouterConnection = other.ForceRouterConnection
        Me.Port = other.Port

        ' ProfileShortcut is computed from DisplayName and has no setter, so its change has to be
        ' announced here after DisplayName has been replaced.
        Me.OnPropertyChanged("ProfileShortcut")
    End Sub
#End Region

    ''' <summary>
    ''' Builds a two-letter upper-case badge from DisplayName: "alice" gives "AL", while Nothing, a
    ''' blank name or a one-letter name such as "A" gives "#". Leading spaces are kept, so " bob"
    ''' gives " B".
    ''' </summary>
    <Ignore>
    <JsonIgnore>
    Public ReadOnly Property ProfileShortcut As String
        Get
            Dim s As String = Me.DisplayName
            Dim Shortcut As String = ""

            If String.IsNullOrWhiteSpace(s) OrElse s.Length < 2 Then
                Shortcut = "#"
            Else
                Shortcut = s.Substring(0, 2).ToUpper
            End If

            Return Shortcut
        End Get
    End Property

    ''' <summary>
    ''' The Remote part shows True or False, depending on whether ProfileType is Online.
    ''' </summary>
    Public Overrides Function ToString() As String
        Return String.Format("Profile: {0}, {1}, {2}, {3}, Remote: {4}", Me.HostIdentifier, Me.DisplayName,
                             Me.LoginName, Me.ProfileGroup, ((Me._ProfileType = UserProfileType.Online)))
    End Function

    Public Function ToShortString() As String
        ' Puts the enum text returned by GetEnumDescription in parentheses after the display name.
        Return String.Format("{0} ({1}), user: {2}", Me.DisplayName, _ProfileType.GetEnumDescription(), Me.LoginName)
    End Function

    ''' <summary>
    ''' Builds a profile from plain arguments, and isRemote picks Online or Lokal. A blank display
    ''' name is replaced by a generated one: host "pc1", user "bob" and remote True give "pc1
    ''' (Username: bob, Remote: True)". Group defaults to "No group", router forcing to True and
    ''' port to 80.
    ''' </summary>
    Public Shared Function CreateUser(username As String, hostname As String, isRemote As Boolean,
                                      Optional displayname As String = "",
                                      Optional groupname As String = "No group",
                                      Optional forceRouter As Boolean = True,
                                      Optional hostPort As Integer = 80) As clsUserProfile

        If String.IsNullOrWhiteSpace(displayname) Then
            displayname = String.Format("{0} (Username: {1}, Remote: {2})", hostname, username, isRemote)
        End If

        Return New clsUserProfile With {
            .DisplayName = displayname,
            .HostIdentifier = hostname,
            .ProfileGroup = groupname,
            .ProfileType = If(isRemote, UserProfileType.Online, UserProfileType.Lokal),
            .LoginName = username,
            .ForceRouterConnection = forceRouter,
            .Port = hostPort
        }

    End Function

    ''' <summary>
    ''' Accepts a blank filter at once; otherwise ContainsInvariant is tried in turn on host,
    ''' display name, login, group and the port's decimal text, and the first hit returns True.
    ''' </summary>
    Private Function DoesFilterStringApply(filter As String) As Boolean
        If String.IsNullOrWhiteSpace(filter) Then Return True

        If Me.HostIdentifier.ContainsInvariant(filter) Then Return True
        If Me.DisplayName.ContainsInvariant(filter) Then Return True
        If Me.LoginName.ContainsInvariant(filter) Then Return True
        If Me.ProfileGroup.ContainsInvariant(filter) Then Return True
        If Me.Port.ToString.ContainsInvariant(filter) Then Return True

        Return False
    End Function

    ''' <summary>
    ''' Stores the result in IsProfileVisible, where it stays until ResetFilterProperty runs, and
    ''' returns it so the bag can tell whether any of its profiles matched.
    ''' </summary>
    Public Function ApplyFilterString(filter As String) As Boolean
        Dim filterApplies As Boolean = DoesFilterStringApply(filter)
        Me.IsProfileVisible = filterApplies
        Return filterApplies
    End Function

    ''' <summary>
    ''' Clears selection, login time and filter visibility; identity and persisted settings are left
    ''' untouched.
    ''' </summary>
    Public Sub ResetStatusVariables()
        Me.IsSelected = False
        Me.LastProfileLogin = Date.MinValue

        Me.ResetFilterProperty()
    End Sub

    Public Sub ResetFilterProperty()
        Me.IsProfileVisible = True
    End Sub

    ''' <summary>
    ''' MemberwiseClone copies every field, so the copy starts with the same values and ID; setter
    ''' calls on one object afterwards do not change the other.
    ''' </summary>
    Public Function ShallowCopy() As clsUserProfile
        Return DirectCast(Me.MemberwiseClone, clsUserProfile)
    End Function

    Private Shared _LocalLoginsFileName As Object = "myLogons.dat"
    Private Shared Function FindLoginFile() As String
        Try
            Dim appDataFile As Func(Of String) = Function() IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData), "SiMon", CStr(_LocalLoginsFileName))
            Dim docsFile As Func(Of String) = Function() IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.MyDocuments), "SiMon", CStr(_LocalLoginsFileName))
            Dim testFile As Func(Of String) = Function() IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.MyDocuments), "SiMon", "test.txt")

            IO.File.WriteAllText(testFile.Invoke, "hallo")
        Catch ex As Exception
            LogError(ex, True)
        End Try

        Return Nothing
    End Function

    ''' <summary>
    ''' Parses pipe-separated lines in the order group|display name|login|password|remote flag|host.
    ''' Blank lines, lines starting with "#" and lines with fewer than six parts are skipped, and
    ''' parts after the sixth are ignored. Example: "Office|Main PC|bob|pw|1|pc1" yields an Online
    ''' profile for host pc1 in group Office, with port left at 80. An exception is passed to
    ''' LogError, and the profiles parsed before it are still returned.
    ''' </summary>
    Public Shared Function LoadProfilesFromFileLines(fileLines As IEnumerable(Of String)) As List(Of clsUserProfile)
        Dim profiles As New List(Of clsUserProfile)

        Try

            For Each s As String In fileLines

                If String.IsNullOrWhiteSpace(s) OrElse s.StartsWith("#") Then Continue For

                Dim lineParts() As String = s.Split("|"c)
                If lineParts.Length < 6 Then Continue For

                Dim profileGroup As String = lineParts(0)
                Dim profileDisplayname As String = lineParts(1)
                Dim profileLoginname As String = lineParts(2)
                Dim profilePassword As String = lineParts(3)
                ' Only the exact text "1" marks a remote profile; "true" or " 1" give a Lokal one.
                Dim profileIsRemote As Boolean = String.Equals(lineParts(4), "1")
                Dim profileComputername As String = lineParts(5)

                Dim newProfile As New clsUserProfile With {
                    .DisplayName = profileDisplayname,
                    .HostIdentifier = profileComputername,
                    .ProfileGroup = profileGroup,
                    .ProfileType = If(profileIsRemote, UserProfileType.Online, UserProfileType.Lokal),
                    .LoginName = profileLoginname
                }

                profiles.Add(newProfile)

            Next
        Catch ex As Exception
            LogError(ex, True)
        End Try
        Return profiles
    End Function

    ''' <summary>
    ''' Uses the same line format and skipping rules as LoadProfilesFromFileLines, but pairs each
    ''' profile with the fourth field, returned unchanged.
    ''' </summary>
    Public Shared Function LoadProfilesAndPasswordsFromFileLines(fileLines As IEnumerable(Of String)) As List(Of (clsUserProfile, String))
        Dim profiles As New List(Of (clsUserProfile, String))
        Try
            For Each s As String In fileLines

                If String.IsNullOrWhiteSpace(s) OrElse s.StartsWith("#") Then Continue For

                Dim lineParts() As String = s.Split("|"c)
                If lineParts.Length < 6 Then Continue For

                Dim profileGroup As String = lineParts(0)
                Dim profileDisplayname As String = lineParts(1)
                Dim profileLoginname As String = lineParts(2)
                Dim profilePassword As String = lineParts(3)
                Dim profileIsRemote As Boolean = String.Equals(lineParts(4), "1")
                Dim profileComputername As String = lineParts(5)

                Dim newProfile As New clsUserProfile With {
                    .DisplayName = profileDisplayname,
                    .HostIdentifier = profileComputername,
                    .ProfileGroup = profileGroup,
                    .ProfileType = If(profileIsRemote, UserProfileType.Online, UserProfileType.Lokal),
                    .LoginName = profileLoginname
                }

                profiles.Add((newProfile, profilePassword))

            Next
        Catch ex As Exception
            LogError(ex, True)
        End Try

        Return profiles
    End Function

End Class
