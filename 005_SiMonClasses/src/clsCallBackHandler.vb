' Carries a callback's result: each instance gets a fresh GUID string as its CallBackID on
' construction, and setting ReturnValue or CallBackID raises PropertyChanged so bound listeners
' see when a result is set. Info, Tag and the two dates are plain stored values that raise no
' notification. GUID creation runs under a lock shared by every instance.
Imports System.ComponentModel
Imports System.Threading
Imports Newtonsoft.Json
Public Class clsCallBackHandler
    Implements INotifyPropertyChanged

    ''' <summary>
    ''' Shared by all instances, so GuidGenFunction calls from several threads run one at a time.
    ''' </summary>
    Public Shared GuidGenLock As Object = New Object

    Public Sub New()
        ' Setting through the property raises PropertyChanged, though no handler can be attached
        ' yet during construction.
        CallBackID = GuidGenFunction()
    End Sub

    Private m_CallBackID As String

    Public Property CallBackID As String
        Get
            Return m_CallBackID
        End Get
        Set(value As String)
            m_CallBackID = value
            NotifyPropertyChanged("CallBackID")
        End Set
    End Property

    Private m_ReturnValue As Object

    Public Property ReturnValue As Object
        Get
            Return m_ReturnValue
        End Get
        Set(value As Object)
            m_ReturnValue = value
            NotifyPropertyChanged("ReturnValue")
        End Set
    End Property

    Private m_Info As String

    Public Property Info As String
        Get
            Return m_Info
        End Get
        Set(value As String)
            m_Info = value
        End Set
    End Property

    Private m_Tag As Object

    Public Property Tag As Object
        Get
            Return m_Tag
        End Get
        Set(value As Object)
            m_Tag = value
        End Set
    End Property

    Private _usedVonDate As Date

    Public Property UsedVonDate As Date
        Get
            Return _usedVonDate
        End Get
        Set(value As Date)
            _usedVonDate = value
        End Set
    End Property

    Private _usedBisDate As Date

    Public Property UsedBisDate As Date
        Get
            Return _usedBisDate
        End Get
        Set(value As Date)
            _usedBisDate = value
        End Set
    End Property

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    Private Sub NotifyPropertyChanged(Optional info As String = Nothing)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(info))
    End Sub

    Public Shared Function GuidGenFunction() As String
        Dim myRetVal As String = ""

        Dim lGotLock As Boolean = False
        Try
            ' A timeout of -1 waits indefinitely, and lGotLock reports whether the lock was taken.
            Monitor.TryEnter(GuidGenLock, -1, lGotLock)

            myRetVal = Guid.NewGuid().ToString()

            If lGotLock = True Then
                Monitor.Exit(GuidGenLock)
            End If
        Catch ex As Exception
            ' On failure the error is logged and an empty string is returned.
            modLogWrapperClasses.LogError(ex, True)
        Finally
            ' Releases the lock if an exception left it held by this thread.
            If Monitor.IsEntered(GuidGenLock) Then
                Monitor.Exit(GuidGenLock)
            End If
        End Try

        Return myRetVal
    End Function

End Class
