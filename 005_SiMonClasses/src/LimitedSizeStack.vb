' Keeps a newest-first list with a maximum count. New items go to the front, and once the count
' exceeds the cap the oldest item is dropped from the back. Push, OverrideLast, Pop and
' ReturnCopyedList each run under one private lock, so these four calls don't interleave. Members
' inherited from LinkedList take no lock.
Imports SiMon.Logging

Public Class LimitedSizeStack(Of T)
    Inherits LinkedList(Of T)
    Public _maxSize As Integer
    Private ReadOnly _LockObject As New Object

    Public Sub New(ByVal maxSize As Integer)
        MyBase.New()
        _maxSize = maxSize
    End Sub

    ''' <summary>
    ''' This only stores the new cap. Existing items stay, and each later Push or OverrideLast trims
    ''' at most one item.
    ''' </summary>
    Public Sub Resetmaxsize(ByVal maxSize As Integer)
        Me._maxSize = maxSize
    End Sub

    Public Sub Push(ByVal item As T)

        Dim _StackCount As Integer
        SyncLock _LockObject
            AddFirst(item)
            _StackCount = Me.Count
            ' Example with cap 3 and list c,b,a: Push d gives d,c,b,a, the count of 4 exceeds 3,
            ' so a is removed.
            If _StackCount > _maxSize Then
                RemoveLast()
            End If
        End SyncLock

    End Sub

    ''' <summary>
    ''' Replaces the front, newest item, or just adds the item when the list is empty.
    ''' </summary>
    Public Sub OverrideLast(ByVal item As T)

        Dim _StackCount As Integer
        SyncLock _LockObject
            _StackCount = Me.Count
            If _StackCount > 0 Then
                RemoveFirst()
            End If
            AddFirst(item)
            _StackCount = Me.Count
            If _StackCount > _maxSize Then
                RemoveLast()
            End If
        End SyncLock

    End Sub

    Public Function Pop() As T
        SyncLock _LockObject
            If Not Me Is Nothing Then
                ' An empty list yields the default of T, for example 0 for Integer.
                If Count > 0 Then
                    Pop = First.Value
                    RemoveFirst()
                Else
                    Pop = Nothing
                End If
            Else
                Pop = Nothing
            End If
        End SyncLock
    End Function

    Function ReturnCopyedList() As List(Of T)
        Dim tmpEL_List As List(Of T) = New List(Of T)
        Try

            SyncLock _LockObject
                For Each item As T In Me
                    tmpEL_List.Add(item)
                Next
            End SyncLock

        Catch ex As Exception
            LogError(ex, True)
        End Try
        Return tmpEL_List
    End Function
End Class
