' Plain value holders: a mobile app view description, ID/reference pairs, named ID records, and a
' user-schema record that exposes a PropertyChanged event. Setting DataKonfigString on a view
' splits it into the DataKonfigs list. None of these classes call one another; callers fill them
' through their properties.
Imports System.ComponentModel

Public Class clsMobileAppView
    Private _name As String
    Private _controlName As String
    Private _controlType As Type
    Private _dataKonfigString As String
    ''' <summary>
    ''' Typed as Object, so any instance can be stored; callers must cast it back themselves.
    ''' </summary>
    Private _savedView As Object

    ''' <summary>
    ''' Starts empty and is replaced by a new list each time DataKonfigString is set. Editing this
    ''' list does not change the stored string.
    ''' </summary>
    Public DataKonfigs As New List(Of String)

    Public Property Name() As String
        Get
            Return Me._name
        End Get
        Set(ByVal value As String)
            Me._name = value
        End Set
    End Property
    Public Property ControlName() As String
        Get
            Return Me._controlName
        End Get
        Set(ByVal value As String)
            Me._controlName = value
        End Set
    End Property
    Public Property ControlType() As Type
        Get
            Return Me._controlType
        End Get
        Set(ByVal value As Type)
            Me._controlType = value
        End Set
    End Property
    Public Property DataKonfigString() As String
        Get
            Return Me._dataKonfigString
        End Get
        Set(ByVal value As String)
            Me._dataKonfigString = value
            ' Splits on semicolons and drops empty pieces, so "a;;b;" gives two entries, "a" and
            ' "b". The value must not be Nothing, because Split is called on it directly.
            DataKonfigs = _dataKonfigString.Split({";"}, StringSplitOptions.RemoveEmptyEntries).ToList
        End Set
    End Property
    Public Property SavedView() As Object
        Get
            Return Me._savedView
        End Get
        Set(ByVal value As Object)
            Me._savedView = value
        End Set
    End Property
End Class

Public Class clsIDs
    Private m_ID As Int64
    Private m_refID As Int64
    Property ID() As Int64
        Get
            Return m_ID
        End Get
        Set(value As Int64)
            m_ID = value
        End Set
    End Property
    Property refID() As Int64
        Get
            Return m_refID
        End Get
        Set(value As Int64)
            m_refID = value
        End Set
    End Property
End Class

Public Class clsJavaS
    Private m_ID As Int64
    Private m_Name As String
    Property ID() As Int64
        Get
            Return m_ID
        End Get
        Set(value As Int64)
            m_ID = value
        End Set
    End Property
    Property Name() As String
        Get
            Return m_Name
        End Get
        Set(value As String)
            m_Name = value
        End Set
    End Property
End Class

Public Class clsUserSchema
    Implements INotifyPropertyChanged

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
    ''' <summary>
    ''' When info is left as Nothing, the event args carry no property name, which bindings treat as
    ''' "all properties changed".
    ''' </summary>
    Private Sub NotifyPropertyChanged(Optional info As String = Nothing)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(info))
    End Sub

    Private m_ID As Int64
    Private m_userID As Int64
    Private m_schemaID As Int64
    ''' <summary>
    ''' Stored as a 64-bit integer rather than a Boolean, so any numeric value can be held here.
    ''' </summary>
    Private m_istOnline As Int64
    Property ID() As Int64
        Get
            Return m_ID
        End Get
        Set(value As Int64)
            m_ID = value
        End Set
    End Property
    Property userID() As Int64
        Get
            Return m_userID
        End Get
        Set(value As Int64)
            m_userID = value
        End Set
    End Property
    Property schemaID() As Int64
        Get
            Return m_schemaID
        End Get
        Set(value As Int64)
            m_schemaID = value
        End Set
    End Property
    Property istOnline() As Int64
        Get
            Return m_istOnline
        End Get
        Set(value As Int64)
            m_istOnline = value
        End Set
    End Property
End Class
