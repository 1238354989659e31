' Two classes: a holder with a reference id and an observable list of entries, and the entry
' itself, which has an untyped value, a timestamp and an online flag that data contract
' serialization skips.
Imports System.Collections.ObjectModel
Imports System.Runtime.Serialization
Public Class clsWertMigColl
    ''' <summary>
    ''' Public field created empty for each instance; because it is an ObservableCollection, adds
    ''' and removes raise change notifications to bound listeners.
    ''' </summary>
    Public WerteColl As New ObservableCollection(Of clsWertMig)

#Region "******************************** Properties **************************************"

    Dim m_refID As Long
    Public Property refID() As Long
        Get
            Return Me.m_refID
        End Get
        Set(ByVal value As Long)
            Me.m_refID = value
        End Set
    End Property
#End Region

End Class
Public Class clsWertMig
    ''' <summary>
    ''' Declared without a type, so it is Object and the Wert property accepts any value, boxing
    ''' value types.
    ''' </summary>
    Dim m_Wert
    Dim m_Datum As DateTime
    Dim m_istOnline As Long

#Region "******************************** Properties **************************************"

    Public Property Wert()
        Get
            Return Me.m_Wert
        End Get
        Set(ByVal value)
            Me.m_Wert = value
        End Set
    End Property
    Public Property Datum() As DateTime
        Get
            Return Me.m_Datum
        End Get
        Set(ByVal value As DateTime)
            Me.m_Datum = value
        End Set
    End Property

    ''' <summary>
    ''' IgnoreDataMember leaves istOnline out of data contract serialization, so after a round trip
    ''' it comes back as 0.
    ''' </summary>
    <IgnoreDataMember>
    Public Property istOnline() As Long
        Get
            Return Me.m_istOnline
        End Get
        Set(ByVal value As Long)
            Me.m_istOnline = value
        End Set
    End Property

#End Region

End Class
