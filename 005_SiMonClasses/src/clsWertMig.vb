' Defines a timestamped value of any type that carries an online flag, plus a collection of such
' values tied to one reference ID.
Imports System.Collections.ObjectModel
Imports System.Runtime.Serialization

Public Class clsWertMig

    Public Property Wert As Object
        Get
            Return m_Wert
        End Get
        Set(value As Object)
            m_Wert = value
        End Set
    End Property
    Private m_Wert As Object
    Public Property Datum As Date
        Get
            Return m_Datum
        End Get
        Set(value As Date)
            m_Datum = value
        End Set
    End Property
    Private m_Datum As Date
    ''' <summary>
    ''' Data-contract serialization leaves istOnline out, so the flag is lost when the object goes
    ''' through that kind of serializer.
    ''' </summary>
    <IgnoreDataMember>
    Public Property istOnline As Long
        Get
            Return m_istOnline
        End Get
        Set(value As Long)
            m_istOnline = value
        End Set
    End Property
    Private m_istOnline As Long
End Class

Public Class clsWertMigColl

    ''' <summary>
    ''' A public field created with each instance, so it starts empty rather than Nothing; adding or
    ''' removing items raises change notifications.
    ''' </summary>
    Public WerteColl As New ObservableCollection(Of clsWertMig)
    Public Property refID As Long
        Get
            Return m_refID
        End Get
        Set(value As Long)
            m_refID = value
        End Set
    End Property
    Private m_refID As Long
End Class
