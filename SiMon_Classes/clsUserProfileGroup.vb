' Models a named, observable group of login profiles that raises PropertyChanged by hand from its
' notifying setters and keeps its profile collection out of the SQLite table. Equality compares
' the bag's own fields and then its profiles as an unordered multiset through
' clsUserProfile.Equals. The two filters follow one pattern: both first reset every profile's
' visibility, then accept the bag on a blank filter or a name match, and otherwise test each
' profile. DoesFilterStringApply only marks profiles that don't match as hidden, while FilterGroup
' removes them from the collection.
Imports Newtonsoft.Json
Imports SQLite
Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports System.Runtime.CompilerServices

Public Class clsUserProfileBag
    Implements INotifyPropertyChanged
    Implements IEquatable(Of clsUserProfileBag)

    ''' <summary>
    ''' Immutable pairing of a hash string with its profile, both set once in the constructor.
    ''' </summary>
    Public Class ProfileHashHelper
        Public ReadOnly Property Hash As String
        Public ReadOnly Property Profile As clsUserProfile

        Public Sub New(hash As String, profile As clsUserProfile)
            Me.Hash = hash
            Me.Profile = profile
        End Sub
    End Class

#Region "Properties"

    <PrimaryKey>
    <AutoIncrement>
    Public Property ID As Integer

    Public Property BagName As String
        Get
            Return _BagName
        End Get
        Set(ByVal value As String)
            _BagName = value
            Me.RaisePropertyChanged()
        End Set
    End Property
    Private _BagName As String

    Public Property IsBagVisible As Boolean
        Get
            Return _IsBagVisible
        End Get
        Set(ByVal value As Boolean)
            _IsBagVisible = value
            Me.RaisePropertyChanged()
        End Set
    End Property
    Private _IsBagVisible As Boolean

    Public Property IsDefaultBag As Boolean
        Get
            Return _IsDefaultBag
        End Get
        Set(value As Boolean)
            _IsDefaultBag = value
            Me.RaisePropertyChanged()
        End Set
    End Property
    Private _IsDefaultBag As Boolean

    <Ignore>
    Public Property Profiles As ObservableCollection(Of clsUserProfile)
        Get
            Return _Profiles
        End Get
        Set(ByVal value As ObservableCollection(Of clsUserProfile))
            _Profiles = value
            Me.RaisePropertyChanged()
        End Set
    End Property
    Private _Profiles As ObservableCollection(Of clsUserProfile) = New ObservableCollection(Of clsUserProfile)

    <Ignore>
    Public ReadOnly Property ProfileCount As Integer
        Get
            Return Me.Profiles.Count
        End Get
    End Property

    <Ignore>
    <JsonIgnore>
    Public ReadOnly Property HasProfiles As Boolean
        Get
            Return (Me.Profiles.Count > 0)
        End Get
    End Property

    <Ignore>
    <JsonIgnore>
    Public Property IsVisibleToFilter As Boolean
        Get
            Return _IsVisibleToFilter
        End Get
        Set(value As Boolean)
            _IsVisibleToFilter = value
            Me.RaisePropertyChanged()
        End Set
    End Property
    Private _IsVisibleToFilter As Boolean = True

#End Region

    ''' <summary>
    ''' Neither this setter nor IsSystemBag's raises PropertyChanged; either flag being True makes
    ''' IsEditable return False.
    ''' </summary>
    <Ignore>
    Public Property IsDisplayBagOnly As Boolean
        Get
            Return _IsDisplayBagOnly
        End Get
        Set(value As Boolean)
            _IsDisplayBagOnly = value
        End Set
    End Property
    Private _IsDisplayBagOnly As Boolean

    <Ignore>
    Public Property IsSystemBag As Boolean
        Get
            Return _IsSystemBag
        End Get
        Set(value As Boolean)
            _IsSystemBag = value
        End Set
    End Property
    Private _IsSystemBag As Boolean

#Region "IEquatable implementing"
    ''' <summary>
    ''' Profile order is ignored. Each profile in other is matched at most once, so with equal
    ''' counts {A,A} does not equal {A,B}.
    ''' </summary>
    Public Overloads Function Equals(other As clsUserProfileBag) As Boolean Implements IEquatable(Of clsUserProfileBag).Equals
        If other Is Nothing Then Return False

        ' Compare group ID
        If Not Me.ID = other.ID Then Return False

        ' Compare group name, numer of profiles, and profiles
        Dim GroupnameAreEqual As Boolean = String.Equals(Me.BagName, other.BagName)
        Dim GroupisDefaultAreEqual As Boolean = Me.IsDefaultBag = other.IsDefaultBag
        Dim GroupIsVisibleAreEqual As Boolean = Me.IsBagVisible = other.IsBagVisible
        Dim NumberOfProfilesAreEqual As Boolean = Me.ProfileCount = other.ProfileCount

        If Not GroupnameAreEqual OrElse Not GroupisDefaultAreEqual OrElse Not GroupIsVisibleAreEqual OrElse Not NumberOfProfilesAreEqual Then Return False

        ' Remove uses clsUserProfile.Equals (type, host, port, login), so each match uses up one
        ' entry: Me {A,B} against other {B,A} empties the copy and returns True.
        Dim remaining = other.Profiles.ToList()
        For Each p In Me.Profiles
            If Not remaining.Remove(p) Then Return False
        Next

        Return True

    End Function

#End Region

    Public Function ShallowCopy() As clsUserProfileBag
        Return DirectCast(Me.MemberwiseClone, clsUserProfileBag)
    End Function

    ''' <summary>
    ''' Both the bag and the collection are new, and each profile is shallow-copied. PropertyChanged
    ''' subscribers of the original bag are not copied to the clone.
    ''' </summary>
    Public Function DeepClone() As clsUserProfileBag
        Dim clones = Me.Profiles.Clone

        Dim c = Me.ShallowCopy
        ' MemberwiseClone copies the event's backing delegate, so it has to be cleared before the
        ' Profiles setter below raises PropertyChanged; otherwise handlers attached to the
        ' original would receive the clone's notifications.
        c.PropertyChangedEvent = Nothing

        ' Replacing the collection stops the clone from sharing the original's
        ' ObservableCollection; with the shallow copy alone, adding or removing a profile in one
        ' would show in both.
        c.Profiles = New ObservableCollection(Of clsUserProfile)(clones)

        Return c
    End Function

    Public Sub ResetStatusVariables()
        Me.Profiles.ResetStatusVariables()
    End Sub

    ''' <summary>
    ''' Resetting first clears hidden flags left over from a previous filter. A blank filter or a
    ''' bag-name match accepts the bag with every profile visible; otherwise each profile is marked.
    ''' Example: filter "Lab" on bag "Home" whose profiles have hosts "Lab1" and "pc2" leaves Lab1
    ''' visible, hides pc2 and returns True.
    ''' </summary>
    Public Function DoesFilterStringApply(filter As String) As Boolean
        ResetProfilesFilter()
        If String.IsNullOrWhiteSpace(filter) Then Return True

        If Me.BagName.ContainsInvariant(filter) Then Return True

        Return ApplyProfilesFilter(filter)
    End Function

    Private Function ApplyProfilesFilter(filter As String) As Boolean
        ' Get a value, if any profile matches the filter
        Dim profilesAreVisible As Boolean = False
        ' There is no early exit: every profile has to be visited so that each gets its
        ' IsProfileVisible set, even after one has matched.
        For Each p In Me.Profiles
            If p.ApplyFilterString(filter) Then profilesAreVisible = True
        Next

        Return profilesAreVisible
    End Function

    ''' <summary>
    ''' Decides in the same order as DoesFilterStringApply, but removes non-matching profiles from
    ''' Profiles, so the bag keeps all of them only when the filter is blank or matches the bag
    ''' name.
    ''' </summary>
    Public Function FilterGroup(filter As String) As Boolean
        ResetProfilesFilter()

        If String.IsNullOrWhiteSpace(filter) Then Return True

        If Me.BagName.ContainsInvariant(filter) Then Return True

        Return FilterProfiles(filter)
    End Function

    Private Function FilterProfiles(filter As String) As Boolean
        ' Get a value, if any profile matches the filter
        Dim profilesAreVisible As Boolean = False
        ' Removals are collected and applied after the loop, because changing an
        ' ObservableCollection while For Each is enumerating it throws InvalidOperationException.
        Dim profilestoRemove As New List(Of clsUserProfile)
        For Each p As clsUserProfile In Me.Profiles
            If p.ApplyFilterString(filter) Then
                profilesAreVisible = True
            Else
                profilestoRemove.Add(p)
            End If
        Next

        For Each p In profilestoRemove
            Me.Profiles.Remove(p)
        Next

        Return profilesAreVisible
    End Function

    Private Sub ResetProfilesFilter()
        For Each p In Me.Profiles
            p.ResetFilterProperty()
        Next
    End Sub

    Public Function IsEditable() As Boolean
        If Me.IsSystemBag Then Return False
        If Me.IsDisplayBagOnly Then Return False
        Return True
    End Function


#Region "INotifyPropertyChanged"
    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    ''' <summary>
    ''' CallerMemberName fills in the calling property's name, so setters call this without an
    ''' argument.
    ''' </summary>
    Private Sub RaisePropertyChanged(<CallerMemberName> Optional propertyName As String = "")
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
    End Sub
#End Region

End Class

Public Module clsUserProfileBagExtensions

    <Extension>
    Public Function Clone(groups As IEnumerable(Of clsUserProfileBag)) As List(Of clsUserProfileBag)
        Dim lst As New List(Of clsUserProfileBag)

        For Each g In groups
            lst.Add(g.DeepClone)
        Next

        Return lst
    End Function

    <Extension>
    Public Sub ResetStatusVariables(groups As IEnumerable(Of clsUserProfileBag))
        For Each g In groups
            g.ResetStatusVariables()
        Next
    End Sub

End Module
