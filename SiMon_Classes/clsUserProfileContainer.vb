''' <summary>
''' The stored profiles as the login screen lists them: the bags, each profile once, and the
''' profiles that are in no bag.
''' </summary>
Public Class clsUserProfileContainer

    Public Sub New(profileBags As IEnumerable(Of clsUserProfileBag), profiles As IEnumerable(Of clsUserProfile),
                   profilesWithoutBag As List(Of clsUserProfile))
        Me.ProfileBags = profileBags.ToList()
        Me.Profiles = profiles.ToList()
        Me.ProfilesWithoutBag = profilesWithoutBag
    End Sub

    Public ReadOnly Property ProfileBags As List(Of clsUserProfileBag)
    Public ReadOnly Property Profiles As List(Of clsUserProfile)
    Public ReadOnly Property ProfilesWithoutBag As List(Of clsUserProfile)

    Public ReadOnly Property HasProfiles As Boolean
        Get
            Return Profiles.Count > 0
        End Get
    End Property

    Public ReadOnly Property HasProfilesWithoutBag As Boolean
        Get
            Return ProfilesWithoutBag.Count > 0
        End Get
    End Property

End Class
