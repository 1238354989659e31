Imports SiMon_Classes

Public Class UserProfileTests

    ''' <summary>
    ''' The fields are group, display, login, password, remote and host, split by "|". The comment
    ''' line, the blank line and the three-field line are skipped, which leaves two profiles.
    ''' </summary>
    Private Shared ReadOnly Lines As String() = {
        "# group|display|login|password|remote|host",
        "",
        "Office|Main|admin|pw|1|pc01",
        "Home|Laptop|bob||true|pc02",
        "too|short|line"}

    <Fact>
    Public Sub CreatesImportsAndFiltersProfiles()
        ' The arguments are login, host and whether the profile is remote.
        Dim created = clsUserProfile.CreateUser("admin", "PC1", True)
        Assert.True(created.IsOnlineProfile)
        ' The display name is built from host, login and the remote flag, and the port defaults to
        ' 80.
        Assert.Equal("PC1 (Username: admin, Remote: True)", created.DisplayName)
        Assert.Equal(80, created.Port)

        Dim imported = clsUserProfile.LoadProfilesFromFileLines(Lines)
        ' Profiles come back in file order, each with its host as the identifier.
        Assert.Equal({"pc01", "pc02"}, imported.Select(Function(p) p.HostIdentifier))
        Assert.True(imported(0).IsOnlineProfile)
        ' Only the text "1" marks a remote profile.
        Assert.True(imported(1).IsLocalProfile)
        ' The group and display text read from the file do not stop it from equalling a profile
        ' created from login, host and remote flag alone.
        Assert.True(imported(0).Equals(clsUserProfile.CreateUser("admin", "pc01", True)))

        Dim withPasswords = clsUserProfile.LoadProfilesAndPasswordsFromFileLines(Lines)
        ' Each profile is paired with its password. An empty password field gives an empty string.
        Assert.Equal({"pw", ""}, withPasswords.Select(Function(p) p.Item2))

        ' ApplyFilterString returns whether the profile matches and sets IsProfileVisible to the
        ' same value. Matching ignores case, since "laptop" finds "Laptop".
        Assert.False(imported(0).ApplyFilterString("laptop"))
        Assert.False(imported(0).IsProfileVisible)
        Assert.True(imported(1).ApplyFilterString("laptop"))
        ' The port is matched as text, so "80" also finds profiles on port 80.
        Assert.True(imported(0).ApplyFilterString("80"))
        Assert.True(imported(0).IsProfileVisible)
    End Sub

    <Fact>
    Public Sub HashesNameTheProfileKindByItsOwnName()
        Dim profile = clsUserProfile.CreateUser("Admin", "PC1", True)
        ' The simple hash is the UTF-8 text "kind|host|login" in lower case, encoded as Base64.
        ' For example, PC1 and Admin become pc1 and admin.
        Assert.Equal("online|pc1|admin", Text.Encoding.UTF8.GetString(Convert.FromBase64String(profile.GetSimpleHash())))
        profile.Port = 8080
        ' The advanced hash adds the port between host and login.
        Assert.Equal("online|pc1|8080|admin", Text.Encoding.UTF8.GetString(Convert.FromBase64String(profile.GetAdvancedHash())))
        ' The other screens' names for a routed profile are the same kind.
        Assert.Equal(UserProfileType.REMOTE, profile.ProfileType)
        Assert.Equal(UserProfileType.Local, clsUserProfile.CreateUser("a", "b", False).ProfileType)
    End Sub

    <Fact>
    Public Sub BagsMatchEachProfileOnce()
        Dim a = clsUserProfile.CreateUser("a", "pc1", True)
        Dim b = clsUserProfile.CreateUser("b", "pc1", True)
        ' Both bags hold two entries, but twice holds the same profile both times. Equals must not
        ' count one profile as matching two entries, in either direction.
        Dim twice As New clsUserProfileBag With {.BagName = "G", .Profiles = New ObjectModel.ObservableCollection(Of clsUserProfile) From {a, a}}
        Dim both As New clsUserProfileBag With {.BagName = "G", .Profiles = New ObjectModel.ObservableCollection(Of clsUserProfile) From {a, b}}
        Assert.False(twice.Equals(both))
        Assert.False(both.Equals(twice))
        Assert.True(both.Equals(both.DeepClone()))
        ' Comparing with Nothing gives False instead of throwing.
        Assert.False(a.Equals(Nothing))
    End Sub
End Class
